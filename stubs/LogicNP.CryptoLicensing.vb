' Stand-in for the outside library LogicNP.CryptoLicensing, which can't be had here.
' It stands for a licence service and always refuses: no stored or given key is ever valid,
' Status is never Valid, no feature is present, and activation, deactivation and the service
' ping fail. Only the members the program calls are given.
Namespace Global.LogicNP.CryptoLicensing

    ''' <summary>
    ''' A licence read from storage or from a licence code. This stand-in holds no licence store
    ''' and can verify no code, so every licence stays not validated.
    ''' </summary>
    Public Class CryptoLicense
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(LicenseCode As String, ValidationKey As String)
            Me.ValidationKey = ValidationKey
        End Sub

        Public Sub New(Mode As LicenseStorageMode, ValidationKey As String)
            StorageMode = Mode
            Me.ValidationKey = ValidationKey
        End Sub

        Public Property ValidationKey As String = ""
        Public Property StorageMode As LicenseStorageMode = LicenseStorageMode.None
        Public Property LicenseServiceURL As String = ""

        ''' <summary>No code is ever verified here: always NotValidated.</summary>
        Public ReadOnly Property Status As LicenseStatus
            Get
                Return LicenseStatus.NotValidated
            End Get
        End Property

        ''' <summary>Minutes the licence lets the program run: none.</summary>
        Public ReadOnly Property MaxRuntime As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>User data of the licence: none.</summary>
        Public ReadOnly Property UserData As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property MachineCodeAsString As String
            Get
                Return GetLocalMachineCodeAsString()
            End Get
        End Property

        ''' <summary>Reads the stored licence. Nothing is ever stored: False.</summary>
        Public Function Load() As Boolean
            Return False
        End Function

        Public Sub Save()
        End Sub

        Public Function Remove() As Boolean
            Return False
        End Function

        Public Sub ResetEvaluationInfo()
        End Sub

        Public Function IsFeaturePresent(Feature As LicenseFeatures, CheckStatus As Boolean) As Boolean
            Return False
        End Function

        Public Function IsFeaturePresentEx(Feature As Integer, Optional CheckStatus As Boolean = False) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' A code for this machine: a hash of the machine and user names, in hex.
        ''' </summary>
        Public Function GetLocalMachineCodeAsString() As String
            Using sha As Security.Cryptography.SHA1 = Security.Cryptography.SHA1.Create()
                Dim h() As Byte = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(Environment.MachineName & "|" & Environment.UserName))
                Return BitConverter.ToString(h, 0, 10).Replace("-", "")
            End Using
        End Function

        ''' <summary>No licence service can be reached: the failure is returned.</summary>
        Public Function PingLicenseService() As Exception
            Return New Net.WebException("Licence service not available")
        End Function

        Public Function Deactivate() As String
            Throw New InvalidOperationException("Licence service not available")
        End Function

        Public Function DeactivateLocally() As String
            Throw New InvalidOperationException("No licence to deactivate")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Enum LicenseFeatures
        Feature1 = 1
        Feature2
        Feature3
        Feature4
        Feature5
        Feature6
        Feature7
        Feature8
        Feature9
        Feature10
        Feature11
        Feature12
        Feature13
        Feature14
        Feature15
        Feature16
        Feature17
        Feature18
        Feature19
        Feature20
    End Enum

    Public Enum LicenseStatus
        NotValidated = 0
        Valid = 1
    End Enum

    Public Enum LicenseStorageMode
        None = 0
        CurrentUser = 1
    End Enum
End Namespace

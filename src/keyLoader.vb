Imports LogicNP.CryptoLicensing

''' <summary>
''' Loads, checks and activates the program's licence key through CryptoLicense.
''' Levels and flags come only from the licence's status and features: a licence that is not
''' Valid gives level 0 and every flag off.
''' </summary>
Public Class keyLoader

    ''' <summary>
    ''' Outcome of the last load, activation or deactivation. 14: the key was already used.
    ''' </summary>
    Public Enum ActivationStatus
        Empty = 0
        Activated = 1
        Deactivated = 2
        InstancesExceeded = 3
        LicenseExpired = 4
        LicenseInvalid = 5
        TimeExpired = 6
        Tampered = 7
        InDebugger = 8
        KeyAlreadyUsed = 14
    End Enum

    ''' <summary>
    ''' Licence levels as GetLicenseStatusValue reports them: Free (Basic) 1, Design 2, Full (FE) 3.
    ''' </summary>
    Public Enum AppLevels
        Free = 1
        Design = 2
        Full = 3
    End Enum

    ''' <summary>
    ''' Feature numbers of the licence. 1 and 2 are the levels an upgrade (4, 5) needs on the
    ''' machine; 12 asks for the online user check.
    ''' </summary>
    Private Enum KeyFeature
        Basic = 1
        Design = 2
        FE = 3
        UpgradeFromBasic = 4
        UpgradeFromDesign = 5
        CommandLineOnly = 6
        FreeTrial = 7
        NodeLocked = 8
        OnshapeFE = 9
        OnshapeFE30 = 10
        AllowTrialUpgrade = 11
        OnlineCheck = 12
    End Enum

    ' The same placeholder validation key and service the other licence callers pass.
    Private Const _validationKey As String = "YOUR_VALIDATION_KEY"
    Private Const _serviceURL As String = "http://licensing.vendor.example/LicenseService/service.asmx"
    Private Const _licFileName As String = "lic.dat"

    Private _cmd As commandLine
    Private _crypto As CryptoLicense
    Private _key As String = ""
    Private _loaded As Boolean = False
    Private _status As ActivationStatus = ActivationStatus.Empty
    Private _onshapeFE30 As Boolean = False
    Private _ping As Double = -1
    Private _notes As New List(Of String)

    ''' <summary>
    ''' When True (default) a key that activates is saved to the licence store.
    ''' </summary>
    Public Property StoreKey As Boolean = True

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Messages go to the given command line (Nothing: none).
    ''' </summary>
    Public Sub New(CommandPrompt As commandLine)
        _cmd = CommandPrompt
    End Sub

    ''' <summary>
    ''' Takes the key from a licence file: leading # comment lines and blank lines are dropped,
    ''' the rest is joined without spaces.
    ''' </summary>
    Public Sub New(CommandPrompt As commandLine, LicenseFile As String)
        _cmd = CommandPrompt
        Try
            Dim keyText As New Text.StringBuilder()
            For Each line As String In IO.File.ReadAllLines(LicenseFile)
                line = line.Replace(" ", "").Trim()
                If line = "" OrElse (keyText.Length = 0 AndAlso line.StartsWith("#")) Then Continue For
                keyText.Append(line)
            Next
            Key = keyText.ToString()
        Catch ex As Exception
            AddNote("LicFileRead:" & ex.Message)
        End Try
    End Sub

#Region "Loading"

    ''' <summary>
    ''' Reads the stored licence. True when a licence was found in storage.
    ''' </summary>
    Public Function Load() As Boolean
        If _loaded Then Unload()
        _crypto = NewLicense(New CryptoLicense(LicenseStorageMode.CurrentUser, _validationKey))
        Dim found As Boolean = _crypto.Load()
        _loaded = True
        _status = If(LicenseCanBeUsed, ActivationStatus.Activated, ActivationStatus.Empty)
        If Not found Then AddNote("NoStoredKey")
        Return found
    End Function

    ''' <summary>
    ''' Releases the licence; the notes are kept for WriteLogFile.
    ''' </summary>
    Public Sub Unload()
        If _crypto IsNot Nothing Then _crypto.Dispose()
        _crypto = Nothing
        _loaded = False
    End Sub

    Public ReadOnly Property IsLoaded As Boolean
        Get
            Return _loaded
        End Get
    End Property

    ''' <summary>
    ''' The licence key to check or activate. Setting it loads the licence from this key instead
    ''' of from storage.
    ''' </summary>
    Public Property Key As String
        Get
            Return _key
        End Get
        Set(value As String)
            If _loaded Then Unload()
            _key = If(value, "")
            _crypto = NewLicense(New CryptoLicense(_key, _validationKey))
            _crypto.StorageMode = LicenseStorageMode.CurrentUser
            _loaded = True
            _status = ActivationStatus.Empty
        End Set
    End Property

    Private Function NewLicense(lic As CryptoLicense) As CryptoLicense
        lic.LicenseServiceURL = _serviceURL
        Return lic
    End Function

    ''' <summary>
    ''' The licence in use; an empty one when nothing is loaded.
    ''' </summary>
    Public ReadOnly Property CryptoLicense As CryptoLicense
        Get
            If _crypto Is Nothing Then _crypto = NewLicense(New CryptoLicense(LicenseStorageMode.CurrentUser, _validationKey))
            Return _crypto
        End Get
    End Property

    Public ReadOnly Property LicenseStatus As LogicNP.CryptoLicensing.LicenseStatus
        Get
            Return CryptoLicense.Status
        End Get
    End Property

    Public ReadOnly Property KeyStatus As ActivationStatus
        Get
            Return _status
        End Get
    End Property

#End Region

#Region "Levels and flags"

    ''' <summary>
    ''' True when the licence holds feature Index (1-20).
    ''' </summary>
    Default Public ReadOnly Property Feature(Index As Integer) As Boolean
        Get
            Return _crypto IsNot Nothing AndAlso _crypto.IsFeaturePresentEx(Index, False)
        End Get
    End Property

    ''' <summary>
    ''' -1 read error, 0 none, 1 Basic, 2 Design, 3 FE, 4 command-line-only Design.
    ''' </summary>
    Public Function GetLicenseStatusValue() As Integer
        Try
            If Not _loaded OrElse _crypto Is Nothing Then Return -1
            If Not LicenseCanBeUsed Then Return 0
            If Feature(KeyFeature.FE) Then Return AppLevels.Full
            If Feature(KeyFeature.Design) Then Return If(IsGUIEnabled, AppLevels.Design, 4)
            If Feature(KeyFeature.Basic) Then Return AppLevels.Free
            Return 0
        Catch ex As Exception
            AddNote("StatusRead:" & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The licence is Valid and may be used.
    ''' </summary>
    Public ReadOnly Property LicenseCanBeUsed As Boolean
        Get
            Return _crypto IsNot Nothing AndAlso _crypto.Status = LogicNP.CryptoLicensing.LicenseStatus.Valid
        End Get
    End Property

    ''' <summary>
    ''' A usable licence of at least Basic level is present.
    ''' </summary>
    Public ReadOnly Property IsBasic As Boolean
        Get
            Dim lvl As Integer = GetLicenseStatusValue()
            Return lvl >= 1
        End Get
    End Property

    ''' <summary>
    ''' A usable licence that is not limited to the command line.
    ''' </summary>
    Public ReadOnly Property IsGUIEnabled As Boolean
        Get
            Return LicenseCanBeUsed AndAlso Not Feature(KeyFeature.CommandLineOnly)
        End Get
    End Property

    Public ReadOnly Property IsFreeTrial As Boolean
        Get
            Return Feature(KeyFeature.FreeTrial)
        End Get
    End Property

    Public ReadOnly Property IsNodeLocked As Boolean
        Get
            Return Feature(KeyFeature.NodeLocked)
        End Get
    End Property

    Public ReadOnly Property IsOnshapeFE As Boolean
        Get
            Return Feature(KeyFeature.OnshapeFE)
        End Get
    End Property

    ''' <summary>
    ''' FE30 licence through Onshape; also set by the caller after a purchase made there.
    ''' </summary>
    Public Property IsOnshapeFE30 As Boolean
        Get
            Return _onshapeFE30 OrElse Feature(KeyFeature.OnshapeFE30)
        End Get
        Set(value As Boolean)
            _onshapeFE30 = value
        End Set
    End Property

    Public ReadOnly Property AllowTrialUpgrade As Boolean
        Get
            Return Feature(KeyFeature.AllowTrialUpgrade)
        End Get
    End Property

    ''' <summary>
    ''' A key was given or read from a licence file.
    ''' </summary>
    Public ReadOnly Property KeyIsAvailable As Boolean
        Get
            Return _key <> ""
        End Get
    End Property

    ''' <summary>
    ''' The given key has the form of a licence key (at least 240 characters); the licence
    ''' service decides the rest on activation.
    ''' </summary>
    Public ReadOnly Property IsValidKey As Boolean
        Get
            Return _key.Length > 239
        End Get
    End Property

    ''' <summary>
    ''' An upgrade key (features 4, 5) may only be activated over the level it upgrades.
    ''' CurrentFeatures Nothing: those of the stored licence.
    ''' </summary>
    Public Function CheckIfValidForActivation(CurrentLevel As Integer, CurrentFeatures As Integer()) As Boolean
        If CurrentFeatures Is Nothing Then CurrentFeatures = CurrentLicenseFeatures()
        If Feature(KeyFeature.UpgradeFromBasic) AndAlso CurrentLevel < 1 AndAlso Not CurrentFeatures.Contains(KeyFeature.Basic) Then Return False
        If Feature(KeyFeature.UpgradeFromDesign) AndAlso CurrentLevel < 2 AndAlso CurrentLevel <> 4 AndAlso Not CurrentFeatures.Contains(KeyFeature.Design) Then Return False
        Return True
    End Function

#End Region

#Region "Activation"

    ''' <summary>
    ''' Activates the given key: a node-locked key without the licence service, else through it.
    ''' Quiet: no messages to the command line. Status receives the outcome (also KeyStatus).
    ''' </summary>
    Public Function ActivateKey(NodeLocked As Boolean, Quiet As Boolean, Optional ByRef Status As ActivationStatus? = Nothing) As Boolean
        Dim ok As Boolean = False
        Try
            If Not KeyIsAvailable Then
                _status = ActivationStatus.Empty
                AddNote("NoKey")
            ElseIf Not IsValidKey Then
                _status = ActivationStatus.LicenseInvalid
                AddNote("KeyForm")
            Else
                Dim failed As Exception = Nothing
                If Not NodeLocked Then failed = _crypto.PingLicenseService()
                If failed IsNot Nothing Then
                    _status = ActivationStatus.Empty
                    AddNote("Service:" & failed.Message)
                ElseIf LicenseCanBeUsed Then
                    _status = ActivationStatus.Activated
                    If StoreKey Then _crypto.Save()
                    ok = True
                Else
                    _status = ActivationStatus.LicenseInvalid
                    AddNote("Status:" & _crypto.Status.ToString)
                End If
            End If
        Catch ex As Exception
            _status = ActivationStatus.Empty
            AddNote("Activate:" & ex.Message)
        End Try
        Status = _status
        If Not Quiet AndAlso _cmd IsNot Nothing Then _cmd.WriteLine(If(ok, "Key activated", "Key activation failed: " & _status.ToString))
        Return ok
    End Function

    ''' <summary>
    ''' Deactivates the loaded licence through the licence service. DeactivationString receives
    ''' the service's answer, ErrorMessage the reason of a failure.
    ''' </summary>
    Public Function DeactivateKey(ByRef DeactivationString As String, ByRef ErrorMessage As String) As Boolean
        Try
            If Not LicenseCanBeUsed Then
                ErrorMessage = "No licence loaded"
                Return False
            End If
            DeactivationString = _crypto.Deactivate()
            _status = ActivationStatus.Deactivated
            AddNote("Deactivated")
            Return True
        Catch ex As Exception
            ErrorMessage = ex.Message
            AddNote("Deactivate:" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks for a licence file: the reference file given, then lic.dat next to the program, then
    ''' in the application data folder. FilePath gets its folder, FileName its full name.
    ''' </summary>
    Public Function CheckForLocalFile(ReferenceFile As String, ByRef FilePath As String, ByRef FileName As String) As Boolean
        Dim places As New List(Of String)
        If Not String.IsNullOrEmpty(ReferenceFile) Then places.Add(ReferenceFile)
        places.Add(AppInfo.ExePath & _licFileName)
        places.Add(AppInfo.AppPath & _licFileName)
        For Each place As String In places
            If IO.File.Exists(place) Then
                FilePath = IO.Path.GetDirectoryName(IO.Path.GetFullPath(place))
                FileName = place
                AddNote("LicFile:" & place)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' This machine's code, as the licence service knows it; the same for a message.
    ''' </summary>
    Public Function GetLocalMachine(ForMessage As Boolean) As String
        Return CryptoLicense.GetLocalMachineCodeAsString()
    End Function

    ''' <summary>
    ''' Pings the licence service: milliseconds taken, -1 on failure (also kept in Ping).
    ''' </summary>
    Public ReadOnly Property PingDuration As Double
        Get
            Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            Dim failed As Exception = CryptoLicense.PingLicenseService()
            If failed Is Nothing Then
                _ping = watch.Elapsed.TotalMilliseconds
            Else
                _ping = -1
                AddNote("Ping:" & failed.Message)
            End If
            Return _ping
        End Get
    End Property

    ''' <summary>
    ''' Result of the last PingDuration (-1: none or failed).
    ''' </summary>
    Public ReadOnly Property Ping As Double
        Get
            Return _ping
        End Get
    End Property

#End Region

#Region "User and log"

    ''' <summary>
    ''' Token n of the licence's user data split on # and = ("" when missing).
    ''' </summary>
    Private Function UserToken(n As Integer) As String
        Dim data() As String = If(CryptoLicense.UserData, "").Split(New Char() {"#"c, "="c}, StringSplitOptions.RemoveEmptyEntries)
        Return If(data.Length > n, data(n).Trim(), "")
    End Function

    Public ReadOnly Property UserName As String
        Get
            Return UserToken(1)
        End Get
    End Property

    Public ReadOnly Property UserEmail As String
        Get
            Return UserToken(3)
        End Get
    End Property

    Public Sub AddNote(Note As String)
        _notes.Add(Now.ToUniversalTime.ToString("u") & " " & Note)
    End Sub

    ''' <summary>
    ''' Appends the notes, machine code and status to a log file, then clears the notes.
    ''' </summary>
    Public Sub WriteLogFile(LogPath As String)
        Try
            Using sw As New IO.StreamWriter(LogPath, True)
                sw.WriteLine("# " & Now.ToUniversalTime.ToString("u") & " X" & GetLocalMachine(True) & "X " & _status.ToString & " " & AppInfo.AppVer)
                For Each note As String In _notes
                    sw.WriteLine(note)
                Next
            End Using
            _notes.Clear()
        Catch ex As Exception
            If _cmd IsNot Nothing Then _cmd.WriteLine("Unable to write log: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Current licence"

    ''' <summary>
    ''' Features (1-20) of the stored licence; {-1} when no usable licence is stored.
    ''' </summary>
    Public Shared Function CurrentLicenseFeatures() As Integer()
        Dim kL As New keyLoader()
        kL.Load()
        Dim found As New List(Of Integer)
        If kL.LicenseCanBeUsed Then
            For i As Integer = 1 To 20
                If kL(i) Then found.Add(i)
            Next
        Else
            found.Add(-1)
        End If
        kL.Unload()
        Return found.ToArray()
    End Function

    ''' <summary>
    ''' GetLicenseStatusValue of the stored licence.
    ''' </summary>
    Public Shared Function GetCurrentLicenseLevel() As Integer
        Dim kL As New keyLoader()
        kL.Load()
        Dim lvl As Integer = kL.GetLicenseStatusValue()
        kL.Unload()
        Return lvl
    End Function

    Public Shared Function IsCurrentLicenseTrial() As Boolean
        Dim kL As New keyLoader()
        kL.Load()
        Dim trial As Boolean = kL.IsFreeTrial
        kL.Unload()
        Return trial
    End Function

#End Region

End Class

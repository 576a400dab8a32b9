Option Compare Text

Imports System.Configuration.Install

''' <summary>
''' RunInstaller(True) lets installer tooling find this class and run its Install override during
''' setup.
''' </summary>
<System.ComponentModel.RunInstaller(True)>
Public Class Installer1
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub


    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)

        ' The base install runs outside the Try, so its exceptions propagate, while PATH errors
        ' below never do.
        MyBase.Install(stateSaver)

        Try

            Dim bObj As Object = Context.Parameters("CHECKBOXA1")

            Dim bStr As String = "_Null"
            ' If CHECKBOXA1 is absent, bStr stays "_Null", which never equals "true", so PATH is
            ' left alone.
            If Context.Parameters.ContainsKey("CHECKBOXA1") Then
                bStr = Context.Parameters("CHECKBOXA1").ToLower
            End If

            If bStr.ToString.ToLower = "true" Then
                Dim sName As String = "PATH"
                Dim sVal As String = ""

                Try

                    ' Get the path to the actual installation folder location by using the Assembly 
                    ' Class from the Systems.Reflection namespace to get the Location property, which is a
                    ' netire path to the file.  From that, retrieve just the directory info using the 
                    ' GetDirectoryName method from the System.IO.Path class.
                    sVal = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)

                    ' First, check whether PATH exists.  If it's not there, set it for the LocalMachine,
                    ' or for the CurrentUser if that fails.
                    If System.Environment.GetEnvironmentVariable(sName) Is Nothing Then

                        Dim Err1 As String = ""
                        Try

                            ' Writing the machine-level variable needs administrative rights. On
                            ' failure the user-level variable is tried, and a message box appears
                            ' only when both attempts fail.
                            System.Environment.SetEnvironmentVariable(sName, sVal, EnvironmentVariableTarget.Machine)

                        Catch ex As Exception

                            Err1 = ex.Message
                            Try
                                System.Environment.SetEnvironmentVariable(sName, sVal, EnvironmentVariableTarget.User)
                            Catch ex2 As Exception
                                MsgBox("Error: " & vbNewLine & Err1 & vbNewLine & ex2.Message)
                            End Try
                        End Try


                    Else
                        ' If we're here, the PATH variable is already setup on the computer.  We can simply
                        ' See if the path is included here, and add the installation directory to the PATH if it's not there.
                        ' Otherwise, add it and make the changes.
                        If Not PathHasEntry(System.Environment.GetEnvironmentVariable(sName), sVal) Then

                            ' PATH is split on ';' and each entry is compared whole, ignoring
                            ' letter case.
                            Dim Err1 As String = ""
                            Try
                                ' Entries are joined with ';', so "C:\A" plus "C:\B" gives
                                ' "C:\A;C:\B".
                                Dim sMachine As String = System.Environment.GetEnvironmentVariable(sName, EnvironmentVariableTarget.Machine)
                                Dim sValue As String = If(String.IsNullOrEmpty(sMachine), sVal, sMachine & ";" & sVal)
                                System.Environment.SetEnvironmentVariable(sName, sValue, EnvironmentVariableTarget.Machine)

                            Catch ex As Exception
                                Err1 = ex.Message
                                Try
                                    Dim sUser As String = System.Environment.GetEnvironmentVariable(sName, EnvironmentVariableTarget.User)
                                    Dim sValue As String = If(String.IsNullOrEmpty(sUser), sVal, sUser & ";" & sVal)
                                    System.Environment.SetEnvironmentVariable(sName, sValue, EnvironmentVariableTarget.User)
                                Catch ex2 As Exception
                                    MsgBox("Error: " & vbNewLine & Err1 & vbNewLine & ex2.Message)
                                End Try

                            End Try

                        End If


                    End If

                Catch ex As Exception

                    MsgBox("Error Setting Environment Variable: " & ex.Message)
                End Try

            End If
        Catch ex As Exception
            ' Errors are only shown in a message box, so the installation still completes when
            ' PATH could not be set.
            MsgBox("Error Setting Environment Variable: " & ex.Message)
        End Try

    End Sub

    Private Shared Function PathHasEntry(ByVal sPath As String, ByVal sEntry As String) As Boolean
        Dim sWanted As String = sEntry.Trim().TrimEnd("\"c)
        For Each sPart As String In sPath.Split(";"c)
            If String.Equals(sPart.Trim().TrimEnd("\"c), sWanted, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

End Class

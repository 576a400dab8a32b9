' Holds shared application constants: name, version and build strings, contact and web addresses,
' culture settings, the encoding for the settings file, and the per-user data and executable
' folders. The field initializers set the paths and a 32-bit default text. Creating an instance
' recomputes the paths and records whether the process runs as 64-bit.
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Public Class AppInfo

    Public Sub New()
        'Because this object is created early in the sequence, we have no way of updating its data.
        '   This call forces the "UpdateData" function to run.
        UpdateData()
    End Sub
    Private Sub UpdateData()
        ' Both paths end in a backslash so callers can append file names directly, as AppLang does
        ' with AppPath.
        AppPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\valvatix\"
        ExePath = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\"
        Try
            ' IntPtr is 8 bytes in a 64-bit process and 4 in a 32-bit one.
            If IntPtr.Size > 4 Then AppProcType = "Running as 64-Bit Version" Else AppProcType = "Running as 32-Bit Version"
        Catch ex As Exception
            'Do nothing.
        End Try
    End Sub

    'User Language Info
    Public Shared SelCulture As System.Globalization.CultureInfo
    Public Shared SelLang As String

    'General App Info
    Public Shared MainWindowBaseTitle As String = "InStep V2.3"
    Public Shared CurrentTitleBase As String = "" 'Current Window Title
    Public Shared AppName As String = "InStep"
    Public Shared AppVer As String = "2.3.11"
    Public Shared AppNum As Single = 239.4
    Public Shared AppBuild As String = "Build 185"
    Public Shared AppPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\valvatix\"
    Public Shared ExePath As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\"
    ''' <summary>
    ''' Stays at this 32-bit text unless an AppInfo instance is created.
    ''' </summary>
    Public Shared AppProcType As String = "Running as 32-Bit Version"
    Public Shared LicEmail As String = "licensing@valvatix.example"
    Public Shared SupportEmail As String = "support@valvatix.example"
    Public Shared PurchPage As String = "https://www.valvatix.example/instep-purchase.htm"
    Public Shared CopyrightInfo As String = "Copyright 2011-2016 Valvatix LLC"
    Public Shared SiteLocation As String = "https://www.valvatix.example/instep.htm"
    Public Shared FAQsLocation As String = "http://www.valvatix.example/instep/trialfaqs.htm"
    Public Shared PRIVLocation As String = "https://www.valvatix.example/privacypolicy.html"

    ''' <summary>
    ''' Captured once when the class is first used, so later changes to the thread culture are not
    ''' reflected here.
    ''' </summary>
    Public Shared UsrCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
    Public Shared AppCulture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-us")
    Public Shared LangFileName As String = "userLanguage.xml"
    ''' <summary>
    ''' Code page 1252; AppCFG.LoadData reads the settings file with it.
    ''' </summary>
    Public Shared SysEncoding As Text.Encoding = Text.Encoding.GetEncoding(1252)

    'Language Translation
    '----------------------------------------------------------------------------
    Public Shared OnlineLanguageFiles() As String = {"http://www.valvatix.example/instep/_lang/lang_german.xml"}

End Class

Imports System.Net

''' <summary>
''' Lets the user describe a problem and sends it, with the data its opener sets, to the error
''' report page that AppErrs posts to.
''' </summary>
Public Class windowBugReport

    ''' <summary>
    ''' Extra text sent with the report (error message, configuration file). Set before Show.
    ''' </summary>
    Public _bugData As String = ""
    ''' <summary>
    ''' The file loaded when the report was opened. Only its path is sent.
    ''' </summary>
    Public _sourceFile As String = ""
    ''' <summary>
    ''' The main window's status text when the report was opened.
    ''' </summary>
    Public _status As String = ""

    Private _lang As LanguageData

    Public Sub New(ByVal LanguageObject As LanguageData)
        InitializeComponent()
        _lang = LanguageObject
    End Sub

    ''' <summary>
    ''' Reads the error page for ErrorString from the error report site; the request itself
    ''' tells the site which error occurred.
    ''' </summary>
    Public Function GetHTMLStringData(ByVal ErrorString As Object) As String
        Dim wc As New WebClient()
        wc.Encoding = System.Text.Encoding.GetEncoding("Windows-1252")
        Return wc.DownloadString("http://www.valvatix.example/instep/_err/" & CStr(ErrorString) & ".html")
    End Function

    Private Function ReportData() As String
        Return "File: " & _sourceFile & vbCrLf & "Status: " & _status & vbCrLf & _bugData
    End Function

    Private Sub windowBugReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Title = _lang.Translate("Bug Report")
        lblInfo.Text = _lang.Translate("Please describe the problem. The data below is sent with your report", ".")
        lblEmail.Content = _lang.Translate("E-mail")
        lblDescription.Content = _lang.Translate("Description")
        lblData.Content = _lang.Translate("Report data")
        btnSend.Content = _lang.Translate("Send")
        btnCancel.Content = _lang.Translate("Cancel")
        Try
            txtEmail.Text = UsrInfo.GetCurrentUserEmail()
        Catch ex As Exception
        End Try
        txtData.Text = ReportData()
    End Sub

    ''' <summary>
    ''' Posts the report in AppErrs' record form (fn, fp, feats, ver, email, hash, steps, msg) with
    ''' the values URL-encoded. The window closes only when the site confirms receipt.
    ''' </summary>
    Private Async Sub btnSend_Click(sender As Object, e As RoutedEventArgs) Handles btnSend.Click
        Dim sent As Boolean = False
        btnSend.IsEnabled = False
        Cursor = Cursors.Wait
        Try
            Dim data As String = "fn=BugReport&fp=0&feats=" & WebUtility.UrlEncode(UsrInfo.GetCurrentUserFeatures()) &
                "&ver=" & AppInfo.AppBuild.Replace(" ", "") & "&email=" & WebUtility.UrlEncode(txtEmail.Text) &
                "&hash=" & WebUtility.UrlEncode(UsrInfo.GetCurrentUserHash()) &
                "&steps=" & WebUtility.UrlEncode(String.Join("_LF_", AppErrs.UserSteps)) &
                "&msg=" & WebUtility.UrlEncode(txtDescription.Text & vbCrLf & ReportData())
            sent = Await Task.Run(Function() AppErrs.SubmitReport(data))
        Catch ex As Exception
        End Try
        Cursor = Nothing
        btnSend.IsEnabled = True
        If sent Then
            MsgBox(_lang.Translate("Thank you. The report was sent", "."))
            Close()
        Else
            MsgBox(_lang.Translate("The report could not be sent. Please e-mail it to", ": ") & AppInfo.SupportEmail, MsgBoxStyle.Exclamation)
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub
End Class

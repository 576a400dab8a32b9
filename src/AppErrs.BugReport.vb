''' <summary>
''' The bug report window's way into AppErrs' error post.
''' </summary>
Partial Public Class AppErrs
    ''' <summary>
    ''' Posts an already built report to the error page, as SubmitErr does, and returns whether
    ''' the site confirmed it. The user asked for this report, so CanUploadErr does not stop it.
    ''' </summary>
    Public Shared Function SubmitReport(ByVal Report As String) As Boolean
        Return PostToPHP(phpLoc, Report, "https://www.valvatix.example/instep/_err/ok.htm")
    End Function
End Class

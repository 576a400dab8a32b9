' Gathers the context of one error into an ampersand-separated form string: the function name and
' pointer, the exception and the user's recorded steps. It posts that string to a remote error
' script, or saves it in My.Settings.ErrDat when upload is not allowed or fails. Callers fill the
' shared fields through AddErrEntry, then submit either synchronously with SubmitCurrentErr or on
' a worker thread with SubmitCurrentErrAsync. The async path sets isInProcess before starting the
' thread, and the PostAsyncCompleted handler clears it after clearing or storing the entry, so one
' async submission runs at a time. RetrieveErrEntry parses a stored string back into the same
' fields.
Option Compare Text
Imports System.Threading.Thread
Imports System.Windows
Imports System.Threading

Public Class AppErrs

    ''' <summary>
    ''' Variables
    ''' </summary>
    Public Shared FnName As String = "NULL"                     'Name of function raising error.
    Public Shared FnPt As Int32 = 0                             'Pointer to raising function, used by programmer to zero-in on code.
    Public Shared ErrEx As Exception = Nothing                  'Exception instance for the error/crash point.
    Public Shared UserSteps As List(Of String) = New List(Of String) 'Steps the user took to reach the error.

    ''' <summary>
    ''' Worker thread for the async post; a new one is started only while isInProcess is False.
    ''' </summary>
    Private Shared tWorker As System.Threading.Thread
    Private Shared isInProcess As Boolean = False
    ''' <summary>
    ''' Milliseconds; PostToPHP sets this as the request timeout.
    ''' </summary>
    Private Shared phpTimeout As Int32 = 10000
    Private Shared phpTimeoutAsync As Int32 = 10000
    Private Const phpLoc As String = "https://www.valvatix.example/instep/_err/errnotify.php"
    ''' <summary>
    ''' Raised on the worker thread. RaiseEvent calls handlers synchronously, so
    ''' PostToPHPAsync_Completed also runs on that worker thread.
    ''' </summary>
    Private Shared Event PostAsyncCompleted(ByVal PostOK As Boolean)


    ''' <summary>
    ''' Properties
    ''' </summary>
    Public Shared ReadOnly Property hasStoredError As Boolean
        Get
            Try
                ' A stored entry is any non-empty ErrDat; a failure reading settings counts as
                ' none.
                Return (My.Settings.ErrDat <> "")
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Public Shared Function UserStepName(ByVal UsrStep As String) As String
        ' Replaces spaces and punctuation with underscore tokens, so a step name cannot contain
        ' the & and = that separate fields, nor the # used when steps are split. For example,
        ' "Open File..." becomes "Open_File_DOT__DOT__DOT_".
        Return UsrStep.Replace(" ", "_").Replace("#", "_H_").Replace("*", "_S_").Replace("&", "_AND_").Replace("^", "_PWR_").Replace("%", "_PRC_").Replace("+", "_PS_").Replace("-", "_MS_").Replace("@", "_AT_").Replace("=", "_EQ_").Replace("""", "_34_").Replace("$", "_DOL_").Replace(":", "_COL_").Replace(";", "_SC_").Replace(",", "_C_").Replace(".", "_DOT_").Replace("(", "_BO_").Replace(")", "_BC_").Replace("[", "_SBO_").Replace("]", "_SBC_").Replace("{", "_CBO_").Replace("}", "_CBC_").Replace("/", "_FS_").Replace("\", "_BS_").Replace("?", "_Q_").Replace("<", "_ST_").Replace(">", "_LT_").Replace("|", "_V_")
    End Function
    Public Shared ReadOnly Property IsBusy As Boolean
        Get
            Return isInProcess
        End Get
    End Property
    Public Shared Property CanUploadErr As Boolean
        Get
            ' Reads the saved setting once and caches it in the nullable field; the setter updates
            ' both the cache and the saved setting.
            If _canUpload Is Nothing Then _canUpload = My.Settings.ErrCanSubmit
            Return CBool(_canUpload)
        End Get
        Set(value As Boolean)
            _canUpload = value
            My.Settings.ErrCanSubmit = value
            My.Settings.Save()
        End Set
    End Property
    Private Shared _canUpload As Boolean? = Nothing


    ''' <summary>
    ''' Functions
    ''' </summary>
    Public Shared Sub SubmitCurrentErr()
        'Make sure we are not already running another error submit.
        If isInProcess Then Exit Sub

        ' A declined upload keeps the entry in settings instead.
        If CanUploadErr = False Then
            StoreErrEntry()
            Exit Sub
        End If
        Dim sData As String = CollectData()
        ' Success means the server ended on the expected confirmation page; then the fields and
        ' the stored copy are cleared, otherwise the entry is stored.
        If PostToPHP(phpLoc, sData, "https://www.valvatix.example/instep/_err/ok.htm") Then Clear() Else StoreErrEntry()
    End Sub
    Public Shared Sub SubmitErr(ByVal Message As String)
        If CanUploadErr = False Then
            StoreErrEntry()
            Exit Sub
        End If
        ' Sends the message as given, not in CollectData's format; the result is ignored and
        ' isInProcess is not checked.
        PostToPHP(phpLoc, Message, "https://www.valvatix.example/instep/_err/ok.htm")
    End Sub

    Public Shared Sub SubmitCurrentErrAsync()
        'Make sure we have a valid error to submit.
        If FnPt < 0 Then Exit Sub

        'Store Err and Exit if no network connectivity detected.
        If My.Computer.Network.IsAvailable = False Then
            StoreErrEntry()
            Exit Sub
        End If

        'Check if user authorized sending the current error report.
        If CanUploadErr = False Then
            StoreErrEntry()
            Exit Sub
        End If

        'Make sure we are not already running another error submit.
        If isInProcess Then Exit Sub

        'Create a new Error submission thread.
        isInProcess = True
        tWorker = New System.Threading.Thread(AddressOf PostToPHPAsync_Start)
        tWorker.Start()
    End Sub

    Public Shared Sub StoreErrEntry()
        ' Nothing is stored until a function name and a pointer above zero are recorded, so the
        ' FnPt of 0 left by Clear leaves ErrDat unchanged.
        If FnName = "NULL" Then Exit Sub
        If FnPt <= 0 Then Exit Sub
        Dim tD As String = CollectData()
        My.Settings.ErrDat = tD
        My.Settings.Save()
    End Sub
    Public Shared Sub RetrieveErrEntry()
        ' An empty ErrDat splits into no items and leaves the fields as they are.
        ExtractData(My.Settings.ErrDat)
    End Sub

    ''' <summary>
    ''' Each overload sets only the fields it is given; the others keep earlier values until Clear.
    ''' </summary>
    Public Shared Sub AddErrEntry(ByVal Ex As Exception)
        ErrEx = Ex
    End Sub
    Public Shared Sub AddErrEntry(ByVal FunctionPointer As Int32)
        FnPt = FunctionPointer
    End Sub
    Public Shared Sub AddErrEntry(ByVal FunctionPointer As Int32, ByVal Ex As Exception)
        FnPt = FunctionPointer
        ErrEx = Ex
    End Sub
    Public Shared Sub AddErrEntry(ByVal FunctionName As String, ByVal FunctionPointer As Int32, ByVal Ex As Exception)
        FnPt = FunctionPointer
        FnName = FunctionName
        ErrEx = Ex
    End Sub
    Public Shared Sub AddErrEntry(ByVal FunctionName As String, ByVal FunctionPointer As Int32)
        FnPt = FunctionPointer
        FnName = FunctionName
    End Sub

    ''' <summary>
    ''' Resets the fields to the values StoreErrEntry treats as no error and wipes the stored copy;
    ''' UserSteps is left as is.
    ''' </summary>
    Public Shared Sub Clear()
        FnName = "NULL"
        FnPt = 0
        ErrEx = Nothing
        My.Settings.ErrDat = ""
        My.Settings.Save()
    End Sub

    Private Shared Function PostToPHP(ByVal Host As String, ByVal Parameters As String, Optional ByVal CheckTargetLoc As String = "", Optional ByVal TimeOut As Int32 = 4000) As Boolean
        Try
            'Set buffer equal to bytes of the parameters.
            Dim buffer As Byte() = (New System.Text.ASCIIEncoding()).GetBytes(Parameters)

            'Create request_object to specify parameters for the content to be posted.
            Dim rs As System.Net.WebResponse = Nothing
            Dim request_object As System.Net.HttpWebRequest = DirectCast(System.Net.WebRequest.Create(Host), System.Net.HttpWebRequest)
            request_object.Method = "POST"
            request_object.ContentType = "application/x-www-form-urlencoded"
            request_object.ContentLength = buffer.Length

            'Open a stream to write the parameters on request_object.
            Dim request_stream As System.IO.Stream = request_object.GetRequestStream()

            'Post the stream to the php location and check if successful.
            Try
                request_stream.Write(buffer, 0, buffer.Length)
                request_object.Timeout = phpTimeout
                ' Any failure writing or waiting for the response is swallowed, leaving rs as
                ' Nothing, so the result is False.
                rs = request_object.GetResponse()
                request_stream.Close()
                request_stream = Nothing
            Catch ex As Exception
                If Not request_stream Is Nothing Then
                    Try
                        request_stream.Close()
                        request_stream = Nothing
                    Catch ex2 As Exception
                        'Do nothing.
                    End Try
                End If
            End Try

            Try
                ' Only a received response can pass, and only when a target is given: with an
                ' empty CheckTargetLoc the method returns False even on HTTP 200.
                If Not rs Is Nothing AndAlso CheckTargetLoc <> "" Then
                    Dim tLoc As String = DirectCast(rs, System.Net.HttpWebResponse).ResponseUri.AbsoluteUri
                    ' ResponseUri is the address after any redirects, so the server must end on
                    ' the confirmation page; Option Compare Text makes this comparison ignore
                    ' case.
                    If DirectCast(rs, System.Net.HttpWebResponse).StatusCode = Net.HttpStatusCode.OK AndAlso tLoc = CheckTargetLoc Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Finally
                ' Runs even after the Return statements above, so any received response is closed.
                If Not rs Is Nothing Then rs.Close()
            End Try

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Shared Sub PostToPHPAsync_Start()
        ' CollectData runs here on the worker thread, reading the shared fields when the thread
        ' starts rather than when SubmitCurrentErrAsync was called.
        Dim sData As String = CollectData()
        RaiseEvent PostAsyncCompleted(PostToPHP(phpLoc, sData, "https://www.valvatix.example/instep/_err/ok.htm", phpTimeoutAsync))
    End Sub
    Private Shared Sub PostToPHPAsync_Completed(ByVal PostOK As Boolean) Handles Me.PostAsyncCompleted
        'Close Error Entry file if no error is being stored at this time.
        If PostOK Then Clear() Else StoreErrEntry()
        ' Reset last, after the clear or store, so a new submission can start only once this one
        ' has finished.
        isInProcess = False
    End Sub


    ''' <summary>
    ''' Data Parse Functions
    ''' </summary>
    Private Shared Function CollectData() As String
        Dim tData As String = ""
        ' Builds "fn=...&fp=...&feats=...&ver=...&email=...&hash=..." with values unescaped;
        ' AppBuild "Build 185" becomes "Build185".
        tData = tData & "fn=" & FnName
        tData = tData & "&fp=" & FnPt
        tData = tData & "&feats=" & UsrInfo.GetCurrentUserFeatures()
        tData = tData & "&ver=" & AppInfo.AppBuild.Replace(" ", "")
        tData = tData & "&email=" & UsrInfo.GetCurrentUserEmail()
        tData = tData & "&hash=" & UsrInfo.GetCurrentUserHash()
        Try
            ' An exception created but never thrown has no StackTrace, so an empty trace is used.
            If UserSteps.Count = 0 Then
                If Not ErrEx Is Nothing Then
                    ' Dots become "_D_" and spaces are dropped in both the message and the trace,
                    ' which are joined by ";". For example, "Index out of range." becomes
                    ' "Indexoutofrange_D_".
                    Dim tMsg As String = ErrEx.Message.Replace(".", "_D_")
                    tMsg = tMsg.Replace(" ", "")
                    Dim tTrc As String = If(ErrEx.StackTrace, "").Replace(".", "_D_")
                    tTrc = tTrc.Replace(" ", "")
                    tData = tData & "&msg=" & tMsg & ";" & tTrc
                End If
                ' This return skips the 2000-character cap at the end, which applies only when
                ' steps are present.
                Return tData
            End If

            tData = tData & "&steps="
            For Each usrStep In UserSteps
                tData = tData & usrStep & "_LF_"
            Next
            ' Removes the trailing "_LF_"; steps A and B give "&steps=A_LF_B".
            tData = Mid(tData, 1, Len(tData) - 4)
            If Not ErrEx Is Nothing Then
                Dim tMsg As String = ErrEx.Message.Replace(".", "_D_")
                tMsg = tMsg.Replace(" ", "")
                Dim tTrc As String = If(ErrEx.StackTrace, "").Replace(".", "_D_")
                tTrc = tTrc.Replace(" ", "")
                tData = tData & "&msg=" & tMsg & ";" & tTrc
            End If
        Catch ex As Exception
            'nothing to do
        End Try
        ' Longer data is cut to 1990 characters plus "_Xterm", 1996 in all.
        If tData.Length > 2000 Then tData = Mid(tData, 1, 1990) & "_Xterm"
        Return tData
    End Function
    Private Shared Sub ExtractData(ByVal Data As String)
        ' Each "&"-separated pair is split on "=" and only the first two pieces are used, so a
        ' value holding "=" is cut short; a missing value or a repeated key throws.
        Dim tMainItems() As String = Data.Split(New Char() {"&"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim tAssist As Dictionary(Of String, String) = New Dictionary(Of String, String)
        For Each itm In tMainItems
            Dim tDefs() As String = itm.Split(New Char() {"="c}, StringSplitOptions.RemoveEmptyEntries)
            tAssist.Add(tDefs(0), tDefs(1))
        Next

        If tAssist.ContainsKey("fn") Then FnName = tAssist.Item("fn")
        If tAssist.ContainsKey("fp") Then FnPt = CInt(tAssist.Item("fp"))
        ' The restored exception has no stack trace; its message holds the encoded message and
        ' trace text collected earlier.
        If tAssist.ContainsKey("msg") Then ErrEx = New Exception(tAssist.Item("msg"))
        If tAssist.ContainsKey("steps") Then
            Dim tTrail As String = tAssist.Item("steps")
            ' "_LF_" separators become "#" for splitting; UserStepName turns any "#" in a step
            ' into "_H_", so recorded steps do not split further.
            tTrail = tTrail.Replace("_LF_", "#")
            Dim tSteps() = tTrail.Split(New Char() {"#"c}, StringSplitOptions.RemoveEmptyEntries)
            UserSteps = New List(Of String)(tSteps)
        End If
    End Sub


End Class

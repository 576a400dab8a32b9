' Shows a progress bar that callers either drive themselves through SetProgress, IncrementProgress
' and StatusValue, or that follows a background upload of a byte array to an HttpWebRequest. For
' an upload, UploadCancelableData and UploadUsingGZIP must be set before the window loads, because
' the Loaded handler reads them to start the worker. The worker splits the bytes into chunks,
' writes them one by one, optionally through a GZipStream, and reports each chunk's sequence
' number as progress. The UI thread sets the cancel flag and the worker checks it after each
' chunk. The window closes itself when the worker finishes.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.IO.Compression


Public Class wndProgress

    Public Enum DataHandling
        Upload
        None
    End Enum
    ''' <summary>
    ''' Set to Upload only by UploadCancelableData; it decides whether the cancel button closes the
    ''' window at once or waits for the worker to stop.
    ''' </summary>
    Private _handleData As DataHandling = DataHandling.None
    Private useGZIP As Boolean = False
    Private _data As Object
    Private bgWorker As BackgroundWorker
    ''' <summary>
    ''' Written on the UI thread by the cancel button, read by the worker after each chunk, and
    ''' exposed afterwards through isCancelled.
    ''' </summary>
    Private _isCancel As Boolean = False


    Public Sub New(useIndeterminate As Boolean, labelText As String, enableCancel As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        txtLabel.Content = labelText
        prgBar.IsIndeterminate = useIndeterminate

        ' Grows the window to 85 so the otherwise hidden cancel button fits.
        If enableCancel Then
            Height = 85
            btnCancel.Visibility = Visibility.Visible
        End If

        ' A determinate bar runs from 0 to 100, the scale on which the upload reports chunk
        ' numbers.
        If Not useIndeterminate Then
            prgBar.Minimum = 0
            prgBar.Maximum = 100
            prgBar.Value = 0
        End If


    End Sub

    Private Sub Cancel_Click() Handles btnCancel.Click
        _isCancel = True
        ' During an upload the window stays open until the worker completes; CancelAsync only
        ' raises CancellationPending, which uploadBytes never reads, so the _isCancel flag is what
        ' stops the write loop.
        If _handleData = DataHandling.Upload Then
            If bgWorker IsNot Nothing Then
                bgWorker.CancelAsync()
            End If
        Else
            Close()
        End If
        
    End Sub

    Private _prgVal As Int32
    ''' <summary>
    ''' Touches prgBar directly, so like the other progress setters it must run on the UI thread;
    ''' during an upload it is reached through ProgressChanged, which BackgroundWorker raises there.
    ''' </summary>
    Public Sub SetProgress(progressPercentage As Integer)

        prgBar.Value = progressPercentage
        Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Send, New Action(Function() prgBar.Value = prgBar.Value))
    End Sub

    Public Sub IncrementProgress()
        prgBar.Value += 1
        Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Send, New Action(Function() prgBar.Value = prgBar.Value))
    End Sub

    Public Sub IncrementProgress(IncrementPercentage As Integer)

        prgBar.Value += IncrementPercentage
        Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Send, New Action(Function() prgBar.Value = prgBar.Value))
    End Sub


    Public Property UploadUsingGZIP As Boolean
        Set(value As Boolean)
            useGZIP = value
        End Set
        Get
            Return useGZIP
        End Get
    End Property
    ''' <summary>
    ''' Expects a Dictionary(Of String, Object) with "stream" and "data" entries, plus an
    ''' HttpWebRequest under "request" for anything to be written; call it before the window is
    ''' shown.
    ''' </summary>
    Public Sub UploadCancelableData(ByVal transfer As Object)
        _handleData = DataHandling.Upload
        _data = transfer
    End Sub

    Private Sub wndProgress_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        If (_handleData = DataHandling.Upload) Then
            'ok, we need to start doing a long process from an asyncrhonous worker...
            Dim dataCol As Dictionary(Of String, Object) = TryCast(_data, Dictionary(Of String, Object))
            ' Without both keys no worker starts, and the window stays open as a plain progress
            ' display.
            If dataCol.ContainsKey("stream") AndAlso dataCol.ContainsKey("data") Then
                bgWorker = New BackgroundWorker
                With bgWorker
                    .WorkerReportsProgress = True
                    .WorkerSupportsCancellation = True
                    AddHandler .DoWork, AddressOf uploadBytes
                    AddHandler .RunWorkerCompleted, AddressOf uploadBytesCompleted
                    AddHandler .ProgressChanged, AddressOf uploadBytesStatusChanged
                End With
                ' Starting the worker from this UI-thread handler makes ProgressChanged and
                ' RunWorkerCompleted come back on the UI thread.
                bgWorker.RunWorkerAsync(dataCol)
            End If

        End If
    End Sub
    Private Sub uploadBytes(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        'use the upload progress dialogue to send data to the server
        'setup the data to upload
        Dim thrData As Dictionary(Of String, Object) = TryCast(e.Argument, Dictionary(Of String, Object))
        If thrData IsNot Nothing Then
            ' A missing "request" entry makes the worker return at once, and RunWorkerCompleted
            ' then closes the window.
            If thrData.ContainsKey("stream") AndAlso thrData.ContainsKey("data") AndAlso thrData.ContainsKey("request") Then
                'OK, this has the stream object and the data object...serialize the data object to the stream
                Dim req As System.IO.Stream = CType(thrData.Item("stream"), Stream)
                Dim Datas() As Byte = CType(thrData.Item("data"), Byte())
                Dim Request As System.Net.HttpWebRequest = CType(thrData.Item("request"), System.Net.HttpWebRequest)

                'write it out to the server...(this has to happen on another thread because I can't use a copied stream in the client, must do chunking)

                Dim thrWorker As BackgroundWorker = TryCast(sender, BackgroundWorker)

                Dim bytesToChunk, chunkCount As Integer
                ' Worked example: 1000 bytes give chunkCount 10; because the counter is bumped
                ' before the test, the first chunk holds 10 bytes and each later one 11, giving 91
                ' chunks, so progress reaches 91. Under 100 bytes chunkCount is 0, so an empty
                ' chunk comes first and then one chunk per byte; empty data yields no chunks.
                chunkCount = Datas.Length \ 100
                Dim currentWriteIndex, intWriteTotal, maxWriteTotal As Integer
                intWriteTotal = 0

                currentWriteIndex = 0
                maxWriteTotal = 0
                Dim chunks As New List(Of Byte())
                Dim chunk As New List(Of Byte)
                bytesToChunk = 0
                For i As Integer = 0 To Datas.Length - 1
                    bytesToChunk += 1
                    If bytesToChunk > chunkCount Then
                        chunks.Add(chunk.ToArray())
                        chunk = New List(Of Byte)
                        bytesToChunk = 0
                    End If
                    chunk.Add(Datas(i))
                    ' Ends equal to Datas.Length and becomes the ContentLength on the uncompressed
                    ' path.
                    maxWriteTotal += 1
                Next
                If chunk.Count > 0 Then
                    chunks.Add(chunk.ToArray)
                End If
                bytesToChunk = 0
                Dim totalBytes As Int32 = Datas.Length
                Try
                ' No ContentLength is set on this path, since the compressed byte count differs
                ' from Datas.Length.
                If useGZIP Then
                    req = Request.GetRequestStream
                    req.ReadTimeout = Int32.MaxValue
                    req.WriteTimeout = Int32.MaxValue
                    ' leaveOpen True keeps req open after the GZipStream closes, so the later
                    ' Flush, Close or Abort still act on it.
                    Dim gzipStream As New GZipStream(req, System.IO.Compression.CompressionMode.Compress, True)
                    For i As Integer = 0 To chunks.Count - 1
                        gzipStream.Write(chunks.Item(i), 0, chunks.Item(i).Length)
                        bytesToChunk += 1
                        thrWorker.ReportProgress(bytesToChunk)
                        If _isCancel Then Exit For
                    Next
                    gzipStream.Flush()
                    gzipStream.Close()
                Else
                    ' HttpWebRequest only accepts ContentLength before GetRequestStream is called,
                    ' so it is set first.
                    Request.ContentLength = maxWriteTotal
                    req = Request.GetRequestStream
                    req.ReadTimeout = Int32.MaxValue
                    req.WriteTimeout = Int32.MaxValue

                    For i As Integer = 0 To chunks.Count - 1
                        req.Write(chunks.Item(i), 0, chunks.Item(i).Length)
                        bytesToChunk += 1
                        thrWorker.ReportProgress(bytesToChunk)
                        ' Because the flag is checked after each write, at most the chunk in
                        ' progress is written after the user clicks cancel.
                        If _isCancel Then Exit For
                    Next
                End If
                ' A cancelled upload aborts the request instead of closing the stream, so the
                ' partial body is not finished as a normal request.
                If _isCancel Then
                    'if this was cancelled, then abort operation
                    req.Flush()
                    Request.Abort()
                    thrWorker.CancelAsync()
                Else

                    req.Flush()
                    req.Close()
                End If
                Catch
                    ' Any failure aborts the request and rethrows; BackgroundWorker hands the
                    ' exception to RunWorkerCompleted as e.Error.
                    Request.Abort()
                    Throw
                End Try

            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on the UI thread once per chunk; the chunk number becomes the bar value, and Topmost is
    ''' cleared on every report.
    ''' </summary>
    Private Sub uploadBytesStatusChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        SetProgress(e.ProgressPercentage)
        Me.Topmost = False
    End Sub
    ''' <summary>
    ''' Closes the window whether the worker finished, failed or was cancelled; e.Error is not
    ''' examined, and callers can read isCancelled to learn whether the user cancelled.
    ''' </summary>
    Private Sub uploadBytesCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        Close()

    End Sub
    Public ReadOnly Property isCancelled As Boolean
        Get
            Return _isCancel
        End Get
    End Property
    ''' <summary>
    ''' The getter converts with CInt, which rounds halves to even, so a bar value of 42.5 reads as
    ''' 42.
    ''' </summary>
    Public Property StatusValue As Integer
        Get
            Return CInt(prgBar.Value)
        End Get
        Set(value As Integer)
            prgBar.Value = value
            Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Send, New Action(Function() prgBar.Value = prgBar.Value))
        End Set
    End Property

End Class

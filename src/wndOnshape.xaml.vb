Option Compare Text

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports InStep.OnshapeData
Imports System.Windows.Threading

''' <summary>
''' Dialog listing the user's Onshape documents as a table split across four side-by-side ListViews.
''' After it closes, the caller reads DataIsAvailable, StreamData and the Selected* properties.
''' Option Compare Text makes every = and &lt;&gt; on strings in this file case-insensitive.
''' Dictionary lookups are not affected, which is why keys are lowered before ContainsKey and
''' TryGetValue.
''' </summary>
Class onshape

#Region " Local Variables "


    ''' <summary>
    ''' Read-Only array of Onshape-compatible data extensions
    ''' </summary>
    Private _ext As List(Of Tuple(Of String, String))

    ''' <summary>
    ''' Read-Only member containing Onshape authorization token string.
    ''' </summary>
    Private _token As String

    ''' <summary>
    ''' Object containing BLOB data loaded from Onshape on save/open function. Does not necessarily
    ''' have to be Stream/BLOB data, but it is expected that no other data type would be transferred
    ''' this way.
    ''' </summary>
    Private _data As Object
    ''' <summary>
    ''' Documents keyed by document ID. After loading, only documents whose element data was
    ''' readable remain.
    ''' </summary>
    Private _docs As Dictionary(Of String, Document)

    ''' <summary>
    ''' Dictionary containing extension format aliases that Onshape interprets as BLOB data for
    ''' loading. While this only tells Onshape how to load the data (file object doesn't change in database),
    ''' the view application must interpret the data and convert appropriately.
    ''' </summary>
    Private _blobExtDict As New Dictionary(Of String, Boolean)


    ''' <summary>
    ''' Boolean value, when True, indicates that data has been loaded into the StreamData object,
    ''' and False means that there is no Stream
    ''' </summary>
    Private _dataAvailable As Boolean = False

    ''' <summary>
    ''' String value, when accessed, returns the extension of
    ''' the file to be opened/saved, or the filter extension if no file was selected (the user canceled out of the file dialog)
    ''' </summary>
    Private _selExt As String = ""
    ''' <summary>
    ''' Extension tag of the current filter selection, which the save dialog matches existing
    ''' elements against.
    ''' </summary>
    Private _outExt As String = ""

    ''' <summary>
    ''' Object, when accessed, returns the Document object that has been selected, or nothing if no document is selected.
    ''' </summary>
    Private _selDoc As Document = Nothing


    ''' <summary>
    ''' String value that represents name of selected file, does NOT contain file extension.
    ''' </summary>
    Private _selName As String = ""

    ''' <summary>
    ''' Boolean value, True if the save targets an existing element whose BLOB data is to be updated.
    ''' </summary>
    Private _isElementBlobUpdate As Boolean

    ''' <summary>
    ''' Boolean value indicating whether the save file is targeted for a new file or not
    ''' </summary>
    Private _isNewDocument As Boolean

    ''' <summary>
    ''' String containing Document ID
    ''' </summary>
    Private _docID As String

    ''' <summary>
    ''' String containing Element ID
    ''' </summary>
    Private _elID As String


    ''' <summary>
    ''' String containing Workspace ID
    ''' </summary>
    Private _workID As String

    ''' <summary>
    ''' String containing Element type
    ''' </summary>
    Private _type As String

    ''' <summary>
    ''' String containing Element name
    ''' </summary>
    Private _name As String

    ''' <summary>
    ''' True for the save dialog. It decides double-click handling, button states and which OK_Click
    ''' branch runs.
    ''' </summary>
    Private isSaveFunction As Boolean = False
    Private bgWorker As System.ComponentModel.BackgroundWorker
    Private bgTimer As DispatcherTimer

    Private Shared wndPrg As wndProgress

    Private _allowExtensionUpdates As Boolean = True
    ''' <summary>
    ''' Index of the sorted column: 0 name, 1 modified, 2 type, 3 size.
    ''' </summary>
    Private _sortColumn As Integer = 0
    Private _sortDirIncr As Boolean = True
    Private mouseEnterColor As New SolidColorBrush(Color.FromArgb(255, 240, 245, 250))
    Private mouseLeaveColor As New SolidColorBrush(Colors.White)
    Private _allowListUpdate As Boolean = True
    ''' <summary>
    ''' Maps row index to document ID and is rebuilt by every PopulateLists.
    ''' </summary>
    Private dictIndexToID As New List(Of String)
    ''' <summary>
    ''' Extra types accepted for child rows besides the caller's extensions.
    ''' </summary>
    Private _adlExt As Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Expanded state per document ID.
    ''' </summary>
    Private _expDict As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Keeps ListItem_Selected from re-entering while it mirrors the selection across the four
    ''' lists.
    ''' </summary>
    Private _allowSelectionChangeUpdate As Boolean = True
#End Region

#Region " Public Interface "
    Enum DialogType As Integer
        Open
        Save
    End Enum

    ''' <summary>
    ''' Collection property which enables Visual Studio Intellisense to support testing whether a file extension is acceptable for opening/saving with Onshape.
    ''' Casing of the extension string passed to the test does not matter, as the detection routine will not use case in the detection string. For example,
    ''' the strings "CADDoc," "Caddoc," "CADDOC," "cadDOC," "caddoc," and any other combination are all equivalent as input to the property.
    ''' </summary>
    ''' <param name="Extension">String value containing the file extension to be tested as compatible with this application.
    ''' </param>
    ''' <returns>Returns a boolean value indicting whether the string is compatible with this application or not.</returns>
    Default Public ReadOnly Property IsAcceptableInputFormat(Extension As String,
                            Optional additionalItems As Dictionary(Of String, Boolean) = Nothing,
                            Optional allowStep As Boolean = False) As Boolean
        Get
            Dim found As Boolean = False
            ' additionalItems is looked up with the lowered extension, so its keys must be
            ' lowercase to match.
            If Not additionalItems Is Nothing AndAlso additionalItems.ContainsKey(Extension.ToLower()) Then
                Return True
            Else
                For Each tpl In _ext
                    If Extension.ToLower() = tpl.Item2.ToLower() Then
                        found = True
                        Exit For
                    ElseIf allowStep AndAlso tpl.Item2.ToLower() = "stp" AndAlso Extension.ToLower() = "step" Then
                        found = True
                        Exit For
                    End If
                Next
            End If
            Return found
        End Get
    End Property

    Public ReadOnly Property IsBlobFormat(Extension As String) As Boolean
        Get
            ' _blobExtDict is filled only by the open dialog, so in save mode this always returns
            ' False.
            Return _blobExtDict.ContainsKey(Extension.ToLower())
        End Get
    End Property

    ''' <summary>
    ''' Object property that contains the extracted data from the selected Element/Document from Onshape.
    ''' Extracted data can be any object type, but in general the data is expected to be binary streams.
    ''' </summary>
    ''' <value>Object data type to be exchanged. </value>
    ''' <returns>Returns the stored data object, but does not extract the data from the DataSpace</returns>
    ''' <remarks>View/application side, the only way to know if there is something to extract is whether the user chose to convert an element.
    ''' If nothing was done, then data would not be available.</remarks>
    Public Property StreamData As Object
        Set(value As Object)
            _data = value
            ' DataIsAvailable follows whatever is assigned here, so assigning Nothing clears it.
            _dataAvailable = Not _data Is Nothing
        End Set
        Get
            Return _data
        End Get
    End Property

    ''' <summary>
    ''' Read-only boolean property that checks if Data has been loaded into the data object
    ''' </summary>
    ''' <returns>Boolean value that tells whether there is data in the arrayObject or not.</returns>
    Public ReadOnly Property DataIsAvailable As Boolean
        Get
            ' In the save dialog True means the user confirmed a target, not that data was
            ' downloaded.
            Return _dataAvailable
        End Get
    End Property

    ''' <summary>
    ''' Read-only property that Returns the extension that was selected by the user.
    ''' </summary>
    ''' <returns>String value containing the selected extension</returns>
    Public ReadOnly Property SelectedExtension As String
        Get
            Return _selExt
        End Get
    End Property

    Public ReadOnly Property OutputExtension As String
        Get
            Return _outExt
        End Get
    End Property

    ''' <summary>
    ''' Read-Only object property that returns the document selected by the user.
    ''' </summary>
    Public ReadOnly Property SelectedDocument As Document
        Get
            Return _selDoc
        End Get
    End Property

    ''' <summary>
    ''' Read-only property that returns the selected file name. Does NOT include the extension.
    ''' </summary>
    Public ReadOnly Property SelectedFileName As String
        Get
            Return _selName
        End Get
    End Property

    ''' <summary>
    ''' Read-only property returning a boolean value indicating whether to update an existing element,
    ''' or create a new Element Id for existing Document when saving.
    ''' </summary>
    Public ReadOnly Property UpdateElementBlob As Boolean
        Get
            Return _isElementBlobUpdate
        End Get
    End Property

    Public ReadOnly Property CreateNewDocument As Boolean
        Get
            Return _isNewDocument
        End Get
    End Property

    Public ReadOnly Property SelectedDocumentID As String
        Get
            Return _docID
        End Get
    End Property

    Public ReadOnly Property SelectedElementID As String
        Get
            Return _elID
        End Get
    End Property

    Public ReadOnly Property SelectedWorkspaceID As String
        Get
            Return _workID
        End Get
    End Property

    Public ReadOnly Property SelectedType As String
        Get
            Return _type
        End Get
    End Property

    Public ReadOnly Property SelectedName As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' Constructor for instantiating this form either as a file open UI or as a file save UI.
    ''' User can load and select a Element or Document to export the object data to be saved into either
    ''' A new document entirely, or as a new Element in an existing document.
    ''' </summary>
    ''' <param name="ShowType">Enum value of type DialogType that dictates whether the form
    ''' presented is a file open UI or file save UI.</param>
    ''' <param name="Token">String value containing Onshape API content string</param>
    ''' <param name="FileExtensions">Array of string objects that represent file extensions that are
    ''' acceptable to this application.</param>
    Public Sub New(ShowType As DialogType, Token As String, FileExtensions As List(Of Tuple(Of String, String)))
        MyBase.New()
        ' This call is required by the designer.
        Try
            InitializeComponent()
        Catch ex As Exception
            MsgBox("Fatal Error Initializing application: Please report to " + AppInfo.SupportEmail,
                   MsgBoxStyle.Critical)
            Me.Close()
        End Try
        ' Add any initialization after the InitializeComponent() call.

        Try
            Select Case ShowType
                Case DialogType.Open
                    Me.Title = "Open"
                    btnOk.Content = "Open"
                    btnOk.ToolTip = "Open selected cloud file"
                    isSaveFunction = False
                    ' these items will have a second catch-all label column that shows an auto-expander
                    ' instead of hiding STL, etc...
                    _adlExt = New Dictionary(Of String, Boolean)
                    _adlExt.Add("partstudio", True)
                    _adlExt.Add("blob", True)

                    ' Onshape treats STL as a BLOB format whose mime type is text/plain
                    _blobExtDict.Add("stl", True)
                    _blobExtDict.Add("obj", True)
                    _blobExtDict.Add("gdml", True)
                    _blobExtDict.Add("cwf", True)
                    _blobExtDict.Add("nas", True)
                    _blobExtDict.Add("bdf", True)
                    _blobExtDict.Add("dat", True)
                    _blobExtDict.Add("out", True)
                    _blobExtDict.Add("geo", True)
                    _blobExtDict.Add("poly", True)
                    _blobExtDict.Add("cfe", True)
                    _blobExtDict.Add("msh", True)
                    _blobExtDict.Add("gmsh", True)
                    ' MIME-style entries match element types after the "application/" and
                    ' "onshape/" prefixes are stripped, e.g. "application/octet-stream" becomes
                    ' "octet-stream".
                    _blobExtDict.Add("text/plain", True)
                    _blobExtDict.Add("octet-stream", True)
                    chkShowAll.Visibility = Visibility.Visible
                    chkShowAll.IsChecked = True

                Case DialogType.Save
                    ' these items will have a second catch-all label column that shows an auto-expander
                    ' instead of hiding STL, etc...
                    _adlExt = New Dictionary(Of String, Boolean)
                    _adlExt.Add("partstudio", True)
                    _adlExt.Add("blob", True)

                    Me.Title = "Save"
                    btnOk.Content = "Save"
                    btnOk.ToolTip = "Save file into existing document"
                    chkShowAll.Visibility = Visibility.Visible
                    chkShowAll.IsChecked = True
                    ' Save stays disabled until a document row is selected, and Save as New
                    ' Document stays disabled until the file name box is non-empty.
                    btnOk.IsEnabled = False
                    btnSaveAsNewDoc.Visibility = Visibility.Visible
                    btnSaveAsNewDoc.IsEnabled = False
                    isSaveFunction = True
            End Select
            ' _ext is read by CreateExtensionCombo on Loaded, so it must be set before the window
            ' is shown.
            _token = Token
            _ext = FileExtensions

        Catch ex As Exception
            MsgBox("Error: " + ex.Message + vbCrLf + "Please report to " + AppInfo.SupportEmail)
        End Try
    End Sub

    Private Sub onshape_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' We don't want the selection logic to happen when the list is first opened because the data has not yet
        ' been loaded from Onshape, so there is nothing to select from.
        _allowListUpdate = False

        ' This next line will fire for each selection made in the dropdown including the default. When this
        ' happens, the initialization routine will also call the populate list function, which in turn populates all four
        ' listviews with the appropriate data based on user selection.
        CreateExtensionCombo()
        ' CreateExtensionCombo has already selected index 0, so this normally raises no change.
        ' The lists stay empty until closeProgressWindow re-enables updates.
        lstOnshapeExtension.SelectedItem = lstOnshapeExtension.Items(0)

        ' The idea here is that the async thread won't update the UI correctly, so the data can be passed into another
        ' UI here which is defined in progress.xaml, and then the data can be populated into the main wnd for the user when it is complete
        wndPrg = New wndProgress(True, "Loading Onshape Data", False)
        ' wndPrg is Shared, so all instances of this dialog use one progress window.
        wndPrg.Show()


        ' Get the data from Onshape to be loaded into the listview control
        bgWorker = New BackgroundWorker
        With bgWorker
            .WorkerReportsProgress = True
            .WorkerSupportsCancellation = True
            ' DoWork runs on a worker thread and must not touch controls. Its result is handed
            ' back through e.Result and consumed in closeProgressWindow on the UI thread.
            AddHandler .DoWork, AddressOf getDocsAsync
            AddHandler .RunWorkerCompleted, AddressOf closeProgressWindow
            AddHandler .ProgressChanged, AddressOf abortProgressWindow
        End With

        ' The background worker is used to execute the long operation as an asynchronous thread and display
        ' a form to allow for a graceful user experience
        bgWorker.RunWorkerAsync()
    End Sub


    ''' <summary>
    ''' Subroutine containing Async method for getting the document data from Onshape. Note that since it is
    ''' a background thread, the progress bar will not function properly. This mechanism provides the necessary
    ''' behavior for the background thread to set the result that will be made available when the function is done executing
    ''' </summary>
    Private Sub getDocsAsync(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        ' GetDataAsync builds its own dictionary instead of filling _docs, so the worker writes
        ' nothing the UI thread reads.
        e.Result = GetDataAsync()
    End Sub

    ''' <summary>
    ''' Subroutine that is executed once the asynchronous thread "GetDataAsync" completes. It calls the
    ''' original populateList function with the returned data object as an argument to continue the load process
    ''' </summary>
    Private Sub closeProgressWindow(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not wndPrg Is Nothing Then
            wndPrg.Close()
        End If
        ' A non-Nothing result is adopted as _docs. Nothing makes GetData fetch everything again,
        ' synchronously, on the UI thread. A failed worker leaves an empty document list.
        If e.Error Is Nothing Then
            GetData(e.Result)
        Else
            MsgBox("Error getting Document data. Please report issue: " + e.Error.Message)
            GetData(New Dictionary(Of String, Document))
        End If
        If Not bgTimer Is Nothing Then
            bgTimer.Stop()
            bgTimer = Nothing
        End If
        ' Updates are re-enabled only after _docs and _expDict exist, since PopulateLists reads
        ' both.
        _allowListUpdate = True
        PopulateLists()
    End Sub

    Private Sub abortProgressWindow(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
        ' A negative percentage is the timeout signal raised by progressTimer_Tick, and ordinary
        ' progress reports are ignored.
        If e.ProgressPercentage < 0 Then
            ' CancelAsync only sets CancellationPending. getDocsAsync never checks it, so the
            ' fetch runs on and RunWorkerCompleted still fires.
            bgWorker.CancelAsync()
            If Not wndPrg Is Nothing Then
                wndPrg.Close()
            End If
            MsgBox("Unable to download all data: Transaction timed out.")
        End If
    End Sub


    Private Sub progressTimer_Tick(sender As Object, e As EventArgs)
        If Not bgTimer Is Nothing Then
            bgTimer.Stop()
            bgTimer = Nothing
        End If
        Me.bgWorker.ReportProgress(-1)
        Me.bgWorker.CancelAsync()
    End Sub

    Private Sub showPendingLoad()
        Try
            Dim it As New ListViewItem

            Dim stpnl As New StackPanel
            Dim lbl As New Label
            Dim prgbar As New ProgressBar
            prgbar.Width = 50
            prgbar.IsIndeterminate = True

            lbl.Content = "Downloading "
            stpnl.Orientation = Orientation.Horizontal

            stpnl.Children.Add(lbl)
            stpnl.Children.Add(prgbar)

            it.Content = stpnl

            lstOnshapeName.Items.Add(it)

            ' Pumping the dispatcher at Background priority lets the "Downloading" row render
            ' before the synchronous load below blocks the UI thread.
            Application.Current.Dispatcher.Invoke(DispatcherPriority.Background,
                                                  New Action(Function() lstOnshapeName.IsEnabled))
        Catch ex As Exception

        End Try
    End Sub
#End Region



#Region " User Interface Updates & Interaction "
    Private Sub CreateExtensionCombo()
        ' Suppresses comboExtension_Changed while items are added, so filling the box does not
        ' rebuild the lists.
        _allowExtensionUpdates = False

        ' Add all items that were passed in as acceptable extensions
        For Each tup In _ext
            Dim item As New ComboBoxItem
            ' Entries are (description, extension) pairs with no leading dot. For example, ("STL
            ' ", "stl") shows "STL (*.stl)" and stores "stl" in Tag.
            item.Content = tup.Item1 + "(*." + tup.Item2 + ")"
            item.Tag = tup.Item2
            lstOnshapeExtension.Items.Add(item)
        Next

        ' Make a selection
        If lstOnshapeExtension.Items.Count > 0 Then
            lstOnshapeExtension.SelectedIndex = 0
        End If

        ' _outExt starts as the first extension, matching the default selection.
        _outExt = _ext(0).Item2

        _allowExtensionUpdates = True
    End Sub

    ''' <summary>
    ''' Method to retrieve the document data; executed on the background thread.
    ''' </summary>
    Private Function GetDataAsync() As Object
        Dim arr() As Object = Nothing
        Try
            ' The paged fetch is tried first. If it throws, one unpaged GET of /api/documents is
            ' tried, the first error is reported, and the user is told the list may be incomplete.
            arr = GetAllDocuments()
        Catch docEx As Exception
            Try
                Dim req = New OnshapeRequest(_token, "GET")
                Dim str = req.GetData("/api/documents")
                Dim sr As New OnshapeData.Serializer(str)
                arr = sr.JSONObjects
                ErrEx = docEx
                FnName = "getAllOnshapeDocs"
                SubmitCurrentErrAsync()
                MsgBox("Error getting all Document data. Only some items may have loaded" + vbCrLf +
                       docEx.Message)
            Catch ex As Exception
                ErrEx = docEx
                FnName = "getOnshapeDocs"
                SubmitCurrentErrAsync()
                MsgBox("Error getting Document data. Please report issue: " + ex.Message)

            End Try
        End Try
        Dim docs = New Dictionary(Of String, Document)

        ' Create an emumerable object containing the set of unique filters...

        If Not arr Is Nothing Then
            For Each o In arr
                Dim d = New Document(o)
                Dim dict = TryCast(o, Dictionary(Of String, Object))
                ' Documents whose permission is exactly "read" or "reshare" are dropped. Entries
                ' without a permission key, or that are not dictionaries, are kept. Add requires
                ' every document ID to be unique.
                If dict Is Nothing OrElse Not dict.ContainsKey("permission") OrElse
                                    (dict("permission").ToString.ToLower <> "read" AndAlso
                                    dict("permission").ToString.ToLower <> "reshare") Then
                    docs.Add(d.ID, d)
                End If
            Next
        End If

        Dim timer = New Stopwatch
        timer.Start()
        Dim rmdocs As New List(Of String)
        For Each dkv In docs
            Dim doc = dkv.Value
            ' Each document costs one element request, so load time grows with the number of
            ' documents.
            GetElementData(doc)
            ' Invalid documents are collected and removed after the loop because removing from a
            ' Dictionary while enumerating it throws InvalidOperationException.
            If Not dkv.Value.IsValid Then
                rmdocs.Add(dkv.Key)
            End If
        Next
        For Each id In rmdocs
            docs.Remove(id)
        Next
        timer.Stop()
        Return docs
    End Function


    Private Sub GetData(Optional docData As Object = Nothing)
        If docData Is Nothing Then
            showPendingLoad()
            Dim arr() As Object = Nothing
            Try
                arr = GetAllDocuments()
            Catch docEx As Exception
                Try
                    Dim req = New OnshapeData.OnshapeRequest(_token, "GET")
                    Dim str = req.GetData("/api/documents")
                    Dim sr As New OnshapeData.Serializer(str)
                    arr = sr.JSONObjects
                    ErrEx = docEx
                    FnName = "getAllOnshapeDocs"
                    SubmitCurrentErrAsync()
                    MsgBox("Error getting all Document data. Only some items may have loaded" + vbCrLf +
                           docEx.Message)
                Catch ex As Exception
                    ErrEx = docEx
                    FnName = "getOnshapeDocs"
                    SubmitCurrentErrAsync()
                    MsgBox("Error getting Document data. Please report issue: " + ex.Message)
                End Try
            End Try


            Dim timer As New Stopwatch
            timer.Start()

            _docs = New Dictionary(Of String, Document)

            ' Create an emumerable object containing the set of unique filters...
            If Not arr Is Nothing Then
                For Each o In arr
                    Dim d = New Document(o)
                    Dim dict = TryCast(o, Dictionary(Of String, Object))
                    If dict Is Nothing OrElse Not dict.ContainsKey("permission") OrElse
                                        (dict("permission").ToString.ToLower <> "read" AndAlso
                                        dict("permission").ToString.ToLower <> "reshare") Then
                        _docs.Add(d.ID, d)
                    End If
                Next
            End If
            timer.Stop()

            Dim timer1 = New Stopwatch
            timer1.Start()

            Dim rmdocs As New List(Of String)
            For Each dkv In _docs
                Dim doc = dkv.Value
                GetElementData(doc)
                If Not dkv.Value.IsValid Then
                    rmdocs.Add(dkv.Key)
                End If
            Next
            For Each id In rmdocs
                _docs.Remove(id)
            Next

            timer1.Stop()

        Else
            ' If data is passed in, this is used as the source
            _docs = CType(docData, Dictionary(Of String, Document))
        End If

        ' Every loaded document starts collapsed.
        For Each kvp In _docs
            _expDict.Add(kvp.Key, False)
        Next
    End Sub

    ''' <summary>
    ''' Collects every document the account lists, page by page, into one flat array.
    ''' </summary>
    Private Function GetAllDocuments() As Object()
        ' There are precedents I've found here and there regarding allowable
        ' GET request size, but I'm not really sure what the limit on Onshape's end is.
        ' I avoid the web client sending more bytes than necessary, but I've encountered
        ' some metadata that contains around 200-300 bytes per document easy, and my web
        ' client has failed me when I've done 50 or 100 at a time. 25 seems like a good number,
        ' but the overall response may take a while. I was successful with 10 and even 100 a time
        ' if properties do not contain huge metadata strings, yet burst my buffer when 50 at
        ' once if objects had 900 bytes of metadata IIRC... JSON parse error.
        ' Also, if the server takes too long, we can get a 503 "Service Unavailable". This
        ' is likely because of the offset. The more documents you skip, the longer the next
        ' set will take to get.
        Dim sources As New List(Of Object())
        Dim cnt As Integer = 0
        ' Documents are requested lim at a time, with cnt as the offset. With lim 5 the requests
        ' use offsets 0, 5, 10 and so on, so 12 documents arrive in pages of 5, 5 and 2.
        Dim lim As Integer = 5  ' Must be less than 100
        Dim hdict As Dictionary(Of String, Object)

        Dim reqq = New Dictionary(Of String, String)

        Do

            reqq.Clear()
            reqq.Add("offset", cnt.ToString())
            reqq.Add("limit", lim.ToString)
            Dim req As New OnshapeRequest(_token, "GET")
            Dim s = req.GetRequestData("/api/documents", 3, reqq)

            ' An empty response string ends paging.
            If s = "" Then Exit Do

            Dim sr As New Serializer(s)
            Dim hInfo = sr.JSONData
            ' This is incase we run out of available docs
            If hInfo Is Nothing Then Exit Do

            hdict = TryCast(hInfo, Dictionary(Of String, Object))

            Dim objs = sr.JSONObjects

            ' An empty page ends the loop only when "next" is missing, Nothing or shorter than
            ' four characters.
            If (objs Is Nothing OrElse objs.Length = 0) AndAlso
               (Not hdict.ContainsKey("next") OrElse hdict("next") Is Nothing OrElse hdict("next").ToString().Length < 4) Then Exit Do

            ' Empty pages are not kept, so sources holds only pages with items.
            If objs.Length > 0 Then sources.Add(objs)

            cnt += lim
            ' Note that hdict("next") returns a non-null object that has a measured length of about 130 bytes,
            ' but contains no content. When the last document has been downloaded, there is also no content and
            ' it appears as though the server just gives the appropriate "next" link as the root folder forever.
        Loop While hdict.ContainsKey("next") AndAlso Not hdict("next") Is Nothing

        ' Convert the arrays of data objects into a single array to pass back
        Dim f As New List(Of Object)
        ' Pages are concatenated in request order, which keeps the server's order.
        For Each src In sources
            For idx As Integer = 0 To src.Length - 1
                Dim o As Object = src(idx)
                f.Add(o)
            Next
        Next
        Return f.ToArray()
    End Function

    ''' <summary>
    ''' Subroutine that toggles the listview items between Ascending and Descending modes based on the name of the Listview.
    ''' </summary>
    Private Sub NameLabelClick() Handles lblName.MouseDown
        ' _sortDirIncr is shared by all four columns, so clicking any header flips the direction,
        ' including when switching from another column. The Marlett glyph "5" marks ascending and
        ' "6" descending, and the other headers are blanked.
        _sortColumn = 0
        _sortDirIncr = Not _sortDirIncr
        If _sortDirIncr Then
            lblNameDir.Content = "5"
        Else
            lblNameDir.Content = "6"
        End If
        lblModDir.Content = ""
        lblTypeDir.Content = ""
        lblSizeDir.Content = ""
        PopulateLists()
    End Sub

    Private Sub ModLabelClick() Handles lblMod.MouseDown
        _sortColumn = 1
        _sortDirIncr = Not _sortDirIncr
        If _sortDirIncr Then
            lblModDir.Content = "5"
        Else
            lblModDir.Content = "6"
        End If
        lblNameDir.Content = ""
        lblTypeDir.Content = ""
        lblSizeDir.Content = ""
        PopulateLists()
    End Sub

    Private Sub TypeLabelClick() Handles lblType.MouseDown
        _sortColumn = 2
        _sortDirIncr = Not _sortDirIncr
        If _sortDirIncr Then
            lblTypeDir.Content = "5"
        Else
            lblTypeDir.Content = "6"
        End If
        lblNameDir.Content = ""
        lblModDir.Content = ""
        lblSizeDir.Content = ""
        PopulateLists()
    End Sub

    Private Sub SizeLabelClick() Handles lblSize.MouseDown
        _sortColumn = 3
        _sortDirIncr = Not _sortDirIncr
        If _sortDirIncr Then
            lblSizeDir.Content = "5"
        Else
            lblSizeDir.Content = "6"
        End If
        lblNameDir.Content = ""
        lblModDir.Content = ""
        lblTypeDir.Content = ""
        PopulateLists()

    End Sub

    ''' <summary>
    ''' Ignored while CreateExtensionCombo fills the box.
    ''' </summary>
    Private Sub comboExtension_Changed() Handles lstOnshapeExtension.SelectionChanged
        If _allowExtensionUpdates Then

            Dim sel = TryCast(lstOnshapeExtension.SelectedItem, ComboBoxItem)
            If Not sel Is Nothing Then
                ' Tag is the bare extension string set in CreateExtensionCombo.
                _outExt = sel.Tag.ToString
                PopulateLists()
            End If
        End If
    End Sub

    Private Sub lblName_MouseEnter() Handles lblName.MouseEnter
        lblName.Background = mouseEnterColor
    End Sub

    Private Sub lblName_MouseLeave() Handles lblName.MouseLeave
        lblName.Background = mouseLeaveColor
    End Sub

    Private Sub lblmod_MouseEnter() Handles lblMod.MouseEnter
        lblMod.Background = mouseEnterColor
    End Sub

    Private Sub lblMod_MouseLeave() Handles lblMod.MouseLeave
        lblMod.Background = mouseLeaveColor
    End Sub

    Private Sub lblType_MouseEnter() Handles lblType.MouseEnter
        lblType.Background = mouseEnterColor
    End Sub

    Private Sub lblType_MouseLeave() Handles lblType.MouseLeave
        lblType.Background = mouseLeaveColor
    End Sub

    Private Sub lblSize_MouseEnter() Handles lblSize.MouseEnter
        lblSize.Background = mouseEnterColor
    End Sub

    Private Sub lblSize_MouseLeave() Handles lblSize.MouseLeave
        lblSize.Background = mouseLeaveColor
    End Sub

    Private Sub chkShowAll_Click() Handles chkShowAll.Click
        PopulateLists()
    End Sub

    ''' <summary>
    ''' Builds the ListViewItem for one cell of the table. ChildLevel indexes Doc.Children and is
    ''' ignored for a top-level row, where callers pass -1. The Tag dictionary carries "isTop",
    ''' "column", "row", "topId", "topName" and "type", plus "childId" for children when present. It
    ''' also carries one of "name", "mod" or "size" depending on Column. Only column 0 items carry
    ''' "name", and ListItem_Selected relies on that.
    ''' </summary>
    Private Function GetExpandableListItem(ByRef Doc As Document,
                                           ChildLevel As Integer,
                                           isTopLevel As Boolean,
                                           Column As Integer,
                                           Row As Integer,
                                           Optional Expanded As Boolean = False) As ListViewItem

        Dim tagDict As New Dictionary(Of String, Object)
        Dim retVal As New ListViewItem
        tagDict.Add("isTop", False)
        tagDict.Add("column", Column)
        tagDict.Add("row", Row)
        tagDict.Add("topId", Doc.ID)
        tagDict.Add("topName", Doc.Name)

        ' Change value from dataType to something easier to work with
        Dim child_type As String = ""
        Dim ot As Object = Nothing
        If Not isTopLevel Then
            If (Doc.Children(ChildLevel).TryGetValue("dataType", ot)) Then
                ' dataType is padded to six characters before the prefixes are removed, so a short
                ' value keeps its leading spaces, e.g. "stl" becomes "   stl".
                child_type = ot.ToString.PadLeft(6, " "c)
                child_type = child_type.Replace("application/", "")
                child_type = child_type.Replace("onshape/", "")
            Else
                child_type = ""
            End If
        Else
            ' Top-level rows use the document's extension name as their type.
            child_type = Doc.ExtensionName
        End If

        ' Add ID so it is easy to retrieve if user selects it
        Dim o1 As Object = Nothing

        tagDict.Add("type", child_type)
        If Not isTopLevel AndAlso Doc.Children(ChildLevel).TryGetValue("elementId", o1) Then
            tagDict.Add("childId", o1.ToString)
        End If

        Select Case Column
            Case 0
                If isTopLevel Then
                    tagDict("isTop") = True
                    Dim btn As New Button
                    btn.Height = 12
                    btn.Width = 12
                    btn.FontSize = 16.0
                    btn.Padding = New System.Windows.Thickness(-8.5)
                    btn.BorderBrush = New SolidColorBrush(Colors.LightGray)
                    btn.BorderThickness = New Thickness(1.0)
                    btn.Background = New SolidColorBrush(Colors.LightGray)
                    btn.VerticalContentAlignment = VerticalAlignment.Stretch
                    btn.VerticalAlignment = VerticalAlignment.Stretch
                    btn.Content = IIf(Expanded, "-", "+").ToString()
                    If Not Doc.Children Is Nothing AndAlso
                       Doc.Children.Count > 0 Then

                        btn.Visibility = Visibility.Visible
                    Else
                        ' Hidden rather than Collapsed keeps the button's space, so names line up
                        ' whether or not a document has children.
                        btn.Visibility = Visibility.Hidden
                    End If

                    AddHandler btn.Click, AddressOf Expander_Clicked
                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal

                    Dim lbl As New Label
                    lbl.Content = Trim(Doc.Name.ToString)
                    tagDict.Add("name", lbl.Content.ToString)
                    sp.Children.Add(btn)
                    sp.Children.Add(lbl)
                    retVal.Content = sp
                Else
                    ' These are sub-items
                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal

                    Dim lbl As New Label
                    Dim padding As New Label
                    padding.Content = "|__"
                    ' The white "|__" label is an indent that does not show against the white
                    ' background.
                    padding.Foreground = New SolidColorBrush(Colors.White)

                    ' Doesn't cast to string, but since we have formatted class to handle, use ToString method...
                    Dim o2 As Object = Nothing
                    If Doc.Children(ChildLevel).TryGetValue("name", o2) Then
                        lbl.Content = o2.ToString.PadLeft(6, " "c)
                    Else
                        lbl.Content = ""
                    End If

                    tagDict.Add("name", lbl.Content.ToString)
                    sp.Children.Add(padding)
                    sp.Children.Add(lbl)
                    retVal.Content = sp
                End If
            Case 1
                If isTopLevel Then
                    Dim lbl As New Label
                    lbl.Content = Doc.LastModDate.ToString
                    tagDict.Add("mod", lbl.Content.ToString)
                    retVal.Content = lbl
                Else
                    Dim lbl As New Label
                    Dim o2 As Object = Nothing
                    If Doc.Children(ChildLevel).TryGetValue("modifiedDate", o2) Then
                        lbl.Content = o2.ToString.PadLeft(6, " "c)
                    Else
                        lbl.Content = ""
                    End If
                    tagDict.Add("mod", lbl.Content.ToString)
                    retVal.Content = lbl
                End If
            Case 2
                If isTopLevel Then
                    Dim lbl As New Label
                    lbl.Content = Doc.ExtensionName
                    tagDict("type") = lbl.Content.ToString
                    retVal.Content = lbl
                Else
                    Dim lbl As New Label
                    lbl.Content = child_type
                    retVal.Content = lbl
                End If

            Case 3
                If isTopLevel Then
                    Dim lbl As New Label
                    lbl.Content = Doc.Size.ToString
                    tagDict.Add("size", lbl.Content.ToString)
                    retVal.Content = lbl
                Else
                    Dim s As New Label
                    Dim o2 As Object = Nothing
                    If Doc.Children(ChildLevel).TryGetValue("size", o2) Then
                        s.Content = o2.ToString.PadLeft(6, " "c)
                    Else
                        s.Content = ""
                    End If
                    tagDict.Add("size", s.Content.ToString)
                    retVal.Content = s
                End If
            Case Else
                ' Only columns 0 to 3 exist, matching the four ListViews.
                Throw New Exception("Invalid Column tag")
        End Select

        retVal.Tag = tagDict
        Return retVal
    End Function

    Private Sub Expander_Clicked(sender As Object, e As RoutedEventArgs)
        Dim btn = TryCast(sender, Button)
        If Not btn Is Nothing Then
            ' The expander sits in the StackPanel that GetExpandableListItem places inside the
            ' column-0 ListViewItem. The tag lookup depends on this parent chain.
            Dim sp = TryCast(btn.Parent, StackPanel)
            If Not sp Is Nothing Then
                Dim lvi = TryCast(sp.Parent, ListViewItem)
                If Not lvi Is Nothing Then
                    Dim exp As Boolean = False
                    If btn.Content.ToString = "+" Then
                        btn.Content = "-"
                        exp = True
                    Else
                        btn.Content = "+"
                        exp = False
                    End If
                    Dim dict As Dictionary(Of String, Object) = CType(lvi.Tag, Dictionary(Of String, Object))
                    If dict.ContainsKey("topId") Then
                        ' Expansion state is kept in _expDict by document ID because PopulateLists
                        ' discards and recreates every item.
                        _expDict(dict("topId").ToString()) = exp
                    Else
                        Throw New Exception("Unknown Top Level.")
                    End If

                    PopulateLists()
                End If
            End If
        End If
    End Sub

    Private Function GetChildType(ByRef Doc As Document,
                                  ChildLevel As Integer,
                                  Optional Name As String = "") As String
        Dim val As Object = Nothing
        ' "type" is the default key, and the result is Nothing when the child lacks the key.
        If Name = "" Then Name = "type"
        If (Doc.Children(ChildLevel).TryGetValue(Name, val)) Then
            Return val.ToString.Replace("application/", "").Replace("onshape/", "")
        Else
            Return Nothing
        End If
    End Function

    Private Function GetTagValueFromListViewItem(ListVItem As ListViewItem, Key As String) As Object
        Dim dict As Dictionary(Of String, Object) = TryCast(ListVItem.Tag, Dictionary(Of String, Object))
        If dict Is Nothing Then
            Return Nothing
        Else
            Dim val As Object = Nothing
            If dict.TryGetValue(Key, val) Then
                Return val
            Else
                Return Nothing
            End If
        End If
    End Function

    Private Sub SortDocumentData(Extension As String, ByRef SortedDict As SortedDictionary(Of String, String))
        Try
            For Each _kvp In _docs
                Dim _doc As Document = _kvp.Value
                ' A checked "Show all files" admits every document whatever the filter. Otherwise
                ' only documents whose extension equals the filter tag are admitted, or every
                ' document when the tag is "*".
                If (_doc.Extension.ToLower = Extension) OrElse (Extension = "*") OrElse chkShowAll.IsChecked.Value Then
                    ' Adding to a sorted list with unique set of keys and a value lets the
                    ' sorted list do the sort work for us...
                    Select Case _sortColumn
                        ' Keys must be unique, so a clash on the column value is broken by
                        ' appending the name and then the ID. The value is the document ID used to
                        ' look the document up again.
                        Case 0        ' Name
                            If Not SortedDict.ContainsKey(_doc.Name) Then
                                SortedDict.Add(_doc.Name, _kvp.Key)
                            Else
                                SortedDict.Add(_doc.Name + _doc.ID, _kvp.Key)
                            End If
                        Case 1      ' Modified Date
                            ' LastModified is compared as text, so the order is chronological only
                            ' as far as that string's format sorts that way.
                            If Not SortedDict.ContainsKey(_doc.LastModified) Then
                                SortedDict.Add(_doc.LastModified, _kvp.Key)
                            ElseIf Not SortedDict.ContainsKey(_doc.LastModified + _doc.Name) Then
                                SortedDict.Add(_doc.LastModified + _doc.Name, _kvp.Key)
                            Else
                                SortedDict.Add(_doc.LastModified + _doc.Name + _doc.ID, _kvp.Key)
                            End If
                        Case 2      ' Type
                            If Not SortedDict.ContainsKey(_doc.Extension.ToLower()) Then
                                SortedDict.Add(_doc.Extension.ToLower(), _kvp.Key)
                            ElseIf Not SortedDict.ContainsKey(_doc.Extension.ToLower() + _doc.Name) Then
                                SortedDict.Add(_doc.Extension.ToLower() + _doc.Name, _kvp.Key)
                            Else
                                SortedDict.Add(_doc.Extension.ToLower() + _doc.Name + _doc.ID, _kvp.Key)
                            End If
                        Case 3      ' Size
                            ' The following code converts an int64 number into a string value where
                            ' Case is handled for the width of the number
                            Dim sze As String = _doc.Size.ToString.PadLeft(10, "0"c)

                            ' Zero-padding to ten digits makes text order match numeric order. For
                            ' example, 950 becomes "0000000950" and sorts before 12000 as
                            ' "0000012000". Sizes longer than ten digits would not keep that
                            ' order.
                            If Not SortedDict.ContainsKey(sze) Then
                                SortedDict.Add(sze, _kvp.Key)
                            ElseIf Not SortedDict.ContainsKey(sze + _doc.Name) Then
                                SortedDict.Add(sze + _doc.Name, _kvp.Key)
                            Else
                                SortedDict.Add(sze + _doc.Name + _doc.ID, _kvp.Key)
                            End If
                    End Select
                End If
                _doc = Nothing

            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub PopulateLists()

        Try
            ' Re-entry guard. It stays False until the load finishes and while a rebuild runs, so
            ' events raised by clearing and refilling the lists do not start another rebuild.
            If Not _allowListUpdate Then Return

            _allowListUpdate = False
            Dim csel = TryCast(lstOnshapeExtension.SelectedItem, ComboBoxItem)
            If csel Is Nothing Then Return
            ' Tags hold the bare extension, lowered here because SortDocumentData compares it
            ' against Extension.ToLower.
            Dim extension As String = CType(csel.Tag, String).ToLower

            Dim sortedDict As New SortedDictionary(Of String, String)

            lstOnshapeName.Items.Clear()
            lstOnshapeMod.Items.Clear()
            lstOnshapeType.Items.Clear()
            lstOnshapeSize.Items.Clear()
            SortDocumentData(extension, sortedDict)

            dictIndexToID = New List(Of String)

            Dim li As Integer = -1
            Dim isExpanded As Boolean = False
            If Not sortedDict Is Nothing AndAlso sortedDict.Count > 0 Then
                Dim lst As New List(Of String)(sortedDict.Values)
                ' SortedDictionary always yields ascending key order, so descending order is
                ' produced by reversing the list of values.
                If Not _sortDirIncr Then
                    lst.Reverse()
                End If

                ' Every row appends exactly one item to each of the four lists, in the same order,
                ' and li counts those rows. The "row" tag and the hover handlers index all four
                ' lists by that number, so adding or skipping an item in one list alone misaligns
                ' every later row.
                For Each key In lst
                    Dim dc As Document = Nothing
                    If (_docs.TryGetValue(key, dc)) Then
                        li = li + 1
                        ' Child rows added below repeat their parent's document ID here.
                        dictIndexToID.Add(dc.ID)
                        ' Expanded Row, all subselections are visible/hidden based on setting
                        If _expDict.ContainsKey(key) Then
                            ' GetData gives every loaded document an entry in _expDict, so
                            ' isExpanded is refreshed for each document instead of carrying over
                            ' from the previous one.
                            isExpanded = _expDict(key)
                        End If
                        Dim lviName = New ListViewItem
                        lviName = GetExpandableListItem(Doc:=dc, ChildLevel:=-1, isTopLevel:=True,
                                                       Column:=0, Row:=li, Expanded:=isExpanded)
                        AddHandler lviName.MouseEnter, AddressOf ListItem_MouseEnter
                        AddHandler lviName.MouseLeave, AddressOf ListItem_MouseLeave
                        If Not isSaveFunction Then
                            ' Double-click opens directly only in the open dialog, while saving
                            ' always goes through the buttons.
                            AddHandler lviName.MouseDoubleClick, AddressOf ListItem_DoubleClick
                        End If
                        lstOnshapeName.Items.Add(lviName)

                        Dim lviDate = New ListViewItem
                        lviDate = GetExpandableListItem(Doc:=dc, ChildLevel:=-1, isTopLevel:=True,
                                                       Column:=1, Row:=li, Expanded:=False)

                        AddHandler lviDate.MouseEnter, AddressOf ListItem_MouseEnter
                        AddHandler lviDate.MouseLeave, AddressOf ListItem_MouseLeave
                        If Not isSaveFunction Then
                            AddHandler lviDate.MouseDoubleClick, AddressOf ListItem_DoubleClick
                        End If
                        lstOnshapeMod.Items.Add(lviDate)

                        Dim lviType = New ListViewItem
                        lviType = GetExpandableListItem(Doc:=dc, ChildLevel:=-1, isTopLevel:=True,
                                                       Column:=2, Row:=li, Expanded:=False)

                        AddHandler lviType.MouseEnter, AddressOf ListItem_MouseEnter
                        AddHandler lviType.MouseLeave, AddressOf ListItem_MouseLeave
                        If Not isSaveFunction Then
                            AddHandler lviType.MouseDoubleClick, AddressOf ListItem_DoubleClick
                        End If
                        lstOnshapeType.Items.Add(lviType)

                        Dim lviSize = New ListViewItem
                        lviSize = GetExpandableListItem(Doc:=dc, ChildLevel:=-1, isTopLevel:=True,
                                                       Column:=3, Row:=li, Expanded:=False)

                        AddHandler lviSize.MouseEnter, AddressOf ListItem_MouseEnter
                        AddHandler lviSize.MouseLeave, AddressOf ListItem_MouseLeave
                        If Not isSaveFunction Then
                            AddHandler lviSize.MouseDoubleClick, AddressOf ListItem_DoubleClick
                        End If
                        lstOnshapeSize.Items.Add(lviSize)

                        Dim srtIdx As Integer = 0
                        ' Child rows are only created while the document is expanded, which is why
                        ' the expander rebuilds all four lists instead of toggling visibility.
                        If isExpanded Then
                            For Each chld In dc.Children()
                                Dim tp As String = GetChildType(dc, srtIdx)
                                ' A child is listed when its "type" is one of the caller's
                                ' extensions or "partstudio"/"blob" from _adlExt. In the open
                                ' dialog, children whose dataType is "step" are left out as well.
                                If Me.IsAcceptableInputFormat(tp, _adlExt, False) Then
                                    If isSaveFunction OrElse GetChildType(dc, srtIdx, "dataType") <> "step" Then
                                        li = li + 1
                                        dictIndexToID.Add(dc.ID)
                                        Dim lviChildName = New ListViewItem
                                        lviChildName = GetExpandableListItem(Doc:=dc, ChildLevel:=srtIdx, isTopLevel:=False,
                                                                       Column:=0, Row:=li, Expanded:=False)
                                        AddHandler lviChildName.MouseEnter, AddressOf ListItem_MouseEnter
                                        AddHandler lviChildName.MouseLeave, AddressOf ListItem_MouseLeave
                                        If Not isSaveFunction Then
                                            AddHandler lviChildName.MouseDoubleClick, AddressOf ListItem_DoubleClick
                                        End If
                                        If isExpanded Then
                                            lviChildName.Visibility = Visibility.Visible
                                        Else
                                            lviChildName.Visibility = Visibility.Collapsed
                                        End If
                                        lstOnshapeName.Items.Add(lviChildName)

                                        Dim lviChildDate = New ListViewItem
                                        lviChildDate = GetExpandableListItem(Doc:=dc, ChildLevel:=srtIdx, isTopLevel:=False,
                                                                       Column:=1, Row:=li, Expanded:=False)
                                        AddHandler lviChildDate.MouseEnter, AddressOf ListItem_MouseEnter
                                        AddHandler lviChildDate.MouseLeave, AddressOf ListItem_MouseLeave
                                        If Not isSaveFunction Then
                                            AddHandler lviChildDate.MouseDoubleClick, AddressOf ListItem_DoubleClick
                                        End If
                                        If isExpanded Then
                                            lviChildDate.Visibility = Visibility.Visible
                                        Else
                                            lviChildDate.Visibility = Visibility.Collapsed
                                        End If
                                        lstOnshapeMod.Items.Add(lviChildDate)

                                        Dim lviChildType = New ListViewItem
                                        lviChildType = GetExpandableListItem(Doc:=dc, ChildLevel:=srtIdx, isTopLevel:=False,
                                                                       Column:=2, Row:=li, Expanded:=False)
                                        AddHandler lviChildType.MouseEnter, AddressOf ListItem_MouseEnter
                                        AddHandler lviChildType.MouseLeave, AddressOf ListItem_MouseLeave
                                        If Not isSaveFunction Then
                                            AddHandler lviChildType.MouseDoubleClick, AddressOf ListItem_DoubleClick
                                        End If
                                        If isExpanded Then
                                            lviChildDate.Visibility = Visibility.Visible
                                        Else
                                            lviChildDate.Visibility = Visibility.Collapsed
                                        End If
                                        lstOnshapeType.Items.Add(lviChildType)

                                        Dim lviChildSize = New ListViewItem
                                        lviChildSize = GetExpandableListItem(Doc:=dc, ChildLevel:=srtIdx, isTopLevel:=False,
                                                                       Column:=3, Row:=li, Expanded:=False)
                                        AddHandler lviChildSize.MouseEnter, AddressOf ListItem_MouseEnter
                                        AddHandler lviChildSize.MouseLeave, AddressOf ListItem_MouseLeave
                                        If Not isSaveFunction Then
                                            AddHandler lviChildSize.MouseDoubleClick, AddressOf ListItem_DoubleClick
                                        End If
                                        If isExpanded Then
                                            lviChildSize.Visibility = Visibility.Visible
                                        Else
                                            lviChildSize.Visibility = Visibility.Collapsed
                                        End If

                                        lstOnshapeSize.Items.Add(lviChildSize)
                                    End If
                                End If
                                ' srtIdx advances for every child, listed or not, because
                                ' GetExpandableListItem reads it back as the index into
                                ' dc.Children.
                                srtIdx += 1
                            Next
                        End If

                    End If


                Next

            End If

            _allowListUpdate = True

        Catch ex As Exception
            _allowListUpdate = True
            MsgBox("Error: " + ex.Message + vbCrLf + "Please report to " + AppInfo.SupportEmail)
        End Try


    End Sub

    Private Sub ListItem_Selected(sender As Object, e As SelectionChangedEventArgs) Handles lstOnshapeName.SelectionChanged, lstOnshapeMod.SelectionChanged, lstOnshapeType.SelectionChanged, lstOnshapeSize.SelectionChanged
        Try
            If Not _allowSelectionChangeUpdate Then Return
            Dim lview = TryCast(sender, ListView)
            If lview Is Nothing Then Return

            Dim selIdx As Integer = lview.SelectedIndex

            ' Setting these locks the changed event from returning to this sub when 
            ' the secondary controls are updated on the same selection
            _allowSelectionChangeUpdate = False
            ' The four ListViews are columns of one table, with row i of each belonging to the
            ' same entry. A selection in any one is therefore mirrored to the others by index.
            lstOnshapeMod.SelectedIndex = selIdx
            lstOnshapeName.SelectedIndex = selIdx
            lstOnshapeSize.SelectedIndex = selIdx
            lstOnshapeType.SelectedIndex = selIdx
            _allowSelectionChangeUpdate = True

            Dim doc As Document = Nothing
            Dim lvi = TryCast(lstOnshapeName.SelectedItem, ListViewItem)
            If lvi Is Nothing Then Return
            Dim tagdict = lvi.Tag

            ' Every item's tag carries "topId" and the name column carries "name", so both lookups
            ' work for top-level and child rows.
            Dim docID As String = GetTagValueFromListViewItem(lvi, "topId").ToString()
            Dim nme = GetTagValueFromListViewItem(lvi, "name").ToString()
            If (_docs.TryGetValue(docID, doc)) Then
                ' Here we set the filename value if it exists. If we have saved the file before,
                ' I checked that the filename was the same as the document so we already have a base
                ' name to start with. If we are selecting a new document and this is a save, then
                ' set the filename control to the name of the selected element

                _selExt = doc.Extension.ToLower
                If _selExt <> "*" AndAlso _selExt <> "" AndAlso nme.ToLower.EndsWith("." & _selExt) Then
                    ' Strips the selected document's extension plus its dot, e.g. "part.stl" with
                    ' _selExt "stl" gives "part". Other names go through the dot rule below.
                    txtOnshapeFileName.Text = Mid(nme, 1, Len(nme) - Len(_selExt) - 1)
                Else

                    ' Without a known extension, the text after the last dot is dropped, e.g.
                    ' "gear.v2.stl" gives "gear.v2".
                    Dim arr = nme.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)

                    If arr.Length > 1 Then
                        txtOnshapeFileName.Text = Mid(nme, 1, Len(nme) - Len(arr(arr.Length - 1)) - 1)
                    Else

                        ' A name without a dot loses its brackets and has spaces replaced, e.g.
                        ' "Bracket (rev B)" gives "Bracket_rev_B".
                        nme = nme.Replace("(", "")
                        nme = nme.Replace(")", "")
                        nme = nme.Replace("{", "")
                        nme = nme.Replace("}", "")
                        txtOnshapeFileName.Text = nme.Replace(" "c, "_"c)
                    End If

                End If

                ' OK_Click reads the selection from this tag, so it must be the name-column
                ' dictionary.
                txtOnshapeFileName.Tag = tagdict
            End If


            If Not doc Is Nothing AndAlso isSaveFunction Then
                btnOk.IsEnabled = True
            ElseIf isSaveFunction Then
                btnOk.IsEnabled = False
            End If
        Catch ex As Exception
            MsgBox("Error: " + ex.Message + vbCrLf + "Please report to " + AppInfo.SupportEmail)
        End Try
    End Sub


    Private Sub ListItem_MouseEnter(sender As Object, e As Input.MouseEventArgs)
        Try
            Dim lview = TryCast(sender, ListViewItem)
            If lview Is Nothing Then Return

            Dim idx = GetTagValueFromListViewItem(lview, "row")
            If idx Is Nothing Then Return

            Dim row As Integer = CInt(idx)

            ' row is the index shared by all four lists, so hovering one cell highlights its whole
            ' row.
            Dim nameLvi = TryCast(lstOnshapeName.Items(row), ListViewItem)
            Dim modLvi = TryCast(lstOnshapeMod.Items(row), ListViewItem)
            Dim typeLvi = TryCast(lstOnshapeType.Items(row), ListViewItem)
            Dim sizeLvi = TryCast(lstOnshapeSize.Items(row), ListViewItem)

            If nameLvi Is Nothing OrElse
               modLvi Is Nothing OrElse
               typeLvi Is Nothing OrElse
               sizeLvi Is Nothing Then Return

            nameLvi.Background = mouseEnterColor
            modLvi.Background = mouseEnterColor
            typeLvi.Background = mouseEnterColor
            sizeLvi.Background = mouseEnterColor
        Catch ex As Exception
            MsgBox("Error: " + ex.Message + vbCrLf + "Please report to " + AppInfo.SupportEmail)
        End Try
    End Sub

    Private Sub ListItem_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        Try
            Dim lview = TryCast(sender, ListViewItem)
            If lview Is Nothing Then Return

            Dim idx = GetTagValueFromListViewItem(lview, "row")
            If idx Is Nothing Then Return

            Dim row As Integer = CInt(idx)

            Dim nameLvi = TryCast(lstOnshapeName.Items(row), ListViewItem)
            Dim modLvi = TryCast(lstOnshapeMod.Items(row), ListViewItem)
            Dim typeLvi = TryCast(lstOnshapeType.Items(row), ListViewItem)
            Dim sizeLvi = TryCast(lstOnshapeSize.Items(row), ListViewItem)

            If nameLvi Is Nothing OrElse
               modLvi Is Nothing OrElse
               typeLvi Is Nothing OrElse
               sizeLvi Is Nothing Then Return

            nameLvi.Background = mouseLeaveColor
            modLvi.Background = mouseLeaveColor
            typeLvi.Background = mouseLeaveColor
            sizeLvi.Background = mouseLeaveColor
        Catch ex As Exception
            MsgBox("Error: " + ex.Message + vbCrLf + "Please report to " + AppInfo.SupportEmail)
        End Try
    End Sub

    Private Sub ListItem_DoubleClick(sender As Object, e As Input.MouseEventArgs)
        ' sender here is a ListViewItem, not a ListView, so ListItem_Selected returns at its type
        ' check. OK_Click uses the selection already made by the clicks of the double-click.
        ListItem_Selected(sender, Nothing)
        OK_Click(btnOk, Nothing)
    End Sub

    Private Sub FileName_TextChanged() Handles txtOnshapeFileName.TextChanged
        ' Only the save dialog shows the New Document button.
        If isSaveFunction Then
            If txtOnshapeFileName.Text <> "" Then
                btnSaveAsNewDoc.IsEnabled = True
            Else
                btnSaveAsNewDoc.IsEnabled = False
            End If
        End If
    End Sub


    Private Sub showPendingOKButton()
        Try
            btnOk.Content = "Processing"
            btnOk.IsEnabled = False

            ' Same pattern: the "Processing" caption is drawn before OK_Click blocks on the web
            ' request.
            Application.Current.Dispatcher.Invoke(DispatcherPriority.Background,
                                                  New Action(Function() Not btnOk.IsEnabled))

        Catch ex As Exception

        End Try
    End Sub

    Private Sub showPendingNewButton()
        Try
            btnSaveAsNewDoc.Content = "Processing"
            btnSaveAsNewDoc.IsEnabled = False

            Application.Current.Dispatcher.Invoke(DispatcherPriority.Background,
                                                  New Action(Function() Not btnSaveAsNewDoc.IsEnabled))

        Catch ex As Exception

        End Try
    End Sub

    Private Sub resetOKButton()
        If isSaveFunction Then
            btnOk.Content = "Save"
        Else
            btnOk.Content = "Open"
        End If
        btnOk.IsEnabled = True
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        showPendingOKButton()
        Try

            Dim selectedDoc As Document = Nothing
            Dim selection = TryCast(txtOnshapeFileName.Tag, Dictionary(Of String, Object))
            If selection Is Nothing Then
                MsgBox("Unable to get Selection information... Please report error")
                resetOKButton()
                Return
            End If

            ' A missing "topId" key throws and lands in the outer Catch.
            Dim docID = CStr(selection("topId"))
            If Not _docs.TryGetValue(docID, selectedDoc) OrElse selectedDoc Is Nothing Then
                MsgBox("Unable to get Document information... Please report error")
                resetOKButton()
                Return
            End If

            ' docID, elementID, workspaceID, type, and extension
            ' are all publically accessible for other application uses. ID's are used to populate
            ' the object information and pass that information to external calling application.
            Dim docID2 = selectedDoc.ID
            ' If the selection is the top level, the element id is externally accessible and 
            ' does not change
            Dim elID2 As String = ""
            Dim workID As String = selectedDoc.WorkspaceID

            ' Type refers to MIME data type, which is how data is loaded into Onshape. Note that
            ' Onshape allows so-called "aliases" which tell Onshape to translate the incoming data 
            ' to a certain data type apart from the original MIME type.
            Dim typ As String = selection("type").ToString()
            ' Top-level rows use the document's own element ID, while child rows carry theirs in
            ' "childId".
            If CBool(selection("isTop")) Then
                elID2 = selectedDoc.ElementID
            Else
                elID2 = selection("childId").ToString
            End If

            ' Set selection values based on selected item data...
            _selDoc = selectedDoc                ' (Document) Selected document
            _selName = txtOnshapeFileName.Text   ' (String) Selected name
            _docID = docID2                      ' (String) selected document ID
            _elID = elID2                        ' (String) selected element ID
            _workID = workID                     ' (String) selected workspace ID
            _type = typ                          ' (String) selected element type'
            _name = txtOnshapeFileName.Text      ' (String) centrol file name


            If Not isSaveFunction Then
                ' If we are downloading this data, then we already know what the extension will be
                ' unless it is BLOB data, in which case we need an extension...
                If IsBlobFormat(typ) Then
                    ' _selExt holds the lowered extension of the selected document, set in
                    ' ListItem_Selected.
                    If Not IsAcceptableInputFormat(_selExt) Then

                        MsgBox("Extension could not be determined from file name. " +
                               "Please select appropriate filter from drop-down selection.",
                               MsgBoxStyle.Critical, "Unrecognized Extension")
                        resetOKButton()
                        Return

                    Else
                        ' The BLOB response is stored as returned, and DataIsAvailable follows
                        ' whether it is Nothing.
                        _data = GetElementBLOBData(selectedDoc, docID2, elID2)
                        _dataAvailable = Not _data Is Nothing
                    End If
                ElseIf typ.ToLower() = "partstudio" Then

                    ' Note that this only happens if the element is a Part Studio type and
                    ' not an existing STL that is therefore already a BLOB format
                    Dim res = MsgBox("Data is already in B-Rep form. Download as STL?", MsgBoxStyle.OkCancel, "Convert to STL?")
                    If res = MsgBoxResult.Cancel Then
                        resetOKButton()
                        Return
                    End If
                    Try
                        GetElementAsSTL(selectedDoc, elID2)
                        ' GetElementAsSTL stores the export response in _data itself.
                        _dataAvailable = True

                        ' Have to set the extension here... (Could be Stl or XT, but
                        ' STL is a simple retrieval...
                        _selExt = "stl"

                    Catch ex As Exception
                        MsgBox("Error: " + ex.Message)
                        _dataAvailable = False
                    End Try
                    If Not _dataAvailable Then
                        resetOKButton()
                        Return
                    End If


                Else
                    MsgBox("Selected File cannot be imported:" +
                            vbCrLf + "Please make sure that the file format is supported by this application." +
                            vbCrLf + "Use the extension filter to browse for supported files",
                           MsgBoxStyle.Information, "Unsupported file format")
                    resetOKButton()
                    _dataAvailable = False
                    Exit Sub
                End If
                ' The dialog closes only on success. Every failure path above resets the OK button
                ' and returns with the window still open.
                Me.Close()

            Else

                Dim found As Boolean = False
                For Each itm In selectedDoc.Children
                    Dim kitm = TryCast(itm, Dictionary(Of String, Object))

                    Dim s As Object = Nothing

                    ' dataType is normalised before comparing, e.g. "application/step" becomes
                    ' "stp" and so matches an _outExt of "stp". The first matching child supplies
                    ' the element ID, replacing the one taken from the selection.
                    If kitm.TryGetValue("dataType", s) AndAlso
                       s.ToString.ToLower.Replace("application/", "").ToLower.Replace("onshape/", "").ToLower.Replace("step", "stp") = _outExt.ToLower AndAlso
                       kitm.TryGetValue("elementId", s) Then
                        _elID = s.ToString
                        found = True
                        Exit For
                    End If
                Next


                If found Then
                    Dim res As MsgBoxResult
                    If _outExt <> "stp" Then
                        res = MsgBox("An existing Element has been found. Overwrite File?", MsgBoxStyle.OkCancel, "Existing Element Found")
                    Else
                        res = MsgBox("An existing Element has been found. Overwrite STP File and create new Element?", MsgBoxStyle.OkCancel, "Existing Element Found")
                    End If

                    If res = MsgBoxResult.Cancel Then
                        resetOKButton()
                        Return
                    End If
                End If

                ' UpdateElementBlob tells the caller to overwrite the found element rather than
                ' create a new one.
                If found Then
                    _isElementBlobUpdate = True
                Else
                    _isElementBlobUpdate = False

                End If

                _isNewDocument = False

                ' True here only means the save target is confirmed, since the caller supplies the
                ' data.
                _dataAvailable = True
                Me.Close()
            End If
        Catch ex As Exception
            MsgBox("Error: " + ex.Message + vbCrLf + "Please report to " + AppInfo.SupportEmail)
            _dataAvailable = False
            resetOKButton()
        End Try


    End Sub

    Private Sub NewDoc_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveAsNewDoc.Click
        showPendingNewButton()

        Try
            _selName = txtOnshapeFileName.Text
            _name = txtOnshapeFileName.Text
            ' _selDoc and the IDs keep whatever an earlier selection set, so the caller should
            ' check CreateNewDocument first.
            _isNewDocument = True
            _dataAvailable = True

            Me.Close()
        Catch ex As Exception
            MsgBox("Error: " + ex.Message + vbCrLf + "Please report to " + AppInfo.SupportEmail)
            _dataAvailable = False
        End Try
    End Sub


    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        _selDoc = Nothing
        ' A closed dialog with DataIsAvailable False tells the caller that nothing was chosen.
        _dataAvailable = False
        Me.Close()
    End Sub

    Private Sub GetElementData(ByRef Doc As Document)

        Dim req As New OnshapeRequest(_token, "GET")
        Dim call1 = Doc.ElementCall
        Dim s As String = req.GetData(call1)

        ' GetData reports a 403 as the string "403". The document is marked invalid and dropped by
        ' the callers' removal pass.
        If s = "403" Then
            ' User does not have permissions to access this
            Doc.IsValid = False
        Else

            Dim sr As New Serializer(s)
            Doc.ExtractElementData(sr.JSONData)
        End If
    End Sub


    Private Sub GetDocumentElements(ByRef Doc As Document)
        Dim req As New OnshapeRequest(_token, "GET")
        Dim call1 = Doc.DocumentElementsCall
        Dim s As String = req.GetData(call1)
        Dim sr As New Serializer(s)
        Doc.ExtractElementData(sr.JSONData)
    End Sub

    ''' <summary>
    ''' Returns the response of the document's BLOB call for the element.
    ''' </summary>
    Private Function GetElementBLOBData(ByRef Doc As Document, DocID As String, ElementID As String) As Object
        Dim req As New OnshapeRequest(_token, "GET")
        Return req.GetData(Doc.BlobCall(ElementID))
    End Function


    Private Sub GetElementAsSTL(ByRef Doc As Document, ElementID As String)

        Dim req As New OnshapeRequest(_token, "GET")
        Dim d As New Dictionary(Of String, String)
        d.Add("withThumbnails", "false")
        Dim echeckCall = Doc.GetElementPartsCall(ElementID)
        Dim data As String = req.GetExportData(echeckCall, d)

        ' data should be a JSON object array of part entries with key "elementId" (which is the stl)
        ' and key "partId", which identifies the unique part Id in the Element translation
        ' parts are assumed to be segregated by Element so a check to verify the element and 
        ' only the element being exported are the only entry in the array is made here
        Dim sr As New Serializer(data)
        Dim partname = ""
        ' The parts list is scanned for the first part of this element. If none matches, partname
        ' stays empty and is passed as is.
        For Each o In CType(sr.JSONData, Object())
            Dim dict = TryCast(o, Dictionary(Of String, Object))
            Dim item As Object = Nothing
            ' Export call for individual parts least you export some items you dont want
            If dict.TryGetValue("elementId", item) AndAlso
               item.ToString = ElementID AndAlso
               dict.TryGetValue("partId", item) Then

                partname = item.ToString
                Exit For
            End If
        Next

        ' Use parameters while GETing export of a specified part to set unit,
        ' tolerance, etc..
        d.Clear()
        d.Add("grouping", "true")
        d.Add("scale", "1.0")

        ' Assuming that part studio is calibrated to millimeters.
        ' If not, we get different results. The model prepared looks like a jumbled mess if the
        ' unit type is wrong or the modeling units if different from the units being multiplied
        ' in the application settings is also set up wrong... (both have to be right)


        ' Model data defaults to PartStudio unit system at time of creation
        ' re. workspace default settings. i.e. font size, Decimal places, type of Unit
        Dim unitMult As Double = 1.0
        ' unitMult converts the configured facet widths from millimeters: "inch" divides by 25.4,
        ' "foot" by 304.8 and "yard" by 914.4. A width of 2 with "inch" is therefore sent as about
        ' 0.0787, and unknown unit names keep 1.0.
        Select Case AppCFG.Main.WorkUnitName.ToLower()
            Case "millimeter"
                unitMult = 1.0
            Case "centimeter"
                unitMult = 0.1
            Case "meter"
                unitMult = 0.001
            Case "inch"
                unitMult = 1.0 / 25.4
            Case "foot"
                unitMult = 1.0 / (25.4 * 12)
            Case "yard"
                unitMult = 1.0 / (25.4 * 12 * 3)
            Case Else
                ' Do nothing
                unitMult = 1.0
        End Select

        ' The unit name goes out exactly as configured, with its original casing.
        d.Add("units", AppCFG.Main.WorkUnitName)
        ' The angle tolerance is configured in degrees and sent in radians, e.g. 15 becomes about
        ' 0.2618.
        d.Add("angleTolerance", ((Math.PI * AppCFG.Onshape.AngleTolerance) / 180).ToString())
        ' The chord tolerance is divided by 1000, e.g. 0.5 becomes 0.0005.
        d.Add("chordTolerance", (AppCFG.Onshape.ChordTolerance / 1000).ToString())
        d.Add("maxFacetWidth", (AppCFG.Onshape.MaxFacetWidth * unitMult).ToString())
        d.Add("minFacetWidth", (AppCFG.Onshape.MinFacetWidth * unitMult).ToString())

        d.Add("mode", "binary")  ' Important.. Format needs to be binary for Inventor STL op

        echeckCall = Doc.ExportPartAsSTLCall(ElementID, partname)
        Dim d2 As String = New OnshapeRequest(_token, "GET").GetRequestData(echeckCall, 3, d)
        ' The response string is the whole export. DataIsAvailable is set by OK_Click, not here.
        _data = d2

        ' Unlike XT, this data is fully loaded into _data
    End Sub

    Private Sub GetElementAsXT(ByRef Doc As Document)

    End Sub
#End Region

End Class

' Moves geometry between this window and Onshape in both directions. On import, LoadOnshapeFile
' hands the received text to a loader chosen by file extension, then calls InitLoadedData and
' RunOnshapeImportPostItems, which run optional checks set in the INI file. On export,
' SaveToOnshape and TranslateViaOnshape build a byte buffer with CreateOnshapeOutput and send it
' through UploadOnshapeData, which chooses one of three upload routes from the keys in its
' parameter dictionary. TranslateViaOnshape then asks Onshape to translate the uploaded STEP data,
' polls until the translation is done and writes the result locally. Each method sets the shared
' FnName and FnPt so ErrEx and SubmitCurrentErrAsync can report the last step reached. Option
' Compare Text makes every = and <> between strings in this file ignore case.
Option Compare Text

Imports System.Threading
Imports System.IO
Imports System.Security.AccessControl
Imports System.Windows.Input

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Loaded bodies; after import, the Feature counts of all bodies are summed and compared with
    ''' the face threshold in the Run_Decimate setting.
    ''' </summary>
    Private Bodies() As BodyGeom

    ''' <summary>
    ''' Normal checking and decimation after import only run while this is Nothing and
    ''' _errWindowLoading is False, so neither starts while the error window is open or opening.
    ''' </summary>
    Private _errWindow As windowErrWiz

    ''' <summary>
    ''' When this is False, the automatic error wizard is skipped if no Run_ErrorCheck entry exists,
    ''' and NAS export does not offer to extract facets.
    ''' </summary>
    Private _SurfaceMeshLoaded As Boolean
    ''' <summary>
    ''' NAS export offers facet extraction only when a surface mesh is loaded and this flag is
    ''' False.
    ''' </summary>
    Private _VolMeshLoaded As Boolean

    ''' <summary>
    ''' Shared settings source; the import follow-up reads Run_ErrorCheck, Run_NormalFix and
    ''' Run_Decimate from it with TryGet, so a missing key is not the same as a False value.
    ''' </summary>
    Public Shared INI As ExternalFileIO

    ''' <summary>
    ''' fileData is used only through ToString. After the loader runs, InitLoadedData and the
    ''' post-import steps run for every extension, including unknown ones, which only set FnPt to
    ''' 390. A Nothing fileExtension throws at ToLower, and that error is reported as 61a.
    ''' </summary>
    Private Sub LoadOnshapeFile(ByVal fileData As Object, ByVal fileExtension As String, ByVal fileName As String)
        FnName = "mainLoadOnshapeFile"
        Try
            'validate inputs
            If fileData Is Nothing Then
                StatusUpdate("No data loaded. Please verify inputs or report issue.", True)
                Return
            End If
            'for all file types, verify file has data
            Select Case fileExtension.ToLower
                Case "stl"
                    FnPt = 301
                    Dim TempData As String = fileData.ToString
                    Dim TempAsciiLines As Generic.List(Of String) = Nothing
                    ' Only the Boolean result is used here; the list of ASCII lines that
                    ' IsBinarySTL fills is discarded, and the ASCII branch splits the text again.
                    If IsBinarySTL(TempData, TempAsciiLines) Then
                        FnPt = 302
                        ' Binary STL arrives as a string, so the bytes passed to LoadBinSTL are
                        ' whatever SysEncoding produces for that text.
                        Dim asBytes As Byte() = SysEncoding.GetBytes(fileData.ToString)
                        LoadBinSTL(asBytes, fileName)
                    Else
                        FnPt = 303
                        ' CRLF is split at both characters, and the empty piece between them is
                        ' dropped by RemoveEmptyEntries, so "a" CRLF CRLF "b" gives {"a","b"}.
                        ' Blank lines are lost, and the line-based loaders never receive empty
                        ' entries.
                        Dim asLines() As String = fileData.ToString.Split(New String() {vbCr, vbLf, vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
                        LoadAsciiSTL(asLines, fileName)
                    End If
                Case "obj"      ' quads
                    FnPt = 310
                    Dim asLines() As String = fileData.ToString.Split(New String() {vbCr, vbLf, vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
                    LoadOBJ(asLines, fileName, False)
                Case "dae"
                    FnPt = 320
                    Dim asLines() As String = fileData.ToString.Split(New String() {vbCr, vbLf, vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
                    LoadDAE(asLines, fileName)
                Case "cwf"
                    FnPt = 330
                    Dim asLines() As String = fileData.ToString.Split(New String() {vbCr, vbLf, vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
                    LoadCWF(asLines, fileName)
                Case "bdf", "nas", "dat"
                    FnPt = 340
                    Dim asLines() As String = fileData.ToString.Split(New String() {vbCr, vbLf, vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
                    LoadNAS(asLines, fileName)
                Case "gdml"
                    FnPt = 350
                    Dim asLines() As String = fileData.ToString.Split(New String() {vbCr, vbLf, vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
                    LoadGDML(asLines, fileName)
                Case "geo"
                    FnPt = 360
                    ' Unlike the line-based loaders, GEO takes the file name first and gets the
                    ' raw bytes re-encoded through SysEncoding.
                    LoadGEO(fileName, SysEncoding.GetBytes(fileData.ToString))
                Case Else
                    ' An unsupported extension loads nothing, but execution still continues to the
                    ' initialise and post-import steps below.
                    FnPt = 390
            End Select
            FnPt = 391
            'initialize
            InitLoadedData()
            FnPt = 392
            'post-import
            RunOnshapeImportPostItems(fileName)
        Catch ex As Exception
            ErrEx = ex
            SubmitCurrentErrAsync()
            MsgBox("Error [61a]: " & ex.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Runs inside LoadOnshapeFile's Try. Only the error-wizard part has its own handler, so an
    ''' exception in FileImportPost, the normal check or decimation reaches the caller and is
    ''' reported as 61a.
    ''' </summary>
    Private Sub RunOnshapeImportPostItems(ByVal Name As String)
        FnName = "mainRunOnshapePostItems"
        Dim TempStr As String
        Try

            'run error analysis on the model
            'only run if there is an error worth analyzing - for now, just the surface mesh
            FnPt = 401
            Dim langCheck As Boolean
            ' If Run_ErrorCheck exists in the INI file, its value alone decides, and the wizard
            ' runs even without a surface mesh. Only when the key is missing does the CFG setting
            ' apply: "auto" with a surface mesh gives "full", any other value with a surface mesh
            ' gives "basic", and no surface mesh gives no wizard.
            If INI.TryGet("Run_ErrorCheck", langCheck) Then
                FnPt = 402
                If langCheck Then RunImportAnalysisWizard(Me, Nothing)
            Else
                FnPt = 403
                If CFG.StartupErrorWiz.ToLower = "auto" And _SurfaceMeshLoaded Then
                    RunImportAnalysisWizard("full", Nothing)
                ElseIf _SurfaceMeshLoaded Then
                    RunImportAnalysisWizard("basic", Nothing)
                End If
            End If
            FnPt = 404
        Catch ex As Exception
            ErrEx = ex
            SubmitCurrentErrAsync()
            ' Because this failure is handled here, FileImportPost and the later steps still run
            ' after a wizard error.
            ErrorHandling(ex.Message, "ErrorWizInit", ex)
        End Try

        FnPt = 405
        FileImportPost(Name)

        'check normals
        FnPt = 406
        TempStr = ""
        ' AndAlso order means the INI file is read only when no error window exists or is loading.
        If Not _errWindowLoading AndAlso _errWindow Is Nothing AndAlso
                INI.TryGet("Run_NormalFix", TempStr) Then
            If TempStr.ToLower = "true" OrElse TempStr.ToLower = "auto" Then
                ' "true" always runs CheckNormals; "auto" runs it only when
                ' SimpleNormalContinuityCheck returns True. Any other value does nothing.
                If TempStr.ToLower = "true" Then CheckNormals() Else If SimpleNormalContinuityCheck() Then CheckNormals()
            End If
        End If
        ' Resets the cursor before decimation, which may open its own tool.
        Cursor = Nothing

        'run decimation on the data
        FnPt = 407
        TempStr = ""
        ' Run_Decimate is "true", "false" or "f" followed by a number. With "f 5000", the spaces
        ' are removed and 5000 is parsed; if the bodies hold 3000 and 2500 features (5500 in
        ' total), 5000 <= 5500, so the tool opens. A bare "f" or a value that does not parse opens
        ' nothing.
        If Not _errWindowLoading AndAlso _errWindow Is Nothing AndAlso INI.TryGet("Run_Decimate", TempStr) Then
            If TempStr.ToLower = "true" Then
                LaunchDecimateTool()
            ElseIf TempStr.ToLower <> "false" AndAlso Mid(TempStr.ToLower, 1, 1) = "f" Then
                Dim tempCt As Integer = 0
                Dim qFaceCt As Integer
                ' This runs outside any local Try, so if Bodies is Nothing the exception reaches
                ' LoadOnshapeFile's handler.
                For qCt = 0 To Bodies.Length - 1
                    tempCt += Bodies(qCt).Feature.Length
                Next
                If Integer.TryParse(Mid(TempStr, 2).Replace(" ", ""), qFaceCt) AndAlso qFaceCt <= tempCt Then  'including some # of faces

                    LaunchDecimateTool()
                End If
            End If
        End If

        FnPt = 409
    End Sub

    ''' <summary>
    ''' The flags choose one of three uploads. asNewDoc creates a new Onshape document. Without
    ''' asNewDoc, updateElement replaces the existing element ElementID, and otherwise a new element
    ''' is added to the given document and workspace. Which one happens depends only on which keys
    ''' are put into Params before UploadOnshapeData.
    ''' </summary>
    Private Sub SaveToOnshape(ByVal Doc As OnshapeData.Document, ByVal asNewDoc As Boolean, ByVal updateElement As Boolean,
                              ByVal OutputName As String, ByVal OutputExtension As String,
                              ByVal DocumentID As String, ByVal ElementID As String, ByVal WorkspaceID As String)
        FnName = "mainSaveToOnshape"
        Try
            Dim outData As Object = Nothing

            Dim Params As New Generic.Dictionary(Of String, String)
            ' "name" always carries the output extension, so UploadOnshapeData can tell a zip file
            ' from other files by the last three characters.
            Params.Add("name", OutputName & "." & OutputExtension)
            If asNewDoc Then
                FnPt = 501
                outData = CreateOnshapeOutput(OutputExtension, OutputName)

                'add extension - based on output form
                FnPt = 502
                ' Base path in the temp folder; the same stem is used for the temporary .stp file
                ' and the .zip file, and both are deleted after the zipped bytes are read back.
                Dim dir As String = getTempFolder() & OutputName
                ' Compression runs only for STEP output, with the setting enabled, when the data
                ' is over 1,000,000 bytes.
                If OutputExtension.ToLower = "stp" AndAlso My.Settings.onshape_upload_as_zip AndAlso
                        DirectCast(outData, Byte()).Length > 1000000 Then
                    StatusUpdate("Compressing Data...", False)
                    GenerateLocalFile(outData, dir & "." & OutputExtension)
                    Dim origSize As Long = My.Computer.FileSystem.GetFileInfo(dir & "." & OutputExtension).Length
                    ZipFile(dir & "." & OutputExtension, dir & ".zip")
                    Dim newSize As Long = My.Computer.FileSystem.GetFileInfo(dir & ".zip").Length
                    outData = My.Computer.FileSystem.ReadAllBytes(dir & ".zip")
                    RemoveLocalFile(New String() {dir & "." & OutputExtension, dir & ".zip"})
                    ' Renaming to .zip makes UploadOnshapeData send the data in ZIP pack mode.
                    Params("name") = OutputName & ".zip"
                    ' Format with "%" multiplies by 100: a 4,000,000-byte STEP file zipped to
                    ' 1,000,000 bytes shows 1 - 0.25, which is "75%".
                    StatusUpdate(" (" & Format(1 - newSize / origSize, "##%") & " compression)", True)
                End If
                FnPt = 503
                UploadOnshapeData(DirectCast(outData, Byte()), Params)
                FnPt = 504

                FnPt = 510
            ElseIf updateElement AndAlso Not asNewDoc Then
                'locate the element ID
                FnPt = 510
                Dim tempElementID As String = ElementID
                Dim tempDocID As String = DocumentID
                Dim tempWorkspaceID As String = WorkspaceID
                ' Only the element ID is checked. An empty ID stops before any output is built,
                ' while empty document or workspace IDs are passed on as they are.
                Dim Ok As Boolean = ElementID <> ""
                FnPt = 511
                If Not Ok Then
                    FnPt = 519
                    SubmitCurrentErrAsync()
                    MsgBox("Unable to obtain element ID. Please verify the inputs and report if the problem persists.", MsgBoxStyle.Critical, "Error getting ID")
                    Exit Sub
                End If
                'update element ID in tree
                outData = CreateOnshapeOutput(OutputExtension, OutputName)
                FnPt = 512
                ' Having all of docid, workid and elid makes UploadOnshapeData take the
                ' update-existing-element route.
                Params.Add("docid", tempDocID)
                Params.Add("workid", tempWorkspaceID)
                Params.Add("elid", tempElementID)
                UploadOnshapeData(DirectCast(outData, Byte()), Params)
                FnPt = 513
            ElseIf Not asNewDoc AndAlso Not updateElement Then
                'save as new element as in below
                Dim tempDocID As String = DocumentID
                Dim TempWorkspaceID As String = WorkspaceID
                'save as a new element in tree
                FnPt = 521
                outData = CreateOnshapeOutput(OutputExtension, OutputName)
                FnPt = 522
                ' Leaving out elid makes UploadOnshapeData create a new element in the given
                ' document and workspace.
                Params.Add("docid", tempDocID)
                Params.Add("workid", TempWorkspaceID)
                UploadOnshapeData(DirectCast(outData, Byte()), Params)
                FnPt = 523
            End If

        Catch ex As Exception
            ErrEx = ex
            SubmitCurrentErrAsync()
            MsgBox("Error [71a]: " & ex.Message)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' oData starts as an empty Byte array and is passed to the save routine for the extension; its
    ''' value afterwards is returned. Nothing is returned when the user cancels facet extraction or
    ''' the extension is unknown. After an exception, the message 81a is shown and whatever oData
    ''' holds is still returned.
    ''' </summary>
    Private Function CreateOnshapeOutput(ByVal fileExtension As String, ByVal fileName As String) As Object
        FnName = "mainCreateOnshapeOutput"
        Dim oData As Object = New Byte() {}
        Try
            FnPt = 101
            'build file, from specified type
            Select Case fileExtension.ToLower
                Case "stl"
                    FnPt = 110
                    SaveASTL(fileName, oData)
                Case "obj"      ' quads
                    FnPt = 120
                    SaveOBJ(fileName, True, oData)
                Case "dae"
                    FnPt = 130
                    SaveDAE(fileName, oData)
                Case "gdml"
                    FnPt = 140
                    SaveGDML(fileName, oData)
                Case "stp"
                    FnPt = 150
                    ' STEP is the only saver that gets the full name with the extension, plus the
                    ' bare name as a separate argument.
                    SaveSTP(fileName & "." & fileExtension, False, oData, fileName)
                Case "x3d"
                    FnPt = 160
                    SaveX3D(fileName, oData)
                Case "cwf"
                    FnPt = 170
                    SaveCompressedOBJ(fileName, oData)
                Case "vrml", "wrl"
                    FnPt = 180
                    SaveVRML(fileName, oData)
                Case "nas", "bdf", "dat"
                    FnPt = 190
                    ' With only a surface mesh loaded, the user is asked first. OK builds the mesh
                    ' from the facets before saving, and Cancel returns Nothing. In every other
                    ' state SaveNAS runs only when _FELicenseOK is set; otherwise the empty array
                    ' is returned.
                    If _SurfaceMeshLoaded AndAlso Not _VolMeshLoaded Then
                        If MsgBox(LANG.Translate("Export facets to surface mesh", "?"), MsgBoxStyle.OkCancel, LANG.Translate("Extract Facets")) = MsgBoxResult.Ok Then
                            SurfMeshFromFacets()
                            StatusUpdate(LANG.Translate("Created", " ") & VolMesh.Element.Length.ToString & " " & LANG.Translate("facets"), True)
                        Else
                            Return Nothing
                        End If
                        SaveNAS(fileName, oData)
                    ElseIf _FELicenseOK Then
                        SaveNAS(fileName, oData)
                    End If
                Case Else
                    FnPt = 199
                    SubmitCurrentErrAsync()
                    MsgBox(LANG.Translate("Unknown File Extension found. Please enter valid file extensions only"), MsgBoxStyle.Critical, LANG.Translate("Format not supported"))
                    Return Nothing
            End Select
        Catch ex As Exception
            ErrEx = ex
            SubmitCurrentErrAsync()
            MsgBox("Error [81a]: " & ex.Message)
        End Try
        Return oData
    End Function

    ''' <summary>
    ''' The route depends on the keys. name, docid, workid and elid update a blob element. Without
    ''' elid, a new blob element is created. Without docid, a new document is uploaded. Any other
    ''' combination shows an error and returns Nothing. Failure or cancel returns "", and success
    ''' returns the parsed JSON response.
    ''' </summary>
    Private Function UploadOnshapeData(ByRef Data() As Byte, ByVal Params As Generic.Dictionary(Of String, String)) As Object
        FnName = "mainUploadOnshapeData"
        FnPt = 1
        ' One request object, authorised through GetOAuthAccess, is used for whichever route is
        ' chosen.
        Dim request As New OnshapeData.OnshapeRequest(GetOAuthAccess(), "GET")
        Dim returned As Object = Nothing
        Cursor = Cursors.Wait
        StatusUpdate("Uploading Data to Onshape...", True)
        Dim docID As String, workID As String, elID As String, FileName As String
        Dim eRoute As String = ""
        FnPt = 2
        Try
            If Params.ContainsKey("name") AndAlso Params.ContainsKey("docid") AndAlso Params.ContainsKey("workid") AndAlso Params.ContainsKey("elid") Then
                FnPt = 10

                FileName = Params("name")
                docID = Params("docid")
                workID = Params("workid")
                elID = Params("elid")
                eRoute = ""
                ' eRoute is only used to add the URI to the upload-failure message.
                eRoute = "/api/blobelements/d/" & docID & "/w/" & workID & "/e/" & elID & "?"
                FnPt = 11
                'export data to blob element
                request.UpdateBlobElement(Data, docID, workID, elID, FileName, returned, "")
                FnPt = 12
            ElseIf Params.ContainsKey("name") AndAlso Params.ContainsKey("docid") AndAlso Params.ContainsKey("workid") AndAlso Not Params.ContainsKey("elid") Then
                FnPt = 20

                FileName = Params("name")
                docID = Params("docid")
                workID = Params("workid")
                eRoute = "/api/blobelements/d/" & docID & "/w/" & workID & "?"
                FnPt = 21
                'export data to new blob element
                request.UploadNewBlobElement(Data, docID, workID, FileName, returned, "")
                FnPt = 22
            ElseIf Params.ContainsKey("name") AndAlso Not Params.ContainsKey("docid") Then
                FnPt = 30
                'export data to a new part studio
                FileName = Params("name")
                eRoute = "/api/documents/upload"
                FnPt = 31
                Dim packmethod As OnshapeData.PackMode = OnshapeData.PackMode.Octet
                ' Mid from Len-2 takes the last three characters, so "part.zip" gives "zip"; with
                ' Option Compare Text the comparison ignores case. A name shorter than three
                ' characters makes Mid throw, and that error is caught below.
                If Mid(FileName, Len(FileName) - 2).ToLower = "zip" Then packmethod = OnshapeData.PackMode.ZIP
                returned = request.PostFileWebRequest("/api/documents/upload", Data, FileName, packmethod)
                FnPt = 32
            Else
                Cursor = Nothing
                FnPt = 99
                SubmitCurrentErrAsync()
                MsgBox("Error: Insufficient data provided. Please report issue to " & SupportEmail, MsgBoxStyle.Critical, "Error in definition")
                Return Nothing
            End If
        Catch ex As Exception
            Cursor = Nothing
            ErrEx = ex
            SubmitCurrentErrAsync()
            StatusUpdate("Data upload failed [E91a]: " & vbCrLf & ex.Message & vbCrLf & "URI" & eRoute, True)
            ' Leaving the Try with returned still Nothing sends a failed request call to the
            ' [Err0x0] branch below, which returns "".
            Exit Try
        End Try
        If returned Is Nothing Then
            StatusUpdate("Data Upload failed [Err0x0]", True)
            Cursor = Nothing
            Return ""
        End If
        ' The request can return the text sentinels "usrcancel" and "fail"; anything else is
        ' parsed as JSON.
        If returned.ToString = "usrcancel" Then
            StatusUpdate("Data Uploaded cancelled by user", True)
            Cursor = Nothing
            Return ""
        End If
        If returned.ToString = "fail" Then
            StatusUpdate("Data Upload failed", True)
            Cursor = Nothing
            Return ""
        End If
        FnPt = 101
        Dim thisSerial As New OnshapeData.Serializer(returned.ToString)
        FnPt = 102
        Dim eData As Object = thisSerial.JSONData
        FnPt = 103
        Try
            FnPt = 104
            Dim inDic As Generic.Dictionary(Of String, Object) = TryCast(eData, Generic.Dictionary(Of String, Object))
            FnPt = 105
            ' An "id" key in the response counts as success; any other dictionary has each key and
            ' value written to the status log.
            If inDic IsNot Nothing _
            AndAlso inDic.ContainsKey("id") Then
                'updating element, so ignore the ID.  Else, tree update handler will get confused
                FnPt = 110
                StatusUpdate("Data Uploaded successfully", True)
            Else
                FnPt = 120
                StatusUpdate("Data Failed to upload:", True)
                If inDic IsNot Nothing Then
                    'error
                    'List properties.
                    FnPt = 121
                    For Each kvp In inDic
                        StatusUpdate(kvp.Key & " : " & kvp.Value.ToString, True)
                    Next
                End If
            End If
        Catch ex As Exception
            ErrEx = ex
            SubmitCurrentErrAsync()
            MsgBox("Error [A1a]: " & ex.Message)
        End Try

        Cursor = Nothing
        ' The parsed data is returned even when the response had no "id", so callers must check it
        ' themselves.
        Return eData
    End Function

    ''' <summary>
    ''' Steps: export the current model as STEP, upload it as a new document, check that the target
    ''' format is offered, and start a translation. The translation ID is then polled until done,
    ''' and the resulting blob element is written to OutputFileName. Problems found along the way
    ''' are shown in the status line and stop the method without throwing.
    ''' </summary>
    Private Sub TranslateViaOnshape(ByVal OutputFileName As String, ByVal ExtensionFormat As String)
        FnName = "mainTranslateOnshape"
        Dim iErr As Integer = 0
        Try
            FnPt = 999
            Dim returned As Object = Nothing
            Dim Params As New Generic.Dictionary(Of String, String)
            ' Everything before the last dot is rejoined, so "model.v2.igs" gives "model.v2". A
            ' name without a dot leaves extensionPiece empty, and the upload is named ".stp".
            Dim oBits() = My.Computer.FileSystem.GetFileInfo(OutputFileName).Name.Split(".")

            Dim extensionPiece As String = ""
            Dim pieceCt As Integer
            If oBits.Length > 1 Then
                For pieceCt = 0 To oBits.Length - 2
                    If pieceCt > 0 Then extensionPiece &= "."
                    extensionPiece &= oBits(pieceCt)
                Next
            End If
            FnPt = 1
            Params.Add("name", extensionPiece & ".stp")
            returned = CreateOnshapeOutput("stp", extensionPiece)
            ' Only "name" is set, so UploadOnshapeData takes the new-document route.
            Dim uploadOut As Object = UploadOnshapeData(CType(returned, Byte()), Params)
            FnPt = 2
            Dim elementID As String = ""
            Dim DocumentID As String = ""
            Dim cDeskSerial As String = ""
            Dim WorkspaceID As String = ""
            ' Fills the four IDs from the upload response; iErr is shown in the error message if a
            ' later step throws.
            onshapeManager.GetUploadValues(OnshapeData.OnshapeOAuth.OAuthKey, uploadOut, elementID, DocumentID, WorkspaceID, cDeskSerial, iErr)
            FnPt = 3
            If elementID = "" OrElse DocumentID = "" OrElse cDeskSerial = "" OrElse WorkspaceID = "" Then
                StatusUpdate("Upload did not succeed in generating a valid PartStudio item. Please check the data for issues.", True)
                Exit Sub
            End If
            ' cDeskSerial is used as the part studio element ID. List.Contains ignores Option
            ' Compare Text, so the format name must match exactly, including case.
            If Not GetElementExportFormats(DocumentID, cDeskSerial, WorkspaceID).Contains(ExtensionFormat) Then
                StatusUpdate("Export format not supported or file not valid. Please check the data for issues.", True)
                Exit Sub
            End If
            'run the translation
            FnPt = 4
            Params = New Generic.Dictionary(Of String, String)
            Params.Add("formatName", ExtensionFormat)
            Params.Add("partIds", "")
            Dim rqTr As New OnshapeData.OnshapeRequest(OnshapeData.OnshapeOAuth.OAuthKey, "GET")
            Dim returned2 As Object = rqTr.POSTRequest(OnshapeData.OnshapeRequest.Server & "/api/partstudios/d/" & DocumentID &
                                                       "/w/" & WorkspaceID & "/e/" & cDeskSerial & "/translations", Params)
            Dim thisSerial As New OnshapeData.Serializer(returned2.ToString)
            Dim foundData As Object = thisSerial.JSONData
            FnPt = 5
            Dim foundCollection As Generic.Dictionary(Of String, Object) = TryCast(foundData, Generic.Dictionary(Of String, Object))
            ' The translation's "id" replaces elementID and is used below to poll the translation
            ' status.
            If foundCollection Is Nothing OrElse Not foundCollection.TryGetValue("id", foundData) Then
                StatusUpdate("Unable to obtain return data. Please retry or contact " & SupportEmail, True)
                Exit Sub
            Else
                elementID = foundData.ToString
            End If
            If foundCollection Is Nothing OrElse Not foundCollection.TryGetValue("resultElementIds", foundData) Then
                StatusUpdate("Unable to obtain return data. Please retry or contact " & SupportEmail, True)
                Exit Sub
            Else
                ' The first result element ID replaces cDeskSerial and names the blob element that
                ' holds the translated file.
                Dim foundCollect As Object() = TryCast(foundCollection("resultElementIds"), Object())
                If foundCollect Is Nothing OrElse foundCollect.Length = 0 Then
                    StatusUpdate("Unable to obtain return data. Please retry or contact " & SupportEmail, True)
                    Exit Sub
                Else
                    cDeskSerial = foundCollect(0).ToString
                End If
            End If
            'now we have all we need to download, wait until translation is done
            FnPt = 6
            Dim ct As Integer = 0, bGoodToGo As Boolean = False
            ' Each pass waits 2 seconds, and ct runs from 0 to 600, so there are at most 601
            ' polls, about 20 minutes. The loop ends early when requestState equals "done",
            ' ignoring case.
            Do
                Dim rqTrDn As New OnshapeData.OnshapeRequest(OnshapeData.OnshapeOAuth.OAuthKey, "GET")
                returned2 = rqTrDn.GETObjectData(OnshapeData.OnshapeRequest.Server & "/api/translations/" & elementID)
                thisSerial = New OnshapeData.Serializer(returned2.ToString)
                foundCollection = TryCast(thisSerial.JSONData, Generic.Dictionary(Of String, Object))
                If foundCollection Is Nothing Then
                    ' Handles a response that is a JSON array by using its first item; a response
                    ' that is neither a dictionary nor an array throws here and is caught below.
                    foundCollection = TryCast(DirectCast(thisSerial.JSONData, Object())(0), Generic.Dictionary(Of String, Object))
                End If
                If foundCollection IsNot Nothing AndAlso
                    foundCollection.TryGetValue("requestState", foundData) Then
                    If foundData.ToString.ToLower = "done" Then bGoodToGo = True : Exit Do
                End If
                Thread.Sleep(2000)
                ct += 1
            Loop While ct <= 600 AndAlso Not bGoodToGo   'wait up to 20 min
            FnPt = 7
            If Not bGoodToGo Then
                MsgBox("Translation timed out. Please download file manually (use the Import function)")
                Exit Sub
            End If
            Dim rqGEt As New OnshapeData.OnshapeRequest(OnshapeData.OnshapeOAuth.OAuthKey, "GET")
            returned2 = rqGEt.GETObjectData(OnshapeData.OnshapeRequest.Server & "/api/blobelements/d/" & DocumentID &
                                            "/w/" & WorkspaceID & "/e/" & cDeskSerial)
            FnPt = 8
            ' The blob's text is converted back to bytes with SysEncoding. FileMode.Create
            ' replaces any existing file, and WriteThrough writes straight to disk.
            Dim oldBytes() As Byte = SysEncoding.GetBytes(returned2.ToString)
            Dim ioStream As New FileStream(OutputFileName, FileMode.Create,
                        FileSystemRights.WriteData, FileShare.None, oldBytes.Length, FileOptions.WriteThrough)
            ioStream.Write(oldBytes, 0, oldBytes.Length)
            ioStream.Close()
            ioStream.Dispose()
            FnPt = 9
            StatusUpdate("Wrote " & Format(oldBytes.Length, "###,###,###,###,###,###") & " bytes", True)
            oldBytes = Nothing
        Catch ex As Exception
            ErrEx = ex
            SubmitCurrentErrAsync()
            ' FnPt and iErr in the message show which step failed.
            StatusUpdate("Error {" & FnPt.ToString & "," & iErr.ToString & "}" & ex.Message & vbCrLf & " Please report to " & SupportEmail, True)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' The response is read as a JSON array; each dictionary entry with a "name" adds that name to
    ''' the list. A response that is not an array throws at DirectCast, and the method then returns
    ''' the names gathered so far.
    ''' </summary>
    Private Function GetElementExportFormats(ByVal DocumentID As String, ByVal ElementID As String, ByVal WorkspaceID As String) As List(Of String)
        FnName = "mainGetOnshapeExportFormats"
        Dim eList As New List(Of String)
        Try
            FnPt = 701
            'https://xxx.onshape.com/api/partstudios/d/{{did}}/w/{{wid}}/e/{{eid}}/translationformats?checkContent=true
            Dim rqTr As New OnshapeData.OnshapeRequest(OnshapeData.OnshapeOAuth.OAuthKey, "GET")
            Dim returned As Object = rqTr.GETObjectData(OnshapeData.OnshapeRequest.Server & "/api/partstudios/d/" & DocumentID &
                                                     "/w/" & WorkspaceID & "/e/" & ElementID & "/translationformats?checkContent=true")
            Dim thisSerial As New OnshapeData.Serializer(returned.ToString)
            Dim JSONData() As Object = DirectCast(thisSerial.JSONData, Object())
            FnPt = 702
            For Each kvp As Object In JSONData

                Dim iDic As Generic.Dictionary(Of String, Object) = TryCast(kvp, Generic.Dictionary(Of String, Object))
                If iDic IsNot Nothing Then
                    Dim foundData As Object = Nothing
                    If iDic.TryGetValue("name", foundData) Then eList.Add(foundData.ToString)
                End If
            Next
            FnPt = 703
        Catch ex As Exception
            ErrEx = ex
            SubmitCurrentErrAsync()
            MsgBox("Error [B1a]: " & ex.Message)
        End Try

        Return eList
    End Function

    ''' <summary>
    ''' Adds a trailing separator when the path has none, so "/tmp" becomes "/tmp/", and callers can
    ''' append a file name directly. AppPath is used if GetTempPath fails. If the result is empty,
    ''' Mid throws, and "c:/temp/" is used.
    ''' </summary>
    Private Function getTempFolder() As String
        Dim outFolder As String = ""
        Try
            outFolder = IO.Path.GetTempPath
        Catch ex As Exception
            outFolder = AppPath
        End Try
        Try

            If Mid(outFolder, Len(outFolder)) <> "/" AndAlso Mid(outFolder, Len(outFolder)) <> "\" Then outFolder &= "/"
        Catch ex As Exception
            If outFolder = "" Then outFolder = "c:/temp/"
        End Try
        Return outFolder
    End Function
    ''' <summary>
    ''' Append is False, so any existing file with this name is overwritten.
    ''' </summary>
    Private Sub GenerateLocalFile(data() As Byte, FileName As String)
        My.Computer.FileSystem.WriteAllBytes(FileName, data, False)
    End Sub

End Class

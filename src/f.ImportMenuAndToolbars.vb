' Enables and dims toolbar and menu controls according to two license flags, and runs a multi-file
' import that loads geometry into the window's shared Bodies, Edges, Vertices and VolMesh arrays.
' adjustToolbars sets IsEnabled first and Opacity second for the same controls, so a control
' locked by _DesignLicenseOK or _FELicenseOK is both disabled and dimmed. mnuImport takes file
' names from the menu, the append button or a command tuple. It loads each file through
' FileImportSelection, then either initialises the fresh data or merges it with a snapshot of what
' was loaded before. After the loop it runs FileImportPost once, followed by the optional normal
' checks and decimation chosen by INI keys. Option Compare Text makes every string = comparison
' here case-insensitive, so an extension of "gdml" matches "GDML".
Option Compare Text

Imports System.ComponentModel
Imports System.Object
Imports System.Runtime.Serialization.Formatters.Binary 'used to deep copy so that its not a reference because vb.net is stupid
Imports System.Windows
Imports System.Windows.Interop
Imports System.Xaml
Imports LogicNP.CryptoLicensing

Imports System.Windows.Media.Media3D
Imports System.Windows.Controls

Partial Public Class f
    Inherits System.Windows.Window

    '' over-use of arrays - Vertices would be better as a hash table
    '' note that VB.Net passes arrays by reference, so entries here will affect the parent data too
    '' so, functions  need to be specific about using by value and by reference
    '' for the array of bodies, the first index is always the body to be accessed
    '' for Edges and Vertices, the first index is normally the Place or Index value
    '' those values, and others are by reference if you have .net, and by value if you have _net
    ''    but in either case, after updating a data structure first update the Checksums on all affected data

    'to store the licensing key.


    Private Function LicenseCheckForFeature(ByVal feature As LicenseFeatures) As Boolean
        ' Returns True only when the license stored for the current user has Valid status and
        ' contains the requested feature. Each of the two failing cases shows its own message box
        ' and returns False, so callers need only test the result.
        AppErrs.FnName = "mainWindowLicCheckForFeat"

        Dim result As Boolean = False
        Dim lic As CryptoLicense = New CryptoLicense()

        lic.StorageMode = LicenseStorageMode.CurrentUser
        lic.Load()
        ' The validation key is assigned after Load and before Status is read.
        lic.ValidationKey = validationKey

        If lic.Status <> LicenseStatus.Valid Then
            System.Windows.MessageBox.Show("License Check Failed.  If you feel it failed in error, please send an email to licensing@company.example explaining the situation")
        ElseIf Not lic.IsFeaturePresentEx(feature, True) Then
            System.Windows.MessageBox.Show("Please upgrade your license to use this feature")
        Else
            result = True
        End If

        Return result
    End Function


    ''' <summary>
    ''' Both passes read the same two flags, so call this again whenever _DesignLicenseOK or
    ''' _FELicenseOK changes; the enabled state and the dimming only match if both run.
    ''' </summary>
    Public Sub adjustToolbars()
        adjustButtons()
        adjustButtonOpacity()
    End Sub

    Private Sub adjustButtons()
        AppErrs.FnName = "mainWindAdjustButtons"
        BtnCombineFeatures.IsEnabled = _DesignLicenseOK
        BtnRemDegenerates.IsEnabled = _DesignLicenseOK
        BtnQueryFeatures.IsEnabled = _DesignLicenseOK
        BtnCheckNormals.IsEnabled = _DesignLicenseOK
        BtnFlipNormals.IsEnabled = _DesignLicenseOK
        BtnPatchHoles.IsEnabled = _DesignLicenseOK
        BtnZipVerts.IsEnabled = _DesignLicenseOK
        BtnZipEdges.IsEnabled = _DesignLicenseOK
        BtnInflateSurface.IsEnabled = _DesignLicenseOK
        BtnLaunchFixer.IsEnabled = _DesignLicenseOK
        BtnLaunchDecimate.IsEnabled = _DesignLicenseOK
        btnOnshapeManager.IsEnabled = _DesignLicenseOK
        ' This import item needs the design license and is also kept off in a demo build, while
        ' its export counterpart below needs only the license.
        Menu_ImportOnshape.IsEnabled = _DesignLicenseOK AndAlso Not _DEMO_ONLY_
        Menu_ExportOnshape.IsEnabled = _DesignLicenseOK
        Tool_TransformTranslate.IsEnabled = _DesignLicenseOK
        Tool_TransformRotate.IsEnabled = _DesignLicenseOK
        Tool_TransformScale.IsEnabled = _DesignLicenseOK
        Tool_TransformDynamic.IsEnabled = _DesignLicenseOK

        ' From here on, the controls follow the FE license flag instead of the design flag.
        BtnExtractSurfaces.IsEnabled = _FELicenseOK
        BtnSurfacesFromMesh.IsEnabled = _FELicenseOK
        BtnMeshInfo.IsEnabled = _FELicenseOK
        BtnMeshGetSurfMesh.IsEnabled = _FELicenseOK
        mnu_OffsetShellElements.IsEnabled = _FELicenseOK
        mnu_DelVertexAndElements.IsEnabled = _FELicenseOK
        mnu_reorderVolMesh.IsEnabled = _FELicenseOK
        mnu_InflateVolMesh.IsEnabled = _FELicenseOK
        BtnDeleteSurfaceMesh.IsEnabled = _FELicenseOK
        BtnDeleteVolMesh.IsEnabled = _FELicenseOK
        BtnRemoveUnusedVolVerts.IsEnabled = _FELicenseOK
        BtnCheckNegVols.IsEnabled = False
        BtnRotateVolVerts.IsEnabled = _FELicenseOK
        BtnTransVolVerts.IsEnabled = _FELicenseOK
        BtnScaleVolVerts.IsEnabled = _FELicenseOK



    End Sub

    Private Sub adjustButtonOpacity()

        AppErrs.FnName = "mainWindAdjuButtonOp"

        Dim trueOpacity As Double = 1.0
        ' IIf evaluates both values and returns an Object, which becomes a Double when assigned to
        ' Opacity; disabled controls are drawn at 30 percent.
        Dim falseOpacity As Double = 0.3 ''tweak this value if it looks too subtle or too obvious

        BtnCombineFeatures.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        BtnRemDegenerates.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        BtnQueryFeatures.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        BtnCheckNormals.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        BtnFlipNormals.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        BtnPatchHoles.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        BtnZipVerts.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        BtnZipEdges.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        BtnInflateSurface.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        BtnLaunchFixer.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        BtnLaunchDecimate.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        Tool_TransformTranslate.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        Tool_TransformRotate.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        Tool_TransformScale.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)
        Tool_TransformDynamic.Opacity = IIf(_DesignLicenseOK, trueOpacity, falseOpacity)

        BtnExtractSurfaces.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        BtnSurfacesFromMesh.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        BtnMeshInfo.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        BtnMeshGetSurfMesh.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        mnu_OffsetShellElements.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        mnu_DelVertexAndElements.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        mnu_reorderVolMesh.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        mnu_InflateVolMesh.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        BtnDeleteSurfaceMesh.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        BtnDeleteVolMesh.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        BtnRemoveUnusedVolVerts.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        BtnCheckNegVols.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        BtnRotateVolVerts.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        BtnTransVolVerts.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
        BtnScaleVolVerts.Opacity = IIf(_FELicenseOK, trueOpacity, falseOpacity)
    End Sub

    ''' <summary>
    ''' Handles both the import menu and the append button, and can also be called with CommandNames
    ''' holding a Tuple of (file names, button flag) to import without a dialog. isInProcess stays
    ''' True while it runs and is reset on each return path.
    ''' </summary>
    Private Sub mnuImport(ByVal sender As Object, ByVal s As RoutedEventArgs, Optional ByVal CommandNames As Object = Nothing) Handles Menu_Import.Click, BtnAppendImport.Click

        isInProcess = True

        SetCulture(AppCulture)

        AppErrs.FnName = "mainImport"
        ' A demo build returns before the wait cursor is set, so nothing is imported.
        If _DEMO_ONLY_ Then
            isInProcess = False
            Return
        End If

        Cursor = System.Windows.Input.Cursors.Wait
        ' When appendData is True, new files are merged with earlier data; when useAppend is True,
        ' the next good file starts fresh through InitLoadedData instead of being merged.
        Dim useAppend As Boolean = False
        Dim appendData As Boolean = False
        AppErrs.FnPt = 1001

        Dim useFileNames() As String

        Dim tBodies() As BodyGeom = Nothing 'array containing data for each body
        Dim tEdges() As EdgeGeom = Nothing '' storage for the edge information
        Dim tVertices() As Vertex = Nothing '' vertices, and all its scalar data, 1st ix 0-N

        If Not CommandNames Is Nothing Then

            If Not (_DesignLicenseOK OrElse _FELicenseOK) Then
                isInProcess = False
                Return
            End If

            '' add filenames if they exist to list
            Dim vcData As Tuple(Of List(Of String), Boolean) = CType(CommandNames, Tuple(Of List(Of String), Boolean))
            ' The CType above throws if CommandNames holds any other type.
            Dim argList As New List(Of String)(vcData.Item1)

            ' An empty name list restores the cursor and returns.
            If argList.Count = 0 Then
                Cursor = Nothing
                isInProcess = False
                Return
            End If


            ' With the flag set and bodies already loaded, the files are merged into them;
            ' otherwise merging depends only on the file count, which is settled below.
            If vcData.Item2 Then '' from onshape button

                If Not (Bodies Is Nothing) Then
                    appendData = True
                End If
                useAppend = False
            Else
                appendData = False
                useAppend = False
            End If

            ReDim useFileNames(argList.Count - 1)
            argList.CopyTo(useFileNames)
            useFileNames = CheckFileNameExtension(True, _FELicenseOK, useFileNames, False).Clone
        Else
            ' Without command input, only the append button merges into loaded bodies; the menu
            ' item leaves appendData False and lets FileImportPre supply the names.
            If sender.Equals(BtnAppendImport) Then
                If Not (Bodies Is Nothing) Then
                    appendData = True
                End If
                useAppend = False
            End If
            useFileNames = FileImportPre()
        End If

        AppErrs.FnPt = 1002
        ' Nothing means no names were chosen, so it returns quietly, while an empty array is
        ' reported as an invalid file.
        If useFileNames Is Nothing Then
            Cursor = Nothing
            isInProcess = False
            Return
        End If


        If useFileNames.Length = 0 Then
            Cursor = Nothing
            StatusUpdate(LANG.Translate("File does not appear to be valid", "."), True)
            isInProcess = False
            Return
        End If

        AppErrs.FnPt = 1003
        tBodies = Nothing
        tEdges = Nothing
        tVertices = Nothing

        ' Example: importing two files from the menu into an empty session gives appendData False,
        ' so useAppend becomes True and appendData then becomes True. File 0 goes through
        ' InitLoadedData; file 1 sets useAppend False, snapshots file 0's arrays and merges
        ' through AppendGlobalData.
        If _DesignLicenseOK OrElse _FELicenseOK Then

            If Not appendData Then
                useAppend = True
            End If

            If useFileNames.Length > 1 OrElse appendData Then
                appendData = True
            Else
                appendData = False
            End If

        End If

        AppErrs.FnPt = 1004
        Dim iCountOKFiles As Integer = 0
        For iCounter As Integer = 0 To useFileNames.Length - 1

            ' A missing file and a file under 10 bytes are both reported as empty, logged in
            ' _fileIOerrors and skipped without counting toward iCountOKFiles.
            If My.Computer.FileSystem.FileExists(useFileNames(iCounter)) Then
                If My.Computer.FileSystem.GetFileInfo(useFileNames(iCounter)).Length < 10 Then
                    StatusUpdate(LANG.Translate("File", " ") &
                                    useFileNames(iCounter) & vbCrLf & " " &
                                    LANG.Translate("appears to be empty. Skipping", "."), True)
                    _fileIOerrors += "empty" & vbCrLf
                    Continue For
                End If
            Else
                StatusUpdate(LANG.Translate("File", " ") &
                                    useFileNames(iCounter) & vbCrLf & " " &
                                    LANG.Translate("appears to be empty. Skipping", "."), True)
                _fileIOerrors += "empty" & vbCrLf
                Continue For
            End If

            AppErrs.FnPt = 1005
            ' Once one file has loaded, every later file is merged rather than started fresh.
            If iCounter > 0 AndAlso iCountOKFiles > 0 Then
                useAppend = False
            End If
            ' Before each merged file, the current arrays are cloned into the t arrays; if a
            ' failed file left Bodies Nothing, the globals are refilled from the last snapshot
            ' instead.
            If appendData AndAlso useAppend = False Then
                If Bodies IsNot Nothing Then
                    tBodies = Bodies.Clone
                    tEdges = Edges.Clone
                    tVertices = Vertices.Clone
                ElseIf tBodies IsNot Nothing Then
                    Bodies = tBodies.Clone
                    Edges = tEdges.Clone
                    Vertices = tVertices.Clone
                End If
            End If

            AppErrs.FnPt = 1006
            'use these flags in order to keep track of any self-loops or overused edge problems with files
            GetFileIDNames(useFileNames(iCounter))

            ' Bodies and VolMesh are cleared so that the import fills them with this file's data
            ' only; earlier data survives only in the t arrays.
            VolMesh = Nothing
            Bodies = Nothing
            AppErrs.FnPt = 1007
            AppErrs.FnName = "fileImportSelection"

            Dim retCode As Integer = FileImportSelection(useFileNames(iCounter)) '' retCode=0 can't import; 1=surface import; 2=SurfaceMesh import; 3=VolumeMesh io
            ' When a snapshot exists, codes 0 and 1 put it back as the loaded data and set
            ' useAppend True, so this file is not merged and, for code 1, InitLoadedData runs on
            ' the restored arrays. Code 0 is then logged as invalid and skipped.
            If retCode < 2 Then
                If tBodies IsNot Nothing Then
                    Bodies = tBodies
                    Edges = tEdges
                    Vertices = tVertices
                    useAppend = True
                End If
                If retCode < 1 Then
                    StatusUpdate(LANG.Translate("File does not appear to be valid", "."), True)
                    _fileIOerrors += "invalid" & vbCrLf
                    Continue For
                End If
            Else
                If retCode = 2 Then
                    _SurfaceMeshLoaded = True
                ElseIf retCode = 3 Then
                    _VolMeshLoaded = True
                End If
            End If
            AppErrs.FnPt = 1008
            CurrentTitleBase = AppName & "   - " & UseFileName '' for DOS scripting program
            Title = CurrentTitleBase

            AppErrs.FnPt = 1009
            If _VolMeshLoaded Then
                'Buggy bug fix: remove empty volmesh entires
                RemoveEmptyVolMeshEntries()
            End If

            AppErrs.FnPt = 1010

            If appendData AndAlso useAppend = False Then
                ' Only GDML files pass True as the final AppendGlobalData argument.
                If GetFileNameExtension(useFileNames(iCounter)) = "GDML" Then
                    AppendGlobalData(tBodies, tEdges, tVertices, True)
                Else
                    AppendGlobalData(tBodies, tEdges, tVertices, False)
                End If

            ElseIf Not Bodies Is Nothing Then
                InitLoadedData()
            End If

            AppErrs.FnPt = 1011
            ' MTL colours are applied only for load behavior 1, while overused edges are fixed
            ' after every file that gets this far.
            If CFG.LoadBehavior = 1 Then
                ApplyMTLColors()
            End If
            FixOverusedEdges()

            Dim bolVal As Boolean

            Try
                ' When the Run_ErrorCheck key exists, it alone decides, and True runs the wizard
                ' after every file. Without it, the wizard runs only after the last file with
                ' bodies and _SurfaceMeshLoaded set, in full mode for "auto" and in "basic" mode
                ' otherwise.
                If INI.TryGet("Run_ErrorCheck", bolVal) Then
                    AppErrs.FnPt = 1012
                    If bolVal Then
                        RunImportAnalysisWizard(Me, Nothing)
                    End If
                Else
                    AppErrs.FnPt = 1013
                    If CFG.StartupErrorWiz.ToLower = "auto" And _SurfaceMeshLoaded Then
                        If iCounter = useFileNames.Length - 1 AndAlso Not (Bodies Is Nothing) Then
                            RunImportAnalysisWizard(Me, Nothing)
                        End If
                    Else
                        If _SurfaceMeshLoaded AndAlso iCounter = useFileNames.Length - 1 AndAlso Not (Bodies Is Nothing) Then
                            RunImportAnalysisWizard("basic", Nothing)
                        End If
                    End If
                End If

                AppErrs.FnPt = 1015

            Catch ex As Exception
                ' A wizard exception is reported here, and the loop still counts the file and
                ' moves on.
                ErrorHandling(ex.Message, "ErrorWizInit", ex)

            End Try
            iCountOKFiles += 1
        Next

        'added before because some functions use these and can't right now.
        'need to figure those out, and when by design, then call the func after that
        'but putting this into the import next
        AppErrs.FnPt = 1018
        ' FileImportPost runs once for the whole batch, not per file.
        FileImportPost(UseFileBaseName)

        AppErrs.FnPt = 1050
        Dim strErrChk As String = ""
        ' Normals are checked only when no error window is open or loading and the Run_NormalFix
        ' key exists.
        If Not _errWindowLoading AndAlso _errWindow Is Nothing AndAlso INI.TryGet("Run_NormalFix", strErrChk) Then
            If strErrChk.ToLower = "true" OrElse strErrChk.ToLower = "auto" Then '' true=always force; false=never do; auto=when checkNormals says they should be continous
                If strErrChk.ToLower = "true" Then
                    CheckNormals()
                Else
                    If SimpleNormalContinuityCheck() Then
                        CheckNormals()
                    End If
                End If
            End If
        End If

        AppErrs.FnPt = 1060
        ' A summary count is shown only for batches with more than one good file.
        If iCountOKFiles > 1 Then
            StatusUpdate(LANG.Translate("Processed", " ") & iCountOKFiles.ToString & " " &
                LANG.Translate("Files"), True)

        End If
        AppErrs.FnPt = 1061
        Cursor = Nothing

        '' running Decimate near the end of a file import makes much more sense
        '' mainnly because the code has a pretty solid idea where a pseudocylinder is
        '' on side walls with significant to moderate taper.

        Dim strRunDec As String = ""

        ' A Run_Decimate value of "true" always opens the decimate tool, and any other value
        ' starting with "f" except "false" is a feature threshold. Example: "f 500" gives " 500"
        ' from the second character, 500 once spaces are removed, and the tool opens when all
        ' bodies together hold at least 500 features.
        If _errWindow Is Nothing AndAlso INI.TryGet("Run_Decimate", strRunDec) Then
            If strRunDec.ToLower = "true" Then ''do it every time, no exceptions are made!
                AppErrs.FnPt = 1062
                LaunchDecimateTool()

            ElseIf strRunDec.ToLower <> "false" AndAlso Mid(strRunDec.ToLower, 1, 1) = "f" Then

                AppErrs.FnPt = 1063
                '' FileOpt already checked that it exists
                '' find out how many features there are in the model
                If Bodies Is Nothing Then
                    isInProcess = False
                    Return
                End If
                Dim iTotalFeat As Integer = 0
                For ibody As Integer = 0 To Bodies.Length - 1
                    iTotalFeat += Bodies(ibody).Feature.Length
                Next

                Dim maxFeats As Integer
                ' A value that does not parse after the first character leaves decimation off.
                If Integer.TryParse(Mid(strRunDec, 2).Replace(" ", ""), maxFeats) Then
                    If maxFeats <= iTotalFeat Then
                        LaunchDecimateTool()
                    End If
                End If
            End If
        End If
        isInProcess = False

        AppErrs.FnPt = 1099

        ' The material and group dictionaries are dropped once the import is complete.
        objMTLDict = Nothing
        objGrpDict = Nothing

    End Sub

End Class

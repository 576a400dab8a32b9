' Handles the toolbar commands that check and repair loaded geometry. The error wizard gathers
' issue lists from GetIssueLocations and CheckForOverlaps into _geomIssues and counts them with
' GenerateIssueArrows. It then either opens windowErrWiz or, when _CLcmd is set for a command-line
' run, prints a summary. The fixer reuses or refreshes _geomIssues to preselect the affected
' bodies and hands the chosen bodies to windowFixer2. It then rebuilds the model from the
' untouched bodies plus the fixer output and reruns the wizard. The other handlers gate smaller
' tools on the loaded-data and license flags, and record AppErrs.FnName/FnPt breadcrumbs so that
' error reports show how far they got; Option Compare Text makes string = and <> comparisons
' case-insensitive.
Option Compare Text

Imports Microsoft.Win32
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports LogicNP.CryptoLicensing

Partial Public Class f
    Inherits Window

#Region " Declarations"

    ' Data Object. Can be extracted from IGES, STEP, or STL.  Will be converted to just an STL at export
    ' Each body should end up with a unique Feature, surface, and edges array

    ' command line processing

#End Region

#Region " Error Wizard"
    ''' <summary>
    ''' The sender picks which user step is logged and, further down, whether the overlap pass runs.
    ''' An e of Nothing marks a call from code, which lets a clean result finish silently without
    ''' opening the window.
    ''' </summary>
    Private Sub RunImportAnalysisWizard(sender As Object, e As RoutedEventArgs) Handles BtnErrorWizard.Click, ErrWizard.Click
        If sender.Equals(MainWindow) Then
            AppErrs.UserSteps.Add("tlbImportAnalysisWizRun")
        Else
            AppErrs.UserSteps.Add("tlbImportAnalysisWizClick")
        End If
        SetCulture(AppInfo.AppCulture)  ' make sure we are using localization settings
        ' FnName and FnPt are progress breadcrumbs for error reporting; FnName is set again after
        ' each call so the breadcrumb names this routine even if a callee set its own name.
        AppErrs.FnName = "ErrWiz"
        AppErrs.FnPt = 100
        ' Without geometry there is nothing to analyse, so the routine stops before
        ' _errWindowLoading is raised.
        If Not _SurfaceMeshLoaded Then
            MsgBox(LANG.Translate("Please load geometry first", "."), MsgBoxStyle.Critical, LANG.Translate("Nothing to check"))
            Return
        End If

        ' command line processing:
        If _CLcmd IsNot Nothing Then
            If _CLverbosity >= 1 Then
                _CLcmd.WriteLine("Checking Data integrity...")
            End If
        End If

        AppErrs.FnName = "ErrWiz"
        AppErrs.FnPt = 1000
        ' _errWindowLoading stays True until the silent no-issue exit or the end of the routine
        ' clears it.
        _errWindowLoading = True
        Dim Edges() As IntegerArrayList
        Dim CheckPiercedCFG As Boolean      ' indicates the CFG value during checking
        Edges = GetIssueLocations()
        AppErrs.FnName = "ErrWiz"
        AppErrs.FnPt = 2000
        ' A fresh 125-slot array replaces the previous results, so stale issues don't survive when
        ' GetIssueLocations returns Nothing. Otherwise a shallow clone of its array is kept, so
        ' both arrays share the same list objects.
        _geomIssues = New IntegerArrayList(124) {}
        If Edges IsNot Nothing Then _geomIssues = DirectCast(Edges.Clone, IntegerArrayList())
        AppErrs.FnName = "ErrWiz"
        AppErrs.FnPt = 3000
        ' AndAlso binds tighter than OrElse, so the overlap pass runs in two cases: pierced
        ' checking is not "yes" and the startup wizard is "auto", or a sender is given whose
        ' ToString is not "basic".
        If CFG.CheckPierced.ToLower <> "yes" AndAlso CFG.StartupErrorWiz.ToLower = "auto" OrElse sender IsNot Nothing AndAlso sender.ToString <> "basic" Then ' only run if not previously done
            ' Generate Listing of Edge Overlaps
            AppErrs.FnName = "ErrWiz"
            AppErrs.FnPt = 4000
            Dim ListBar As IntegerArrayList()
            ' ListBar index 4 holds the overlap results and index 104 their location codes, the
            ' same pairing of list i with slot 100+i that the fixer reads.
            ListBar = CheckForOverlaps() ' Calculates overlaps and displays same
            AppErrs.FnName = "ErrWiz"
            AppErrs.FnPt = 5000
            ' Slots 4 and 104 are replaced only when the overlap pass found something, so an empty
            ' result leaves the GetIssueLocations lists in place.
            If (ListBar(4).AL IsNot Nothing) AndAlso (ListBar(4).AL.Count > 0) Then
                If Edges Is Nothing Then
                    ' When GetIssueLocations found nothing, a 105-slot array (indices 0 to 104) of
                    ' empty lists is built, so that only slots 4 and 104 carry data and no slot is
                    ' Nothing.
                    Edges = New IntegerArrayList(104) {}
                    For i = 0 To Edges.Length - 1
                        Edges(i) = New IntegerArrayList
                    Next
                End If
                Edges(4) = ListBar(4)
                Edges(104) = ListBar(104)
                _geomIssues = DirectCast(Edges.Clone, IntegerArrayList())
            End If
            ' Marks the stored issues as current, which lets tlbLaunchFixer reuse them instead of
            ' recomputing.
            _geomIssuesNeedsUpdating = False
        ElseIf sender.ToString.ToLower = "basic" Then
            ' A "basic" sender skips the overlap pass, but the existing issues still count as
            ' current.
            _geomIssuesNeedsUpdating = False
        End If
        AppErrs.FnName = "ErrWiz"
        AppErrs.FnPt = 10000
        Dim ErrCounter As Integer
        CheckPiercedCFG = False
        AppErrs.FnName = "ErrWiz"
        AppErrs.FnPt = 10001
        ' STEP 4: Generate Listing of Arrows for Edge Overlaps and Pierced Faces (Piercing overrides Congruency/Overlapping Edges)
        If Edges IsNot Nothing Then
            CheckPiercedCFG = False
            ' The count returned by GenerateIssueArrows drives the header text, the _fileIOerrors
            ' lines and whether a window appears; with no issue array the count is zero.
            ErrCounter = GenerateIssueArrows(Edges)
        Else
            ErrCounter = 0
        End If
        AppErrs.FnName = "ErrWiz"
        AppErrs.FnPt = 10002
        ' check normals continuity
        Dim NormalsSeemOK As Boolean = SimpleNormalContinuityCheck()
        AppErrs.FnName = "ErrWiz"
        AppErrs.FnPt = 10003
        ' Display Listing of Arrows for Edge Overlaps and Pierced Faces 
        If _CLcmd Is Nothing Then
            ' Only the interactive path builds windowErrWiz. Its events route indicator sizing,
            ' closing, fixer launch and indicator toggling back to this window.
            _errWindow = New windowErrWiz(LANG, ErrorMarkers)   'displays the window which lists all errors
            _errWindow.Owner = Me
            AddHandler _errWindow.IndicatorSizeChanged, AddressOf ErrIndicatorSizeChanged
            AddHandler _errWindow.WindowClosed, AddressOf ErrWindowClosed
            AddHandler _errWindow.LauchFixer, AddressOf ErrFixerLaunch
            AddHandler _errWindow.ToggleIndicators, AddressOf ToggleErrIndicator
            AppErrs.FnName = "ErrWiz"
            AppErrs.FnPt = 10004
            ' Header wording depends on the count: a singular text for exactly one error, and a
            ' plural text with the number otherwise. Each branch also appends to _fileIOerrors;
            ' for example, ErrCounter 3 gives "File Imported, 3 Errors detected" before
            ' translation and appends "3errors".
            If ErrCounter > 0 Then
                If CheckPiercedCFG Then
                    _errWindow.Header = LANG.Translate("File Imported, more than", " ") + ErrCounter.ToString + " " + LANG.Translate("unique Errors detected (only first", " ") + ErrCounter.ToString + " " + LANG.Translate("displayed", ")")
                    _fileIOerrors &= ErrCounter.ToString + "errors" + vbCrLf
                    _errWindow.FixerAvailable = _DesignLicenseOK
                ElseIf ErrCounter = 1 Then
                    _errWindow.Header = LANG.Translate("File Imported, 1 Error detected")
                    _fileIOerrors &= "1error" & vbCrLf
                    _errWindow.FixerAvailable = _DesignLicenseOK
                Else
                    _errWindow.Header = LANG.Translate("File Imported", ", ") + ErrCounter.ToString + " " + LANG.Translate("Errors detected")
                    _fileIOerrors &= ErrCounter.ToString + "errors" + vbCrLf
                    _errWindow.FixerAvailable = _DesignLicenseOK
                End If
            Else
                _errWindow.Header = LANG.Translate("File Loaded, No Errors detected")
                ' FixerAvailable follows _DesignLicenseOK in every branch, so the wizard's fixer
                ' button matches the flag that tlbLaunchFixer checks before it does anything.
                _errWindow.FixerAvailable = _DesignLicenseOK
            End If
            AppErrs.FnName = "ErrWiz"
            AppErrs.FnPt = 10005
            If NormalsSeemOK = True Then
                StatusUpdate(LANG.Translate("Normal Vectors appear inconsistent", "."), True)
                _fileIOerrors &= ErrCounter.ToString + "normals" & vbCrLf
            End If

            ' With no issues and e Nothing, as when the fixer reruns this routine, the window is
            ' dropped unshown and only the status bar reports the result. The loading flag must
            ' therefore be cleared here before the early return.
            If ErrCounter = 0 AndAlso e Is Nothing Then
                _errWindow = Nothing
                StatusUpdate(LANG.Translate("No issues detected", "."), True)
                _errWindowLoading = False
                Return
            Else
                ' When the user asked for the check, the window opens even with zero issues, so
                ' they get an explicit confirmation.
                If ErrCounter = 0 Then
                    _errWindow.Header = LANG.Translate("Data checked, no issues detected")
                    _errWindow.FixerAvailable = _DesignLicenseOK
                Else
                    StatusUpdate(LANG.Translate("Issues detected", "."), True)
                    _fileIOerrors &= "issues" & vbCrLf
                End If
                _errWindow.Show()
                _errWindow.UpdateData()
                AppErrs.FnName = "ErrWiz"
                AppErrs.FnPt = 11000
            End If
        Else
            ' In command-line mode no window is created. Verbosity 0 prints nothing, and levels 1
            ' to 3 print the same one-line result.
            Select Case _CLverbosity
                Case 0
                    ' none
                Case 1
                    If ErrCounter = 0 Then
                        _CLcmd.WriteLine(LANG.Translate("No issues detected", "."))
                    Else
                        _CLcmd.WriteLine(LANG.Translate("Issues detected", "."))
                    End If
                Case 2
                    If ErrCounter = 0 Then
                        _CLcmd.WriteLine(LANG.Translate("No issues detected", "."))
                    Else
                        _CLcmd.WriteLine(LANG.Translate("Issues detected", "."))
                    End If
                Case 3
                    If ErrCounter = 0 Then
                        _CLcmd.WriteLine(LANG.Translate("No issues detected", "."))
                    Else
                        _CLcmd.WriteLine(LANG.Translate("Issues detected", "."))
                    End If
            End Select
        End If
        AppErrs.FnName = "ErrWiz"
        AppErrs.FnPt = 9
        ' Marks the end of the wizard build on both the window path and the command-line path.
        _errWindowLoading = False
    End Sub
#End Region

#Region " Fixer"
    ''' <summary>
    ''' Refreshes adjacency and issue lists and lets the user pick bodies, optionally
    ''' deconsolidating first. It then runs windowFixer2 on the picked bodies and rebuilds the whole
    ''' model from the untouched bodies plus the fixer output.
    ''' </summary>
    Private Sub tlbLaunchFixer() Handles BtnLaunchFixer.Click
        AppErrs.UserSteps.Add("tlbLaunchFixerClick")
        ' Exits silently without the design flag, in line with FixerAvailable in the error wizard.
        If Not _DesignLicenseOK Then Exit Sub

        SetCulture(AppInfo.AppCulture)  ' make sure we are using localization settings
        If Bodies Is Nothing OrElse Bodies.Length = 0 OrElse Bodies(0).Feature Is Nothing OrElse Edges Is Nothing OrElse Edges.Length = 0 OrElse Vertices Is Nothing OrElse Vertices.Length = 0 Then
            MsgBox(AppLang.Trans("This function requires a file to be loaded", "..."))
            Return
        End If
        AppErrs.FnPt = 1
        ' The consolidation state is captured up front because DeConsolidate and the rebuild below
        ' change _FacetsConsolidated. This captured value decides whether issues are recomputed
        ' and whether features are recombined at the end.
        Dim ConsoldatedFacets As Boolean = _FacetsConsolidated
        Dim DeconsolidateFacets As Boolean = True
        Dim i As Integer
        Try
            If Bodies Is Nothing Then Return
            If Bodies.Length = 0 Then Return
            ' One flag per body, indexed like Bodies. True sends the body to the fixer; False
            ' keeps its triangles unchanged.
            Dim BodiesToFix() As Boolean = New Boolean(Bodies.Length - 1) {}
            Dim IssueMode As Boolean = True

            Me.Cursor = Cursors.Wait    ' start wait cursor


            ' Associations are rebuilt first so that the Edges(k).AssocBody lookups used below to
            ' map issues to bodies reflect the current mesh.
            AssociateEdges()    ' associates edges to triangles
            AssociateVertices() ' associates vertices to edges
            UpdateFeatureVertices()

            AppErrs.FnPt = 10
            ' optimize calculated issue items if cfg file so specifies
            If _geomIssuesNeedsUpdating OrElse ConsoldatedFacets Then
                Dim GeomIssues() As IntegerArrayList = GetIssueLocations()
                If GeomIssues IsNot Nothing Then _geomIssues = DirectCast(GeomIssues.Clone, IntegerArrayList())

                ' add calc overlaps
                If CFG.CheckPierced.ToLower <> "yes" Then
                    Dim ListBar() As IntegerArrayList
                    ListBar = CheckForOverlaps() ' Calculates overlaps and displays same
                    ' Same merge of slots 4 and 104 as in the error wizard, building a 105-slot
                    ' array of empty lists when none exists.
                    If (ListBar(4) Is Nothing) OrElse (ListBar(4).AL IsNot Nothing AndAlso (ListBar(4).AL.Count > 0)) Then
                        If GeomIssues Is Nothing Then
                            GeomIssues = New IntegerArrayList(104) {}
                            For i = 0 To GeomIssues.Length - 1
                                GeomIssues(i) = New IntegerArrayList
                            Next
                        End If
                        GeomIssues(4) = ListBar(4)
                        GeomIssues(104) = ListBar(104)
                        _geomIssues = DirectCast(GeomIssues.Clone, IntegerArrayList())
                        _geomIssuesNeedsUpdating = False
                    End If
                End If
            End If
            AppErrs.FnPt = 20

            If Bodies.Length > 0 Then
                Dim feat As BodyGeom() = Bodies
                Dim BadBody() As Boolean = New Boolean(feat.Length - 1) {}
                Dim j As Integer
                Dim Result() As String
                Dim k As Integer
                Dim TempVal As Integer
                Dim FaceencounteredInBody As Boolean = False
                ' The dialog lists one checkbox per body. The deconsolidation option is shown and
                ' preselected only when facets are consolidated.
                Dim FixerBodySel As New windowListSelection(LANG)
                If _FacetsConsolidated Then
                    FixerBodySel.ShowDeconsolidation = True
                    FixerBodySel.SetDeConsolidation = True
                Else
                    FixerBodySel.ShowDeconsolidation = False
                End If
                If _geomIssues IsNot Nothing Then
                    For i = 0 To _geomIssues.Length - 1
                        ' Slots 0 to 99 hold issue lists and slot 100+i holds the location codes
                        ' for list i, so the scan stops at 99.
                        If i > 99 Then
                            Exit For
                        End If
                        If _geomIssues(i) Is Nothing OrElse _geomIssues(i).AL Is Nothing OrElse _geomIssues(i).AL.Count <= 0 Then
                            ' do nothing - no edges to work on
                        Else
                            For j = 0 To _geomIssues(i).AL.Count - 1
                                ' location codes are split on their B, F and E markers
                                Result = _geomIssues(100 + i).AL(j).ToString.ToUpper.Split(New Char() {"B"c, "F"c, "E"c}, StringSplitOptions.RemoveEmptyEntries)

                                ' Each category turns a code into TempVal. Flipped and pierced
                                ' entries use the first number directly, while congruent, 23 and
                                ' overlap entries give an edge index whose AssocBody is the body;
                                ' for example, a code such as "E17B2" splits to {"17","2"}, so k
                                ' is 17.
                                Select Case i
                                    Case 1 ' flipped
                                        TempVal = CInt(Result(0))    ' facet index
                                    Case 20, 21 ' congruent
                                        k = CInt(Result(0))   ' edge index
                                        TempVal = Edges(k).AssocBody   ' body index
                                    Case 23
                                        k = CInt(Result(0))   ' edge index
                                        TempVal = Edges(k).AssocBody   ' body index
                                    Case 3 ' overlap
                                        k = CInt(Result(0))   ' edge index
                                        TempVal = Edges(k).AssocBody   ' body index
                                    Case 4 ' pierced
                                        TempVal = CInt(Result(0))    ' body1 index
                                    Case 2
                                    Case 22
                                End Select
                                BadBody(TempVal) = True
                                FaceencounteredInBody = True
                            Next
                        End If
                    Next
                End If

                ' Flagged bodies appear red, italic and pre-checked. With nothing flagged, every
                ' body is listed and only the first is pre-checked; both the Tag and the child
                ' order follow the body index j.
                If FaceencounteredInBody Then
                    For j = 0 To feat.Length - 1
                        If BadBody(j) Then
                            Dim BadBodyBox As New CheckBox
                            BadBodyBox.Tag = j
                            BadBodyBox.Content = Bodies(j).Name
                            BadBodyBox.FontStyle = FontStyles.Italic
                            BadBodyBox.Foreground = New SolidColorBrush(Colors.Red)
                            BadBodyBox.IsChecked = New Boolean?(True)
                            FixerBodySel.stackPanel.Children.Add(BadBodyBox)
                        Else
                            Dim BadBody2 As New CheckBox
                            BadBody2.Tag = j
                            BadBody2.Content = Bodies(j).Name
                            BadBody2.IsChecked = New Boolean?(False)
                            FixerBodySel.stackPanel.Children.Add(BadBody2)
                        End If
                    Next
                Else
                    For j = 0 To feat.Length - 1
                        Dim GoodBody As New CheckBox
                        GoodBody.Tag = j
                        GoodBody.Content = Bodies(j).Name
                        GoodBody.IsChecked = New Boolean?(j < 1)
                        FixerBodySel.stackPanel.Children.Add(GoodBody)
                    Next
                End If
                FixerBodySel.ShowDialog()
                If FixerBodySel.isCancel Then
                    Me.Cursor = Nothing
                    Return
                Else
                    DeconsolidateFacets = FixerBodySel.SetDeConsolidation
                    IssueMode = FixerBodySel.isIssueMode
                    Dim CheckBoxes As StackPanel = FixerBodySel.stackPanel

                    ' Relies on the stack panel holding exactly these checkboxes in body order, so
                    ' child i maps to BodiesToFix(i).
                    For i = 0 To CheckBoxes.Children.Count - 1
                        Dim CheckedBox As CheckBox = DirectCast(CheckBoxes.Children.Item(i), CheckBox)
                        BodiesToFix(i) = CheckedBox.IsChecked.Value
                    Next
                    Dim atLeastOneFolderInIt As Boolean = False
                    For i = 0 To BodiesToFix.Length - 1
                        If BodiesToFix(i) Then
                            atLeastOneFolderInIt = True
                            Exit For
                        End If
                    Next
                    ' When nothing was ticked, the dialog's chkAll box selects every body;
                    ' otherwise the tool exits and restores the cursor.
                    If Not atLeastOneFolderInIt Then
                        If FixerBodySel.chkAll.IsChecked.GetValueOrDefault Then
                            For j = 0 To BodiesToFix.Length - 1
                                BodiesToFix(j) = True
                            Next
                        Else
                            MsgBox("No items selected. Exiting Tool...")
                            Me.Cursor = Nothing
                            Return
                        End If
                    End If
                End If
            Else
                For j = 0 To BodiesToFix.Length - 1
                    BodiesToFix(j) = True
                Next
            End If
            AppErrs.FnPt = 30
            ' block to deconsolidate before fix
            If DeconsolidateFacets Then DeConsolidate()
            ' Part II) Launch Interactive Geometry Fixing Workflow!
            AppErrs.FnPt = 40
            ' The wait cursor covers the construction of windowFixer2. Setting Me.Cursor to
            ' Nothing and copying it into Mouse.OverrideCursor clears the override before the
            ' modal dialog opens.
            Mouse.OverrideCursor = Cursors.Wait
            Dim FWizard As New windowFixer2(CFG, LANG, Bodies, Edges, Vertices, BodiesToFix, _geomIssues, IssueMode)

            FWizard.Owner = Me
            Me.Cursor = Nothing
            Mouse.OverrideCursor = Me.Cursor
            FWizard.ShowDialog()
            ' The fixer's selection mode is stored in the configuration. A failed save is ignored
            ' so the fixer's results are still merged.
            Try
                CFG.FixerSelectionMode = FWizard.SelectionMode.ToString
                CFG.SaveToFile()
            Catch ex As Exception
                'do nothing
            End Try
            ' after the fixer is run, treat the data like we would with a new import from the fixer
            AppErrs.FnPt = 50
            ' When the fixer returns no STL data, the model is left as it was.
            If FWizard.STLData Is Nothing Then Return
            ' STL is rebuilt from scratch with 10001 slots and grows by 100000 whenever i runs
            ' past the end. For example, 12000 triangles grow it to 110002 slots at i = 10001, and
            ' ReDim Preserve STL(11999) later trims it to 12000.
            ReDim STL(10000)

            ' first, we create a list of the unprocessed STL triangles (those not selected for fixing)
            i = 0
            ' Unselected bodies are converted back to triangles with ToSTL, so they survive
            ' unchanged; they go first, and the fixer output follows.
            For q As Integer = 0 To BodiesToFix.Length - 1
                If Not BodiesToFix(q) Then
                    Dim tempSTL As STLData() = ToSTL(q)

                    If tempSTL IsNot Nothing Then
                        For k = 0 To tempSTL.Length - 1
                            If i > STL.Length - 1 Then
                                ReDim Preserve STL(STL.Length + 100000)
                            End If
                            If STL(i) Is Nothing Then STL(i) = New STLData
                            STL(i) = tempSTL(k)
                            i += 1
                        Next
                    End If
                End If
            Next
            ' second, we add the data from the fixer
            AppErrs.FnPt = 160
            For q As Integer = 0 To FWizard.STLData.Length - 1
                If i > STL.Length - 1 Then
                    ReDim Preserve STL(STL.Length + 100000)
                End If
                If STL(i) Is Nothing Then STL(i) = New STLData
                STL(i) = FWizard.STLData(q)

                i += 1
            Next
            ' Trims STL to exactly i entries. If nothing was carried over and the fixer array was
            ' empty, i is 0 and STL ends up empty.
            ReDim Preserve STL(i - 1)
            AppErrs.FnPt = 70
            ' The model is rebuilt the way an import would be: STL to OBJ lines, then bodies found
            ' from those lines, then InitLoadedData resets the loaded state.
            Dim ObjFile As ArrayList = STLtoOBJ(True)
            FindOBJBodies(ObjFile)
            AppErrs.FnPt = 80
            _FacetsConsolidated = False
            InitLoadedData()
            AppErrs.FnPt = 90
            ' Passing Nothing for e makes the wizard finish silently when the rebuilt model has no
            ' issues.
            RunImportAnalysisWizard(Me, Nothing)
            CalculateNormalsAndAreas(-1)
            AppErrs.FnPt = 100
            ' Edge count, vertex count and surface area are recomputed per body after
            ' CalculateNormalsAndAreas, because the bodies were just rebuilt.
            For q As Integer = 0 To Bodies.Length - 1
                With Bodies(q)
                    .NumEdges = NumberOfEdgesInBody(q)
                    .NumVertices = NumberOfVerticesInBody(q)
                    .SurfaceArea = BodySurfaceArea(q)
                End With
            Next q
            'need to change the Fixer box to reflect the fact that the proposed feature has been fixed and is now a valid feature.
            AppErrs.FnPt = 110
            UpdateFeatureVertices()
            UpdateBodySolidInformation()
            BodySelected(_SelBody)
            ' Facets are recombined only if they were consolidated when the tool started, using
            ' the state captured before deconsolidation.
            If ConsoldatedFacets Then
                tlbCombineFeatures(Nothing, Nothing, -1)
            End If
            GC.Collect()
        Catch ex As Exception
            AppErrs.ErrEx = ex : AppErrs.SubmitCurrentErrAsync()
            ' FnPt is appended to the error tag, so the report shows the last stage reached; for
            ' example, ToolFixer_S160 means the failure came while appending fixer triangles.
            ErrorHandling(ex.Message, "ToolFixer_S" + AppErrs.FnPt.ToString, ex)
        End Try
    End Sub
#End Region

#Region " Advanced Tools"

    ''' <summary>
    ''' Lets the user inspect and delete bodies in windowTree. On OK, the edited Bodies, Edges and
    ''' Vertices replace the current arrays and BodiesDisplay is compacted to match.
    ''' </summary>
    Private Sub tlbQueryFeatures() Handles BtnQueryFeatures.Click
        AppErrs.UserSteps.Add("tlbQueryFeatsClick")
        SetCulture(AppInfo.AppCulture)  ' make sure we are using localization settings
        If Not _SurfaceMeshLoaded Then
            MsgBox(LANG.Translate("This function requires a file to be loaded"))
            Return
        End If
        If _DesignLicenseOK Then
            Try
                AppErrs.FnPt = 1
                ' Associations are refreshed before the arrays go to the dialog, so the tree
                ' starts from current links.
                AssociateVertices() ' associates vertices to edges
                AppErrs.FnPt = 2
                AssociateEdges() ' associates edges to triangles
                AppErrs.FnPt = 3
                ' display UI to delete features
                Dim FeatureQuery As New windowTree
                FeatureQuery.Bodies = Bodies
                FeatureQuery.Edges = Edges
                FeatureQuery.Vertices = Vertices
                AppErrs.FnPt = 4
                FeatureQuery.UpdateTree()       ' update the treeview
                AppErrs.FnPt = 5
                FeatureQuery.ShowDialog()
                AppErrs.FnPt = 6
                If FeatureQuery.OkClicked Then
                    ' take over the bodies we keep
                    Bodies = FeatureQuery.Bodies
                    Edges = FeatureQuery.Edges
                    Vertices = FeatureQuery.Vertices

                    AppErrs.FnPt = 7
                    ' redim the body displays and copy only the ones we keep
                    Dim newDisplay(BodiesDisplay.Length - 1) As BodyDisplay
                    Dim RemoveB() As Boolean = FeatureQuery.RemoveBodies
                    Dim z As Integer
                    newDisplay = BodiesDisplay
                    For tBod = 0 To BodiesDisplay.Length - 1
                        If Not RemoveB(tBod) Then
                            newDisplay(z) = BodiesDisplay(tBod)
                            z += 1
                        End If
                    Next
                    ' Keeps the first z entries. For example, RemoveB {False, True, False} keeps
                    ' entries 0 and 2, so z is 2 and the new length is 2; if every body is
                    ' removed, the array becomes empty.
                    ReDim Preserve newDisplay(z - 1)
                    BodiesDisplay = newDisplay
                    newDisplay = Nothing
                    AppErrs.FnPt = 10

                    ' Associations are rebuilt after removal, since the surviving arrays can hold
                    ' different indices.
                    AssociateEdges()
                    AssociateVertices()
                    AppErrs.FnPt = 11

                    ' update the tree 
                    _TreeNeedsUpdating = True
                    CreateTreeFromArrays()
                    RefreshDisplayData()                    ' redraw the screen and tree
                    AppErrs.FnPt = 12
                End If
                ' clean up
                FeatureQuery = Nothing
            Catch ex As Exception
                AppErrs.ErrEx = ex : AppErrs.SubmitCurrentErrAsync()
                MsgBox("Error: " + ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' CloseHoles returns the number of facets it created. Solid information and the display are
    ''' refreshed afterwards, whatever that count is.
    ''' </summary>
    Private Sub tlbSewOrphanedEdges() Handles BtnPatchHoles.Click
        AppErrs.UserSteps.Add("tlbSewEdgesClick")
        SetCulture(AppInfo.AppCulture)  ' make sure we are using localization settings
        If Not _SurfaceMeshLoaded Then
            MsgBox(LANG.Translate("This function requires a file to be loaded"))
            Return
        End If
        If _DesignLicenseOK Then
            Dim numFacets As Integer
            AppErrs.FnPt = 1
            Try
                If Bodies Is Nothing Then Return
                AppErrs.FnPt = 2
                ' refuse to operate on consolidated facets
                If _FacetsConsolidated Then
                    MsgBox(LANG.Translate("Cannot operate on consolidated facets. Exiting", "..."))
                    Return
                End If
                AppErrs.FnPt = 3
                Dim HolesClosed As Integer = 0
                numFacets = CloseHoles(HolesClosed)
                AppErrs.FnPt = 4
                UpdateBodySolidInformation()
                AppErrs.FnPt = 5
                RefreshDisplayData()
                AppErrs.FnPt = 6
                ' The count picks the message: above 1 it reports the number, exactly 1 uses the
                ' singular text, and 0 or less reports no new facets.
                If numFacets > 1 Then
                    StatusUpdate(LANG.Translate("Created", " ") + CStr(numFacets) + " " + LANG.Translate("new facets"), True)
                ElseIf numFacets > 0 Then
                    StatusUpdate(LANG.Translate("Created one new facet"), True)
                Else
                    StatusUpdate(LANG.Translate("No new facets created"), True)
                End If
                AppErrs.FnPt = 7
            Catch ex As Exception
                AppErrs.ErrEx = ex : AppErrs.SubmitCurrentErrAsync()
                ErrorHandling(ex.Message, "ToolPatchHoles", ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Either license flag enables this tool. After ZipNonManifoldVertices changes the mesh,
    ''' UpdateBodySolidInformation refreshes each body's solid state.
    ''' </summary>
    Private Sub tlbZipNonManifoldVertices() Handles BtnZipVerts.Click
        AppErrs.UserSteps.Add("tlbZipVertsClick")
        SetCulture(AppInfo.AppCulture)  ' make sure we are using localization settings
        If Not _SurfaceMeshLoaded Then
            MsgBox(LANG.Translate("This function requires a file to be loaded"))
            Return
        End If
        If _DesignLicenseOK OrElse _FELicenseOK Then
            If Bodies IsNot Nothing Then
                AppErrs.FnName = "MainZipVerts"
                AppErrs.FnPt = 1
                ZipNonManifoldVertices() ' get rid of non-manifold vertices
                AppErrs.FnPt = 2
                UpdateBodySolidInformation()
                AppErrs.FnPt = 3
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same gating and refresh as vertex zipping, with CollapseSmallEdges doing the work.
    ''' </summary>
    Private Sub tlbZipSmallEdges() Handles BtnZipEdges.Click
        AppErrs.UserSteps.Add("tlbZipEdgesClick")
        SetCulture(AppInfo.AppCulture)  ' make sure we are using localization settings
        If Not _SurfaceMeshLoaded Then
            MsgBox(LANG.Translate("This function requires a file to be loaded"))
            Return
        End If
        If _DesignLicenseOK OrElse _FELicenseOK Then
            If Bodies IsNot Nothing Then
                AppErrs.FnPt = 1
                CollapseSmallEdges()
                AppErrs.FnPt = 2
                UpdateBodySolidInformation()
                AppErrs.FnPt = 3
            End If
        End If
    End Sub
#End Region

#Region " Mesh Conversion"


#Region " Surface Extract"
    ''' <summary>
    ''' Needs a loaded volume mesh and the FE flag. GetSurfacesFromMesh_CUR runs with
    ''' MeshAction.ToSurface, and InitLoadedData follows only when bodies exist afterwards.
    ''' </summary>
    Private Sub tlbSurfaceExtract() Handles BtnExtractSurfaces.Click
        AppErrs.UserSteps.Add("tlbSurfExtractClick")
        SetCulture(AppInfo.AppCulture)  ' make sure we are using localization settings
        If Not _VolMeshLoaded Then
            MsgBox(LANG.Translate("This function requires a finite element mesh to be loaded"))
            Return
        End If
        If _FELicenseOK Then
            Try
                AppErrs.FnName = "MainSurfaceExtract"
                AppErrs.FnPt = 1
                GetSurfacesFromMesh_CUR(MeshAction.ToSurface)
                AppErrs.FnPt = 2
                If Bodies IsNot Nothing Then
                    InitLoadedData()
                End If
            Catch ex As Exception
                AppErrs.ErrEx = ex : AppErrs.SubmitCurrentErrAsync()
                ErrorHandling(ex.Message, "ToolExtractSurfaces", ex)
            End Try
        End If
    End Sub
#End Region

#Region " Volume To Surface"
    ''' <summary>
    ''' Also requires at least one element in VolMesh. It uses MeshAction.Add and, unlike surface
    ''' extraction, calls no InitLoadedData here.
    ''' </summary>
    Private Sub tlbVolmeshToSurfacemesh() Handles BtnMeshGetSurfMesh.Click
        AppErrs.UserSteps.Add("tlbVolToSurfClick")
        SetCulture(AppInfo.AppCulture)  ' make sure we are using localization settings
        If Not _VolMeshLoaded OrElse VolMesh.Element.Length < 1 Then
            MsgBox(LANG.Translate("This function requires a finite element mesh to be loaded"))
            Return
        End If
        If _FELicenseOK Then
            Try
                AppErrs.FnName = "MainVolToSurf"
                GetSurfacesFromMesh_CUR(MeshAction.Add)
            Catch ex As Exception
                AppErrs.ErrEx = ex : AppErrs.SubmitCurrentErrAsync()
                ErrorHandling(ex.Message, "ToolVolumeToSurfaces", ex)
            End Try
        End If
    End Sub
#End Region

#Region " CAD Surface to FEM"
    ''' <summary>
    ''' Requires a loaded surface mesh and the FE flag. ConvertCADtoPlanarMesh does the work, and
    ''' failures are reported under ToolCADtoPlanar.
    ''' </summary>
    Private Sub tlbPlanarMeshFromCADMesh() Handles BtnSurfacesFromMesh.Click
        AppErrs.UserSteps.Add("tlbPlanarFromCADClick")
        SetCulture(AppInfo.AppCulture)  ' make sure we are using localization settings
        If Not _SurfaceMeshLoaded Then
            MsgBox(LANG.Translate("This function requires a CAD mesh to be loaded"))
            Return
        End If
        If _FELicenseOK Then
            Try
                AppErrs.FnName = "MainPlanarFromCAD"
                ConvertCADtoPlanarMesh()
            Catch ex As Exception
                AppErrs.ErrEx = ex : AppErrs.SubmitCurrentErrAsync()
                ErrorHandling(ex.Message, "ToolCADtoPlanar", ex)
            End Try
        End If
    End Sub

#End Region

#End Region
End Class

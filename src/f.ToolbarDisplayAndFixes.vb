' Toolbar click handlers for the main window: view mode, 3D configuration, anaglyph, background,
' triad, GDML data, and three mesh repairs (combining planar features, removing degenerate and
' wing features, flipping normals). Each handler first logs a user step in AppErrs and sets the
' culture, then records a function name and numbered checkpoints (FnPt), so an error report shows
' how far the handler got. Most handlers change shared window state (Bodies, BodiesDisplay, CFG,
' the license flags) and then redraw through RefreshDisplayData or CreateDisplayFromArrays. Option
' Compare Text makes string comparisons such as CFG.FlipNormalsOfSelectedBody = "all"
' case-insensitive throughout.
Option Compare Text

Imports System.Configuration
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Math
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports LogicNP
Imports System.IO.Ports


Imports InStep.keyLoader

Partial Public Class f
    Inherits System.Windows.Window

    'GLOBALS 


    'Flags
    'and enables it at end of calculations

    'Local non-shared copies of Array-Shared Geometry
    ' The object files need setting up in modMeshClasses, but they are cloned to local 
    '    arrays for this main program. This is to avoid VB shared-static array syntax confusion.
    'Global variables can be seen within this sub-program (and others), but they must be
    ' turned into Private module variables before lodaing to avoid possible crashes
    ' due to sharing.

    'these correspond directly to the face-data in 


    Private Sub tlbViewMode() Handles BtnViewMode.Click
        AppErrs.UserSteps.Add("tlbViewModeClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainViewModeTo" & ViewMode.ToString
        'Make sure proper icon is set, and set the ViewMode for when the click occurs
        AppErrs.FnPt = 1
        ' The mode cycles Faces, then FacesEdges, then Edges, then back to Faces, and the icon
        ' shows the mode being switched to. Case Else covers Edges and any other value, so an
        ' unexpected mode resets to Faces. For example, a click while in Faces sets FacesEdges and
        ' loads viewfacesedges.ico.
        Select Case ViewMode
            Case ModelViewMode.Faces ' Currently Faces, next is Faces+Edges
                BtnViewModeIcon.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/viewfacesedges.ico"))
                ViewMode = ModelViewMode.FacesEdges

            Case ModelViewMode.FacesEdges   'Currently Faces+Edges, next is Edges only
                BtnViewModeIcon.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/viewedges.ico"))
                ViewMode = ModelViewMode.Edges

            Case Else                       'Currently Edges only, next is Faces only
                BtnViewModeIcon.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/viewfaces.ico"))
                ViewMode = ModelViewMode.Faces

        End Select

        AppErrs.FnPt = 2
        ' The new mode and icon are stored even when nothing is displayed; only the per-body
        ' display settings and the redraw are skipped.
        If BodiesDisplay IsNot Nothing Then
            AppErrs.FnPt = 3
            Select Case ViewMode
                Case ModelViewMode.Faces
                    AppErrs.FnPt = 10
                    For i = 0 To BodiesDisplay.Length - 1
                        BodiesDisplay(i).ShowEdges = False
                        BodiesDisplay(i).Opacity = 1.0
                    Next

                Case ModelViewMode.FacesEdges
                    AppErrs.FnPt = 20
                    For i = 0 To BodiesDisplay.Length - 1
                        BodiesDisplay(i).ShowEdges = True
                        BodiesDisplay(i).Opacity = 1.0
                    Next

                ' Edges-only mode keeps the face geometry but sets its opacity to 0, so only the
                ' edge lines show.
                Case ModelViewMode.Edges
                    AppErrs.FnPt = 30
                    For i = 0 To BodiesDisplay.Length - 1
                        BodiesDisplay(i).ShowEdges = True
                        BodiesDisplay(i).Opacity = 0.0
                    Next
            End Select
            AppErrs.FnPt = 40
            ' Rebuilds the scene, passing 0.01, so the new ShowEdges and Opacity values take
            ' effect.
            Call CreateDisplayFromArrays(0.01)
        End If
    End Sub
    Private Sub tlbConfig3D() Handles BtnConfigure3D.Click
        AppErrs.UserSteps.Add("tlbConfigsClick")
        SetCulture(AppInfo.AppCulture)

        AppErrs.FnName = "MainTLBConfig"

        AppErrs.FnPt = 1
        ' The dialog is created before the Try, so a failure while building it is not caught by
        ' this handler's error reporting.
        Dim dlg As New windowConfigs(LANG)
        AppErrs.FnPt = 2
        Try
            ' CFG is loaded from settings.cfg in the application path on first use, so the dialog
            ' always has settings to show.
            If f.CFG Is Nothing Then f.CFG = New modExtSettings.ExternalSettings(AppInfo.AppPath & "settings.cfg", LANG)
            AppErrs.FnPt = 3
            Dim OriginalUnits As String
            Dim TempVal = f.CFG.FullSettings
            AppErrs.FnPt = 4
            dlg.Settings = TempVal
            dlg.IsDemoVersion = _DEMO_ONLY_
            dlg.AppNum = AppInfo.AppNum
            dlg.LicLevelPassed = 0
            AppErrs.FnPt = 5
            ' The license checks run from lowest to highest, so the highest passing level wins.
            ' With Basic and Design OK but not FE, LicLevelPassed ends as Design; with none OK it
            ' stays 0.
            If _BasicLicenseOK = True Then dlg.LicLevelPassed = AppLevels.Free
            If _DesignLicenseOK = True Then dlg.LicLevelPassed = AppLevels.Design
            If _FELicenseOK = True Then dlg.LicLevelPassed = AppLevels.Full
            ' The units are captured before the dialog opens, so a change in units can be detected
            ' after it closes.
            OriginalUnits = f.CFG.WorkUnits
            AppErrs.FnPt = 6
            dlg.ShowDialog()

            AppErrs.FnPt = 7
            ' A close request ends the window at once; no settings are copied, saved or applied.
            If dlg.ForceShutdown = True Then      'Close request
                AppErrs.FnPt = 8
                dlg = Nothing
                Me.Close()
                Exit Sub
            End If

            AppErrs.FnPt = 9
            ' The free-trial title countdown is started here only if no timer exists yet. This
            ' happens whether the dialog was confirmed or cancelled.
            If _kL.IsFreeTrial Then
                If _titleUpdateTimer Is Nothing Then EnableTitleCountdownTimer()

            End If
            AppErrs.FnPt = 10
            If dlg.OkPressed Then
                AppErrs.FnPt = 11
                ' Settings are copied back, saved and applied only when OK was pressed; a cancel
                ' leaves CFG unchanged.
                f.CFG.FullSettings = dlg.Settings
                'Save it
                AppErrs.FnPt = 12
                f.CFG.SaveToFile()

                'Apply it
                AppErrs.FnPt = 13
                UpdateCFGParameters()
                ' A change of units rescales all mesh data from the old units to the new ones.
                ' Derived data is then rebuilt in order: body data, centroids, per-body extents,
                ' and finally the display.
                If OriginalUnits <> f.CFG.WorkUnits Then
                    If Bodies IsNot Nothing AndAlso Bodies.Length > 0 Then
                        AppErrs.FnPt = 14
                        ModifyUnits(OriginalUnits, CFG.WorkUnits, MeshSource.ALL)
                        AppErrs.FnPt = 15
                        UpdateBodyData()
                        AppErrs.FnPt = 16
                        CalculateCentroids(-1)
                        AppErrs.FnPt = 17
                        For i = 0 To Bodies.Length - 1
                            UpdateBodyExtents(i)
                        Next
                        AppErrs.FnPt = 18
                        RefreshDisplayData()
                        ' _SelUpdate is cleared while the selection is reset to body 0 through
                        ' BodySelected(-1), then set again.
                        _SelUpdate = False
                        _SelBody = 0
                        BodySelected(-1)
                        _SelUpdate = True
                        AppErrs.FnPt = 19
                    End If
                End If
                AppErrs.FnPt = 20

                ' "graphics" turns off hit testing and pixel snapping and uses aliased edges.
                ' "performance" also turns off hit testing but snaps to pixels. Any other value,
                ' including an empty one, enables hit testing on V3D for interaction.
                If CFG.GraphicalDisplayOptions.ToLower = "graphics" Then    'Graphical
                    V3D.IsHitTestVisible = False
                    Me.SnapsToDevicePixels = False
                    RenderOptions.SetEdgeMode(V3D, EdgeMode.Aliased)
                ElseIf CFG.GraphicalDisplayOptions.ToLower = "performance" Then
                    V3D.IsHitTestVisible = False
                    Me.SnapsToDevicePixels = True
                    RenderOptions.SetEdgeMode(V3D, EdgeMode.Unspecified)
                Else                                                        'Interaction
                    V3D.IsHitTestVisible = True
                    Me.SnapsToDevicePixels = True
                    RenderOptions.SetEdgeMode(V3D, EdgeMode.Unspecified)
                End If
                AppErrs.FnPt = 30
                ' Only one license change is applied, chosen in the order demo, update, free. Demo
                ' sets every license flag and _DEMO_ONLY_. Free clears all of them. Each branch
                ' then refreshes visibilities and toolbars.
                If dlg.SwitchToDemo = True Then
                    _FELicenseOK = True
                    _DesignLicenseOK = True
                    _BasicLicenseOK = True
                    _DEMO_ONLY_ = True
                    setVisibilities()
                    adjustToolbars()
                    Dim xxx As Thread = Nothing
                    ' setDemoMenuItems is handed a Thread variable that starts as Nothing and is
                    ' set to Nothing again afterwards.
                    setDemoMenuItems(xxx)
                    xxx = Nothing
                ElseIf dlg.UpdateLicense = True Then
                    updateLicenseStatus()
                    setVisibilities()
                    adjustToolbars()
                ElseIf dlg.SwitchToFree = True Then
                    _DesignLicenseOK = False
                    _BasicLicenseOK = False
                    _FELicenseOK = False
                    _DEMO_ONLY_ = False
                    setVisibilities()
                    adjustToolbars()
                End If
                AppErrs.FnPt = 40

            End If
            ' The reload check sits outside the OkPressed block, so a reload request reruns the
            ' window's Loaded handler even after a cancel.
            If dlg.NeedsReload Then
                AppErrs.FnPt = 41
                MainWindow_Loaded(Me, Nothing)
            End If
        Catch ex As Exception
            ' The exception is submitted in the background and then shown to the user through
            ' ErrorHandling.
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "ToolConfigure", ex)
        End Try
    End Sub
    Private Sub tlbAnaglyph() Handles BtnEnableAnaglypth.Click
        AppErrs.UserSteps.Add("tlbAnaglyph")
        SetCulture(AppInfo.AppCulture)

        AppErrs.FnName = "MainTLBAnaglyph"
        ' The flag is toggled; unlike most handlers here, a failure is shown through ErrorHandling
        ' but not submitted through AppErrs.
        Try
            If AnaglypthView = True Then
                AnaglypthView = False
            Else
                AnaglypthView = True
            End If
        Catch ex As Exception
            ErrorHandling(ex.Message, "ToolAnaglyph", ex)
        End Try
    End Sub
    Private Sub tlbBackground() Handles BtnBackground.Click
        AppErrs.UserSteps.Add("tlbBGClick")
        SetCulture(AppInfo.AppCulture)

        AppErrs.FnName = "MainTLBBG"
        ' The dialog opens with the current top and bottom colours.
        Dim BGs As New windowBG
        Try
            BGs.SetBackground(_2DBackColorTop, _2DBackColorBottom)
            AppErrs.FnPt = 1
            BGs.ShowDialog()
            AppErrs.FnPt = 2
            ' Colors(0) is the top colour and Colors(1) the bottom, matching SetBackground's
            ' argument order.
            _2DBackColorBottom = BGs.Colors(1)
            _2DBackColorTop = BGs.Colors(0)
            SetBackground(_2DBackColorTop, _2DBackColorBottom)

            'and save it
            CFG.BackgroundColor2DBottom = _2DBackColorBottom
            CFG.BackgroundColor2DTop = _2DBackColorTop
            AppErrs.FnPt = 3
            ' CFG must already exist here, because this handler does not create it the way the
            ' configuration handler does.
            CFG.SaveToFile()
            AppErrs.FnPt = 4
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "ToolBackground", ex)
        End Try
    End Sub
    Private Sub tlbTriad() Handles BtnTriad.Click
        AppErrs.UserSteps.Add("tlbTriadClick")
        SetCulture(AppInfo.AppCulture)

        AppErrs.FnName = "MainTLBTriad"
        Try
            ' Toggles the triad visibility flag with the same error reporting as the other
            ' handlers.
            If TriadIsVisible Then
                TriadIsVisible = False
            Else
                TriadIsVisible = True
            End If
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "ToolTriad", ex)
        End Try
    End Sub
    Private Sub tlbGDMLOptions() Handles btnShowGDMLPage.Click
        AppErrs.UserSteps.Add("tlbGDMLClick")
        SetCulture(AppInfo.AppCulture)
        ' Two guards apply: a loaded surface mesh, and a non-empty Bodies array.
        If _SurfaceMeshLoaded = False Then
            MsgBox(LANG.Translate("This function requires a file to be loaded"))
            Exit Sub
        End If
        AppErrs.FnName = "MainGDML"
        Dim GDMLWindow As windowGDML
        Try
            If Bodies Is Nothing Then
                MsgBox(LANG.Translate("Please load a geometry file first"))
                Exit Sub
            Else
                AppErrs.FnPt = 1
                Try
                    ' Solids are built only on first use: one per body, named after the body,
                    ' given the first material GDMLMat(0) and an empty SolidRef. GDMLMat must
                    ' therefore hold at least one entry. Once built, the array is not resized if
                    ' the body count changes later.
                    If GDMLBod.Solids Is Nothing Then
                        AppErrs.FnPt = 2
                        ReDim GDMLBod.Solids(0 To Bodies.Length - 1)
                        AppErrs.FnPt = 3
                        For i = 0 To Bodies.Length - 1
                            GDMLBod.Solids(i).Name = Bodies(i).Name
                            GDMLBod.Solids(i).MaterialRef = GDMLMat(0).Name
                            GDMLBod.Solids(i).SolidRef = ""
                        Next
                        AppErrs.FnPt = 4
                    End If
                Catch e As Exception
                    ' A partly filled Solids array is discarded, so the next attempt rebuilds it
                    ' from scratch. The rethrow passes the error to the outer handler for
                    ' reporting.
                    GDMLBod.Solids = Nothing
                    Throw
                End Try

                AppErrs.FnPt = 5
                GDMLWindow = New windowGDML
                AppErrs.FnPt = 6
                ' The window works on the current elements, materials and bodies. Its results
                ' replace all three after every close, without checking how it was closed.
                GDMLWindow.ReplaceMaterials = GDMLMat
                GDMLWindow.ReplaceElements = GDMLEl
                GDMLWindow.ReplaceBodies = GDMLBod

                AppErrs.FnPt = 7
                GDMLWindow.ShowDialog()
                AppErrs.FnPt = 8

                GDMLEl = GDMLWindow.GetElements
                GDMLMat = GDMLWindow.GetMaterials
                GDMLBod = GDMLWindow.GetBodies

            End If
            AppErrs.FnPt = 19
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "ToolGDML", ex)
        End Try
    End Sub
    ''' <summary>
    ''' BodyNumber is -1 when raised by the button click and is passed unchanged to
    ''' CreatePlanarFeatures.
    ''' </summary>
    Private Sub tlbCombineFeatures(sender As Object, r As RoutedEventArgs, Optional BodyNumber As Integer = -1) Handles BtnCombineFeatures.Click
        AppErrs.UserSteps.Add("tlbCombineClick")
        SetCulture(AppInfo.AppCulture)
        If _SurfaceMeshLoaded = False Then
            MsgBox(LANG.Translate("This function requires a file to be loaded"))
            Exit Sub
        End If
        ' Without a Design license the handler returns silently, with no message.
        If _DesignLicenseOK = False Then Exit Sub

        AppErrs.FnName = "MainCombineFeatures"
        Try
            If Bodies Is Nothing Then Exit Sub
            AppErrs.FnPt = 1
            ' Consolidation runs once per loaded state. A second click only reports that it was
            ' already done.
            If _FacetsConsolidated = True Then StatusUpdate(LANG.Translate("Planar Features already consolidated"), True) : Exit Sub
            AppErrs.FnPt = 2
            StatusUpdate(LANG.Translate("Consolidating Features", "..."), True)

            'Change the faces that form a plane into Polygons to reduce the number of Entities
            ' and remove any Edges that are unneeded as a result
            AppErrs.FnPt = 3
            CreatePlanarFeatures(BodyNumber)
            'Recount the vertices and edges
            AppErrs.FnPt = 4

            ' The stored counts are kept as "before" values, then replaced by fresh counts taken
            ' from the modified features.
            Dim BefEdg(0 To Bodies.Length - 1) As Integer
            Dim BefVer(0 To Bodies.Length - 1) As Integer
            For i = 0 To Bodies.Length - 1
                BefEdg(i) = Bodies(i).NumEdges
                BefVer(i) = Bodies(i).NumVertices

                Bodies(i).NumVertices = NumberOfVerticesInBody(i)
                Bodies(i).NumEdges = NumberOfEdgesInBody(i)
            Next

            'Calculate the reduction in Edges/Vertices (as a result of Facet mods)

            AppErrs.FnPt = 5
            ' The totals add each body's reduction. For example, body 0 with edges 120 to 90 and
            ' vertices 40 to 40, plus an unchanged body 1, gives TotEdges 30 and TotVertices 0, so
            ' the status reads "Consolidated 30 Edges". A body whose count grew would lower the
            ' total.
            Dim TotEdges As Integer = 0
            Dim TotVertices As Integer = 0
            For i = 0 To Bodies.Length - 1
                TotEdges += BefEdg(i) - Bodies(i).NumEdges
                TotVertices += BefVer(i) - Bodies(i).NumVertices
            Next

            AppErrs.FnPt = 6
            If TotEdges > 0 And TotVertices > 0 Then
                StatusUpdate(LANG.Translate("Consolidated", " ") & TotEdges.ToString & " " & LANG.Translate("Edges and", " ") & TotVertices.ToString & " " & LANG.Translate("Vertices"), True)
            ElseIf TotEdges > 0 Then
                StatusUpdate(LANG.Translate("Consolidated", " ") & TotEdges.ToString & " " & LANG.Translate("Edges"), True)
            ElseIf TotVertices > 0 Then
                StatusUpdate(LANG.Translate("Consolidated", " ") & TotVertices.ToString & " " & LANG.Translate("Vertices"), True)
            Else
                StatusUpdate(LANG.Translate("No Planar Features detected"), True)
            End If

            AppErrs.FnPt = 7
            ' The flag is set even when no planar features were found, so the consolidation step
            ' is not repeated.
            _FacetsConsolidated = True 'This cannot be unset through window interactions yet

            'Final step is to refresh the display

            RefreshDisplayData()
            AppErrs.FnPt = 8
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "ToolCombineFeats", ex)
        End Try
    End Sub
    Private Sub tlbRemoveDegeneracies() Handles BtnRemDegenerates.Click
        AppErrs.UserSteps.Add("tlbRemDegensClick")
        SetCulture(AppInfo.AppCulture)
        If _SurfaceMeshLoaded = False Then
            MsgBox(LANG.Translate("This function requires a file to be loaded"))
            Exit Sub
        End If
        If _DesignLicenseOK = False Then Exit Sub
        AppErrs.FnName = "MainRemoveDegens"
        Try
            'Remove Degenerate Entities
            AppErrs.FnPt = 10
            ' Three passes run in order: degenerate features, then wing facets, then unused edges.
            ' The last pass comes after the other two because removed features can leave their
            ' edges behind.
            Dim RemDegens As Integer = -1
            ' ErrVec is passed only to satisfy the call, and its returned contents are not read.
            Dim ErrVec() As String = Nothing 'Dummy for return only. For shared Geometry only
            RemDegens = RemoveDegenerateFeatures(ErrVec, True)

            If RemDegens > 0 Then
                StatusUpdate(LANG.Translate("Removed", " ") & RemDegens.ToString & " " & LANG.Translate("degenerate Features"), True)
            Else
                StatusUpdate(LANG.Translate("No degenerate Features found"), True)
            End If

            'Remove Fin (dangling-edge) Entities
            AppErrs.FnPt = 20
            Dim RemVers As Integer = 0
            RemVers = RemoveWingFacets()
            If RemVers > 0 Then
                StatusUpdate(LANG.Translate("Removed", " ") & RemVers.ToString & " " & LANG.Translate("Wing Features"), True)
            Else
                StatusUpdate(LANG.Translate("No Wing Features found"), True)
            End If

            'Mark any unused edges (probably from features that were removed without their 
            'edges being removed (like wings).
            AppErrs.FnPt = 30
            Dim NumEdgesUnmarked As Integer = 0
            NumEdgesUnmarked = MarkUnusedEdges()
            If NumEdgesUnmarked > 0 Then
                StatusUpdate(LANG.Translate("Marked", " ") & NumEdgesUnmarked.ToString & " " & LANG.Translate("Edges for exclusion"), True)
            Else
                StatusUpdate(LANG.Translate("No unused Edges found"), True)
            End If

            AppErrs.FnPt = 50
            ' Solid information is recomputed after the topology changes, before the display
            ' refresh.
            Call UpdateBodySolidInformation()


            'Final step is to refresh the display

            AppErrs.FnPt = 60
            Call RefreshDisplayData()

            ' Marks the geometry-issues data as stale so it is rebuilt after these repairs.
            _geomIssuesNeedsUpdating = True
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "ToolRemoveDegens", ex)
        End Try
    End Sub
    Private Sub tlbFlipNormals() Handles BtnFlipNormals.Click
        AppErrs.UserSteps.Add("tlbFlipNormalsClick")
        SetCulture(AppInfo.AppCulture)

        If _SurfaceMeshLoaded = False Then
            MsgBox(LANG.Translate("This function requires a file to be loaded"))
            Exit Sub
        End If
        If _DesignLicenseOK = False Then Exit Sub

        AppErrs.FnName = "MainFlipNormals"
        Dim v1, v2 As Boolean
        Dim i1, i2 As Integer

        Try
            If Bodies Is Nothing Then Exit Sub
            AppErrs.FnPt = 1
            Dim j As Integer     'Body index
            ' "all" flips every body; any other value flips only the selected body _SelBody, which
            ' must then be a valid index into Bodies.
            If CFG.FlipNormalsOfSelectedBody = "all" Then
                'All bodies
                AppErrs.FnPt = 2
                Dim k As Integer     'Feature indexes (after Body)
                Dim m As Integer     'Edge indexes (after feature index)
                For j = 0 To Bodies.Length - 1
                    For k = 0 To Bodies(j).Feature.Length - 1
                        ' Edge indices are handled in groups of three per facet, so the loop
                        ' assumes each Edge array length is a multiple of three; otherwise m+1 or
                        ' m+2 would pass the end of the array.
                        For m = 0 To Bodies(j).Feature(k).Edge.Length - 1 Step 3
                            With Bodies(j).Feature(k)
                                'Flip the order of the edges
                                v1 = .EdgeFlip(m)
                                ' Reversing a facet swaps its first two edges and crosses their
                                ' flip flags, inverting each one. The third edge keeps its place
                                ' but has its flag inverted. For example, edges (a,b,c) with flags
                                ' (T,F,F) become (b,a,c) with flags (T,F,T), which reverses the
                                ' direction of travel around the facet and so its normal.
                                v2 = .EdgeFlip(m + 1)

                                i1 = .Edge(m)
                                i2 = .Edge(m + 1)

                                .Edge(m) = i2
                                .Edge(m + 1) = i1

                                If v2 = True Then .EdgeFlip(m) = False Else .EdgeFlip(m) = True
                                If v1 = True Then .EdgeFlip(m + 1) = False Else .EdgeFlip(m + 1) = True
                                If .EdgeFlip(m + 2) = True Then .EdgeFlip(m + 2) = False Else .EdgeFlip(m + 2) = True

                            End With
                        Next m
                    Next k
                Next j
            Else
                'One body only
                AppErrs.FnPt = 3
                ' The single-body branch repeats the same per-facet swap on Bodies(_SelBody) only.
                j = _SelBody
                Dim k As Integer     'Feature indexes (after Body)
                Dim m As Integer     'Edge indexes (after feature index)
                For k = 0 To Bodies(j).Feature.Length - 1
                    For m = 0 To Bodies(j).Feature(k).Edge.Length - 1 Step 3
                        With Bodies(j).Feature(k)
                            'Flip the order of the edges
                            v1 = .EdgeFlip(m)
                            v2 = .EdgeFlip(m + 1)

                            i1 = .Edge(m)
                            i2 = .Edge(m + 1)

                            .Edge(m) = i2
                            .Edge(m + 1) = i1

                            If v2 = True Then .EdgeFlip(m) = False Else .EdgeFlip(m) = True
                            If v1 = True Then .EdgeFlip(m + 1) = False Else .EdgeFlip(m + 1) = True
                            If .EdgeFlip(m + 2) = True Then .EdgeFlip(m + 2) = False Else .EdgeFlip(m + 2) = True
                        End With
                    Next m
                Next k
            End If

            'New solid-markings
            AppErrs.FnPt = 10
            ' Solid markings depend on facet orientation, so they are recomputed before the
            ' display refresh.
            Call UpdateBodySolidInformation()

            AppErrs.FnPt = 11
            RefreshDisplayData()

            If CFG.FlipNormalsOfSelectedBody = "all" Then
                StatusUpdate(LANG.Translate("All Normal Vectors reversed"), True)
            Else
                ' The status message shows the body number one-based, as j + 1.
                StatusUpdate(LANG.Translate("All Normal Vectors of Body", " ") & CStr(j + 1) & " " & LANG.Translate("reversed"), True)
            End If

        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "ToolFlipNormals", ex)
        End Try

    End Sub
    Private Sub tlbFlipNormalsToolTip() Handles BtnFlipNormals.ToolTipOpening

        AppErrs.FnName = "MainFlipNormsToolTip"        'Names this section of code
        SetCulture(AppInfo.AppCulture)

        Try
            ' The tooltip text is chosen each time the tooltip opens, so it always matches the
            ' current setting.
            If CFG.FlipNormalsOfSelectedBody = "all" Then
                BtnFlipNormals.ToolTip = LANG.Translate("Flips All Normal Vectors")
            Else
                BtnFlipNormals.ToolTip = LANG.Translate("Flips Normal Vectors of Selected Body")
            End If
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "TipFlipNormals", ex)
        End Try

    End Sub

End Class

' Runs the mesh-editing window's toolbar commands. Each handler wraps one display or editing
' operation between StartToolBehavior, which shows the wait cursor, and EndToolBehavior, which
' restores the cursor and focus. If an exception escapes, the handler resets the cursor and shows
' a translated error box with the exception text. The toggle handlers also accept a Nothing
' sender: they then look up their toolbar button by name and flip its state themselves, so code
' can drive the same action as a click. They share window-level flags (_showSelectables,
' _allowFacet, _allowEdge, _allowVertex, selMode, fSelLimit) that UpdateDisplay and the selection
' operations read. Option Compare Text makes string comparisons here, such as the empty-input
' test, case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input

Imports InStep.modTypeDefs
Imports InStep.modCrossThreadDelegates
Imports InStep.modDirectoryUtilities
Imports System.Windows.Threading
Imports InStep.modMeshClasses

Partial Public Class windowFixer2
    Inherits System.Windows.Window

#Region "Visibility Bar"

    ''' <summary>
    ''' Passes True for all four arguments of ClearSelections, so every option it offers is applied
    ''' in a single click rather than chosen by the user.
    ''' </summary>
    Private Sub _tbVisualClearSel_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            ClearSelections(True, True, True, True)
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Only forwards to ShowAllData inside the cursor wrapper; the handler has no logic of its own.
    ''' </summary>
    Private Sub _tbVisualShowAll_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            ShowAllData()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Sets whether the display is limited to selectable elements. With a Nothing sender, the
    ''' button has not been toggled yet, so it is found by name and inverted before its state is
    ''' copied. On a real click, WPF has already flipped IsChecked and the handler only reads it.
    ''' </summary>
    Private Sub _tbVisualShowSelectable_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            If sender Is Nothing Then
                Dim mySender As ToggleButton = GetToolBarButtonObject("Vis_Selectable")
                mySender.IsChecked = Not mySender.IsChecked
                _showSelectables = mySender.IsChecked
                UpdateDisplay()
            Else
                Dim mySender As ToggleButton = TryCast(sender, ToggleButton)
                If mySender Is Nothing Then Exit Sub
                _showSelectables = mySender.IsChecked
                UpdateDisplay()
            End If
            ' Turning the selectable-only view off also forces vertices, edges and faces back on,
            ' so all three kinds become visible again. This second UpdateDisplay call redraws with
            ' those flags.
            If Not _showSelectables Then
                _showVertices = True
                _showEdges = True
                _showFaces = True
                UpdateDisplay()
            End If
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Controls whether facets can be selected. A redraw happens only while the selectable-only
    ''' view is on, because otherwise the visible mesh does not depend on this flag. This toggle
    ''' passes True to UpdateDisplay, while the edge and vertex toggles call it with no argument.
    ''' </summary>
    Private Sub _tbVisualSelFacets_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            If sender Is Nothing Then
                Dim mySender As ToggleButton = GetToolBarButtonObject("Sel_ToggleFacets")
                mySender.IsChecked = Not mySender.IsChecked
                _allowFacet = mySender.IsChecked
            Else
                Dim mySender As ToggleButton = TryCast(sender, ToggleButton)
                If mySender Is Nothing Then Exit Sub
                _allowFacet = mySender.IsChecked
            End If
            If _showSelectables Then UpdateDisplay(True)
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the facet toggle, but for the edge flag: the button named "Sel_ToggleEdges"
    ''' is flipped when there is no sender, and a redraw follows only in selectable-only view.
    ''' </summary>
    Private Sub _tbVisualSelEdges_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            If sender Is Nothing Then
                Dim mySender As ToggleButton = GetToolBarButtonObject("Sel_ToggleEdges")
                mySender.IsChecked = Not mySender.IsChecked
                _allowEdge = mySender.IsChecked
            Else
                Dim mySender As ToggleButton = TryCast(sender, ToggleButton)
                If mySender Is Nothing Then Exit Sub
                _allowEdge = mySender.IsChecked
            End If
            If _showSelectables Then UpdateDisplay()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for vertices, using the "Sel_ToggleVerts" button and the _allowVertex flag.
    ''' </summary>
    Private Sub _tbVisualSelVerts_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            If sender Is Nothing Then
                Dim mySender As ToggleButton = GetToolBarButtonObject("Sel_ToggleVerts")
                mySender.IsChecked = Not mySender.IsChecked
                _allowVertex = mySender.IsChecked
            Else
                Dim mySender As ToggleButton = TryCast(sender, ToggleButton)
                If mySender Is Nothing Then Exit Sub
                _allowVertex = mySender.IsChecked
            End If
            If _showSelectables Then UpdateDisplay()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Passes a factor of 2 to ModifyVertexDisplaySize; the matching decrease handler passes one
    ''' half.
    ''' </summary>
    Private Sub _tbVisualIncrVertSize_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            ModifyVertexDisplaySize(2, True)
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbVisualDecrVertSize_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            ' In VB, 1 / 2 is floating-point division and yields 0.5, not the integer 0, so this
            ' is a real halving factor.
            ModifyVertexDisplaySize(1 / 2, True)
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Edge-size counterpart of the vertex-size buttons, with the same factors of 2 and 0.5 sent to
    ''' ModifyEdgeDisplaySize.
    ''' </summary>
    Private Sub _tbVisualIncrEdgeSize_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            ModifyEdgeDisplaySize(2, True)
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbVisualDecrEdgeSize_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            ModifyEdgeDisplaySize(1 / 2, True)
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Moves selMode to the next entry of selModeTip and wraps to the start. With three tips,
    ''' repeated clicks give 0, 1, 2, 0, and so on. selMode stays a valid index into selModeTip as
    ''' long as it starts within range.
    ''' </summary>
    Private Sub _tbVisualToggleSelectionMode_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            If selMode < selModeTip.Length - 1 Then
                selMode += 1
            Else
                selMode = 0
            End If
            ' Copies the new index into SelectionMode, so the selection code and the tooltip below
            ' always refer to the same mode.
            SelectionMode = selMode
            ' With no sender, the "Vis_SelMode" button is found by name so its tooltip can still
            ' show the translated name of the new mode.
            If sender Is Nothing Then
                Dim mySender As Button = GetToolBarButtonObject("Vis_SelMode")
                mySender.ToolTip = _lang.Translate("Change Selection Mode", "(") & _lang.Translate(selModeTip(selMode), ")")

            Else
                Dim mySender As Button = TryCast(sender, Button)
                If mySender Is Nothing Then Exit Sub
                mySender.ToolTip = _lang.Translate("Change Selection Mode", "(") & _lang.Translate(selModeTip(selMode), ")")
            End If
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Flood-selects facets starting from the most recent facet selection. Nothing happens unless
    ''' at least one facet is selected.
    ''' </summary>
    Private Sub _tbVisualFloodSelFacet_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            If fSelections IsNot Nothing Then
                If fSelections.Count > 0 Then

                    ' Offers the current fSelLimit as the default limit angle. InputBox returns an
                    ' empty string when cancelled or left blank, and that case leaves without
                    ' changing anything.
                    Dim mySender As String = InputBox(_lang.Translate("Define Limit Angle", " :"), _lang.Translate("Flood Select"), fSelLimit.ToString)
                    If mySender <> "" Then
                        Dim iVal As Double
                        ' Uses Double.TryParse with the current culture, so an entry such as
                        ' "12.5" sets fSelLimit to 12.5. Text that does not parse shows a message,
                        ' leaves the old limit in place and stops before any selection.
                        If Double.TryParse(mySender, iVal) Then
                            fSelLimit = iVal
                        Else
                            MsgBox(_lang.Translate("Input not understood"))
                            EndToolBehavior()
                            Exit Sub
                        End If
                    Else
                        EndToolBehavior()
                        Exit Sub
                    End If

                    ' The newest selection, the last item in fSelections, is the seed. The redraw
                    ' and tool-option refresh come after it so they reflect the grown selection.
                    SelectSimilarFacets(fSelections(fSelections.Count - 1))
                    UpdateDisplay(True)
                    UpdateToolOptions()
                End If
            End If

            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Selects an edge loop seeded from the most recent edge selection, and only when at least one
    ''' edge is selected.
    ''' </summary>
    Private Sub _tbVisualFloodSelEdge_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            If eSelections IsNot Nothing Then
                If eSelections.Count > 0 Then

                    ' The neighbor-refresh flag is raised before SelectEdgeLoop runs, so the flag
                    ' is already set while the loop is being found.
                    _requireNeighborRefresh = True

                    SelectEdgeLoop(eSelections(eSelections.Count - 1))
                    ' Redraws with False and True as arguments, unlike the facet flood handler,
                    ' which passes a single True.
                    UpdateDisplay(False, True)
                    UpdateToolOptions()
                End If
            End If
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' The two branches test IsChecked in opposite directions on purpose. With a Nothing sender,
    ''' the button still shows the old state: checked means the facets are transparent now, so they
    ''' are made opaque and the button is then flipped. On a click, WPF has already flipped the
    ''' button, so checked means make them transparent. Either way, the finished state is checked
    ''' when the facets are transparent.
    ''' </summary>
    Private Sub _tbVisualToggleTransparency_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            If sender Is Nothing Then
                Dim mySender As ToggleButton = GetToolBarButtonObject("Sel_ToggleTransparency")
                If mySender.IsChecked Then
                    MakeFacetsOpaque()
                Else
                    MakeFacetsTransparent()
                End If
                mySender.IsChecked = Not mySender.IsChecked
            Else
                Dim mySender As ToggleButton = TryCast(sender, ToggleButton)
                If mySender Is Nothing Then Exit Sub
                If mySender.IsChecked Then
                    MakeFacetsTransparent()
                Else
                    MakeFacetsOpaque()
                End If
            End If
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

#End Region

#Region "Selection Bar"

    ''' <summary>
    ''' Each selection-bar handler below only forwards to one mesh operation, which works on the
    ''' current selections. The wrapper adds the wait cursor and, if an exception escapes, the error
    ''' box.
    ''' </summary>
    Private Sub _tbToolMoveVert_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            MoveVertex()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to CollapsePointsCtr; the sibling handler below calls CollapsePoints1st instead.
    ''' </summary>
    Private Sub _tbToolMergeCenter_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            CollapsePointsCtr()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbToolMerge1st_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            CollapsePoints1st()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to SplitEdge; the next handler calls SplitEdgeByParam instead.
    ''' </summary>
    Private Sub _tbToolSplitEdge_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            SplitEdge()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbToolSplitEdgeParam_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            SplitEdgeByParam()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbToolCreateFacet_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            CreateFacet()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbToolSwitchEdges_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            FlipFacetEdge()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to FillHole, wrapped in the same cursor and error handling as the other tool
    ''' buttons.
    ''' </summary>
    Private Sub _tbToolFillHole_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            FillHole()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try

    End Sub

    Private Sub _tbToolFlipNorms_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            FlipNormal()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbToolDelFacet_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            DeleteFacet()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to FlattenFacets1st; the next handler calls FlattenFacetsVal instead.
    ''' </summary>
    Private Sub _tbToolFlatten1st_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            FlattenFacets1st()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbToolFlattenVal_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            FlattenFacetsVal()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

#End Region

#Region "Change List Bar"

    ''' <summary>
    ''' Undo and redo forward to UndoChange and RedoChange inside the cursor wrapper.
    ''' </summary>
    Private Sub _tbChngUndo_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            UndoChange()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbChngRedo_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            RedoChange()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' After moving to the next issue, UpdateIssueIndicators runs so the indicators match the newly
    ''' shown issue. The previous-issue handler follows the same order.
    ''' </summary>
    Private Sub _tbChngIssueNext_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            ShowNextIssue()
            UpdateIssueIndicators()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbChngIssuePrev_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            ShowPreviousIssue()
            UpdateIssueIndicators()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Commit branches on whether any change was recorded. With changes, CommitChanges runs and
    ''' _changes is cleared before the window closes. With none, STLData is set to Nothing and the
    ''' window closes without committing.
    ''' </summary>
    Private Sub _tbChngCommit_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            If _changes.Count > 0 Then
                CommitChanges()
                _changes = Nothing
                Me.Close()
            Else
                ' just exit
                STLData = Nothing
                Me.Close()
            End If
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation only when changes are pending. Answering No resets the cursor and
    ''' leaves the window open. Otherwise, STLData is set to Nothing and the window closes.
    ''' </summary>
    Private Sub _tbChngCancel_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            If _changes.Count > 0 Then
                If MsgBox(_lang.Translate("Are you sure you want to discard any changes", "?"), MsgBoxStyle.YesNo, _lang.Translate("Exit Application", "?")) = MsgBoxResult.No Then
                    EndToolBehavior()
                    Exit Sub
                End If
            End If
            ' With no pending changes there is no prompt, so this point is reached directly.
            STLData = Nothing
            EndToolBehavior()
            Me.Close()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to SelectAllIssues; the next handler calls ClearAllIssues.
    ''' </summary>
    Private Sub _tbChngShowAllIssues_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            SelectAllIssues()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbChngShowNoIssues_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            ClearAllIssues()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub
#End Region

#Region "Events from Visualize Group"

    ''' <summary>
    ''' Stores the given top, left, height and width with AddPositionValues under the key "TBVis".
    ''' The two handlers below use "TBTool" and "TBChng". The empty Catch means a failure to store
    ''' the values never raises an error here.
    ''' </summary>
    Private Sub _WindowSizeChange_Vis(Top As Integer, Left As Integer, Height As Integer, Width As Integer)
        Try
            AddPositionValues("TBVis", Top, Left, Height, Width)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same as the handler above, for the key "TBTool".
    ''' </summary>
    Private Sub _WindowSizeChange_Tool(Top As Integer, Left As Integer, Height As Integer, Width As Integer)
        Try
            AddPositionValues("TBTool", Top, Left, Height, Width)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same as the handlers above, for the key "TBChng".
    ''' </summary>
    Private Sub _WindowSizeChange_Chng(Top As Integer, Left As Integer, Height As Integer, Width As Integer)
        Try
            AddPositionValues("TBChng", Top, Left, Height, Width)
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Cursor Change"

    ''' <summary>
    ''' Shows the wait cursor on the whole window while a tool runs.
    ''' </summary>
    Private Sub StartToolBehavior()
        Me.Cursor = Cursors.Wait
    End Sub

    ''' <summary>
    ''' Setting Cursor to Nothing removes the window's cursor override, so the normal cursor
    ''' returns. Focus then takes keyboard focus back to the window from the toolbar control that
    ''' was clicked.
    ''' </summary>
    Private Sub EndToolBehavior()
        Me.Cursor = Nothing
        Me.Focus()
    End Sub

#End Region

End Class

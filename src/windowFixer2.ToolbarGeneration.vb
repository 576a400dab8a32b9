' Builds the two floating tool trays of this window and handles several visualization buttons.
' GenerateToolTB fills a "Tools" tray with one vertical toolbar of mesh-editing buttons.
' GenerateChngTB fills a "Changes" tray with four toolbars for undo/redo, issue navigation, issue
' selection and commit/cancel. Both read each tray's position and size from the brace-delimited
' string in _cfg.ItemPositions through GetPostionValues, and write defaults back through
' AddPositionValues when no usable entry exists. Each visualization handler runs its action
' between StartToolBehavior and EndToolBehavior, and still calls EndToolBehavior before reporting
' any exception. Option Compare Text makes every "=" string comparison in this file
' case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Imaging
Imports Inventor


''' <summary>
''' Interaction logic for windowFixer.xaml
''' </summary>
Partial Public Class windowFixer2
    Inherits System.Windows.Window


#Region "Toolbar Functions"

    ''' <summary>
    ''' Creates the "Tools" tray, adds it to _toolBars and hooks its WindowChanged event to
    ''' _WindowSizeChange_Tool. Default width and height scale with Size; for example, Size = 35
    ''' gives dfltW = CInt(15.2 * 35) = 532 and dfltH = CInt(1.6285714... * 35) = 57, placed at X =
    ''' 10, Y = 15.
    ''' </summary>
    Private Sub GenerateToolTB(Size As Double)
        ' Every button in this tray starts disabled and drawn at this opacity, so unavailable
        ' tools look faded.
        Dim OpacityOff As Double = 0.5

        Dim dfltW As Integer = CInt(15.2 * Size)
        Dim dfltH As Integer = CInt(1.6285714285714286 * Size)
        Dim dfltX As Integer = 10
        Dim dfltY As Integer = 15

        ' A stored "TBTool" entry overrides all four defaults. When there is no entry, or reading
        ' one throws, the defaults are written into the configuration string, so the next call
        ' finds an entry.
        Try
            Dim fPos As Tuple(Of Integer, Integer, Integer, Integer) = GetPostionValues("TBTool")
            If fPos IsNot Nothing Then
                dfltX = fPos.Item1
                dfltY = fPos.Item2
                dfltW = fPos.Item3
                dfltH = fPos.Item4
            Else
                AddPositionValues("TBTool", dfltX, dfltY, dfltW, dfltH)
            End If
        Catch ex As Exception
            AddPositionValues("TBTool", dfltX, dfltY, dfltW, dfltH)
        End Try

        ' The tray receives the tuple in the same (X, Y, W, H) order that is stored in the
        ' configuration string.
        Dim ToolTB As New windowToolTray(New Tuple(Of Integer, Integer, Integer, Integer)(dfltX, dfltY, dfltW, dfltH), _lang)
        Dim tb As New ToolBar
        ToolTB.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
        ToolTB.VerticalAlignment = System.Windows.VerticalAlignment.Stretch
        ToolTB.SetTitle(_lang.Translate("Tools"))
        ToolTB.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Stretch
        ' Both the tray window and its inner ToolBarTray are set to vertical, so the buttons stack
        ' in a column.
        ToolTB.OrientVertically(True)
        ToolTB.tbTray.Orientation = System.Windows.Controls.Orientation.Vertical
        tb.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Stretch
        tb.VerticalContentAlignment = System.Windows.VerticalAlignment.Stretch

        ' All buttons are square, with Size used for both height and width.
        Dim dflSz As Double = Size

        ' Every button follows the same pattern. It shows a pack-URI icon from the application
        ' resources stretched to fill, starts disabled at OpacityOff, and enables ShowOnDisabled
        ' so its tooltip still appears while disabled. It also gets a click handler and a fixed
        ' Tag string that stays the same regardless of the translated tooltip text.
        Dim tbMMove As New Button
        With tbMMove
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fMoveVert.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            ' The second argument to Translate carries the keyboard shortcut text that goes with
            ' the tooltip; tools without a shortcut pass only one argument.
            .ToolTip = _lang.Translate("Move Selected Vertex", " (V)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbMMove, True)
            AddHandler .Click, AddressOf _tbToolMoveVert_Click
            .Tag = "Tool_MoveVert"
        End With
        tb.Items.Add(tbMMove)
        ' A separator follows each button except the last one, the flatten-to-value button.
        tb.Items.Add(New Separator)

        Dim tbMCtr As New Button
        With tbMCtr
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fMergeCtr.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Merge Vertices at Center")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbMCtr, True)
            AddHandler .Click, AddressOf _tbToolMergeCenter_Click
            .Tag = "Tool_MergePointsCtr"
        End With
        tb.Items.Add(tbMCtr)
        tb.Items.Add(New Separator)

        Dim tbM1 As New Button
        With tbM1
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fMerge1st.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Merge Vertices at First", " (C)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbM1, True)
            AddHandler .Click, AddressOf _tbToolMerge1st_Click
            .Tag = "Tool_MergePoints1st"
        End With
        tb.Items.Add(tbM1)
        tb.Items.Add(New Separator)

        Dim tbSE As New Button
        With tbSE
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fSplitEdge.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Split Edge", " (E)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbSE, True)
            AddHandler .Click, AddressOf _tbToolSplitEdge_Click
            .Tag = "Tool_SplitEdge"
        End With
        tb.Items.Add(tbSE)
        tb.Items.Add(New Separator)

        Dim tbSP As New Button
        With tbSP
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fSplitParam.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Split Edge by Parameter")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbSP, True)
            AddHandler .Click, AddressOf _tbToolSplitEdgeParam_Click
            .Tag = "Tool_SplitEdgeParam"
        End With
        tb.Items.Add(tbSP)
        tb.Items.Add(New Separator)

        Dim tbCF As New Button
        With tbCF
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fCreateFacet.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Create New Facet", " (F)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbCF, True)
            AddHandler .Click, AddressOf _tbToolCreateFacet_Click
            .Tag = "Tool_NewFacet"
        End With
        tb.Items.Add(tbCF)
        tb.Items.Add(New Separator)

        Dim tbSW As New Button
        With tbSW
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fSwapEdges.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Switch Edges")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbSW, True)
            AddHandler .Click, AddressOf _tbToolSwitchEdges_Click
            .Tag = "Tool_SwitchEdges"
        End With
        tb.Items.Add(tbSW)
        tb.Items.Add(New Separator)

        Dim tbSC As New Button
        With tbSC
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fCloseHole.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Fill Hole", " (H)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbSC, True)
            AddHandler .Click, AddressOf _tbToolFillHole_Click
            .Tag = "Tool_FillHole"
        End With
        tb.Items.Add(tbSC)
        tb.Items.Add(New Separator)

        Dim tbFn As New Button
        With tbFn
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fFlipNorm.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Flip Normals", " (N)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbFn, True)
            AddHandler .Click, AddressOf _tbToolFlipNorms_Click
            .Tag = "Tool_FlipNorms"
        End With
        tb.Items.Add(tbFn)
        tb.Items.Add(New Separator)

        Dim tbDF As New Button
        With tbDF
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fDelFacet.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Delete Facet", "(Del / X)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbDF, True)
            AddHandler .Click, AddressOf _tbToolDelFacet_Click
            .Tag = "Tool_DelFacet"
        End With
        tb.Items.Add(tbDF)
        tb.Items.Add(New Separator)

        Dim tbF1 As New Button
        With tbF1
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fFlatten.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Flatten Facets - Parallel to 1st", " (P)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbF1, True)
            AddHandler .Click, AddressOf _tbToolFlatten1st_Click
            .Tag = "Tool_Flatten1st"
        End With
        tb.Items.Add(tbF1)
        tb.Items.Add(New Separator)

        Dim tbFV As New Button
        With tbFV
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fFlattenVal.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Flatten Facets - To Value")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbFV, True)
            AddHandler .Click, AddressOf _tbToolFlattenVal_Click
            .Tag = "Tool_FlattenVal"
        End With
        tb.Items.Add(tbFV)

        ' This tray holds only one toolbar. The tray is recorded in _toolBars once its resize
        ' handler is attached.
        ToolTB.tbTray.ToolBars.Add(tb)
        AddHandler ToolTB.WindowChanged, AddressOf _WindowSizeChange_Tool
        _toolBars.Add(ToolTB)
    End Sub

    ''' <summary>
    ''' Creates the "Changes" tray with four separate toolbars, one for each inner tray, and
    ''' registers it the same way as the Tools tray. For Size = 35, the default size is
    ''' CInt(5.4857... * 35) = 192 wide by CInt(3.3142... * 35) = 116 high, at X = 15, Y = 990.
    ''' </summary>
    Private Sub GenerateChngTB(Size As Double)
        Dim dflSz As Double = Size
        Dim OpacityOff As Double = 0.5

        Dim dfltW As Integer = CInt(5.485714285714286 * Size)
        Dim dfltH As Integer = CInt(3.3142857142857145 * Size)
        Dim dfltX As Integer = 15
        Dim dfltY As Integer = 990

        ' Uses the same load-or-seed logic as the Tools tray, under the key "TBChng".
        Try
            Dim fPos As Tuple(Of Integer, Integer, Integer, Integer) = GetPostionValues("TBChng")
            If fPos IsNot Nothing Then
                dfltX = fPos.Item1
                dfltY = fPos.Item2
                dfltW = fPos.Item3
                dfltH = fPos.Item4
            Else
                AddPositionValues("TBChng", dfltX, dfltY, dfltW, dfltH)
            End If
        Catch ex As Exception
            AddPositionValues("TBChng", dfltX, dfltY, dfltW, dfltH)
        End Try

        Dim ChngToolTB As New windowToolTray(New Tuple(Of Integer, Integer, Integer, Integer)(dfltX, dfltY, dfltW, dfltH), _lang)
        Dim tb As New ToolBar
        Dim tb2 As New ToolBar
        Dim tb3 As New ToolBar
        Dim tb4 As New ToolBar
        ChngToolTB.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
        ChngToolTB.VerticalAlignment = System.Windows.VerticalAlignment.Stretch
        ChngToolTB.SetTitle(_lang.Translate("Changes"))
        ChngToolTB.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Stretch
        ' Only the first toolbar has its content alignment set to stretch.
        tb.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Stretch


        Dim tbUndo As New Button
        With tbUndo
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fUndo.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .ToolTip = _lang.Translate("Undo Last Change", " (Ctrl+Z)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbUndo, True)
            .Height = dflSz
            .Width = dflSz
            AddHandler .Click, AddressOf _tbChngUndo_Click
            .Tag = "Change_Undo"
        End With
        tb.Items.Add(tbUndo)
        tb.Items.Add(New Separator)

        Dim tbRedo As New Button
        With tbRedo
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fRedo.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Redo Last Change", " (Ctrl+R)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbRedo, True)
            AddHandler .Click, AddressOf _tbChngRedo_Click
            .Tag = "Change_Redo"
        End With
        tb.Items.Add(tbRedo)


        ' No separator is added after Redo, because Previous starts a different toolbar.
        Dim tbPrev As New Button
        With tbPrev
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fPrevIssue.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Previous Issue Location", " (Ctrl-Tab)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbPrev, True)
            AddHandler .Click, AddressOf _tbChngIssuePrev_Click
            .Tag = "Issue_Previous"
        End With
        tb2.Items.Add(tbPrev)
        tb2.Items.Add(New Separator)

        Dim tbNext As New Button
        With tbNext
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fNextIssue.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Next Issue Location", " (Tab)")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbNext, True)
            AddHandler .Click, AddressOf _tbChngIssueNext_Click
            .Tag = "Issue_Next"
        End With
        tb2.Items.Add(tbNext)

        Dim tbSA As New Button
        With tbSA
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fSelAllIssues.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Select All Issues")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbSA, True)
            AddHandler .Click, AddressOf _tbChngShowAllIssues_Click
            .Tag = "Issue_All"
        End With
        tb3.Items.Add(tbSA)
        tb3.Items.Add(New Separator)

        Dim tbSN As New Button
        With tbSN
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fClearIssues.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = OpacityOff
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Clear Issue Selection")
            .IsEnabled = False
            ToolTipService.SetShowOnDisabled(tbSN, True)
            AddHandler .Click, AddressOf _tbChngShowNoIssues_Click
            .Tag = "Issue_None"
        End With
        tb3.Items.Add(tbSN)

        ' Commit and Cancel are the only buttons in this file that start enabled at full opacity,
        ' so they are usable before any other state turns the remaining buttons on.
        Dim tbCm As New Button
        With tbCm
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fCommit.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = 1.0
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Commit Changes")
            .IsEnabled = True
            ToolTipService.SetShowOnDisabled(tbCm, True)
            AddHandler .Click, AddressOf _tbChngCommit_Click
            .Tag = "Commit"
        End With
        tb4.Items.Add(tbCm)
        tb4.Items.Add(New Separator)

        Dim tbCx As New Button
        With tbCx
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fCancel.ico")), .Stretch = Stretch.UniformToFill}
            .Opacity = 1.0
            .Height = dflSz
            .Width = dflSz
            .ToolTip = _lang.Translate("Cancel Changes & Exit")
            .IsEnabled = True
            ToolTipService.SetShowOnDisabled(tbCx, True)
            AddHandler .Click, AddressOf _tbChngCancel_Click
            .Tag = "Cancel"
        End With
        tb4.Items.Add(tbCx)

        ' Each toolbar goes into a separately named tray (tbTray to tbTray4) of the same tool-tray
        ' window.
        ChngToolTB.tbTray.ToolBars.Add(tb)
        ChngToolTB.tbTray2.ToolBars.Add(tb2)
        ChngToolTB.tbTray3.ToolBars.Add(tb3)
        ChngToolTB.tbTray4.ToolBars.Add(tb4)
        AddHandler ChngToolTB.WindowChanged, AddressOf _WindowSizeChange_Chng
        _toolBars.Add(ChngToolTB)

    End Sub

    ''' <summary>
    ''' Looks up the (X, Y, W, H) stored for Identifier in a string such as
    ''' "{TBTool:10|15|532|57}{TBChng:15|990|192|116}". Splitting on both braces with
    ''' RemoveEmptyEntries yields one "name:a|b|c|d" chunk per entry. The first chunk whose name
    ''' matches, case-insensitively, is parsed with CInt and returned. If no name matches, the
    ''' result is Nothing. If the string is Nothing, or an entry read before a match lacks a colon,
    ''' has fewer than four values or has a non-numeric value, the exception is caught and the
    ''' result is also Nothing.
    ''' </summary>
    Private Function GetPostionValues(Identifier As String) As Tuple(Of Integer, Integer, Integer, Integer)
        Dim Item1 As Integer
        Dim Item2 As Integer
        Dim Item3 As Integer
        Dim Item4 As Integer
        Try
            Dim vals() As String = _cfg.ItemPositions.Split(New Char() {"{"c, "}"c}, StringSplitOptions.RemoveEmptyEntries)
            For i As Int32 = 0 To vals.Length - 1
                Dim subdivs() As String = vals(i).Split(New Char() {":"c}, StringSplitOptions.RemoveEmptyEntries)
                ' Only the text before the first colon is compared; entries for other identifiers
                ' are skipped without reading their numbers.
                If subdivs(0).ToLower = Identifier.ToLower Then
                    ' Values are separated by "|". Extra values after the fourth are ignored, and
                    ' empty pieces between bars are dropped before indexing.
                    Dim subsubvals() As String = subdivs(1).Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                    Item1 = CInt(subsubvals(0))
                    Item2 = CInt(subsubvals(1))
                    Item3 = CInt(subsubvals(2))
                    Item4 = CInt(subsubvals(3))
                    Return New Tuple(Of Integer, Integer, Integer, Integer)(Item1, Item2, Item3, Item4)
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds _cfg.ItemPositions from scratch, keeping every existing entry in order and
    ''' replacing each entry whose name matches Identifier with the new four values. If no entry
    ''' matched, the new one is appended at the end. For example, adding TBChng 15, 990, 192, 116 to
    ''' "{TBTool:10|15|532|57}" produces "{TBTool:10|15|532|57}{TBChng:15|990|192|116}".
    ''' </summary>
    Private Sub AddPositionValues(Identifier As String, Item1 As Integer, Item2 As Integer, Item3 As Integer, Item4 As Integer)
        Dim vals() As String
        Dim i As Int32
        ' Starts empty and gathers the rebuilt entries; it is assigned to the configuration on
        ' every call, even after an exception.
        Dim newstr As String = ""
        Dim found As Boolean = False

        Try
            vals = _cfg.ItemPositions.Split(New Char() {"{"c, "}"c}, StringSplitOptions.RemoveEmptyEntries)
            If vals.Length = 0 Then
                newstr = newstr & "{" & Identifier & ":" & Item1.ToString & "|" & Item2.ToString & "|" & Item3.ToString & "|" & Item4.ToString & "}"
                found = True
            End If
            For i = 0 To vals.Length - 1
                Dim subdivs() As String = vals(i).Split(New Char() {":"c}, StringSplitOptions.RemoveEmptyEntries)
                If subdivs(0).ToLower = Identifier.ToLower Then
                    ' If several entries share the identifier, each one is replaced by the same
                    ' new values.
                    newstr = newstr & "{" & Identifier & ":" & Item1.ToString & "|" & Item2.ToString & "|" & Item3.ToString & "|" & Item4.ToString & "}"
                    found = True
                Else
                    ' Entries for other identifiers are re-wrapped in braces exactly as they were
                    ' read.
                    newstr = newstr & "{" & vals(i) & "}"
                End If
            Next
        Catch ex As Exception

        End Try
        ' This also covers a Nothing configuration string. In that case Split throws inside the
        ' Try, newstr is still empty, and the result is just the new entry.
        If Not found Then newstr = newstr & "{" & Identifier & ":" & Item1.ToString & "|" & Item2.ToString & "|" & Item3.ToString & "|" & Item4.ToString & "}"
        _cfg.ItemPositions = newstr
    End Sub

#End Region


#Region "Visualization Options"

    ''' <summary>
    ''' Toggles the camera using the same guarded pattern as the handlers below. StartToolBehavior
    ''' runs first, and EndToolBehavior runs on both the success and the failure path, so an
    ''' exception never skips it.
    ''' </summary>
    Private Sub _tbVisualOrtho_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            toggleCamera()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            ' The error text is the translated "Operation Failed" prefix, plus the second
            ' Translate argument, followed by the exception message, shown in a critical message
            ' box.
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbVisualExpandSel_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            ' Expanding requires at least one current selection; when fSelections is Nothing or
            ' empty, nothing happens and no error is shown.
            If fSelections IsNot Nothing Then
                If fSelections.Count > 0 Then
                    ExpandSelection()
                    ' UpdateToolOptions runs only after the selection has actually been expanded.
                    UpdateToolOptions()
                End If
            End If
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    Private Sub _tbVisualShrinkSel_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            If fSelections IsNot Nothing Then
                ' Retracting requires more than one selection, so a single remaining selection is
                ' never retracted by this button.
                If fSelections.Count > 1 Then
                    RetractSelection()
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
    ''' Calls GrowVisibility with no precondition checked here; any failure is reported through the
    ''' shared message box.
    ''' </summary>
    Private Sub _tbVisualExpandVis_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            GrowVisibility()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Calls SelectionsToReducedDisplay with no selection check in this handler, leaving an empty
    ''' or missing selection to that method.
    ''' </summary>
    Private Sub _tbVisualSelToVis_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartToolBehavior()
            SelectionsToReducedDisplay()
            EndToolBehavior()
        Catch ex As Exception
            EndToolBehavior()
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

#End Region


End Class

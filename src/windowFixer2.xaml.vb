' Builds the floating toolbar windows for this fixer window and finds their controls again by tag.
' GenerateToolBars picks an icon size from the config, resets the _toolBars list and calls the
' three generators in a fixed order. The visibility generator shown here reads, or stores, a saved
' window position under the key "TBVis". It then builds a windowToolTray holding four ToolBar rows
' of Buttons and ToggleButtons, wires each Click to a handler, gives each control a string Tag and
' appends the tray to _toolBars. GetToolBarButtonObject later walks every tray in _toolBars and
' returns the control whose Tag matches, so the Tag strings set here are the lookup keys. Option
' Compare Text makes the = operator on strings ignore case throughout this file.
Option Compare Text
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Partial Public Class windowFixer2
    Inherits Window

    ''' <summary>
    ''' Returns the first Button or ToggleButton whose Tag text equals TagIdentifier, or Nothing
    ''' when none matches. The search order is tray by tray in list order; within a tray it goes
    ''' tbTray, tbTray2, tbTray3, tbTray4, then tbTray5, each bar in order and each item in order.
    ''' If two controls share a Tag, the earliest one in that order wins. Every Button or
    ''' ToggleButton in the trays needs a non-Nothing Tag, because Tag.ToString is called on it
    ''' before comparing.
    ''' </summary>
    Private Function GetToolBarButtonObject(TagIdentifier As String) As Object
        ' An unset or empty list means GenerateToolBars has not filled it yet, so there is nothing
        ' to search.
        If _toolBars Is Nothing OrElse _toolBars.Count = 0 Then Return Nothing

        ' Each windowToolTray in _toolBars is one floating toolbar window, for example the
        ' Selection tray added by GenerateVisTB.
        For TB As Integer = 0 To _toolBars.Count - 1
            Dim BarIdx As Integer
            ' Searches the bars in the tray's first ToolBarTray. The same block is repeated below
            ' for tbTray2 to tbTray5.
            For BarIdx = 0 To _toolBars(TB).tbTray.ToolBars.Count - 1
                Dim ItemIdx As Integer
                Dim tbDum As ToolBar = _toolBars(TB).tbTray.ToolBars.Item(BarIdx)
                For ItemIdx = 0 To tbDum.Items.Count - 1
                    ' Compares exact runtime types, so subclasses of Button would not match.
                    ' ToggleButton does not derive from Button, so it is handled by the ElseIf
                    ' branch. Separators match neither branch and are skipped.
                    If tbDum.Items.Item(ItemIdx).GetType Is New Button().GetType Then
                        ' Both sides are lowered, and Option Compare Text already makes = ignore
                        ' case. For example, a request for "vis_ortho" matches the Tag
                        ' "Vis_Ortho".
                        If DirectCast(tbDum.Items.Item(ItemIdx), Button).Tag.ToString.ToLower = TagIdentifier.ToLower Then
                            Return tbDum.Items(ItemIdx)
                        Else
                            Continue For
                        End If
                    ElseIf tbDum.Items(ItemIdx).GetType Is New ToggleButton().GetType Then
                        If DirectCast(tbDum.Items.Item(ItemIdx), ToggleButton).Tag.ToString.ToLower = TagIdentifier.ToLower Then
                            Return tbDum.Items(ItemIdx)
                        End If
                    End If
                Next
                tbDum = Nothing
            Next
            ' Second ToolBarTray of the same window. In GenerateVisTB this holds the tbVis2 row,
            ' which starts with "Vis_Expand".
            For BarIdx = 0 To _toolBars(TB).tbTray2.ToolBars.Count - 1
                Dim ItemIdx As Integer
                Dim tbDum As ToolBar = _toolBars(TB).tbTray2.ToolBars.Item(BarIdx)
                For ItemIdx = 0 To tbDum.Items.Count - 1
                    If tbDum.Items.Item(ItemIdx).GetType Is New Button().GetType Then
                        If DirectCast(tbDum.Items.Item(ItemIdx), Button).Tag.ToString.ToLower = TagIdentifier.ToLower Then
                            Return tbDum.Items(ItemIdx)
                        Else
                            Continue For
                        End If
                    ElseIf tbDum.Items(ItemIdx).GetType Is New ToggleButton().GetType Then
                        If DirectCast(tbDum.Items.Item(ItemIdx), ToggleButton).Tag.ToString.ToLower = TagIdentifier.ToLower Then
                            Return tbDum.Items(ItemIdx)
                        End If
                    End If
                Next
                tbDum = Nothing
            Next
            ' Third ToolBarTray, holding the vertex and edge display-size buttons in the Selection
            ' tray.
            For BarIdx = 0 To _toolBars(TB).tbTray3.ToolBars.Count - 1
                Dim ItemIdx As Integer
                Dim tbDum As ToolBar = _toolBars(TB).tbTray3.ToolBars.Item(BarIdx)
                For ItemIdx = 0 To tbDum.Items.Count - 1
                    If tbDum.Items.Item(ItemIdx).GetType Is New Button().GetType Then
                        If DirectCast(tbDum.Items.Item(ItemIdx), Button).Tag.ToString.ToLower = TagIdentifier.ToLower Then
                            Return tbDum.Items(ItemIdx)
                        Else
                            Continue For
                        End If
                    ElseIf tbDum.Items(ItemIdx).GetType Is New ToggleButton().GetType Then
                        If DirectCast(tbDum.Items.Item(ItemIdx), ToggleButton).Tag.ToString.ToLower = TagIdentifier.ToLower Then
                            Return tbDum.Items(ItemIdx)
                        End If
                    End If
                Next
                tbDum = Nothing
            Next
            ' Fourth ToolBarTray, holding the selection-editing buttons such as "Sel_Expand" and
            ' "Sel_Clear" in the Selection tray.
            For BarIdx = 0 To _toolBars(TB).tbTray4.ToolBars.Count - 1
                Dim ItemIdx As Integer
                Dim tbDum As ToolBar = _toolBars(TB).tbTray4.ToolBars.Item(BarIdx)
                For ItemIdx = 0 To tbDum.Items.Count - 1
                    If tbDum.Items.Item(ItemIdx).GetType Is New Button().GetType Then
                        If DirectCast(tbDum.Items.Item(ItemIdx), Button).Tag.ToString.ToLower = TagIdentifier.ToLower Then
                            Return tbDum.Items(ItemIdx)
                        Else
                            Continue For
                        End If
                    ElseIf tbDum.Items(ItemIdx).GetType Is New ToggleButton().GetType Then
                        If DirectCast(tbDum.Items.Item(ItemIdx), ToggleButton).Tag.ToString.ToLower = TagIdentifier.ToLower Then
                            Return tbDum.Items(ItemIdx)
                        End If
                    End If
                Next
                tbDum = Nothing
            Next
            ' Fifth ToolBarTray. GenerateVisTB adds no bar to it, so for the Selection tray this
            ' loop finds zero bars and runs no iterations.
            For BarIdx = 0 To _toolBars(TB).tbTray5.ToolBars.Count - 1
                Dim ItemIdx As Integer
                Dim tbDum As ToolBar = _toolBars(TB).tbTray5.ToolBars.Item(BarIdx)
                For ItemIdx = 0 To tbDum.Items.Count - 1
                    If tbDum.Items.Item(ItemIdx).GetType Is New Button().GetType Then
                        If DirectCast(tbDum.Items.Item(ItemIdx), Button).Tag.ToString.ToLower = TagIdentifier.ToLower Then
                            Return tbDum.Items(ItemIdx)
                        Else
                            Continue For
                        End If
                    ElseIf tbDum.Items(ItemIdx).GetType Is New ToggleButton().GetType Then
                        If DirectCast(tbDum.Items.Item(ItemIdx), ToggleButton).Tag.ToString.ToLower = TagIdentifier.ToLower Then
                            Return tbDum.Items(ItemIdx)
                        End If
                    End If
                Next
                tbDum = Nothing
            Next
        Next
        ' Reached when no tray holds a matching control. Callers get Nothing and must check for it
        ' before casting.
        Return Nothing
    End Function

#Region "Tool Bar Generation Section"
    ''' <summary>
    ''' Rebuilds every floating toolbar window. The order of the three generator calls fixes the
    ''' order of trays in _toolBars, and that is the order GetToolBarButtonObject searches.
    ''' </summary>
    Private Sub GenerateToolBars()
        Try
            Dim TBSIZE As Double
            ' Because of Option Compare Text the comparison ignores case. Only "small" gives
            ' 35-unit buttons; any other IconsSize value gives 50.
            If _cfg.IconsSize.ToLower = "small" Then
                TBSIZE = 35
            Else
                TBSIZE = 50
            End If
            Dim timer As New Stopwatch()
            timer.Start()
            ' A fresh list replaces any trays from an earlier call, so lookups only see the trays
            ' built in this run.
            _toolBars = New List(Of windowToolTray)
            GenerateVisTB(TBSIZE)
            GenerateToolTB(TBSIZE)
            GenerateChngTB(TBSIZE)
            timer.Stop()
            Dim tim As Long = timer.ElapsedMilliseconds
        Catch ex As Exception
            ' An exception from any generator stops the remaining generators and is shown in a
            ' critical message box. Trays already appended before the failure stay in _toolBars.
            MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
        End Try
    End Sub

#Region "Visibility Toolbars Generation"
    ''' <summary>
    ''' Builds the "Selection" tray, laid out as four toolbar rows. Row one holds the view and
    ''' selection-type toggles, row two the visibility commands, row three the vertex and edge size
    ''' steppers, and row four the selection editing commands. Size is both the button edge length
    ''' and the scale for the default window position.
    ''' </summary>
    Private Sub GenerateVisTB(Size As Double)
        Dim NewSize As Double = Size
        Dim iconOpacity As Double = 0.5
        ' The default X and Y grow with the icon size. For 35 they are CInt(192.0) = 192 and
        ' CInt(235.0) = 235. For 50 they are CInt(274.29) = 274 and CInt(335.71) = 336.
        Dim windowXpos As Integer = CInt(5.485714285714286 * Size)
        Dim windowYpos As Integer = CInt(6.714285714285714 * Size)
        ' Default width and height, used when no stored position exists for "TBVis".
        Dim windowWPos As Integer = 200
        Dim windowHPos As Integer = 990
        Try
            ' The returned tuple is read in the order width, height, X, Y. Nothing means no entry
            ' exists yet, so the defaults are recorded for this key.
            Dim HXY = GetPostionValues("TBVis")
            If HXY IsNot Nothing Then
                windowWPos = HXY.Item1
                windowHPos = HXY.Item2
                windowXpos = HXY.Item3
                windowYpos = HXY.Item4
            Else
                AddPositionValues("TBVis", windowWPos, windowHPos, windowXpos, windowYpos)
            End If
        Catch ex As Exception
            ' If reading the stored position throws, the defaults are stored and used instead, so
            ' the tray is still built.
            AddPositionValues("TBVis", windowWPos, windowHPos, windowXpos, windowYpos)
        End Try

        ' The tuple keeps the same width, height, X, Y order that GetPostionValues returns, and it
        ' is handed to the windowToolTray constructor.
        Dim tbPositions As New Tuple(Of Integer, Integer, Integer, Integer)(windowWPos, windowHPos, windowXpos, windowYpos)
        Dim TB As New windowToolTray(tbPositions, _lang)
        Dim tbVis As New ToolBar
        Dim tbVis2 As New ToolBar
        Dim tbVis3 As New ToolBar
        Dim tbVis4 As New ToolBar
        Dim tbVis5 As New ToolBar

        TB.HorizontalAlignment = HorizontalAlignment.Stretch
        TB.VerticalAlignment = VerticalAlignment.Stretch
        ' The window title is passed through the translator, like every tooltip below.
        TB.SetTitle(_lang.Translate("Selection"))
        TB.HorizontalContentAlignment = HorizontalAlignment.Stretch
        ' Rows two, four and five stretch their content horizontally; rows one and three keep the
        ' default alignment.
        tbVis2.HorizontalContentAlignment = HorizontalAlignment.Stretch
        tbVis4.HorizontalContentAlignment = HorizontalAlignment.Stretch
        tbVis5.HorizontalContentAlignment = HorizontalAlignment.Stretch

        'Toggle Ortho
        Dim btnVisOrtho As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fOrtho.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Toggle between Orthographic and Perspective View"),
            .IsEnabled = True
        }
        ' Tooltips would not show on disabled controls without this. It is set on every button so
        ' that disabled ones, such as the selection commands, still explain themselves.
        ToolTipService.SetShowOnDisabled(btnVisOrtho, True)
        AddHandler btnVisOrtho.Click, AddressOf _tbVisualOrtho_Click
        ' This Tag is the key GetToolBarButtonObject matches against. Renaming it breaks any
        ' lookup that uses the old string.
        btnVisOrtho.Tag = "Vis_Ortho"
        tbVis.Items.Add(btnVisOrtho)

        'Separator 1
        tbVis.Items.Add(New Separator)

        'Visual Transparency
        Dim btnVisTrans As New ToggleButton With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fTrans.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Toggle between Transparent and Opaque Facets"),
            .IsEnabled = True,
            .IsChecked = True
        }
        ' The transparency toggle starts checked, so its initial state reads as on.
        ToolTipService.SetShowOnDisabled(btnVisTrans, True)
        AddHandler btnVisTrans.Click, AddressOf _tbVisualToggleTransparency_Click
        ' Toggle tags use the "Sel_" prefix even though the buttons sit in the first row; lookups
        ' depend on the exact string, not on the row.
        btnVisTrans.Tag = "Sel_ToggleTransparency"
        tbVis.Items.Add(btnVisTrans)

        'Separator 2
        tbVis.Items.Add(New Separator)

        'Selection Facets View
        Dim btnVisSelFacets As New ToggleButton With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fSelFacet.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Toggle Selection of Facets", " (Ctrl+F)"),
            .IsEnabled = True,
            .IsChecked = True
        }
        ' Facets, edges and vertices each have their own checked toggle. The tooltip text names
        ' the keyboard shortcut shown to the user.
        ToolTipService.SetShowOnDisabled(btnVisSelFacets, True)
        AddHandler btnVisSelFacets.Click, AddressOf _tbVisualSelFacets_Click
        btnVisSelFacets.Tag = "Sel_ToggleFacets"
        tbVis.Items.Add(btnVisSelFacets)

        'Separator 2
        tbVis.Items.Add(New Separator)

        'Selection Edges View
        Dim btnVisSelEdges As New ToggleButton With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fSelEdge.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Toggle Selection of Edges", " (Ctrl+E)"),
            .IsEnabled = True,
            .IsChecked = True
        }
        ToolTipService.SetShowOnDisabled(btnVisSelEdges, True)
        AddHandler btnVisSelEdges.Click, AddressOf _tbVisualSelEdges_Click
        btnVisSelEdges.Tag = "Sel_ToggleEdges"
        tbVis.Items.Add(btnVisSelEdges)

        'Separator 2
        tbVis.Items.Add(New Separator)

        'Selection Vertices View
        Dim btnVisSelVerts As New ToggleButton With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fSelVert.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Toggle Selection of Vertices", " (Ctrl+V)"),
            .IsEnabled = True,
            .IsChecked = True
        }
        ' The vertices toggle is the last item in the first row; the next control starts the
        ' second row.
        ToolTipService.SetShowOnDisabled(btnVisSelVerts, True)
        AddHandler btnVisSelVerts.Click, AddressOf _tbVisualSelVerts_Click
        btnVisSelVerts.Tag = "Sel_ToggleVerts"
        tbVis.Items.Add(btnVisSelVerts)


        'Expand Visible
        Dim btnVisExpandVis As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fExpVis.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Expand Visible Items", " (Spc)"),
            .IsEnabled = True
        }
        ' First control of the second row, which is added to tbVis2 and therefore ends up in
        ' tbTray2.
        ToolTipService.SetShowOnDisabled(btnVisExpandVis, True)
        AddHandler btnVisExpandVis.Click, AddressOf _tbVisualExpandVis_Click
        btnVisExpandVis.Tag = "Vis_Expand"
        tbVis2.Items.Add(btnVisExpandVis)

        'Separator 1
        tbVis2.Items.Add(New Separator)

        'Show Selection Only
        Dim btnVisSelToVis As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fSel2Vis.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = iconOpacity,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Show Selection Only"),
            .IsEnabled = False
        }
        ' This button starts disabled and at iconOpacity 0.5, so it looks dimmed. It stays that
        ' way until its IsEnabled and Opacity are changed, for example after a lookup through its
        ' "Vis_SelOnly" tag.
        ToolTipService.SetShowOnDisabled(btnVisSelToVis, True)
        AddHandler btnVisSelToVis.Click, AddressOf _tbVisualSelToVis_Click
        btnVisSelToVis.Tag = "Vis_SelOnly"
        tbVis2.Items.Add(btnVisSelToVis)

        'Separator 2
        tbVis2.Items.Add(New Separator)

        'Show All
        Dim btnVisShowAll As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fAllVis.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Show All"),
            .IsEnabled = True
        }
        ToolTipService.SetShowOnDisabled(btnVisShowAll, True)
        AddHandler btnVisShowAll.Click, AddressOf _tbVisualShowAll_Click
        btnVisShowAll.Tag = "Vis_All"
        tbVis2.Items.Add(btnVisShowAll)

        'Separator 3
        tbVis2.Items.Add(New Separator)

        'Show Selectable Only
        Dim btnVisShowSelectable As New ToggleButton With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fSelVisible.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Show Only Selectable Items"),
            .IsEnabled = True
        }
        ' This ToggleButton has no IsChecked in its initializer, so it starts with the control's
        ' default state, unlike the checked toggles in the first row.
        ToolTipService.SetShowOnDisabled(btnVisShowSelectable, True)
        AddHandler btnVisShowSelectable.Click, AddressOf _tbVisualShowSelectable_Click
        btnVisShowSelectable.Tag = "Vis_Selectable"
        tbVis2.Items.Add(btnVisShowSelectable)

        'Separator 4
        tbVis2.Items.Add(New Separator)

        'Selection Mode
        Dim btnVisToggleSelMode As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fSelMode.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1, .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Change Selection Mode", "(") & _lang.Translate(selModeTip(selMode), ")"),
            .IsEnabled = True
        }
        ' The tooltip is composed once, from the selModeTip entry for the selMode value current at
        ' build time. It only reflects a later mode change if something rewrites it.
        ToolTipService.SetShowOnDisabled(btnVisToggleSelMode, True)
        AddHandler btnVisToggleSelMode.Click, AddressOf _tbVisualToggleSelectionMode_Click
        btnVisToggleSelMode.Tag = "Vis_SelMode"
        tbVis2.Items.Add(btnVisToggleSelMode)


        'Increase Vertex Size
        Dim btnVisIncreaseVertexSize As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fIncrVert.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Increase Vertex Display Size"),
            .IsEnabled = True
        }
        ' The third row holds four size steppers: increase and decrease for vertices, then for
        ' edges. Each is enabled from the start.
        ToolTipService.SetShowOnDisabled(btnVisIncreaseVertexSize, True)
        AddHandler btnVisIncreaseVertexSize.Click, AddressOf _tbVisualIncrVertSize_Click
        btnVisIncreaseVertexSize.Tag = "Vis_IncrVert"
        tbVis3.Items.Add(btnVisIncreaseVertexSize)

        'Separator 1
        tbVis3.Items.Add(New Separator)

        'decrease Vertex Size
        Dim btnVisDecreaseVertexSize As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fDecrVert.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Decrease Vertex Display Size"),
            .IsEnabled = True
        }
        ToolTipService.SetShowOnDisabled(btnVisDecreaseVertexSize, True)
        AddHandler btnVisDecreaseVertexSize.Click, AddressOf _tbVisualDecrVertSize_Click
        btnVisDecreaseVertexSize.Tag = "Vis_DecrVert"
        tbVis3.Items.Add(btnVisDecreaseVertexSize)

        'Separator 2
        tbVis3.Items.Add(New Separator)

        'Increase Edge Size
        Dim btnVisIncreaseEdgeSize As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fIncrEdge.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Increase Edge Display Size"),
            .IsEnabled = True
        }
        ToolTipService.SetShowOnDisabled(btnVisIncreaseEdgeSize, True)
        AddHandler btnVisIncreaseEdgeSize.Click, AddressOf _tbVisualIncrEdgeSize_Click
        btnVisIncreaseEdgeSize.Tag = "Vis_IncrEdge"
        tbVis3.Items.Add(btnVisIncreaseEdgeSize)

        'Separator 3
        tbVis3.Items.Add(New Separator)

        'decrease Edge Size
        Dim btnVisDecreaseEdgeSize As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fDecrEdge.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = 1,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Decrease Edge Display Size"),
            .IsEnabled = True
        }
        ToolTipService.SetShowOnDisabled(btnVisDecreaseEdgeSize, True)
        AddHandler btnVisDecreaseEdgeSize.Click, AddressOf _tbVisualDecrEdgeSize_Click
        btnVisDecreaseEdgeSize.Tag = "Vis_DecrEdge"
        tbVis3.Items.Add(btnVisDecreaseEdgeSize)

        'Expand Selection
        Dim btnVisExpandSelection As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fExpSel.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = iconOpacity,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Expand Selection", " (+)"),
            .IsEnabled = False
        }
        ' The fourth row's five selection commands all start disabled and dimmed to iconOpacity.
        ToolTipService.SetShowOnDisabled(btnVisExpandSelection, True)
        AddHandler btnVisExpandSelection.Click, AddressOf _tbVisualExpandSel_Click
        btnVisExpandSelection.Tag = "Sel_Expand"
        tbVis4.Items.Add(btnVisExpandSelection)

        'Separator 1
        tbVis4.Items.Add(New Separator)

        'Retract Selection
        Dim btnVisRetractSelection As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fRetSel.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = iconOpacity,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Shrink Selection", " (-)"),
            .IsEnabled = False
        }

        ToolTipService.SetShowOnDisabled(btnVisRetractSelection, True)
        AddHandler btnVisRetractSelection.Click, AddressOf _tbVisualShrinkSel_Click
        btnVisRetractSelection.Tag = "Sel_Shrink"
        tbVis4.Items.Add(btnVisRetractSelection)

        'Separator 2
        tbVis4.Items.Add(New Separator)

        'Select Facet Whole - Flood select
        Dim btnVisSelFacetWhole As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fSelFlood.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = iconOpacity,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Flood Select Facets", " (Alt+ LMB)"),
            .IsEnabled = False
        }
        ' The flood-select buttons advertise Alt with the left mouse button as an alternative way
        ' to trigger the same action.
        ToolTipService.SetShowOnDisabled(btnVisSelFacetWhole, True)
        AddHandler btnVisSelFacetWhole.Click, AddressOf _tbVisualFloodSelFacet_Click
        btnVisSelFacetWhole.Tag = "Sel_FloodFacet"
        tbVis4.Items.Add(btnVisSelFacetWhole)

        'Separator 3
        tbVis4.Items.Add(New Separator)

        'Select Edge Whole - Flood select
        Dim btnVisSelEdgeWhole As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fFloodEdge.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = iconOpacity,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Flood Select Edges", " (Alt+LMB)"),
            .IsEnabled = False
        }
        ToolTipService.SetShowOnDisabled(btnVisSelEdgeWhole, True)
        AddHandler btnVisSelEdgeWhole.Click, AddressOf _tbVisualFloodSelEdge_Click
        btnVisSelEdgeWhole.Tag = "Sel_FloodEdge"
        tbVis4.Items.Add(btnVisSelEdgeWhole)

        'Separator 4
        tbVis4.Items.Add(New Separator)

        'Clear Selection
        Dim btnVisClearSelection As New Button With {
            .Content = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/fixer/fClearSel.ico")), .Stretch = Stretch.UniformToFill},
            .Opacity = iconOpacity,
            .Height = NewSize, .Width = NewSize,
            .ToolTip = _lang.Translate("Clear Selection", " (Esc)"),
            .IsEnabled = False
        }
        ' Clear Selection closes the fourth row; tbVis5 receives no items in this method.
        ToolTipService.SetShowOnDisabled(btnVisClearSelection, True)
        AddHandler btnVisClearSelection.Click, AddressOf _tbVisualClearSel_Click
        btnVisClearSelection.Tag = "Sel_Clear"
        tbVis4.Items.Add(btnVisClearSelection)

        ' Each row goes into its own ToolBarTray of the window, in the same tray order that
        ' GetToolBarButtonObject searches. tbVis5 is not added to tbTray5.
        TB.tbTray.ToolBars.Add(tbVis)
        TB.tbTray2.ToolBars.Add(tbVis2)
        TB.tbTray3.ToolBars.Add(tbVis3)
        TB.tbTray4.ToolBars.Add(tbVis4)
        ' The tray window is shown with its border, since the argument is False.
        TB.ShowBorderless(False)
        ' Window moves and resizes on this tray are routed to _WindowSizeChange_Vis.
        AddHandler TB.WindowChanged, AddressOf _WindowSizeChange_Vis
        ' The tray's tags only become findable through GetToolBarButtonObject after it is appended
        ' here. As the first generator, this tray is searched first.
        _toolBars.Add(TB)

    End Sub


#End Region

#End Region


End Class

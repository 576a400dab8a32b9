' Lists the bodies of the loaded geometry in GeomTreeView, lets the user pick and right-click
' them, and builds a corner-marked bounding box model for the 3D view. CreateTreeFromArrays makes
' one ListViewItem per entry of Bodies and tags it with "B" plus the body's array position. It
' styles each item from the matching BodiesDisplay representation. A selection passes that
' position to BodySelected. A right-click builds a context menu, and its handlers choose their
' action by comparing the clicked header with translated text. They rewrite Bodies or
' BodiesDisplay, then rebuild the list and call RefreshDisplayData. _TreeNeedsUpdating, _SelBody
' and _ShowSelected are shared with the rest of the window.
Option Compare Text

#Region " Imports "

Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.TextFormatting
Imports System.Windows.Media.Media3D
Imports S = InStep.My.Resources.Strings
Imports E = InStep.My.Resources.Enumerations
Imports InStep.eGlobalEnums
Imports modDefaultProject
Imports modMeshClasses
Imports PrintDialog

#End Region

Partial Public Class f
    Inherits System.Windows.Window

#Region " Class Variables "
    ' This region contains all top level declarations for the class.

#Region " Declarations "
#End Region

#Region " Property Accessors "
#End Region

#End Region

#Region " Class Methods "
    ' This region contains general methods (subs and functions) owned by the class.

    ''' <summary>
    ''' This returns a mesh to represent the bounding box using two points and linemarker meshes to draw the box.
    ''' It is positioned 10% larger than bounding box
    ''' </summary>
    ''' <param name="MaxPoint">Its MaxPoint</param>
    ''' <param name="MinPoint">Its MinPoint</param>
    Private Function BoundingBoxDisplay(ByRef MaxPoint As Point3D, ByRef MinPoint As Point3D) As GeometryModel3D
        Dim MyModel3DGroup As New GeometryModel3D
        Dim ThisMesh As New MeshGeometry3D
        Dim MyMaterialGroup As New MaterialGroup

        'Add 10 % to the max and min points
        Dim Max As Point3D
        Dim Min As Point3D
        ' Each corner moves away from the centre by 10% of its half-extent, so every side grows by
        ' 10% in total: for MinPoint (0,0,0) and MaxPoint (10,10,10), Mid is (5,5,5), Max becomes
        ' (10.5,10.5,10.5) and Min becomes (-0.5,-0.5,-0.5), an 11-unit box.
        Dim Mid As Point3D = Point3D.Add(MinPoint, Vector3D.Multiply(0.5, Point3D.Subtract(MaxPoint, MinPoint)))
        Max = Point3D.Add(MaxPoint, Vector3D.Multiply(0.1, Point3D.Subtract(MaxPoint, Mid)))
        Min = Point3D.Add(MinPoint, Vector3D.Multiply(0.1, Point3D.Subtract(MinPoint, Mid)))

        'Create the material for the Bounding Box
        Dim SquareImage As New VisualBrush
        ' The drawing lives in a 0..1 unit square so that texture coordinates of 0 and 1 stretch
        ' it over a whole face, whatever the box size.
        Dim DV As New DrawingVisual()
        Dim DC As DrawingContext = DV.RenderOpen()
        Dim ThisPen As New Pen(Brushes.Red, 0.01F)
        ThisPen.EndLineCap = PenLineCap.Square
        ThisPen.StartLineCap = PenLineCap.Square
        'Draw a square box around the edge
        DC.DrawLine(ThisPen, New Point(0, 0), New Point(0, 0.05))
        DC.DrawLine(ThisPen, New Point(0, 0), New Point(0.05, 0))
        DC.DrawLine(ThisPen, New Point(1, 0), New Point(0.95, 0))
        DC.DrawLine(ThisPen, New Point(1, 0), New Point(1, 0.05))
        DC.DrawLine(ThisPen, New Point(1, 0.95), New Point(1, 1))
        DC.DrawLine(ThisPen, New Point(1, 1), New Point(0.95, 1))
        DC.DrawLine(ThisPen, New Point(0, 1), New Point(0.05, 1))
        DC.DrawLine(ThisPen, New Point(0, 1), New Point(0, 0.95))
        DC.Close()
        SquareImage.Visual = DV

        'Material group to hold the images
        With MyMaterialGroup
            ' The transparent layer comes first and the corner image is drawn over it, so the rest
            ' of each face stays see-through and the geometry inside the box remains visible.
            .Children.Add(New DiffuseMaterial(New SolidColorBrush(Colors.Transparent)))
            .Children.Add(New DiffuseMaterial(SquareImage))
        End With

        'Build the mesh
        With ThisMesh
            ' Six faces in the order +Z, -Z, +X, -X, +Y, -Y are added, and each face adds six
            ' positions for two triangles that share no vertices. Position and texture-coordinate
            ' lists must therefore stay the same length and in step.
            .Positions.Clear() : .TriangleIndices.Clear() : .Normals.Clear()
            .Positions.Add(New Point3D(Max.X, Min.Y, Max.Z))
            .Positions.Add(New Point3D(Max.X, Max.Y, Max.Z))
            .Positions.Add(New Point3D(Min.X, Max.Y, Max.Z))
            .Positions.Add(New Point3D(Max.X, Min.Y, Max.Z))
            .Positions.Add(New Point3D(Min.X, Max.Y, Max.Z))
            .Positions.Add(New Point3D(Min.X, Min.Y, Max.Z))
            ' These six coordinates match the six positions above one for one and map the face's
            ' corners to the corners of the unit-square drawing.
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(1, 0))
            .TextureCoordinates.Add(New Point(1, 1))
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(1, 1))
            .TextureCoordinates.Add(New Point(0, 1))
            .Normals.Add(New Vector3D(0, 0, 1))
            .Normals.Add(New Vector3D(0, 0, 1))

            .Positions.Add(New Point3D(Max.X, Min.Y, Min.Z))
            .Positions.Add(New Point3D(Max.X, Max.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Max.Y, Min.Z))
            .Positions.Add(New Point3D(Max.X, Min.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Max.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Min.Y, Min.Z))
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(1, 1))
            .TextureCoordinates.Add(New Point(1, 0))
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(0, 1))
            .TextureCoordinates.Add(New Point(1, 1))
            .Normals.Add(New Vector3D(0, 0, -1))
            .Normals.Add(New Vector3D(0, 0, -1))

            ' The side faces reuse the same texture pattern, so the corner marks sit at the four
            ' corners of every face of the box.
            .Positions.Add(New Point3D(Max.X, Min.Y, Min.Z))
            .Positions.Add(New Point3D(Max.X, Max.Y, Min.Z))
            .Positions.Add(New Point3D(Max.X, Max.Y, Max.Z))
            .Positions.Add(New Point3D(Max.X, Min.Y, Min.Z))
            .Positions.Add(New Point3D(Max.X, Max.Y, Max.Z))
            .Positions.Add(New Point3D(Max.X, Min.Y, Max.Z))
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(1, 0))
            .TextureCoordinates.Add(New Point(1, 1))
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(1, 1))
            .TextureCoordinates.Add(New Point(0, 1))
            .Normals.Add(New Vector3D(1, 0, 0))
            .Normals.Add(New Vector3D(1, 0, 0))

            .Positions.Add(New Point3D(Min.X, Min.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Max.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Max.Y, Max.Z))
            .Positions.Add(New Point3D(Min.X, Min.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Max.Y, Max.Z))
            .Positions.Add(New Point3D(Min.X, Min.Y, Max.Z))
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(1, 0))
            .TextureCoordinates.Add(New Point(1, 1))
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(1, 1))
            .TextureCoordinates.Add(New Point(0, 1))
            .Normals.Add(New Vector3D(-1, 0, 0))
            .Normals.Add(New Vector3D(-1, 0, 0))

            .Positions.Add(New Point3D(Max.X, Max.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Max.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Max.Y, Max.Z))
            .Positions.Add(New Point3D(Max.X, Max.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Max.Y, Max.Z))
            .Positions.Add(New Point3D(Max.X, Max.Y, Max.Z))
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(1, 0))
            .TextureCoordinates.Add(New Point(1, 1))
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(1, 1))
            .TextureCoordinates.Add(New Point(0, 1))
            .Normals.Add(New Vector3D(0, 1, 0))
            .Normals.Add(New Vector3D(0, 1, 0))

            .Positions.Add(New Point3D(Max.X, Min.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Min.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Min.Y, Max.Z))
            .Positions.Add(New Point3D(Max.X, Min.Y, Min.Z))
            .Positions.Add(New Point3D(Min.X, Min.Y, Max.Z))
            .Positions.Add(New Point3D(Max.X, Min.Y, Max.Z))
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(1, 0))
            .TextureCoordinates.Add(New Point(1, 1))
            .TextureCoordinates.Add(New Point(0, 0))
            .TextureCoordinates.Add(New Point(1, 1))
            .TextureCoordinates.Add(New Point(0, 1))
            .Normals.Add(New Vector3D(0, -1, 0))
            .Normals.Add(New Vector3D(0, -1, 0))

            ' 36 equals 6 faces × 2 triangles × 3 vertices, and the indices simply follow the
            ' order in which positions were added. Adding or removing a face means changing this
            ' bound to match.
            For I As Integer = 0 To 35
                .TriangleIndices.Add(I)
            Next
        End With

        'And show it
        MyModel3DGroup.Geometry = ThisMesh
        MyModel3DGroup.Material = MyMaterialGroup
        ' Using the same material on the back makes the marks visible from inside the box and
        ' whatever the triangle winding of a face.
        MyModel3DGroup.BackMaterial = MyMaterialGroup

        BoundingBoxDisplay = MyModel3DGroup
    End Function

#Region " Geometry Tree "

    ''' <summary>
    ''' Initialises the tree to show a list of bodies that make up the file geometry
    ''' </summary>
    Private Sub CreateTreeFromArrays()

        Dim ThisBody As Integer
        Dim TN As ListViewItem

        'Don't respond to tree selection events
        _TreeNeedsUpdating = True

        ' Clearing and refilling the list raises SelectionChanged. The _TreeNeedsUpdating flag set
        ' just before makes TreeView_ItemSelected return at once instead of selecting a body
        ' mid-rebuild.
        GeomTreeView.Items.Clear()

        For ThisBody = 0 To Bodies.Length - 1
            TN = New ListViewItem
            ' The tag holds the body's current position in Bodies, for example "B3". Every handler
            ' below reads it back with Mid(tag, 2), so the list must be rebuilt whenever Bodies is
            ' reordered or shrunk.
            TN.Tag = "B" & ThisBody
            TN.Content = Bodies(ThisBody).Name.ToString
            ' The handler is attached per item so a right-click knows which row it landed on
            ' before WPF opens a context menu.
            AddHandler TN.PreviewMouseRightButtonDown, AddressOf RMB_Click_TreeItem

            ' Suppressed bodies show grey italic and "BOX" bodies show blue light. Anything else,
            ' including when BodiesDisplay is Nothing, keeps default black styling. An exception
            ' while styling, such as a Representation of Nothing, is swallowed so the item is
            ' still added.
            Try
                If BodiesDisplay IsNot Nothing Then
                    ' The index check lets BodiesDisplay be shorter than Bodies. Extra bodies
                    ' simply get the normal style.
                    If ThisBody < BodiesDisplay.Length AndAlso BodiesDisplay(ThisBody).Representation.ToUpper = "SUPPRESSED" Then
                        TN.FontStyle = FontStyles.Italic
                        TN.FontWeight = FontWeights.Light
                        TN.Foreground = Brushes.Gray
                    ElseIf ThisBody < BodiesDisplay.Length AndAlso BodiesDisplay(ThisBody).Representation.ToUpper = "BOX" Then
                        TN.FontStyle = FontStyles.Normal
                        TN.FontWeight = FontWeights.Light
                        TN.Foreground = Brushes.Blue
                    Else
                        TN.FontStyle = FontStyles.Normal
                        TN.FontWeight = FontWeights.Normal
                        TN.Foreground = Brushes.Black
                    End If
                End If
            Catch ex As Exception
            End Try

            GeomTreeView.Items.Add(TN)
        Next ThisBody

        ' Cleared only after every item is in place, so later user selections reach
        ' TreeView_ItemSelected.
        _TreeNeedsUpdating = False

    End Sub

    Private Sub TreeViewItem_Expanded(sender As Object, e As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Same selection logic as TreeView_ItemSelected, but it has no Handles clause here, so it runs
    ''' only if wired to an event elsewhere.
    ''' </summary>
    Private Sub TreeView_ItemSelected_OLD(sender As Object, e As RoutedEventArgs)

        Dim ThisNode As ListViewItem
        Dim MD As String
        Dim UpdatePanel As Boolean

        If _TreeNeedsUpdating = True Then Exit Sub

        'Ensure correct culture loaded
        SetCulture(AppInfo.AppCulture)

        ThisNode = GeomTreeView.SelectedItem
        If ThisNode Is Nothing Then Exit Sub

        MD = ThisNode.Tag.ToString
        Select Case Mid(MD, 1, 1).ToUpper
            Case "B"
                Dim BodyMD() As String = Mid(MD, 2).Split(CChar(","))
                Try
                    _SelBody = CInt(BodyMD(0))
                    _SelUpdate = True
                    UpdatePanel = True
                    BodySelected(_SelBody)
                Catch ex As Exception

                End Try

            Case "T"

        End Select

    End Sub

    'Tree view here is used to select values in 3D viewer
    Private Sub TreeView_ItemSelected(sender As Object, e As RoutedEventArgs) Handles GeomTreeView.SelectionChanged

        Dim ThisNode As ListViewItem
        Dim MD As String
        Dim UpdatePanel As Boolean

        ' Ignores selection changes caused by CreateTreeFromArrays rebuilding the list.
        If _TreeNeedsUpdating = True Then Exit Sub

        'Ensure correct culture loaded
        SetCulture(AppInfo.AppCulture)

        ' With several rows selected, SelectedItem is only the first of them, so just one body is
        ' passed to BodySelected.
        ThisNode = GeomTreeView.SelectedItem
        If ThisNode Is Nothing Then Exit Sub

        MD = ThisNode.Tag.ToString
        ' The first tag character picks the kind of row. Option Compare Text already makes this
        ' comparison case-insensitive.
        Select Case Mid(MD, 1, 1).ToUpper
            Case "B"
                ' The text after the prefix is split on commas and only the first field is used,
                ' so "B12" and "B12,x" both select body 12. A non-numeric field makes CInt throw,
                ' and the catch leaves the previous selection in place.
                Dim BodyMD() As String = Mid(MD, 2).Split(CChar(","))
                Try
                    _SelBody = CInt(BodyMD(0))
                    _SelUpdate = True
                    UpdatePanel = True
                    BodySelected(_SelBody)
                Catch ex As Exception

                End Try

            ' Rows tagged "T" are recognised but cause no action.
            Case "T"

        End Select


    End Sub

    ''' <summary>
    ''' Does not set _TreeNeedsUpdating, so the SelectionChanged raised here does reach
    ''' TreeView_ItemSelected. That handler then finds no SelectedItem and exits.
    ''' </summary>
    Private Sub ClearTreeData()

        GeomTreeView.Items.Clear()

    End Sub

#End Region


    ''' <summary>
    ''' Show RMB menu for item
    ''' </summary>
    Private Sub RMB_Click_TreeItem(sender As Object, e As MouseButtonEventArgs)
        ' Runs on PreviewMouseRightButtonDown, before the item handles the click. Without the
        ' design licence flag, no menu is built.
        If e.ChangedButton = MouseButton.Right AndAlso _DesignLicenseOK = True Then
            Dim ThisBody As Integer

            'Ensure correct culture loaded
            SetCulture(AppInfo.AppCulture)

            Dim ctl As ListViewItem
            ctl = TryCast(sender, ListViewItem)
            If ctl Is Nothing Then Exit Sub

            ' The caller's _ShowSelected value is kept so it can be put back after the body under
            ' the cursor has been highlighted.
            Dim ShowSelected As Boolean = _ShowSelected

            If Bodies Is Nothing Then Exit Sub

            Try
                ' A tag that cannot be parsed gives -1, which the range check below rejects, so no
                ' menu is built.
                ThisBody = CInt(Mid(ctl.Tag, 2))
            Catch
                ThisBody = -1
            End Try

            If ThisBody >= 0 AndAlso ThisBody <= Bodies.Length - 1 Then
                ' Highlights the right-clicked body in the 3D view while the menu is being
                ' prepared.
                _ShowSelected = True
                _SelBody = ThisBody
                RefreshDisplayData()

                Dim LI As ListViewItem
                LI = TryCast(GeomTreeView.SelectedItem, ListViewItem)
                ' A right-click on an unselected list leaves nothing for the menu actions to work
                ' on, so the highlight is undone and no menu is shown.
                If LI Is Nothing Then
                    _ShowSelected = ShowSelected
                    RefreshDisplayData()
                    Exit Sub
                End If

                Dim AllowMultiple As Boolean
                ' Only the header wording changes with the selection count. Each handler re-reads
                ' GeomTreeView.SelectedItems when clicked.
                AllowMultiple = (GeomTreeView.SelectedItems.Count > 1)

                Dim NewCM As New ContextMenu
                Dim MI As MenuItem

                ' The header text is also the dispatch key: DeleteBodies and HideBodies compare it
                ' with the same LANG.Translate strings. Renaming a header here means changing
                ' those comparisons too.
                MI = New MenuItem
                AddHandler MI.Click, AddressOf DeleteBodies
                If AllowMultiple Then
                    MI.Header = LANG.Translate("Delete Bodies")
                Else
                    MI.Header = LANG.Translate("Delete Body")
                End If
                ' The tag copied onto each item is that of the first selected row, not necessarily
                ' the row that was right-clicked.
                MI.Tag = LI.Tag
                NewCM.Items.Add(MI)

                MI = New MenuItem
                AddHandler MI.Click, AddressOf DeleteBodies
                MI.Header = LANG.Translate("Delete All Other Bodies")
                MI.Tag = LI.Tag
                NewCM.Items.Add(MI)

                MI = New MenuItem
                AddHandler MI.Click, AddressOf HideBodies
                If AllowMultiple Then
                    MI.Header = LANG.Translate("Suppress Bodies")
                Else
                    MI.Header = LANG.Translate("Suppress Body")
                End If
                MI.Tag = LI.Tag
                NewCM.Items.Add(MI)

                MI = New MenuItem
                AddHandler MI.Click, AddressOf HideBodies
                MI.Header = LANG.Translate("Suppress All Other Bodies")
                MI.Tag = LI.Tag
                NewCM.Items.Add(MI)

                MI = New MenuItem
                AddHandler MI.Click, AddressOf HideBodies
                MI.Header = LANG.Translate("Show All Bodies")
                MI.Tag = LI.Tag
                NewCM.Items.Add(MI)

                MI = New MenuItem
                AddHandler MI.Click, AddressOf ExportSelectedBody
                If AllowMultiple Then
                    MI.Header = LANG.Translate("Export Bodies")
                Else
                    MI.Header = LANG.Translate("Export Body")
                End If
                MI.Tag = LI.Tag
                NewCM.Items.Add(MI)

                ' When the menu closes, for any reason, ExitContextMenu clears the highlight and
                ' redraws.
                AddHandler NewCM.Closed, AddressOf ExitContextMenu
                ' The menu is attached to the list itself, so the normal right-click handling that
                ' follows this preview event opens it.
                GeomTreeView.ContextMenu = NewCM

                ' Resets the flag without redrawing, so the highlight stays on screen until
                ' ExitContextMenu runs.
                If ShowSelected = False Then _ShowSelected = False

            End If
        End If
    End Sub

    Private Sub ExitContextMenu(sender As Object, e As RoutedEventArgs)
        ' Clears the highlight regardless of the value _ShowSelected had before the right-click.
        _ShowSelected = False
        RefreshDisplayData()
    End Sub

    'Deletes all bodies in a tag
    Private Sub DeleteBodies(sender As Object, e As RoutedEventArgs)
        ' Records the user action in the shared step log before anything else happens.
        AppErrs.UserSteps.Add("rmbDelBodyClick")

        'Ensure correct culture loaded
        SetCulture(AppInfo.AppCulture)

        ' Removing bodies changes the geometry, so the geometry-issues data is marked for
        ' recomputation.
        _geomIssuesNeedsUpdating = True

        Dim mi As MenuItem = TryCast(sender, MenuItem)
        If mi Is Nothing Then Exit Sub

        Dim ThisBody As Integer
        Dim I As Integer
        Dim BodiesList As New List(Of Integer)
        Dim LI As ListViewItem
        ' Every selected row's tag is turned back into a body index, so the action covers the
        ' whole multi-selection, not only the clicked row.
        For ThisBody = 0 To GeomTreeView.SelectedItems.Count - 1
            LI = TryCast(GeomTreeView.SelectedItems(ThisBody), ListViewItem)
            If LI IsNot Nothing Then
                BodiesList.Add(CInt(Mid(LI.Tag.ToString, 2)))
            End If
        Next

        ' The lower-cased header chooses the action. Any header other than the two delete-selected
        ' texts falls through to "delete all others".
        If mi.Header.ToString.ToLower = LANG.Translate("Delete Body").ToLower OrElse mi.Header.ToString.ToLower = LANG.Translate("Delete Bodies").ToLower Then

            ' For an empty selection, the array has zero length and nothing is removed.
            Dim NewList(BodiesList.Count - 1) As Integer
            BodiesList.CopyTo(NewList)
            RemoveBodies(NewList)
        Else
            'Delete all bodies except the ones selected
            Dim NewList(Bodies.Length - BodiesList.Count - 1) As Integer
            I = 0
            For ThisBody = 0 To Bodies.Length - 1
                ' add all bodies NOT selected to the list to remove
                If Not BodiesList.Contains(ThisBody) Then
                    NewList(I) = ThisBody
                    I += 1
                End If
            Next
            RemoveBodies(NewList)
        End If

        ' Rebuilding re-tags every row with its body's new position after removal, before the
        ' display is refreshed.
        CreateTreeFromArrays()
        RefreshDisplayData()

    End Sub
    ''' <summary>
    ''' Acts on the single index in the menu item's tag rather than on the list selection, and does
    ''' not check mi for Nothing.
    ''' </summary>
    Private Sub DeleteBodies_OLD(sender As Object, e As RoutedEventArgs)

        'Ensure correct culture loaded
        SetCulture(AppInfo.AppCulture)

        Dim mi As MenuItem
        mi = TryCast(sender, MenuItem)
        If mi.Header.ToString.ToLower = LANG.Translate("Delete Body").ToLower Then
            RemoveBodies(New Integer() {CInt(Mid(mi.Tag.ToString, 2))})

        ElseIf mi.Header.ToString.ToLower = LANG.Translate("Delete All Other Bodies").ToLower Then
            Dim ThisBody As Integer
            Dim I As Integer
            ' Sized for exactly one excluded body: Bodies.Length − 1 slots.
            Dim NewList(Bodies.Length - 2) As Integer
            I = 0
            For ThisBody = 0 To Bodies.Length - 1
                If ThisBody <> CInt(Mid(mi.Tag.ToString, 2)) Then
                    NewList(I) = ThisBody
                    I += 1
                End If
            Next
            RemoveBodies(NewList)
        End If

        CreateTreeFromArrays()

        RefreshDisplayData()

    End Sub

    'Hides or shows all bodies in a tag
    Private Sub HideBodies(sender As Object, e As RoutedEventArgs)
        ' Suppression only rewrites BodiesDisplay representations. Bodies itself is untouched, so
        ' indices and tags stay valid.
        AppErrs.UserSteps.Add("rmbHideBodyClick")

        'Ensure correct culture loaded
        SetCulture(AppInfo.AppCulture)

        Dim mi As MenuItem = TryCast(sender, MenuItem)
        If mi Is Nothing Then Exit Sub

        Dim ThisBody As Integer
        Dim I As Integer
        Dim BodiesList As New List(Of Integer)
        Dim LI As ListViewItem

        ' Indices come from the current selection, in the same way as in DeleteBodies.
        For ThisBody = 0 To GeomTreeView.SelectedItems.Count - 1
            LI = TryCast(GeomTreeView.SelectedItems(ThisBody), ListViewItem)
            If LI IsNot Nothing Then
                BodiesList.Add(CInt(Mid(LI.Tag.ToString, 2)))
            End If
        Next

        ' Only "SUPPRESSED" and "FULL" are written here. A selected "BOX" body becomes "FULL"
        ' under "Suppress All Other Bodies" or "Show All Bodies".
        If mi.Header.ToString.ToLower = LANG.Translate("Suppress Body").ToLower OrElse mi.Header.ToString.ToLower = LANG.Translate("Suppress Bodies").ToLower Then
            For I = 0 To BodiesList.Count - 1
                BodiesDisplay(BodiesList(I)).Representation = "SUPPRESSED"
            Next
        ElseIf mi.Header.ToString.ToLower = LANG.Translate("Suppress All Other Bodies").ToLower Then
            'Suppress bodies that are not in the selected list
            For ThisBody = 0 To BodiesDisplay.Length - 1
                ' Selected bodies are set back to "FULL" at the same time, so a previously
                ' suppressed selected body reappears.
                If Not BodiesList.Contains(ThisBody) Then
                    BodiesDisplay(ThisBody).Representation = "SUPPRESSED"
                Else
                    BodiesDisplay(ThisBody).Representation = "FULL"
                End If
            Next
        ElseIf mi.Header.ToString.ToLower = LANG.Translate("Show All Bodies").ToLower Then
            ' Resets every body to "FULL", which also turns any "BOX" body back to full display.
            For ThisBody = 0 To BodiesDisplay.Length - 1
                BodiesDisplay(ThisBody).Representation = "FULL"
            Next
        End If

        ' Rebuilding the list applies the new italic, grey or blue styling that matches each
        ' changed representation.
        CreateTreeFromArrays()
        RefreshDisplayData()

    End Sub
    Private Sub HideBodies_OLD(sender As Object, e As RoutedEventArgs)

        'Ensure correct culture loaded
        SetCulture(AppInfo.AppCulture)

        Dim mi As MenuItem
        mi = TryCast(sender, MenuItem)
        If mi.Header.ToString.ToLower = LANG.Translate("Suppress Body").ToLower Then
            BodiesDisplay(CInt(Mid(mi.Tag.ToString, 2))).Representation = "SUPPRESSED"
        ElseIf mi.Header.ToString.ToLower = LANG.Translate("Suppress All Other Bodies").ToLower Then
            Dim ThisBody As Integer
            For ThisBody = 0 To BodiesDisplay.Length - 1
                If ThisBody <> CInt(Mid(mi.Tag.ToString, 2)) Then
                    BodiesDisplay(ThisBody).Representation = "SUPPRESSED"
                Else
                    BodiesDisplay(ThisBody).Representation = "FULL"
                End If
            Next
        ElseIf mi.Header.ToString.ToLower = LANG.Translate("Show All Bodies").ToLower Then
            Dim ThisBody As Integer
            For ThisBody = 0 To BodiesDisplay.Length - 1
                BodiesDisplay(ThisBody).Representation = "FULL"
            Next
        End If

        CreateTreeFromArrays()
        RefreshDisplayData()

    End Sub

    ''' <summary>
    ''' Export multiple selected bodies AKA show only selected bodies before export
    ''' </summary>
    ''' <remarks>Could be a nicer way to do this, but...</remarks>
    Private Sub ExportSelectedBody(sender As Object, e As RoutedEventArgs)
        ' Logs the same step name as HideBodies before starting the export.
        AppErrs.UserSteps.Add("rmbHideBodyClick")

        'Ensure correct culture loaded
        SetCulture(AppInfo.AppCulture)

        Dim ThisBody As Integer
        Dim BodiesList As New List(Of Integer)
        Dim LI As ListViewItem

        ' Collects the selected body indices in the same way as the delete and hide handlers.
        For ThisBody = 0 To GeomTreeView.SelectedItems.Count - 1
            LI = TryCast(GeomTreeView.SelectedItems(ThisBody), ListViewItem)
            If LI IsNot Nothing Then
                BodiesList.Add(CInt(Mid(LI.Tag.ToString, 2)))
            End If
        Next

        ' save state of bodies 
        Dim BodyState() As String

        ' The saved array is sized from Bodies but filled from BodiesDisplay, so it relies on
        ' BodiesDisplay being no longer than Bodies.
        ReDim BodyState(Bodies.Length - 1)
        For ThisBody = 0 To BodiesDisplay.Length - 1
            BodyState(ThisBody) = BodiesDisplay(ThisBody).Representation
        Next

        'Hide bodies not selected for export
        For ThisBody = 0 To BodiesDisplay.Length - 1
            ' Temporarily leaves only the selected bodies as "FULL" so the export sees just those
            ' bodies.
            If Not BodiesList.Contains(ThisBody) Then
                BodiesDisplay(ThisBody).Representation = "SUPPRESSED"
            Else
                BodiesDisplay(ThisBody).Representation = "FULL"
            End If
        Next
        ' The saved states are written back as soon as mnuExport returns, so the export must read
        ' the representations before it returns.
        mnuExport(sender, e, Nothing)

        ' restore original vis state
        ' export routine doesn't seem to hide the bodies properly, 
        ' have to restore the original visibility using the saved state 
        For ThisBody = 0 To BodiesDisplay.Length - 1
            BodiesDisplay(ThisBody).Representation = BodyState(ThisBody)
        Next

        ' Redraws the 3D view with the restored representations. The list is not rebuilt, because
        ' its styling was never changed.
        RefreshDisplayData()

    End Sub

#End Region

End Class

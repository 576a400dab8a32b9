' Shows the caller's Bodies, Edges and Vertices arrays in FeatureTree in one of three modes, and
' lets the user edit that geometry in place through right-click menus. The caller fills the three
' public arrays before the window loads. The Loaded handler snapshots the body names, and on OK
' the names of deleted bodies are matched against that snapshot to fill RemoveBodies, which the
' caller reads with OkClicked after the window closes. Every tree item carries an Integer() path
' in its Tag: its length gives the depth, and its meaning depends on Mode. Expandable items hold a
' "*" placeholder that ItemExpanded replaces with real children, and each edit changes the arrays
' directly, then rebuilds one item through UpdateTreeItem or the top level through UpdateTree.
' Option Compare Text makes "=" string comparisons in this class case-insensitive.
Option Compare Text
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports System.Windows.Input
Imports System.Windows.Markup
Public Class windowTree
    ''' <summary>
    ''' Geometry supplied by the caller. A feature's Edge array holds indices into Edges, and an
    ''' edge's P holds two indices into Vertices. DeleteBody and CollapseFeature replace this array
    ''' with a new one rather than resizing it.
    ''' </summary>
    Public Bodies() As BodyGeom
    ''' <summary>
    ''' Indexed by the values stored in each feature's Edge array, and listed directly at the top
    ''' level in edge mode.
    ''' </summary>
    Public Edges() As EdgeGeom
    ''' <summary>
    ''' Indexed by each edge's P values, and listed directly at the top level in vertex mode.
    ''' </summary>
    Public Vertices() As Vertex
    ''' <summary>
    ''' 0 lists bodies, 1 lists edges and 2 lists vertices. ModeSelected sets it, and UpdateTree,
    ''' ItemExpanded and TreeView_RightClick all use it to read Tag paths.
    ''' </summary>
    Private Mode As Integer = 0
    Private SelItems As ArrayList
    ''' <summary>
    ''' Rebuilt on every right-click for the selected item's depth, then assigned to
    ''' FeatureTree.ContextMenu.
    ''' </summary>
    Private Menu As ContextMenu
    ''' <summary>
    ''' One flag per body position in the caller's original array, not in the current Bodies, which
    ''' shrinks as bodies are deleted.
    ''' </summary>
    Private _RemoveBodies() As Boolean
    ''' <summary>
    ''' Headers of deleted bodies in deletion order. It stays Nothing until the first delete, and Ok
    ''' uses that to tell whether any flags need rebuilding.
    ''' </summary>
    Private _RemoveBodyNames As ArrayList
    ''' <summary>
    ''' Names taken when the window loads, so deleted bodies can still be mapped back to their
    ''' original positions after Bodies has been shortened.
    ''' </summary>
    Private _originalBodyNames() As String
    ''' <summary>
    ''' Set only by the OK button and cleared by the Close button.
    ''' </summary>
    Private _okClicked As Boolean = False

    ''' <summary>
    ''' True only when the window was closed with OK. Closing any other way leaves it False.
    ''' </summary>
    Public ReadOnly Property OkClicked() As Boolean
        Get
            Return _okClicked
        End Get
    End Property

    ''' <summary>
    ''' Reads as all False after load. After OK, True marks each original position whose name was
    ''' deleted.
    ''' </summary>
    Public ReadOnly Property RemoveBodies() As Boolean()
        Get
            Return _RemoveBodies
        End Get
    End Property
    ''' <summary>
    ''' If nothing was deleted, the flags stay as Loaded left them. Otherwise each original name
    ''' found in the deleted list is flagged, so two bodies sharing a name are both flagged when
    ''' either is deleted.
    ''' </summary>
    Private Sub Ok() Handles btnOK.Click
        _okClicked = True
        If _RemoveBodyNames Is Nothing = False Then
            ' ReDim resets every flag to False before the matches are set.
            ReDim _RemoveBodies(_originalBodyNames.Length - 1)
            For i = 0 To _originalBodyNames.Length - 1
                ' ArrayList.Contains uses Equals on the stored header strings, so this match is
                ' case-sensitive, unlike the "=" comparison used in DeleteBody.
                If _RemoveBodyNames.Contains(_originalBodyNames(i)) Then _RemoveBodies(i) = True
            Next
        End If
        Me.Close()
    End Sub
    ''' <summary>
    ''' Edits already written into the arrays by the menu handlers are not undone here; only the OK
    ''' flag tells the caller to ignore them.
    ''' </summary>
    Private Sub CloseWindow() Handles btnClose.Click
        _okClicked = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Requires Bodies to be set before the window loads, because both arrays are sized from its
    ''' length here.
    ''' </summary>
    Private Sub windowTree_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ReDim _RemoveBodies(Bodies.Length - 1)
        ReDim _originalBodyNames(Bodies.Length - 1)
        For i = 0 To Bodies.Length - 1
            _RemoveBodies(i) = False
            _originalBodyNames(i) = Bodies(i).Name.ToString
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the top level for the current Mode, using local clip bounds that start at 0 on
    ''' every call.
    ''' </summary>
    Public Sub UpdateTree()
        Dim lowerclip, upperclip, i As Integer
        'Clear the tree
        FeatureTree.Items.Clear()
        'Check if the range clip is checked
        If ClipRange.IsChecked.Value = True Then
            ' Top-level range texts are one-based and inclusive, so lower 3 and upper 5 list
            ' indices 2 to 4. A lower value of 0 or 1 both start at the first item, and upper
            ' -1 means up to the last one. A lower value at or past the count falls back to 0.
            ' Non-numeric text is first reset to the defaults 0 and -1, as for child clipping.
            Dim parsed As Integer
            ' These calls only check the text and reset bad values; the numbers are read again
            ' with CInt in the mode branches below.
            If Integer.TryParse(LowerRange.Text, parsed) = False Then LowerRange.Text = "0"
            If Integer.TryParse(UpperRange.Text, parsed) = False Then UpperRange.Text = "-1"
            Select Case Mode
                Case 0
                    'Get the upper and lower range of the tree items from the text boxes
                    If CInt(LowerRange.Text) < Bodies.Length Then lowerclip = CInt(LowerRange.Text)
                    If lowerclip > 0 Then lowerclip -= 1
                    ' An upper value above the count (and not -1) leaves upperclip at 0, so no
                    ' items are listed. For example, 9 with five bodies lists nothing.
                    If CInt(UpperRange.Text) <= Bodies.Length Then upperclip = CInt(UpperRange.Text)
                    ' Checked last, so -1 always means the full count, whatever the previous line
                    ' did.
                    If CInt(UpperRange.Text) = -1 Then upperclip = Bodies.Length
                Case 1
                    'Get the upper and lower range of the tree items from the text boxes
                    If CInt(LowerRange.Text) < Edges.Length Then lowerclip = CInt(LowerRange.Text)
                    If lowerclip > 0 Then lowerclip -= 1
                    If CInt(UpperRange.Text) <= Edges.Length Then upperclip = CInt(UpperRange.Text)
                    If CInt(UpperRange.Text) = -1 Then upperclip = Edges.Length
                Case 2
                    'Get the upper and lower range of the tree items from the text boxes
                    If CInt(LowerRange.Text) < Vertices.Length Then lowerclip = CInt(LowerRange.Text)
                    If lowerclip > 0 Then lowerclip -= 1
                    If CInt(UpperRange.Text) <= Vertices.Length Then upperclip = CInt(UpperRange.Text)
                    If CInt(UpperRange.Text) = -1 Then upperclip = Vertices.Length
            End Select
        Else
            ' Without range clipping, each mode branch below sets the upper bound to the full
            ' count, so every item is listed.
            lowerclip = 0
        End If
        'List all of the bodies in the tree if body mode is selected
        Select Case Mode
            Case 0
                If ClipRange.IsChecked.Value = False Then upperclip = Bodies.Length
                For i = lowerclip To upperclip - 1
                    Dim item As New TreeViewItem
                    ' A one-element path marks a top-level item; ItemExpanded and the right-click
                    ' menu treat the path length as the depth. The index is the item's position in
                    ' the current array.
                    item.Tag = New Integer() {i}
                    item.Header = Bodies(i).Name.ToString()
                    ' The placeholder gives the item an expander; ItemExpanded clears it and adds
                    ' the real children when the item is expanded.
                    item.Items.Add("*")
                    FeatureTree.Items.Add(item)
                Next
            Case 1
                If ClipRange.IsChecked.Value = False Then upperclip = Edges.Length
                For i = lowerclip To upperclip - 1
                    Dim item As New TreeViewItem
                    item.Tag = New Integer() {i}
                    item.Header = Edges(i).Name.ToString()
                    item.Items.Add("*")
                    FeatureTree.Items.Add(item)
                Next
            Case 2
                If ClipRange.IsChecked.Value = False Then upperclip = Vertices.Length
                For i = lowerclip To upperclip - 1
                    Dim item As New TreeViewItem
                    item.Tag = New Integer() {i}
                    item.Header = Vertices(i).Name.ToString()
                    item.Items.Add("*")
                    FeatureTree.Items.Add(item)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Passing Nothing as the event makes ItemExpanded use the given item itself. Edit handlers
    ''' call this to rebuild one item's children from its Tag after changing the arrays.
    ''' </summary>
    Private Sub UpdateTreeItem(ByVal item As Object)
        ItemExpanded(item, Nothing)
    End Sub
    ''' <summary>
    ''' Builds the children of one item from its Tag path. In body mode {b} lists features, {b,f}
    ''' lists that feature's edges, {b,f,k} lists the edge's two vertices and {b,f,k,c} shows one
    ''' location. In edge mode {e} lists the two endpoints and {e,end} shows a location; in vertex
    ''' mode any item shows its vertex's location. Any exception is caught and only restores the
    ''' cursor, so the item keeps whatever children were added before the failure.
    ''' </summary>
    Private Sub ItemExpanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim item As TreeViewItem
        Dim ident() As Integer
        Try
            'Get the selected treeviewitem
            If e Is Nothing = False Then
                ' OriginalSource is the item that raised Expanded; because that event bubbles, it
                ' can be a descendant of the item the handler was attached to.
                item = CType(e.OriginalSource, TreeViewItem)
            Else
                item = CType(sender, TreeViewItem)
            End If

            'Clear the items and set the parent item
            item.Items.Clear()
            Dim Parent As New TreeViewItem
            ' Parent now refers to the same item, so every child added to Parent is added to the
            ' expanded item.
            Parent = item

            'Set the item identifier
            ident = CType(item.Tag, Integer())

            ' Reset both at the end and in the Catch, so a failure does not leave the wait cursor
            ' showing.
            Me.Cursor = System.Windows.Input.Cursors.Wait

            'Get the upper and lower bounds for the selected items
            Dim lowerclip As Integer
            Dim upperclip As Integer
            Dim i, j, k, c, d As Integer
            ' Child clipping reuses the range boxes but treats them as zero-based inclusive
            ' indices, so lower 1 and upper 2 list the second and third children. Non-numeric text
            ' is reset to 0 and -1 before use.
            If chkClipChildren.IsChecked.Value Then
                If (Integer.TryParse(LowerRange.Text, lowerclip) = False) Then
                    LowerRange.Text = "0"
                    lowerclip = 0
                End If
                If Integer.TryParse(UpperRange.Text, upperclip) = False Then
                    UpperRange.Text = "-1"
                    upperclip = -1
                End If
            End If

            Select Case Mode
                Case 0
                    Select Case ident.Length
                        'If the selected item number is one, list all features in the selected body
                        Case 1
                            'Get the selected body number
                            i = ident(0)
                            If chkClipChildren.IsChecked.Value Then
                                ' -1, or an upper bound past the last child, is clamped to the
                                ' last index. For example, with five features and upper 9, d
                                ' becomes 4. The lower bound is not clamped.
                                If upperclip = -1 OrElse upperclip > Bodies(i).Feature.Length - 1 Then
                                    d = Bodies(i).Feature.Length - 1
                                Else
                                    d = upperclip
                                End If
                                ' The child's path extends the parent's {i} with the feature
                                ' position, giving the two-element depth that the menus treat as a
                                ' feature.
                                For j = lowerclip To d
                                    Dim child As New TreeViewItem
                                    child.Tag = New Integer() {i, j}
                                    child.Header = Bodies(i).Feature(j).Name.ToString()
                                    child.Items.Add("*")
                                    Parent.Items.Add(child)
                                Next
                            Else
                                'List all of the features of the selected body
                                For j = 0 To Bodies(i).Feature.Length - 1
                                    Dim child As New TreeViewItem
                                    child.Tag = New Integer() {i, j}
                                    child.Header = Bodies(i).Feature(j).Name.ToString()
                                    child.Items.Add("*")
                                    Parent.Items.Add(child)
                                Next
                            End If

                            'If the selected item number is two, list all edges in the selected feature
                        Case 2
                            'Get the selected body and feature indices
                            i = ident(0)
                            j = ident(1)
                            If chkClipChildren.IsChecked.Value Then
                                If upperclip = -1 OrElse upperclip > Bodies(i).Feature(j).Edge.Length - 1 Then
                                    d = (Bodies(i).Feature(j).Edge.Length - 1)
                                Else
                                    d = upperclip
                                End If
                                For k = lowerclip To d
                                    Dim child As New TreeViewItem
                                    child.Tag = New Integer() {i, j, k}
                                    ' The path keeps k, the slot inside the feature's Edge array,
                                    ' while the header shows the name of the Edges entry stored in
                                    ' that slot. ReplaceEdge later writes to that slot.
                                    child.Header = Edges(Bodies(i).Feature(j).Edge(k)).Name.ToString()
                                    child.Items.Add("*")
                                    Parent.Items.Add(child)
                                Next
                            Else
                                'List all of the edges of the selected feature
                                For k = 0 To Bodies(i).Feature(j).Edge.Length - 1
                                    Dim child As New TreeViewItem
                                    child.Tag = New Integer() {i, j, k}
                                    child.Header = Edges(Bodies(i).Feature(j).Edge(k)).Name.ToString()
                                    child.Items.Add("*")
                                    Parent.Items.Add(child)
                                Next
                            End If

                            'If the selected item number is three, list both vertices belonging to the selected edge
                        Case 3
                            'Get the selected body, feature and edge indices
                            i = ident(0)
                            j = ident(1)
                            k = ident(2)

                            ' Each edge has exactly two endpoints, P(0) and P(1); c picks one and
                            ' becomes the fourth path element.
                            For c = 0 To 1
                                Dim child As New TreeViewItem
                                child.Tag = New Integer() {i, j, k, c}
                                ' Vertex children get a placeholder so that expanding them shows
                                ' the location as a leaf.
                                child.Header = Vertices(Edges(Bodies(i).Feature(j).Edge(k)).P(c)).Name
                                child.Items.Add("*")
                                Parent.Items.Add(child)
                            Next

                        Case 4
                            'Get the vertex identifiers
                            i = ident(0)
                            j = ident(1)
                            k = ident(2)
                            c = ident(3)

                            'Add the vertex location
                            Dim child As New TreeViewItem
                            child.Tag = New Integer() {i, j, k, d}
                            child.Header = Vertices(Edges(Bodies(i).Feature(j).Edge(k)).P(c)).Location.ToString()
                            ' The location leaf gets no placeholder, so it has no expander.
                            Parent.Items.Add(child)
                    End Select
                    'Return the new treeview parent item 
                    item = Parent
                    Parent = Nothing

                Case 1
                    Select Case ident.Length
                        Case 1
                            'Add both vertices belonging to the selected edge
                            k = ident(0)
                            ' In edge mode the top-level index is the edge itself, so its children
                            ' are its two endpoints with paths {edge, end}.
                            For d = 0 To 1
                                Dim child As New TreeViewItem
                                child.Tag = New Integer() {k, d}
                                child.Header = Vertices(Edges(k).P(d)).Name
                                child.Items.Add("*")
                                Parent.Items.Add(child)
                            Next
                        ' The second path element chooses P(0) or P(1); c becomes the index of
                        ' that endpoint in Vertices.
                        Case 2
                            'Get the selected edge's identifier
                            c = Edges(ident(0)).P(ident(1))
                            'Add the vertex location
                            Dim child As New TreeViewItem
                            child.Tag = New Integer() {k, c, 0}
                            child.Header = Vertices(c).Location.ToString()
                            Parent.Items.Add(child)
                    End Select
                    'Return the new treeview parent item 
                    item = Parent
                    Parent = Nothing
                    'If vertex is selected
                Case 2
                    'Get the vertex identifier
                    c = ident(0)
                    'Add the vertex location
                    Dim child As New TreeViewItem
                    child.Tag = New Integer() {i, j, k, d}
                    ' In vertex mode only the first path element is read, as the vertex index, and
                    ' the location leaf gets no placeholder.
                    child.Header = Vertices(c).Location.ToString()
                    Parent.Items.Add(child)
                    'Return the new treeview parent item 
                    item = Parent
                    Parent = Nothing
            End Select
            ' The tree is rebuilt synchronously above, so the wait cursor shows only while the
            ' children are being built.
            Me.Cursor = Nothing
        Catch ex As Exception
            Me.Cursor = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Picks the mode from the button that raised Click, then rebuilds the top level. A sender that
    ''' matches none of the three buttons leaves Mode unchanged.
    ''' </summary>
    Private Sub ModeSelected(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBody.Click, btnEdge.Click, btnVertex.Click
        'Clear the tree
        FeatureTree.Items.Clear()
        If sender.Equals(btnBody) Then
            Mode = 0
        ElseIf sender.Equals(btnEdge) Then
            Mode = 1
        ElseIf sender.Equals(btnVertex) Then
            Mode = 2
        End If
        UpdateTree()
    End Sub

    ''' <summary>
    ''' Builds a new context menu for FeatureTree.SelectedItem, choosing the entries from Mode and
    ''' the item's path length. In body mode: Delete at depth 1, three feature actions at depth 2,
    ''' Replace Edge at depth 3. In edge mode: Replace Vertices at depth 1, Replace Vertex at depth
    ''' 2. In vertex mode: Edit Location.
    ''' </summary>
    Private Sub TreeView_RightClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles FeatureTree.MouseRightButtonUp
        Dim item As TreeViewItem
        Dim ident() As Integer
        'Open the context menu
        'Get the selected treeviewitem
        item = CType(FeatureTree.SelectedItem, TreeViewItem)

        If item Is Nothing = False Then
            'Get the selected item number
            ident = CType(item.Tag, Integer())
            'Open the contextual menu
            Select Case Mode
                Case 0
                    Select Case ident.Length
                        'If the selected item number is one, add a delete menu
                        Case 1
                            Menu = New ContextMenu
                            FeatureTree.ContextMenu = Menu

                            Dim itemMenuDeleteBody As New MenuItem
                            AddHandler itemMenuDeleteBody.Click, AddressOf DeleteBody
                            itemMenuDeleteBody.Header = "Delete"
                            ' Each menu item stores the selected tree item in its Tag, so its
                            ' handler edits that node even if the selection changes before the
                            ' click.
                            itemMenuDeleteBody.Tag = FeatureTree.SelectedItem
                            Menu.Items.Add(itemMenuDeleteBody)
                            Exit Sub

                            'If the selected item number is two, add edit edge array menu
                        Case 2
                            Menu = New ContextMenu
                            FeatureTree.ContextMenu = Menu

                            Dim itemMenuDefineEdgeArray As New MenuItem
                            AddHandler itemMenuDefineEdgeArray.Click, AddressOf DefineEdgeArray
                            itemMenuDefineEdgeArray.Header = "Define Edge Array"
                            itemMenuDefineEdgeArray.Tag = FeatureTree.SelectedItem

                            Dim itemMenuFlipNormal As New MenuItem
                            AddHandler itemMenuFlipNormal.Click, AddressOf FlipNormal
                            itemMenuFlipNormal.Header = "Flip Normal"
                            itemMenuFlipNormal.Tag = FeatureTree.SelectedItem

                            Dim itemMenuCollapseFeature As New MenuItem
                            AddHandler itemMenuCollapseFeature.Click, AddressOf CollapseFeature
                            itemMenuCollapseFeature.Header = "Collapse Feature to Center"
                            itemMenuCollapseFeature.Tag = FeatureTree.SelectedItem

                            Menu.Items.Add(itemMenuDefineEdgeArray)
                            Menu.Items.Add(itemMenuFlipNormal)
                            Menu.Items.Add(itemMenuCollapseFeature)
                            Exit Sub

                            'If the selected item number is three, add edit edge menu
                        Case 3
                            Menu = New ContextMenu
                            FeatureTree.ContextMenu = Menu

                            Dim itemMenuReplaceEdge As New MenuItem
                            AddHandler itemMenuReplaceEdge.Click, AddressOf ReplaceEdge
                            itemMenuReplaceEdge.Header = "Replace Edge"
                            itemMenuReplaceEdge.Tag = FeatureTree.SelectedItem

                            Menu.Items.Add(itemMenuReplaceEdge)
                            Exit Sub
                    End Select

                    'Clear the context menu
                    Menu = Nothing
                    ' In body and edge modes, a depth with no actions removes the menu, so no
                    ' stale menu from an earlier item is shown.
                    FeatureTree.ContextMenu = Nothing
                    Exit Sub

                    'If the selected item number is one, add edit Vertices menu
                Case 1
                    Select Case ident.Length
                        Case 1
                            Menu = New ContextMenu
                            FeatureTree.ContextMenu = Menu

                            Dim itemMenuReplaceVertices As New MenuItem
                            AddHandler itemMenuReplaceVertices.Click, AddressOf ReplaceVertices
                            itemMenuReplaceVertices.Header = "Replace Vertices"
                            itemMenuReplaceVertices.Tag = FeatureTree.SelectedItem

                            Menu.Items.Add(itemMenuReplaceVertices)
                            Exit Sub

                            'If the selected item number is two, add edit vertex menu
                        Case 2
                            Menu = New ContextMenu
                            FeatureTree.ContextMenu = Menu

                            Dim itemMenuReplaceVertex As New MenuItem
                            AddHandler itemMenuReplaceVertex.Click, AddressOf ReplaceVertex
                            itemMenuReplaceVertex.Header = "Replace Vertex"
                            itemMenuReplaceVertex.Tag = FeatureTree.SelectedItem

                            Menu.Items.Add(itemMenuReplaceVertex)
                            Exit Sub
                    End Select
                    'Clear the context menu
                    Menu = Nothing
                    FeatureTree.ContextMenu = Nothing
                    Exit Sub

                ' Both depths get the same Edit Location action, which reads only the first path
                ' element as the vertex index.
                Case 2
                    Select Case ident.Length
                        'if the selected itemnumber is one, add edit menus for vertex
                        Case 1
                            Menu = New ContextMenu
                            FeatureTree.ContextMenu = Menu

                            Dim itemMenuDefineVertexLocation As New MenuItem
                            AddHandler itemMenuDefineVertexLocation.Click, AddressOf DefineVertexLocation
                            itemMenuDefineVertexLocation.Header = "Edit Location"
                            itemMenuDefineVertexLocation.Tag = FeatureTree.SelectedItem

                            Menu.Items.Add(itemMenuDefineVertexLocation)
                            Exit Sub
                        Case 2
                            Menu = New ContextMenu
                            FeatureTree.ContextMenu = Menu

                            Dim itemMenuDefineVertexLocation As New MenuItem
                            AddHandler itemMenuDefineVertexLocation.Click, AddressOf DefineVertexLocation
                            itemMenuDefineVertexLocation.Header = "Edit Location"
                            itemMenuDefineVertexLocation.Tag = FeatureTree.SelectedItem

                            Menu.Items.Add(itemMenuDefineVertexLocation)
                            Exit Sub
                    End Select
            End Select
        End If
    End Sub

#Region "Use Right mouse buttons"
    ''' <summary>
    ''' Removes the body at the item's current position, records its name for Ok, and disables the
    ''' edges whose AssocBody equals the body's original position. The top level is then rebuilt
    ''' because later bodies move down one position. For example, deleting B from A,B,C leaves A,C,
    ''' and C's path becomes {1}.
    ''' </summary>
    Private Sub DeleteBody(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim treeitem As TreeViewItem = CType(CType(sender, MenuItem).Tag, TreeViewItem)
        Dim ident() As Integer = CType(treeitem.Tag, Integer())
        ' The new array is one shorter; with a single body this is an empty array.
        Dim NewBodies(Bodies.Length - 2) As BodyGeom
        Dim j As Integer
        For i = 0 To Bodies.Length - 1
            If i <> ident(0) Then
                NewBodies(j) = Bodies(i)
                j += 1
            End If
        Next
        Bodies = NewBodies
        NewBodies = Nothing
        ' The header is stored, not the index, because Ok maps deletions back to original
        ' positions by name.
        If _RemoveBodyNames Is Nothing = True Then _RemoveBodyNames = New ArrayList
        _RemoveBodyNames.Add(treeitem.Header)

        Dim index As Integer
        ' The original position is needed because AssocBody is compared with it. After A is
        ' deleted from A,B,C, deleting C finds position 2 here, although C is now at position 1.
        For index = 0 To _originalBodyNames.Length - 1
            If treeitem.Header.ToString = _originalBodyNames(index) Then Exit For
        Next
        ' When no name matches, the loop ends with index equal to the length, and no edges are
        ' changed.
        If index < _originalBodyNames.Length Then
            j = index
            For index = 0 To Edges.Length - 1
                If Edges(index).AssocBody = j Then Edges(index).UseEdge = False
            Next
        End If

        UpdateTree()
    End Sub
    ''' <summary>
    ''' Replaces a feature's whole Edge array with indices typed by the user. The dialog is re-shown
    ''' until the count is a multiple of three, matching the triangle triples that FlipNormal and
    ''' CollapseFeature walk. Any non-integer or negative entry aborts without changing the feature.
    ''' </summary>
    Private Sub DefineEdgeArray(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim treeitem As TreeViewItem = CType(CType(sender, MenuItem).Tag, TreeViewItem)
        Dim ident() As Integer = CType(treeitem.Tag, Integer())
        Dim Array() As Integer = Bodies(ident(0)).Feature(ident(1)).Edge
        Dim newstring As String
        Dim newArray() As String
        Dim newArrayInt() As Integer
        Dim str As String = ""
        Dim i As Integer
        Dim NewDataOK As Boolean = False
        Try
            ' The current array becomes the dialog's default, for example {4,7,9} as "4,7,9".
            For i = 0 To Array.Length - 1
                If i > 0 Then str += ","
                str += Array(i).ToString
            Next

            Do
                newstring = InputBox("New Edges (comma delimited):", "Define new edge array", str)
                ' Cancel or an empty reply keeps the edge array as it is.
                If newstring = "" Then Exit Sub
                ' Empty entries are dropped before counting, so "1,,2,3" counts as three entries.
                newArray = newstring.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                If newArray.Length Mod 3 <> 0 Then
                    NewDataOK = False
                    MsgBox("Data entered is in an incorrect format. Make sure the edge array contains a multiple of three edge numbers, delimted by a comma")
                Else
                    NewDataOK = True
                End If

            Loop Until NewDataOK

            ReDim newArrayInt(newArray.Length - 1)
            For i = 0 To newArray.Length - 1
                ' Parsing goes into a separate array, so a bad entry leaves the feature's Edge
                ' array untouched.
                If (Integer.TryParse(newArray(i), newArrayInt(i)) = False) OrElse (newArrayInt(i) < 0) Then

                    MsgBox("Error in data")
                    Exit Sub
                End If
            Next
            ' The item is refreshed so that its edge children reflect the new array.
            Bodies(ident(0)).Feature(ident(1)).Edge = newArrayInt

            UpdateTreeItem(treeitem)

        Catch ex As Exception
            MsgBox("Error:" & vbCrLf & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reverses the winding of every triangle in the feature and negates its Normal. Edge and
    ''' EdgeFlip are read in triples, so both must hold a multiple of three entries. A failure
    ''' part-way is reported, and the triples already flipped stay changed.
    ''' </summary>
    Private Sub FlipNormal(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim treeitem As TreeViewItem = CType(CType(sender, MenuItem).Tag, TreeViewItem)
            'Flip the indicated normal edge array
            Dim ident() As Integer = CType(treeitem.Tag, Integer())
            Dim temp, temp2 As Integer
            Dim tempbool, tempbool2 As Boolean
            'Get the edge array
            With Bodies(ident(0)).Feature(ident(1))
                'Interchange the edge numbers so the starting point of the edge array is at the end now
                For i = 0 To .Edge.Length - 1 Step 3
                    'interchange edge order
                    tempbool = .EdgeFlip(i)
                    ' The first two edges of each triple swap places, and each flag moves with its
                    ' edge and is inverted, because the edge is now traversed in the other
                    ' direction; the third edge keeps its place and only its flag is inverted.
                    tempbool2 = .EdgeFlip(i + 1)

                    temp = .Edge(i)
                    temp2 = .Edge(i + 1)
                    .Edge(i) = temp2
                    .Edge(i + 1) = temp
                    'interchange the edge flip order
                    If tempbool2 = True Then .EdgeFlip(i) = False Else .EdgeFlip(i) = True
                    ' Worked example: Edge (4,7,9) with flags (False,True,False) becomes Edge
                    ' (7,4,9) with flags (False,True,True).
                    If tempbool = True Then .EdgeFlip(i + 1) = False Else .EdgeFlip(i + 1) = True
                    'Flip the third edge flip
                    If .EdgeFlip(i + 2) Then .EdgeFlip(i + 2) = False Else .EdgeFlip(i + 2) = True
                Next
                ' Multiplying by -1 reverses the normal's direction without changing its length.
                .Normal = Vector3D.Multiply(-1, .Normal)
            End With


            UpdateTreeItem(treeitem)
        Catch ex As Exception
            MsgBox("Error:" & vbCrLf & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Merges the corner vertices of the feature into its first vertex v0, moves v0 to the
    ''' averaged center, repoints every edge that used a merged vertex to v0, and deletes the
    ''' feature. The feature needs at least one edge slot.
    ''' </summary>
    Private Sub CollapseFeature(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim treeitem As TreeViewItem
        Dim ident() As Integer
        Dim pts(2) As System.Windows.Media.Media3D.Point3D
        Dim ctr As Point3D
        Try
            Dim i, j, k, v0 As Integer

            treeitem = CType(CType(sender, MenuItem).Tag, TreeViewItem)
            'Collapse all vertices of the indicated feature to the center of the feature

            'Get the edge array
            ident = CType(treeitem.Tag, Integer())
            Dim SelectedVertices As New ArrayList
            ' v0, the first endpoint of the feature's first edge, survives the collapse and
            ' receives the computed center.
            With Bodies(ident(0)).Feature(ident(1))
                'Get the index to the edge vertex
                v0 = Edges(.Edge(0)).P(0)
                ' Each triple gives one triangle: both ends of its first edge, plus the end of its
                ' second edge chosen by that edge's flag.
                For i = 0 To .Edge.Length - 1 Step 3
                    'Get the xyz values to all 3 vertices
                    pts(0) = Vertices(Edges(.Edge(i)).P(0)).Location
                    pts(1) = Vertices(Edges(.Edge(i)).P(1)).Location
                    ' v0 itself is left out only for the first triangle, so the list may hold
                    ' repeats. A repeat is harmless, because its edges already point to v0 by the
                    ' time it is revisited.
                    If i <> 0 Then SelectedVertices.Add(Edges(.Edge(i)).P(0))
                    SelectedVertices.Add(Edges(.Edge(i)).P(1))

                    'get the center of the triangle and create a vector
                    If .EdgeFlip(i + 1) = True Then
                        ' A flipped second edge runs backwards, so its far corner is P(1) instead
                        ' of P(0).
                        pts(2) = Vertices(Edges(.Edge(i + 1)).P(1)).Location
                        SelectedVertices.Add(Edges(.Edge(i + 1)).P(1))
                    Else
                        pts(2) = Vertices(Edges(.Edge(i + 1)).P(0)).Location
                        SelectedVertices.Add(Edges(.Edge(i + 1)).P(0))
                    End If
                    ' The first triangle's centroid starts the center, which is later written to
                    ' v0's Location.
                    If i = 0 Then
                        ctr = New Point3D((pts(0).X + pts(1).X + pts(2).X) / 3, (pts(0).Y + pts(1).Y + pts(2).Y) / 3, (pts(0).Z + pts(1).Z + pts(2).Z) / 3)
                    Else
                        ctr = Point3D.Add(ctr, New Vector3D((pts(0).X + pts(1).X + pts(2).X) / 3, (pts(0).Y + pts(1).Y + pts(2).Y) / 3, (pts(0).Z + pts(1).Z + pts(2).Z) / 3))
                        ' Each later centroid is averaged with the running value. With centroid X
                        ' values 0, 3 and 6, ctr.X goes 0, then 1.5, then 3.75.
                        ctr = New Point3D(ctr.X / 2, ctr.Y / 2, ctr.Z / 2)
                    End If

                Next
                'Assign the point at the center to the current index edge vertex
                Vertices(Edges(.Edge(0)).P(0)).Location = ctr

            End With

            'Delete the selected feature
            Dim NewBodies(Bodies.Length - 1) As BodyGeom
            ' The new array has the same length; only the collapsed feature's body is replaced,
            ' with a copy built from it whose Feature array is one shorter.
            For i = 0 To Bodies.Length - 1
                If i <> ident(0) Then
                    NewBodies(i) = Bodies(i)
                Else
                    k = 0
                    NewBodies(i) = New BodyGeom(Bodies(i))
                    ' ReDim without Preserve sizes the Feature array afresh; the loop below fills
                    ' it with every feature except the collapsed one, in order.
                    ReDim NewBodies(i).Feature(Bodies(i).Feature.Length - 2)
                    For j = 0 To Bodies(i).Feature.Length - 1
                        If j <> ident(1) Then
                            NewBodies(i).Feature(k) = Bodies(i).Feature(j)
                            k += 1
                        End If
                    Next
                End If
            Next

            Dim index As Integer
            ' The merged vertices stay in Vertices; only the edge references to them are moved
            ' onto v0.
            For index = 0 To SelectedVertices.Count - 1
                With Vertices(CInt(SelectedVertices.Item(index)))
                    'Reference the body index, feature index and edge index for every edge linked to the specified vertex
                    For i = 0 To .UsedBy.Count - 1
                        'Ident is the body index, Feature index, edge array number and the vertex link to the edge (0 or 1)
                        Dim Ident2() As Integer
                        Ident2 = CType(.UsedBy.Item(i), Integer())
                        'Interchange the edge to the specified vertex with the new center vertex
                        For j = 0 To Bodies(Ident2(0)).Feature(Ident2(1)).Edge.Length - 1
                            ' Every edge in each feature listed by UsedBy is checked. ElseIf
                            ' changes at most one end of an edge per merged vertex.
                            If Edges(Bodies(Ident2(0)).Feature(Ident2(1)).Edge(j)).P(0) = CInt(SelectedVertices.Item(index)) Then
                                Edges(Bodies(Ident2(0)).Feature(Ident2(1)).Edge(j)).P(0) = v0
                            ElseIf Edges(Bodies(Ident2(0)).Feature(Ident2(1)).Edge(j)).P(1) = CInt(SelectedVertices.Item(index)) Then
                                Edges(Bodies(Ident2(0)).Feature(Ident2(1)).Edge(j)).P(1) = v0
                            End If
                        Next
                    Next
                End With
            Next
            ' The feature indices in UsedBy refer to the old array, so it is replaced last. The
            ' body's item is rebuilt, since the later features move down one position.
            Bodies = NewBodies
            ' The body item is rebuilt, not the feature item, which no longer matches any feature.
            UpdateTreeItem(treeitem.Parent)

        Catch ex As Exception
            MsgBox("Error:" & vbCrLf & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a new Edges index into one slot of the feature's Edge array. The number is used as
    ''' typed, zero-based, with no one-based shift.
    ''' </summary>
    Private Sub ReplaceEdge(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim treeitem As TreeViewItem = CType(CType(sender, MenuItem).Tag, TreeViewItem)
            Dim ident() As Integer = CType(treeitem.Tag, Integer())
            Dim newrange As Integer
            Dim DataOK As Boolean = False
            Do
                ' Cancel or an empty reply fails to parse, so the message appears and the dialog
                ' is shown again; only an integer ends the loop.
                If (Integer.TryParse(InputBox("New Edge Number:", "Replace Edge", Bodies(ident(0)).Feature(ident(1)).Edge(ident(2)).ToString), newrange) = False) Then
                    MsgBox("Input not understood")
                    DataOK = False
                Else
                    DataOK = True
                End If

            Loop Until DataOK = True

            ' The slot is identified by the path {body, feature, slot}, not by the Edges index
            ' shown in the header.
            Bodies(ident(0)).Feature(ident(1)).Edge(ident(2)) = newrange
            UpdateTreeItem(treeitem)
        Catch ex As Exception
            MsgBox("Error:" & vbCrLf & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sets both endpoints of an edge in edge mode. The user sees and types one-based vertex
    ''' numbers, for example stored (0,4) shows "1,5", and typing "2,6" stores (1,5).
    ''' </summary>
    Private Sub ReplaceVertices(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim treeitem As TreeViewItem = CType(CType(sender, MenuItem).Tag, TreeViewItem)
            Dim ident() As Integer = CType(treeitem.Tag, Integer())
            Dim newrangestr As String
            Dim newrange(1) As Integer
            Dim DataOK As Boolean = False

            Do
                ' Every error, including Cancel, falls into the inner Catch and re-shows the
                ' dialog, so the loop ends only with a valid pair.
                newrangestr = InputBox("New Vertices (Point1,Point2):", "Replace Vertices", (Edges(ident(0)).P(0) + 1).ToString & "," & (Edges(ident(0)).P(1) + 1).ToString)

                Try
                    ' Fewer than two entries make the index read below throw, which the inner
                    ' Catch reports; entries beyond the second are ignored.
                    Dim str() As String = newrangestr.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    If (Integer.TryParse(str(0), newrange(0)) = False) Then
                        Throw New Exception("Item not a valid integer")
                    End If
                    If (Integer.TryParse(str(1), newrange(1)) = False) Then
                        Throw New Exception("Item not a valid integer")
                    End If
                    ReDim Preserve newrange(1)
                    newrange(0) -= 1
                    newrange(1) -= 1
                    ' Both values are checked against Vertices after the one-based shift, so 0 or
                    ' a number above the vertex count is rejected.
                    If (newrange(0) < 0 OrElse newrange(1) < 0 OrElse newrange(0) > Vertices.Length - 1 OrElse newrange(1) > Vertices.Length - 1) Then
                        Throw New Exception("Range of vertex index is incorrect")
                    End If
                    DataOK = True
                Catch ex As Exception
                    MsgBox("Error:" & vbCrLf & ex.Message)
                    DataOK = False
                End Try

            Loop Until DataOK = True

            ' The edge's P is assigned this two-element array as a whole.
            Edges(ident(0)).P = newrange
            UpdateTreeItem(treeitem)
        Catch ex As Exception
            MsgBox("Error:" & vbCrLf & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sets one endpoint of an edge from a one-based number typed by the user. An empty reply,
    ''' including Cancel, leaves the edge unchanged.
    ''' </summary>
    Private Sub ReplaceVertex(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim treeitem As TreeViewItem = CType(CType(sender, MenuItem).Tag, TreeViewItem)
            Dim ident() As Integer = CType(treeitem.Tag, Integer())
            Dim newrangestr As String
            Dim newrange As Integer
            Dim DataOK As Boolean = False

            Do
                newrangestr = InputBox("New Vertex :", "Replace Vertex", (Edges(ident(0)).P(ident(1)) + 1).ToString)
                ' The default shown is the current endpoint plus one, matching the one-based
                ' entry.
                If newrangestr = "" Then Exit Sub
                Try

                    If (Integer.TryParse(newrangestr, newrange) = False) Then
                        Throw New Exception("Item not a valid integer")
                    End If
                    newrange -= 1
                    If (newrange < 0 OrElse newrange > Vertices.Length - 1) Then
                        Throw New Exception("Range of vertex index is incorrect")
                    End If
                    DataOK = True
                Catch ex As Exception
                    MsgBox("Error:" & vbCrLf & ex.Message)
                    DataOK = False
                End Try

            Loop Until DataOK = True

            Edges(ident(0)).P(ident(1)) = newrange
            ' The {edge, end} path is trimmed to {edge}, so the refresh lists both endpoints of
            ' the edge under this item, and later right-clicks on it get the edge-level menu.
            ReDim Preserve ident(ident.Length - 2)
            treeitem.Tag = ident
            ' The rebuild reads the trimmed Tag, so it reflects the endpoint just written.
            UpdateTreeItem(treeitem)
        Catch ex As Exception
            MsgBox("Error:" & vbCrLf & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sets a vertex's position from typed text, using the first path element as the vertex index.
    ''' An empty reply, including Cancel, leaves the vertex unchanged.
    ''' </summary>
    Private Sub DefineVertexLocation(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim treeitem As TreeViewItem = CType(CType(sender, MenuItem).Tag, TreeViewItem)
            Dim ident() As Integer = CType(treeitem.Tag, Integer())
            Dim DataOK As Boolean = False
            Dim str As String
            Dim point As Point3D

            Do
                str = InputBox("New Vertex Location:", "Define Vertex Location", Vertices(ident(0)).Location.ToString)
                If str = "" Then Exit Sub
                Try
                    ' Point3D.Parse takes three comma-separated numbers, for example "1,2.5,0";
                    ' text that fails to parse shows the error and asks again.
                    point = Point3D.Parse(str)
                    DataOK = True
                Catch ex As Exception
                    MsgBox("Error:" & vbCrLf & ex.Message)
                    DataOK = False
                End Try

            Loop Until DataOK = True

            ' The item is refreshed so that its location leaf shows the new point.
            Vertices(ident(0)).Location = point
            UpdateTreeItem(treeitem)
        Catch ex As Exception
            MsgBox("Error:" & vbCrLf & ex.Message)
        End Try
    End Sub
#End Region
End Class

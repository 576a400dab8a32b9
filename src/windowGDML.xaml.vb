' Edits a set of element and material definitions, a world box and a list of bodies, all shown in
' a WPF tree. The caller passes the arrays in through the Replace properties and reads them back
' through the Get properties. PopulateTree builds the top rows on load, and TreeViewItem_Expanded
' fills each node from the arrays when it is opened. Selecting a field row records its kind, index
' and label in the _current fields and copies its value into txtSelData; TextChanged then writes
' edits back to that same slot, and the right-click add actions also act on that selection. Option
' Compare Text makes the =, <>, InStr and Select Case string tests in this class case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Diagnostics
Public Class windowGDML
    Inherits Window
    ''' <summary>
    ''' One component of a material: Fraction is its amount and Ref names the component; AddFraction
    ''' and TextChanged fill both from text typed as "value,reference".
    ''' </summary>
    Public Structure Fractions
        Public Fraction As Single
        Public Ref As String
    End Structure
    ''' <summary>
    ''' Every value field is a string stored as typed, and an empty string counts as absent, so
    ''' expansion shows no D, Z or atom row for it. fract and usr stay Nothing until the first add.
    ''' </summary>
    Public Structure Materials
        Public Name As String
        Public Formula As String
        Public dVal As String
        Public atomVal As String
        Public zVal As String
        Public fract As Fractions()
        ''' <summary>
        ''' Name/value pairs, each taken from text split on commas that must give exactly two
        ''' non-empty parts, so neither part can hold a comma.
        ''' </summary>
        Public usr As List(Of Tuple(Of String, String))
    End Structure
    ''' <summary>
    ''' Same rules as Materials, without the D value or fractions.
    ''' </summary>
    Public Structure Elements
        Public Name As String
        Public Formula As String
        Public zVal As String
        Public atomVal As String
        Public usr As List(Of Tuple(Of String, String))
    End Structure
    ''' <summary>
    ''' The three sizes are edited together as one "x,y,z" text. MaterialRef and SolidRef must not
    ''' be Nothing when the tree is built, because PopulateTree calls ToString on them.
    ''' </summary>
    Public Structure Worlds
        Dim SizeX As Single
        Dim SizeY As Single
        Dim SizeZ As Single
        Dim VolumeRef() As String
        Dim PosRef As String
        Dim RotRef As String
        Dim MaterialRef As String
        Dim SolidRef As String
    End Structure
    ''' <summary>
    ''' One solid; Name is used as the tree header for its row.
    ''' </summary>
    Public Structure Bodies
        Dim Name As String
        Dim MaterialRef As String
        Dim SolidRef As String
    End Structure
    ''' <summary>
    ''' PhyStructure is a value type, so GetBodies hands back a copy of it, but that copy shares the
    ''' same Solids array.
    ''' </summary>
    Public Structure PhyStructure
        Dim World As Worlds
        Dim Solids() As Bodies
    End Structure

    Dim _Element() As Elements
    ''' <summary>
    ''' Returns the live array, not a copy. AddElement replaces the array through ReDim Preserve, so
    ''' read this after editing, not before.
    ''' </summary>
    ReadOnly Property GetElements() As Elements()
        Get
            Return _Element
        End Get
    End Property
    ''' <summary>
    ''' Must be set before the window loads: PopulateTree reads Length, which throws on Nothing.
    ''' </summary>
    WriteOnly Property ReplaceElements() As Elements()
        Set(ByVal value As Elements())
            _Element = value
        End Set
    End Property
    Dim _Material() As Materials
    ''' <summary>
    ''' Live array, as with GetElements. AddMaterial swaps in a new array, so a reference taken
    ''' earlier does not see new entries.
    ''' </summary>
    ReadOnly Property GetMaterials() As Materials()
        Get
            Return _Material
        End Get
    End Property
    ''' <summary>
    ''' Must be set before load, for the same reason as ReplaceElements.
    ''' </summary>
    WriteOnly Property ReplaceMaterials() As Materials()
        Set(ByVal value As Materials())
            _Material = value
        End Set
    End Property
    Dim _Bodies As PhyStructure
    ''' <summary>
    ''' Solids must be non-Nothing before load, since both PopulateTree and the Bodies expansion
    ''' read its Length.
    ''' </summary>
    WriteOnly Property ReplaceBodies() As PhyStructure
        Set(ByVal value As PhyStructure)
            _Bodies = value
        End Set
    End Property
    ReadOnly Property GetBodies() As PhyStructure
        Get
            Return _Bodies
        End Get
    End Property
    ''' <summary>
    ''' True while PopulateTree rebuilds the tree, so that TreeView_ItemSelected ignores the
    ''' selection changes caused by clearing the items.
    ''' </summary>
    Dim _TreeNeedsUpdating As Boolean

    ''' <summary>
    ''' F1 opens the help page through the shell, which passes the address to its default handler. A
    ''' failure is reported in a message box and does not propagate.
    ''' </summary>
    Private Sub windowGDML_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then
            Try
                Dim HelpProcess As New Process
                Dim HelpInfo As New ProcessStartInfo("http://www.valvatix.com/instep/help/hlpgdml.htm")
                HelpInfo.UseShellExecute = True
                HelpInfo.WindowStyle = ProcessWindowStyle.Normal
                HelpProcess.StartInfo = HelpInfo
                HelpProcess.Start()
            Catch ex As Exception
                MsgBox("Operation Failed:" & ex.Message, MsgBoxStyle.Critical, "Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The tree is built only at load, after the caller has had the chance to set the arrays.
    ''' </summary>
    Private Sub windowGDML_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        PopulateTree()
    End Sub
    ''' <summary>
    ''' State shared by the selection, editing and menu handlers. _currentType is 0 for an element,
    ''' 1 for a material, 2 for the world and 3 for a body. _currentIndex is the position in that
    ''' array (0 for the world), _currentFract is the fraction position, and _currentLabel names the
    ''' field, "" when no editable field is selected.
    ''' </summary>
    Dim _currentType As Integer, _currentIndex As Integer, _currentFract As Integer, _currentLabel As String
    ''' <summary>
    ''' Holds the context menu that TreeView_RightClick last built.
    ''' </summary>
    Dim Menu As ContextMenu

    ''' <summary>
    ''' Each expandable row gets a "*" placeholder child so WPF draws an expander, and
    ''' TreeViewItem_Expanded makes the real children later. Tags hold "kind,index" (for example
    ''' "Element,2" for the third element), and every other handler parses them.
    ''' </summary>
    Private Sub PopulateTree()
        _TreeNeedsUpdating = True
        GDMLTreeView.Items.Clear()
        Dim Ecats, i As Integer
        Dim topItem As TreeViewItem = New TreeViewItem
        topItem.Tag = "Elements"
        topItem.Header = "Elements"
        topItem.Items.Add("*")
        GDMLTreeView.Items.Add(topItem)
        ' With an empty array the loop runs zero times, and the header keeps only its placeholder.
        For Ecats = 0 To _Element.Length - 1
            Dim cNode As TreeViewItem = New TreeViewItem
            cNode.Tag = "Element," & Ecats
            cNode.Header = _Element(Ecats).Name
            cNode.Items.Add("*")
            topItem.Items.Add(cNode)
        Next
        Dim Mcats As Integer
        topItem = New TreeViewItem
        topItem.Tag = "Materials"
        topItem.Header = "Materials"
        topItem.Items.Add("*")
        GDMLTreeView.Items.Add(topItem)
        For Mcats = 0 To _Material.Length - 1
            Dim cNode As TreeViewItem = New TreeViewItem
            cNode.Tag = "Material," & Mcats
            cNode.Header = _Material(Mcats).Name
            cNode.Items.Add("*")
            topItem.Items.Add(cNode)
        Next
        Dim Wcats As Integer
        Dim worldItem As TreeViewItem = New TreeViewItem
        worldItem.Tag = "World"
        worldItem.Header = "World"
        worldItem.Items.Add("*")
        GDMLTreeView.Items.Add(worldItem)
        Dim WorldDet As TreeViewItem
        WorldDet = New TreeViewItem
        WorldDet.Tag = "WName"
        WorldDet.Header = "World"
        topItem.Items.Add(WorldDet)
        Dim WorldMat As TreeViewItem
        WorldMat = New TreeViewItem
        WorldMat.Tag = "WMatRef"
        WorldMat.Header = "Material Ref = " + _Bodies.World.MaterialRef.ToString
        topItem.Items.Add(WorldMat)
        Dim WorldSolid As TreeViewItem
        WorldSolid = New TreeViewItem
        WorldSolid.Tag = "WSolRef"
        WorldSolid.Header = "Solid Ref = " + _Bodies.World.SolidRef.ToString
        topItem.Items.Add(WorldSolid)
        Dim WorldSize As TreeViewItem
        WorldSize = New TreeViewItem
        WorldSize.Tag = "WSize"
        WorldSize.Header = "Size = " + _Bodies.World.SizeX.ToString + "," + _Bodies.World.SizeY.ToString + "," + _Bodies.World.SizeZ.ToString
        topItem.Items.Add(WorldSize)
        Dim Bcats As Integer
        topItem = New TreeViewItem
        topItem.Tag = "Bodies"
        topItem.Header = "Bodies"
        topItem.Items.Add("*")
        GDMLTreeView.Items.Add(topItem)
        For Bcats = 0 To _Bodies.Solids.Length - 1
            Dim cNode As TreeViewItem = New TreeViewItem
            cNode.Tag = "Material," & Bcats
            cNode.Header = _Bodies.Solids(Bcats).Name
            cNode.Items.Add("*")
            topItem.Items.Add(cNode)
        Next
        _TreeNeedsUpdating = False
    End Sub
    ''' <summary>
    ''' Rebuilds the children of the expanded node from the current arrays on every expansion.
    ''' Clearing first removes the placeholder and any older rows, so entries added since then
    ''' appear. Tags are tested in order, plurals first, because "MATERIALS" also contains
    ''' "MATERIAL". Example: "Element,3" becomes "ELEMENT,3", fails the MATERIALS and ELEMENTS
    ''' tests, matches ELEMENT, and DataArray(1) is "3".
    ''' </summary>
    Private Sub TreeViewItem_Expanded(sender As Object, e As RoutedEventArgs)
        ' OriginalSource is the item that was actually expanded, even when the routed event is
        ' handled on one of its ancestors.
        Dim cNode As TreeViewItem = e.OriginalSource

        cNode.Items.Clear()
        Dim tagSplit As String = cNode.Tag.ToString().ToUpper
        Dim Matcats As Integer
        Dim Splitter As Char = ","
        Dim DataArray() As String = tagSplit.Split(Splitter)
        ' A header row lists its entries again, each with its own placeholder so it can be
        ' expanded in turn.
        If InStr(tagSplit, "MATERIALS") > 0 Then
            For Matcats = 0 To _Material.Length - 1
                Dim iNode As TreeViewItem = New TreeViewItem
                iNode.Tag = "MATERIAL," & Matcats
                iNode.Header = _Material(Matcats).Name
                iNode.Items.Add("*")
                cNode.Items.Add(iNode)
            Next
        ElseIf InStr(tagSplit, "ELEMENTS") > 0 Then
            For Matcats = 0 To _Element.Length - 1
                Dim iNode As TreeViewItem = New TreeViewItem
                iNode.Tag = "ELEMENT," & Matcats
                iNode.Header = _Element(Matcats).Name
                iNode.Items.Add("*")
                cNode.Items.Add(iNode)
            Next
        ElseIf InStr(tagSplit, "ELEMENT") > 0 Then
            ' Field rows get no placeholder, so they cannot be expanded further.
            Dim Idx As Integer = CInt(DataArray(1))
            Dim iNode As TreeViewItem = New TreeViewItem
            iNode.Tag = "ELEMENT," & Idx & ",FORMULA"
            ' An empty formula is replaced in the data itself, not only in the header, so the text
            ' box later shows "noFormula" too.
            If _Element(Idx).Formula = "" Then
                _Element(Idx).Formula = "noFormula"
            End If

            iNode.Header = Chr(149) & "Formula = " & _Element(Idx).Formula
            cNode.Items.Add(iNode)
            ' Empty Z and atom values produce no row; the context menu adds them.
            If _Element(Idx).zVal <> "" Then
                Dim zNode As TreeViewItem = New TreeViewItem
                zNode.Tag = "ELEMENT," & Idx & ",Z"
                zNode.Header = Chr(149) & "Z = " & _Element(Idx).zVal

                cNode.Items.Add(zNode)
            End If

            If _Element(Idx).atomVal <> "" Then
                Dim atomNode As TreeViewItem = New TreeViewItem
                atomNode.Tag = "ELEMENT," & Idx & ",ATOM"
                atomNode.Header = Chr(149) & "Atom Value = " & _Element(Idx).atomVal

                cNode.Items.Add(atomNode)
            End If
            If _Element(Idx).usr IsNot Nothing AndAlso _Element(Idx).usr.Count > 0 Then
                Dim Ucats As Integer
                For Ucats = 0 To _Element(Idx).usr.Count - 1
                    Dim uNode As TreeViewItem = New TreeViewItem
                    ' The USR suffix is the zero-based position of the pair, so the third pair of
                    ' element 4 is tagged "ELEMENT,4,USR2". TreeView_ItemSelected reads the digits
                    ' after USR.
                    uNode.Tag = "ELEMENT," & Idx & ",USR" & Ucats.ToString
                    uNode.Header = Chr(149) & _Element(Idx).usr(Ucats).Item1 & " = " & _Element(Idx).usr(Ucats).Item2
                    cNode.Items.Add(uNode)
                Next
            End If
        ElseIf InStr(tagSplit, "MATERIAL") > 0 Then
            Dim Idx As Integer = CInt(DataArray(1))
            Dim iNode As TreeViewItem = New TreeViewItem
            If _Material(Idx).Formula = "" Then
                _Material(Idx).Formula = "noFormula"
            End If

            iNode.Tag = "MATERIAL," & Idx & ",FORMULA"
            iNode.Header = Chr(149) & "Formula = " & _Material(Idx).Formula
            cNode.Items.Add(iNode)
            If _Material(Idx).dVal <> "" Then
                Dim DNode As TreeViewItem = New TreeViewItem
                DNode.Tag = "MATERIAL," & Idx & ",D"
                DNode.Header = Chr(149) & "D = " & _Material(Idx).dVal
                cNode.Items.Add(DNode)
            End If
            If _Material(Idx).zVal <> "" Then
                Dim zNode As TreeViewItem = New TreeViewItem
                zNode.Tag = "MATERIAL," & Idx & ",Z"
                zNode.Header = Chr(149) & "Z = " & _Material(Idx).zVal
                cNode.Items.Add(zNode)
            End If
            If _Material(Idx).atomVal <> "" Then
                Dim atomNode As TreeViewItem = New TreeViewItem
                atomNode.Tag = "MATERIAL," & Idx & ",ATOM"
                atomNode.Header = Chr(149) & "Atom Value = " & _Material(Idx).atomVal
                cNode.Items.Add(atomNode)
            End If
            ' fract is Nothing until the first AddFraction. Each fraction row's tag ends with its
            ' index, which the selection handler reads as DataArray(3).
            If _Material(Idx).fract IsNot Nothing Then
                Dim Fcats As Integer
                For Fcats = 0 To _Material(Idx).fract.Length - 1
                    Dim fNode As TreeViewItem = New TreeViewItem
                    fNode.Tag = "MATERIAL," & Idx & ",FRACT," & Fcats
                    fNode.Header = Chr(149) & "Fraction,Reference = " & _Material(Idx).fract(Fcats).Fraction & "," & _Material(Idx).fract(Fcats).Ref
                    cNode.Items.Add(fNode)
                Next
            End If
            If _Material(Idx).usr IsNot Nothing AndAlso _Material(Idx).usr.Count > 0 Then
                Dim Ucats As Integer
                For Ucats = 0 To _Material(Idx).usr.Count - 1
                    Dim uNode As TreeViewItem = New TreeViewItem
                    uNode.Tag = "MATERIAL," & Idx & ",USR" & Ucats.ToString
                    uNode.Header = Chr(149) & _Material(Idx).usr(Ucats).Item1 & " = " & _Material(Idx).usr(Ucats).Item2
                    cNode.Items.Add(uNode)
                Next
            End If
        ElseIf InStr(tagSplit, "WORLD") > 0 Then
            Dim iNode As TreeViewItem = New TreeViewItem
            iNode.Tag = "WORLD,WName"
            iNode.Header = Chr(149) & "Name := World"
            cNode.Items.Add(iNode)

            Dim MrNode As TreeViewItem = New TreeViewItem
            MrNode.Tag = "WORLD,WMatRef"
            MrNode.Header = Chr(149) & "Material Ref = " & _Bodies.World.MaterialRef
            cNode.Items.Add(MrNode)

            Dim SrNode As TreeViewItem = New TreeViewItem
            SrNode.Tag = "WORLD,WSolRef"
            SrNode.Header = Chr(149) & "Solid Ref = " & _Bodies.World.SolidRef
            cNode.Items.Add(SrNode)

            Dim SzNode As TreeViewItem = New TreeViewItem
            SzNode.Tag = "WORLD,WSize"
            SzNode.Header = Chr(149) & "Size = " & _Bodies.World.SizeX.ToString + "," + _Bodies.World.SizeY.ToString + "," + _Bodies.World.SizeZ.ToString
            cNode.Items.Add(SzNode)
        ElseIf InStr(tagSplit, "BODIES") > 0 Then
            For Matcats = 0 To _Bodies.Solids.Length - 1
                Dim iNode As TreeViewItem = New TreeViewItem
                iNode.Tag = "BODY," & Matcats
                iNode.Header = _Bodies.Solids(Matcats).Name
                iNode.Items.Add("*")
                cNode.Items.Add(iNode)
            Next
        ElseIf InStr(tagSplit, "BODY") > 0 Then
            ' A body shows its name and two references. Of these, the selection handler makes only
            ' the two references editable.
            Dim Idx As Integer = CInt(DataArray(1))
            Dim CNameNode As TreeViewItem = New TreeViewItem
            CNameNode.Tag = "BODY," & Idx & ",BName," & Matcats
            CNameNode.Header = Chr(149) & "Name = " & _Bodies.Solids(Idx).Name
            cNode.Items.Add(CNameNode)
            Dim MatRefNode As TreeViewItem = New TreeViewItem
            MatRefNode.Tag = "BODY," & Idx & ",BMatRef," & Matcats
            MatRefNode.Header = Chr(149) & "Material Ref = " & _Bodies.Solids(Idx).MaterialRef
            cNode.Items.Add(MatRefNode)
            Dim SolRefNode As TreeViewItem = New TreeViewItem
            SolRefNode.Tag = "BODY," & Idx & ",BSolRef," & Matcats
            SolRefNode.Header = Chr(149) & "Solid Ref = " & _Bodies.Solids(Idx).SolidRef
            cNode.Items.Add(SolRefNode)

        End If
    End Sub

    ''' <summary>
    ''' Parses the tag the same way as the expansion handler, then sets _currentType, _currentIndex
    ''' and _currentLabel before it assigns txtSelData.Text. The order matters: that assignment
    ''' raises TextChanged, which writes the text to whatever slot the _current fields name, so
    ''' setting them first makes it store the same value back into the same field.
    ''' </summary>
    Private Sub TreeView_ItemSelected(sender As Object, e As RoutedEventArgs) Handles GDMLTreeView.SelectedItemChanged
        If Not _TreeNeedsUpdating = True Then
            Dim tvNode As TreeViewItem = GDMLTreeView.SelectedItem
            Dim Idx As Integer, Idx2 As Integer
            ' A row that names no field must not keep the last row's label.
            _currentLabel = ""

            Dim Splitter As Char = ","
            Dim tagSplit As String = tvNode.Tag.ToString().ToUpper
            Dim DataArray() As String = tagSplit.Split(Splitter)
            ' Header rows do nothing. They are tested first so that one-part tags such as
            ' "MATERIALS" never reach CInt(DataArray(1)).
            If InStr(tagSplit, "MATERIALS") > 0 Then
            ElseIf InStr(tagSplit, "ELEMENTS") > 0 Then
            ElseIf InStr(tagSplit, "MATERIAL") > 0 Then
                Idx = CInt(DataArray(1))
                _currentType = 1
                _currentIndex = Idx
                If InStr(tagSplit, "FORMULA") > 0 Then
                    lblItem.Content = "Formula ="
                    _currentLabel = "FORMULA"
                    txtSelData.Text = _Material(Idx).Formula
                ElseIf InStr(tagSplit, "D") > 0 Then
                    lblItem.Content = "D ="
                    _currentLabel = "D"
                    txtSelData.Text = _Material(Idx).dVal
                ElseIf InStr(tagSplit, "Z") > 0 Then
                    lblItem.Content = "Z ="
                    _currentLabel = "Z"
                    txtSelData.Text = _Material(Idx).zVal
                ElseIf InStr(tagSplit, "ATOM") > 0 Then
                    lblItem.Content = "Atom Value ="
                    _currentLabel = "ATOM"
                    txtSelData.Text = _Material(Idx).atomVal
                ElseIf InStr(tagSplit, "FRACT") > 0 Then
                    lblItem.Content = "Fraction / Reference ="
                    _currentLabel = "FRACT"
                    _currentFract = CInt(DataArray(3))
                    txtSelData.Text = _Material(Idx).fract(DataArray(3)).Fraction & "," & _Material(Idx).fract(DataArray(3)).Ref
                ElseIf InStr(tagSplit, "USR") > 0 Then
                    lblItem.Content = "User Label,Value ="
                    ' Example "MATERIAL,2,USR3": USR starts at character 12, so the digits start
                    ' at 15. Mid gives "3", so Idx2 is 3 and the label becomes "USR4", a one-based
                    ' number that TextChanged turns back into index 3.
                    Idx2 = InStr(tagSplit, "USR") + 3
                    Idx2 = CInt(Mid(tagSplit, Idx2))

                    _currentLabel = "USR" + (Idx2 + 1).ToString
                    txtSelData.Text = _Material(Idx).usr(Idx2).Item1 & "," & _Material(Idx).usr(Idx2).Item2
                End If
            ElseIf InStr(tagSplit, "ELEMENT") > 0 Then
                Idx = CInt(DataArray(1))
                _currentType = 0
                _currentIndex = Idx

                If InStr(tagSplit, "FORMULA") > 0 Then
                    lblItem.Content = "Formula ="
                    _currentLabel = "FORMULA"
                    txtSelData.Text = _Element(Idx).Formula
                ElseIf InStr(tagSplit, "Z") > 0 Then
                    lblItem.Content = "Z ="
                    _currentLabel = "Z"
                    txtSelData.Text = _Element(Idx).zVal
                ElseIf InStr(tagSplit, "ATOM") > 0 Then
                    lblItem.Content = "Atom Value ="
                    _currentLabel = "ATOM"
                    txtSelData.Text = _Element(Idx).atomVal
                ElseIf InStr(tagSplit, "USR") > 0 Then
                    lblItem.Content = "User Label,Value ="
                    ' This first label is overwritten two lines on by the numbered one.
                    _currentLabel = "USR"
                    Idx2 = InStr(tagSplit, "USR") + 3
                    Idx2 = CInt(Mid(tagSplit, Idx2))
                    _currentLabel = "USR" + (Idx2 + 1).ToString
                    txtSelData.Text = _Element(Idx).usr(Idx2).Item1 & "," & _Element(Idx).usr(Idx2).Item2
                End If
            ElseIf InStr(tagSplit, "WORLD") > 0 Then
                ' The WName row matches none of these fields, so its label stays "" and text typed
                ' there is not stored.
                _currentType = 2
                _currentIndex = 0
                If InStr(tagSplit, "WMATREF") > 0 Then
                    lblItem.Content = "Material Ref ="
                    _currentLabel = "MATREF"
                    txtSelData.Text = _Bodies.World.MaterialRef
                ElseIf InStr(tagSplit, "WSOLREF") > 0 Then
                    lblItem.Content = "Solid Ref ="
                    _currentLabel = "SOLREF"
                    txtSelData.Text = _Bodies.World.SolidRef
                ElseIf InStr(tagSplit, "WSIZE") > 0 Then
                    lblItem.Content = "World Size ="
                    _currentLabel = "WSIZE"
                    txtSelData.Text = _Bodies.World.SizeX.ToString + "," + _Bodies.World.SizeY.ToString + "," + _Bodies.World.SizeZ.ToString
                End If
            ElseIf InStr(tagSplit, "BODY") > 0 Then
                ' The name row sets no label, so only the two references can be edited.
                Idx = CInt(DataArray(1))
                _currentType = 3
                _currentIndex = Idx
                If InStr(tagSplit, "BMATREF") > 0 Then
                    lblItem.Content = "Material Ref ="
                    _currentLabel = "MATREF"
                    txtSelData.Text = _Bodies.Solids(Idx).MaterialRef
                ElseIf InStr(tagSplit, "BSOLREF") > 0 Then
                    lblItem.Content = "Solid Ref ="
                    _currentLabel = "SOLREF"
                    txtSelData.Text = _Bodies.Solids(Idx).SolidRef
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh context menu for the selected item, not for the item under the pointer. It
    ''' matches on the first part of the tag, so field rows such as "MATERIAL,0,Z" get the same menu
    ''' as their material. Errors, such as a non-numeric index, are shown in a message box.
    ''' </summary>
    Private Sub TreeView_RightClick(sender As Object, e As RoutedEventArgs) Handles GDMLTreeView.MouseRightButtonUp
        Dim TV As TreeViewItem = CType(GDMLTreeView.SelectedItem, TreeViewItem)
        If TV IsNot Nothing Then
            Dim Splitter As Char = ","
            Dim tagSplit As String = TV.Tag.ToString().ToUpper
            Dim DataArray() As String = tagSplit.Split(Splitter)
            Try
                Select Case DataArray(0)
                    Case "MATERIALS"
                        Dim m As MenuItem

                        Menu = New ContextMenu
                        GDMLTreeView.ContextMenu = Menu

                        m = New MenuItem
                        ' The menu handlers do not read their item's tag. They act on _currentType
                        ' and _currentIndex from the last selection, which is the same selected
                        ' row used here.
                        AddHandler m.Click, AddressOf AddMaterial
                        m.Header = "Add New Material"
                        m.Tag = "M"
                        Menu.Items.Add(m)
                    Case "ELEMENTS"
                        Dim m As MenuItem

                        Menu = New ContextMenu
                        GDMLTreeView.ContextMenu = Menu

                        m = New MenuItem
                        AddHandler m.Click, AddressOf AddElement
                        m.Header = "Add New Element"
                        m.Tag = "E"
                        Menu.Items.Add(m)
                    Case "MATERIAL"
                        Dim m As MenuItem

                        Menu = New ContextMenu
                        GDMLTreeView.ContextMenu = Menu

                        m = New MenuItem
                        AddHandler m.Click, AddressOf AddZVal
                        m.Header = "Add Z Value"
                        m.Tag = TV.Tag.ToString.ToUpper + ",Z"
                        Menu.Items.Add(m)

                        m = New MenuItem
                        AddHandler m.Click, AddressOf AddDVal
                        m.Header = "Add D Value"
                        m.Tag = TV.Tag.ToString.ToUpper + ",D"
                        Menu.Items.Add(m)

                        m = New MenuItem
                        AddHandler m.Click, AddressOf AddAtomVal
                        m.Header = "Add Atom Value"
                        m.Tag = TV.Tag.ToString.ToUpper + ",AT"
                        Menu.Items.Add(m)

                        m = New MenuItem
                        AddHandler m.Click, AddressOf AddFraction
                        m.Header = "Add Fraction"
                        m.Tag = TV.Tag.ToString.ToUpper + ",FRAC"
                        Menu.Items.Add(m)

                        m = New MenuItem
                        AddHandler m.Click, AddressOf AddUserItem
                        m.Header = "Add User Item"
                        ' The tag records the next user-item number: a material with two pairs
                        ' gives ",USR2", and one with no list gives ",USR0".
                        If _Material(CInt(DataArray(1))).usr IsNot Nothing Then
                            m.Tag = TV.Tag.ToString.ToUpper + ",USR" + _Material(CInt(DataArray(1))).usr.Count.ToString
                        Else
                            m.Tag = TV.Tag.ToString.ToUpper + ",USR0"
                        End If
                        Menu.Items.Add(m)
                    Case "ELEMENT"
                        Dim m As MenuItem

                        Menu = New ContextMenu
                        GDMLTreeView.ContextMenu = Menu

                        m = New MenuItem
                        AddHandler m.Click, AddressOf AddZVal
                        m.Header = "Add Z Value"
                        m.Tag = TV.Tag.ToString.ToUpper + ",Z"
                        Menu.Items.Add(m)

                        m = New MenuItem
                        AddHandler m.Click, AddressOf AddAtomVal
                        m.Header = "Add Atom Value"
                        m.Tag = TV.Tag.ToString.ToUpper + ",AT"
                        Menu.Items.Add(m)

                        m = New MenuItem
                        AddHandler m.Click, AddressOf AddAtomUserItem
                        m.Header = "Add User Item"
                        If _Element(CInt(DataArray(1))).usr IsNot Nothing Then
                            m.Tag = TV.Tag.ToString.ToUpper + ",USR" + _Element(CInt(DataArray(1))).usr.Count.ToString
                        Else
                            m.Tag = TV.Tag.ToString.ToUpper + ",USR0"
                        End If
                        Menu.Items.Add(m)
                    ' Header rows such as WORLD and BODIES, and their children, land here.
                    Case Else
                        ' Rows with no add actions get no menu, so an earlier one does not stay.
                        GDMLTreeView.ContextMenu = Nothing
                End Select
            Catch ex As Exception
                MsgBox("Error:" & ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' ReDim Preserve grows the array by one: with 3 materials the upper bound becomes 3, and the
    ''' new entry sits at index 3. The tree is not rebuilt here; the entry shows the next time the
    ''' Materials header is expanded. Empty or cancelled input adds nothing.
    ''' </summary>
    Private Sub AddMaterial(sender As Object, e As RoutedEventArgs)
        Dim s As String = InputBox("Name of Material", "New Material")
        If s <> "" Then
            ReDim Preserve _Material(_Material.Length)
            With _Material(_Material.Length - 1)
                .Name = s
                ' This matches the text that the expansion handler puts in place of an empty
                ' formula.
                .Formula = "noFormula"
            End With
        End If
    End Sub
    Private Sub AddElement(sender As Object, e As RoutedEventArgs)
        Dim s As String = InputBox("Name of Element", "New Element")
        If s <> "" Then
            ' Same growth as AddMaterial: length n becomes n+1, and the new element is last.
            ReDim Preserve _Element(_Element.Length)
            With _Element(_Element.Length - 1)
                .Name = s
                .Formula = "noFormula"
            End With
        End If
    End Sub
    ''' <summary>
    ''' Type 1 writes to the material, and any other type to the element. The menu is offered only
    ''' on material and element rows, so _currentType names the row that was right-clicked.
    ''' </summary>
    Private Sub AddZVal(sender As Object, e As RoutedEventArgs)
        Dim ObjName As String
        If _currentType = 1 Then
            ObjName = _Material(_currentIndex).Name
        Else
            ObjName = _Element(_currentIndex).Name
        End If
        Dim s As String = InputBox("Z Value for " & ObjName, "Z Value")
        If s <> "" Then
            If _currentType = 1 Then
                _Material(_currentIndex).zVal = s
            Else
                _Element(_currentIndex).zVal = s
            End If
        End If
    End Sub
    ''' <summary>
    ''' AddDVal is offered only in the material menu, so it writes to _Material.
    ''' </summary>
    Private Sub AddDVal(sender As Object, e As RoutedEventArgs)
        Dim ObjName As String
        If _currentType = 1 Then
            ObjName = _Material(_currentIndex).Name
        Else
            ObjName = _Element(_currentIndex).Name
        End If
        Dim s As String = InputBox("D Value for " & ObjName, "D Value")
        If s <> "" Then
            _Material(_currentIndex).dVal = s
        End If
    End Sub
    ''' <summary>
    ''' The input is split on commas with empty parts dropped, and exactly two parts are needed. The
    ''' default "T,value=""273.15""" gives the name T and the value value="273.15", and "a,,b" also
    ''' passes as a and b. The list is created on first use.
    ''' </summary>
    Private Sub AddUserItem(sender As Object, e As RoutedEventArgs)
        Dim ObjName As String
        If _currentType = 1 Then
            ObjName = _Material(_currentIndex).Name
        Else
            ObjName = _Element(_currentIndex).Name
        End If
        Dim s As String = InputBox("User Definition (Name,Expression) " & ObjName, "User Item", "T,value=""273.15""")
        If s <> "" Then
            Dim q() As String = s.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            If q.Length = 2 Then
                If _Material(_currentIndex).usr Is Nothing Then
                    _Material(_currentIndex).usr = New List(Of Tuple(Of String, String))
                End If
                _Material(_currentIndex).usr.Add(New Tuple(Of String, String)(q(0), q(1)))
            Else
                MsgBox("Some input data not understood. Please try again")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Element counterpart of AddUserItem, offered in the element menu.
    ''' </summary>
    Private Sub AddAtomUserItem(sender As Object, e As RoutedEventArgs)
        Dim ObjName As String
        If _currentType = 1 Then
            ObjName = _Material(_currentIndex).Name
        Else
            ObjName = _Element(_currentIndex).Name
        End If
        Dim s As String = InputBox("User Definition (Name,Expression) " & ObjName, "User Item", "T,value=""273.15""")
        If s <> "" Then
            Dim q() As String = s.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            If q.Length = 2 Then
                If _Element(_currentIndex).usr Is Nothing Then
                    _Element(_currentIndex).usr = New List(Of Tuple(Of String, String))
                End If
                _Element(_currentIndex).usr.Add(New Tuple(Of String, String)(q(0), q(1)))
            Else
                MsgBox("Some input data not understood. Please try again")
            End If
        End If
    End Sub
    ''' <summary>
    ''' The value goes to the material or element, chosen by _currentType as in AddZVal.
    ''' </summary>
    Private Sub AddAtomVal(sender As Object, e As RoutedEventArgs)
        Dim ObjName As String
        If _currentType = 1 Then
            ObjName = _Material(_currentIndex).Name
        Else
            ObjName = _Element(_currentIndex).Name
        End If
        Dim s As String = InputBox("Atom Value for " & ObjName, "Atom Value")
        If s <> "" Then
            If _currentType = 1 Then
                _Material(_currentIndex).atomVal = s
            Else
                _Element(_currentIndex).atomVal = s
            End If
        End If
    End Sub
    ''' <summary>
    ''' Expects "value,reference", so "0.3,Oxygen" gives 0.3 and "Oxygen". The first attempt grows
    ''' an existing array by one. When fract is Nothing, reading its Length throws, and the catch
    ''' path creates a one-slot array instead. The value converts to Single implicitly, so
    ''' non-numeric text or a missing reference also throws into the catch.
    ''' </summary>
    Private Sub AddFraction(sender As Object, e As RoutedEventArgs)
        Dim ObjName As String
        If _currentType = 1 Then
            ObjName = _Material(_currentIndex).Name
        Else
            ObjName = _Element(_currentIndex).Name
        End If
        Dim s As String = InputBox("Fraction for " & ObjName & " (single,string)", "Z Value")
        If s <> "" Then
            Dim Splitter As Char = ","
            Dim DataArray() As String = s.Split(Splitter)
            Try
                ReDim Preserve _Material(_currentIndex).fract(_Material(_currentIndex).fract.Length)
                _Material(_currentIndex).fract(_Material(_currentIndex).fract.Length - 1).Fraction = DataArray(0)
                _Material(_currentIndex).fract(_Material(_currentIndex).fract.Length - 1).Ref = DataArray(1)
            Catch ex As Exception
                Try
                    ' A material that already has fractions keeps them; only the slot added above is dropped.
                    If _Material(_currentIndex).fract IsNot Nothing Then ReDim Preserve _Material(_currentIndex).fract(_Material(_currentIndex).fract.Length - 2) : Throw ex
                    ' Reached when fract was Nothing: a new one-slot array holds the first
                    ' fraction.
                    ReDim _Material(_currentIndex).fract(0)
                    _Material(_currentIndex).fract(0).Fraction = DataArray(0)
                    _Material(_currentIndex).fract(0).Ref = DataArray(1)
                Catch exy As Exception
                    ' Any failure on either path ends here, with a hint about the expected form.
                    MsgBox("Error with input. Make sure data is in the form of VALUE,REFERENCE (e.g. >0.3,Oxygen<)")
                End Try

            End Try

        End If
    End Sub
    ''' <summary>
    ''' Runs on each keystroke and on the assignments made by the selection handler, and writes into
    ''' the slot named by the _current fields. Plain fields are stored exactly as typed, even
    ''' part-way through an edit.
    ''' </summary>
    Private Sub TextChanged() Handles txtSelData.TextChanged
        Dim Splitter As Char = ","
        Dim DataArray() As String = txtSelData.Text.Split(Splitter)
        Dim Idx As Integer
        ' With no field selected, the text is not stored.
        If _currentLabel = "" Then Exit Sub
        Select Case _currentType
            Case 0  'ELEMENT
                Select Case _currentLabel
                    Case Is = "FORMULA"
                        _Element(_currentIndex).Formula = txtSelData.Text
                    Case Is = "Z"
                        _Element(_currentIndex).zVal = txtSelData.Text
                    Case Is = "ATOM"
                        _Element(_currentIndex).atomVal = txtSelData.Text
                    Case Else
                        ' Only numbered "USRn" labels reach this branch: Mid from character 4
                        ' gives n, and n is one-based, so "USR4" replaces usr(3). Text that is not
                        ' exactly two non-empty comma parts is ignored, so the pair keeps its last
                        ' valid value.
                        Idx = CInt(Mid(_currentLabel, 4))
                        Dim yt() As String = txtSelData.Text.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                        If yt.Length = 2 Then
                            _Element(_currentIndex).usr(Idx - 1) = New Tuple(Of String, String)(yt(0), yt(1))
                        End If

                End Select
            Case 1  'MATERIAL
                Select Case _currentLabel
                    Case Is = "FORMULA"
                        _Material(_currentIndex).Formula = txtSelData.Text
                    Case Is = "D"
                        _Material(_currentIndex).dVal = txtSelData.Text
                    Case Is = "ATOM"
                        _Material(_currentIndex).atomVal = txtSelData.Text
                    Case Is = "Z"
                        _Material(_currentIndex).zVal = txtSelData.Text
                    Case Is = "FRACT"
                        ' Text that is not yet "fraction,reference" is shown in italic, as for
                        ' the world size below.
                        Try
                            ' "0.25,Iron" stores 0.25 and "Iron". Text with no comma, or a
                            ' non-numeric first part, throws here.
                            _Material(_currentIndex).fract(_currentFract).Fraction = CSng(DataArray(0))
                            _Material(_currentIndex).fract(_currentFract).Ref = DataArray(1)
                            txtSelData.FontStyle = FontStyles.Normal
                        Catch ex As Exception
                            txtSelData.FontStyle = FontStyles.Italic
                        End Try
                    Case Else
                        Idx = CInt(Mid(_currentLabel, 4))
                        Dim yt() As String = txtSelData.Text.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                        If yt.Length = 2 Then
                            _Material(_currentIndex).usr(Idx - 1) = New Tuple(Of String, String)(yt(0), yt(1))
                        End If
                End Select
            Case 2  'WORLD
                Select Case _currentLabel
                    Case Is = "MATREF"
                        _Bodies.World.MaterialRef = txtSelData.Text
                    Case Is = "SOLREF"
                        _Bodies.World.SolidRef = txtSelData.Text
                    Case Is = "WSIZE"
                        ' Needs three numbers such as "10,20,30". Fewer parts or non-numeric text
                        ' throws and switches the text to italic.
                        Try
                            Dim x() As String = txtSelData.Text.Split(Splitter)
                            _Bodies.World.SizeX = CSng(x(0))
                            _Bodies.World.SizeY = CSng(x(1))
                            _Bodies.World.SizeZ = CSng(x(2))
                            txtSelData.FontStyle = FontStyles.Normal
                        Catch ex As Exception
                            txtSelData.FontStyle = FontStyles.Italic
                        End Try
                End Select

            ' Edits reach the body at _currentIndex; the name row sets no label and so is never
            ' stored.
            Case 3  'Bodies
                Select Case _currentLabel
                    Case Is = "MATREF"
                        _Bodies.Solids(_currentIndex).MaterialRef = txtSelData.Text
                    Case Is = "SOLREF"
                        _Bodies.Solids(_currentIndex).SolidRef = txtSelData.Text
                End Select
        End Select
    End Sub
End Class

' Builds the shared VolMesh from CAD bodies and then reworks it in place. Features of bodies whose
' representation is "FULL" are split into triangle elements that point into a compacted vertex
' array. Quadratic elements can be cut down to their corner nodes, and vertices no element
' references can be dropped with the remaining indices renumbered. Solid elements with
' non-positive volume get their node order replaced by the permutation with the largest volume.
' Every step reads and writes VolMesh directly, and element VIndices are 1-based positions into
' VolMesh.Vertex. Option Compare Text makes the "FULL" test case-insensitive.
Option Compare Text

#Region "Imports"

Imports System.Math
Imports System.Windows.Threading

#End Region

Partial Public Class f
    Inherits System.Windows.Window

#Region "Variables"

#End Region

#Region "Mesher Functions"

    ''' <summary>
    ''' Replaces VolMesh's elements and vertices with one Tri3 element per vertex triple of every
    ''' feature on a "FULL" body. Each distinct global vertex is stored once in the new vertex
    ''' array. A first pass sizes the element array, and a second pass builds elements and the
    ''' vertex map.
    ''' </summary>
    Private Sub ConvertCADtoPlanarMesh()

        ' TotalBodyIds is used below as the running count of distinct vertices, not of bodies.
        Dim TotalFeatures As Integer = 0
        Dim TotalBodyIds As Integer = 0
        For i As Integer = 0 To Bodies.Length - 1
            If Not (BodiesDisplay(i).Representation Is Nothing) Then
                If BodiesDisplay(i).Representation = "FULL" Then
                    TotalFeatures += Bodies(i).Feature.Length
                End If
            End If
        Next

        ' Runs before the second pass reads each feature's VertexPoints and the shared Vertices
        ' array.
        UpdateFeatureVertices()

        If VolMesh Is Nothing Then VolMesh = New Mesh
        If VolMesh.Element Is Nothing Then VolMesh.SizeElementArray(TotalFeatures - 1)
        ' The starting size of one element per feature is only a guess, because the loop below
        ' grows the array when a feature holds more than one triangle.
        ReDim VolMesh.Element(TotalFeatures - 1)
        ' Maps a global vertex index from Vertices to its 0-based slot in the new VolMesh.Vertex
        ' array. Slots are handed out in order of first appearance.
        Dim VertDict As New Dictionary(Of Integer, Integer)

        Dim Node As Integer
        Dim ElemCounter As Integer = 0
        ' Starts at -1 so the first "FULL" body gets element ID 0. Hidden bodies are skipped, so
        ' IDs count only the bodies that are shown.
        Dim BodyIdCounter As Integer = -1
        For i As Integer = 0 To Bodies.Length - 1
            If Not (BodiesDisplay(i).Representation Is Nothing) Then
                If BodiesDisplay(i).Representation = "FULL" Then
                    BodyIdCounter = BodyIdCounter + 1
                    For j As Integer = 0 To Bodies(i).Feature.Length - 1
                        Dim VList As New List(Of Integer)
                        With Bodies(i).Feature(j)
                            For k As Integer = 0 To .VertexPoints.Length - 1
                                ' Example: feature A has VertexPoints {7,3,9} and feature B has
                                ' {3,9,12}. A adds 7→0, 3→1, 9→2 and yields VList {1,2,3}. B finds
                                ' 3 and 9 and adds 12→3, yielding {2,3,4}. VList always holds
                                ' 1-based indices.
                                If VertDict.TryGetValue(.VertexPoints(k), Node) = False Then
                                    VertDict.Add(.VertexPoints(k), TotalBodyIds)
                                    VList.Add(TotalBodyIds + 1)
                                    TotalBodyIds = TotalBodyIds + 1
                                Else
                                    VList.Add(Node + 1)
                                End If
                            Next
                        End With
                        ' Reads VList three entries at a time, so each feature's VertexPoints
                        ' count must be a multiple of three.
                        For k As Integer = 0 To VList.Count - 1 Step 3
                            ' Grows by 10001 slots whenever the write position reaches the end, so
                            ' most reallocations are avoided.
                            If ElemCounter >= VolMesh.Element.Length Then ReDim Preserve VolMesh.Element(VolMesh.Element.Length + 10000)
                            VolMesh.Element(ElemCounter) = New Elements
                            With VolMesh.Element(ElemCounter)
                                .ID = BodyIdCounter
                                .Type = modMeshClasses.Elements.eType.Tri3
                                ReDim .VIndices(2)
                                .VIndices(0) = VList(k)
                                .VIndices(1) = VList(k + 1)
                                .VIndices(2) = VList(k + 2)
                            End With
                            ElemCounter = ElemCounter + 1
                        Next
                    Next
                End If
            End If
        Next
        ' Trims the unused tail. With no elements, ElemCounter is 0 and the array becomes empty.
        ReDim Preserve VolMesh.Element(ElemCounter - 1)

        ' The vertex array has one slot per dictionary entry. Each entry's value is the slot and
        ' its key is the index into Vertices that supplies the location.
        VolMesh.SizeVertexArray(VertDict.Count - 1)
        For Each item In VertDict
            VolMesh.Vertex(item.Value) = New Verts(New Point3Ds(Vertices(item.Key).Location), True)
            With VolMesh.Vertex(item.Value)
                .Loc = New Point3Ds(Vertices(item.Key).Location)
                .IsUsed = True
            End With
        Next

        StatusUpdate(LANG.Translate("Loaded", " ") & VolMesh.Element.Length.ToString & " " & _
                     LANG.Translate("Elements", ", ") & VolMesh.Vertex.Length.ToString & " " & _
                     LANG.Translate("Nodes"), True)

        ' The loaded flag is set only when at least one element was produced. An empty result
        ' leaves the flag as it was.
        If VolMesh.Element.Length > 0 Then _VolMeshLoaded = True

    End Sub

    ''' <summary>
    ''' Builds a key for one face of element ElementId from the element-local positions in
    ''' VertexIndices. The key is the face's global vertex indices in ascending order, each as 8
    ''' digits, followed by a letter. The letter tells how the given order relates to the sorted
    ''' order, so faces sharing a vertex set share a prefix and differ only in the letter.
    ''' </summary>
    Private Function MeshFaceString(ByVal VertexIndices() As Integer, ByVal ElementId As Integer) As String
        Dim VertListInds As New ArrayList

        ' Create a sorted list of the indices to preserve the element type
        For i As Integer = 0 To VertexIndices.Length - 1
            ' Each entry is the 8-digit vertex index followed by its 1-based position digit. The
            ' fixed width makes the string sort follow the numeric order for indices below
            ' 100000000. A single position digit works only for up to nine positions.
            VertListInds.Add(Format(VolMesh.Element(ElementId).VIndices(VertexIndices(i)), "00000000") & (i + 1).ToString)
        Next
        VertListInds.Sort()

        ' Test for Triangular Facets created by Quadratic Solid Faces
        Dim SortedIndCombo As String = ""
        For i As Integer = 0 To VertListInds.Count - 1
            ' The ninth character is the position digit, so after sorting this string lists the
            ' original positions in ascending vertex order.
            SortedIndCombo = SortedIndCombo & Mid(VertListInds(i), 9, 1)
        Next

        ' When the Element is parsed the triangle orientation is orders properly with respect to the 
        ' higher order element face, test here to make sure the facing direction is positive
        Dim FaceOrdering As String
        ' Three vertices give "T" when the sorted order is a rotation of the input and "F" when it
        ' is reversed. Example: indices {42,7,19} sort as 7(2),19(3),42(1), giving combo "231" and
        ' the key "000000070000001900000042T".
        If VertListInds.Count = 3 Then
            Select Case SortedIndCombo
                Case "123", "231", "312"
                    FaceOrdering = "T"
                Case "132", "321", "213"
                    FaceOrdering = "F"
                Case Else
                    ' An order outside both lists shows a message box and marks the key with "X"
                    ' instead of failing.
                    MsgBox(LANG.Translate("Unexpected Vertex Order encountered, please report to", " support@meshtool.example"))
                    FaceOrdering = "X"
            End Select
        Else
            ' Any count other than three is checked against four-position orders: rotations of
            ' 1234 give "T", reversals give "F", and the remaining cyclic classes give A to D.
            ' Example: {10,30,20,40} sorts as positions 1,3,2,4, giving "A".
            Select Case SortedIndCombo
                Case "1234", "2341", "3412", "4123"
                    FaceOrdering = "T"
                Case "4321", "2143", "3214", "1432"
                    FaceOrdering = "F"
                Case "1324", "2431", "3142", "4213"
                    FaceOrdering = "A"
                Case "1342", "2413", "3124", "4231"
                    FaceOrdering = "B"
                Case "1423", "2134", "3241", "4312"
                    FaceOrdering = "C"
                Case "1243", "2314", "3421", "4132"
                    FaceOrdering = "D"
                Case Else
                    MsgBox(LANG.Translate("Unexpected Vertex Order encountered, please report to", " support@meshtool.example"))
                    FaceOrdering = "X"
            End Select
        End If

        ' The position digits are dropped, so only the sorted 8-digit indices and the ordering
        ' letter form the key.
        Dim TheString As String = ""
        For i As Integer = 0 To VertListInds.Count - 1
            TheString = TheString & Mid(VertListInds(i), 1, 8)
        Next
        Return TheString & FaceOrdering

    End Function

    ''' <summary>
    ''' Reduces each quadratic element to its linear counterpart by keeping only the leading entries
    ''' of VIndices. This relies on corner nodes being listed before midside nodes. The midside
    ''' vertices stay in VolMesh.Vertex but are no longer referenced, which RemoveUnusedVertices can
    ''' then clean up.
    ''' </summary>
    Private Sub RemoveMidNodes()
        ' Converts Quadratic Elements to associated Linear Element
        Dim Counter As Integer
        For j As Integer = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(j)
                Select Case .Type
                    Case modMeshClasses.Elements.eType.Tri6
                        ' 6 Node Triangle
                        .Type = modMeshClasses.Elements.eType.Tri3
                        ' ReDim Preserve keeps the first entries and drops the rest, for example 6
                        ' indices down to 3 for a triangle.
                        ReDim Preserve .VIndices(2)
                        Counter = Counter + 1
                    Case modMeshClasses.Elements.eType.Quad8
                        ' 8 Node Quad
                        .Type = modMeshClasses.Elements.eType.Quad4
                        ReDim Preserve .VIndices(3)
                        Counter = Counter + 1
                    Case modMeshClasses.Elements.eType.Tetra10
                        ' 10 Node Tet
                        .Type = modMeshClasses.Elements.eType.Tetra4
                        ReDim Preserve .VIndices(3)
                        Counter = Counter + 1
                    Case modMeshClasses.Elements.eType.Pyramid13
                        ' 13 Node Pyramid
                        .Type = modMeshClasses.Elements.eType.Pyramid5
                        ReDim Preserve .VIndices(4)
                        Counter = Counter + 1
                    Case modMeshClasses.Elements.eType.Wedge15
                        ' 15 Node Wedge
                        .Type = modMeshClasses.Elements.eType.Wedge6
                        ReDim Preserve .VIndices(5)
                        Counter = Counter + 1
                    Case modMeshClasses.Elements.eType.Hex20
                        ' 20 Node Hex
                        .Type = modMeshClasses.Elements.eType.Hex8
                        ReDim Preserve .VIndices(7)
                        Counter = Counter + 1
                End Select
            End With
        Next
        ' Counter counts converted elements only. Elements that are already linear are left
        ' untouched and not counted.
        StatusUpdate(LANG.Translate("Linearized", " ") & Counter.ToString & " " & LANG.Translate("Elements"), True)
    End Sub

    ''' <summary>
    ''' Drops every vertex no element references and rewrites all element VIndices to the new
    ''' 1-based positions, keeping the surviving vertices in their old relative order. Every
    ''' VIndices entry must lie between 1 and the vertex count.
    ''' </summary>
    Private Sub RemoveUnusedVertices(Optional ByVal DisplayStatusMessages As Boolean = True)
        ' Creates a list of vertices associated with an element
        Dim VID As Integer
        ' For each 0-based vertex, VertS lists the {element, slot} pairs that reference it. This
        ' lets the renumbering below rewrite references without searching the elements again.
        Dim VertS(VolMesh.Vertex.Length - 1) As IntegerArrayList
        Dim UsedVert(VertS.Length - 1) As Boolean
        For i As Integer = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(i)
                For j As Integer = 0 To .VIndices.Length - 1
                    ' VIndices are 1-based, so one is subtracted to address VertS and UsedVert.
                    VID = .VIndices(j) - 1
                    If VertS(VID) Is Nothing Then VertS(VID) = New IntegerArrayList
                    VertS(VID).AL.Add({i, j})
                Next
            End With
        Next

        ' Find which of the nodes are unused
        For i As Integer = 0 To UsedVert.Length - 1
            UsedVert(i) = False
        Next
        For i As Integer = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(i)
                For j As Integer = 0 To .VIndices.Length - 1
                    UsedVert(.VIndices(j) - 1) = True
                Next
            End With
        Next

        ' Remove unused nodes into a new array
        Dim MeshB As New Mesh
        ReDim MeshB.Vertex(VolMesh.Vertex.Length - 1)
        Dim ni As Integer = 0
        Dim Counter As Integer = 0
        ' Example: of vertices 1 to 5, vertices 2 and 4 are unused. Old 1 stays 1, old 3 becomes
        ' 2, old 5 becomes 3, and Counter ends at 2.
        For i As Integer = 0 To VolMesh.Vertex.Length - 1
            If UsedVert(i) Then
                ' Used vertex, add to the array
                MeshB.Vertex(ni) = New Verts(VolMesh.Vertex(i))
                ni += 1
                With VertS(i).AL
                    For j As Integer = 0 To .Count - 1
                        Dim ElemPos() As Integer = .Item(j)
                        ' ni is incremented before the write, so every reference receives the
                        ' vertex's new 1-based position.
                        VolMesh.Element(ElemPos(0)).VIndices(ElemPos(1)) = ni
                    Next
                End With
            Else
                Counter += 1
            End If
        Next

        ' If no vertex is used, ni is 0 and the array becomes empty.
        ReDim Preserve MeshB.Vertex(ni - 1)
        VolMesh.Vertex = MeshB.Vertex

        If DisplayStatusMessages Then
            If Counter > 0 Then
                StatusUpdate(LANG.Translate("Removed", " ") & Counter & " " & LANG.Translate("unused vertices"), True)
            Else
                StatusUpdate(LANG.Translate("None Found"), True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each Tetra4, Pyramid5, Wedge6 and Hex8 element whose volume is zero or negative,
    ''' evaluates the node orders returned by VolChecker.Permute and stores the one with the largest
    ''' volume. Elements whose best volume is still not positive are listed in the status output.
    ''' Other element types are passed over.
    ''' </summary>
    Private Sub NegativeVolumeFix()

        Dim VolChecker As New VolMeshCheck
        Dim ElementIssues As New ArrayList
        Dim AttemptComplete As Boolean = False

        StatusUpdate(LANG.Translate("Checking for negative Element Volumes", "... "), False)

        ' Progress is reported every tenth of the elements. Example: 250 elements gives steps of
        ' 25, so "10%" appears at i=25 and "90%" at i=225. Below ten elements the step is 0, so
        ' only "10%" is shown, at i=0.
        Dim IIncrement As Integer = VolMesh.Element.Length \ 10
        Dim PercentCounter As Integer = 0
        Dim ProgPoint As Integer = IIncrement
        Dim NegatedCounter As Integer = 0
        For i As Integer = 0 To VolMesh.Element.Length - 1
            If i = ProgPoint Then
                ProgPoint = ProgPoint + IIncrement
                PercentCounter = PercentCounter + 1
                If PercentCounter > 1 Then
                    StatusUpdate((PercentCounter * 10).ToString & "%", False, 3)
                Else
                    StatusUpdate("10%", False)
                End If
            End If
            With VolMesh.Element(i)
                ' Works on a 0-based copy so the element's VIndices stay unchanged until a
                ' replacement order is chosen.
                Dim OrdInds() As Integer = CType(.VIndices.Clone, Integer())
                For j = 0 To OrdInds.Length - 1
                    OrdInds(j) -= 1
                Next

                Dim OriginalVolume As Double
                Select Case .Type
                    Case modMeshClasses.Elements.eType.Tetra4
                        ' Tetrahedron
                        OriginalVolume = VolChecker.EquivTetVolume(
                            {Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(0)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(1)).Loc),
                             Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(2)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(3)).Loc)})
                        ' NegatedCounter counts every element found with a non-positive volume,
                        ' including elements the search cannot repair.
                        If OriginalVolume <= 0 Then
                            NegatedCounter += 1
                            Dim SolvedVolume, MaxVol As Double
                            Dim PermutationSolution As List(Of Integer())
                            PermutationSolution = VolChecker.Permute(OrdInds)
                            ' Starting at -1 lets any permutation with a volume above -1 become
                            ' the first candidate.
                            MaxVol = -1
                            Dim MaxInd As Integer = -1
                            For j As Integer = 0 To PermutationSolution.Count - 1
                                OrdInds = PermutationSolution(j)
                                SolvedVolume = VolChecker.EquivTetVolume(
                                    {Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(0)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(1)).Loc),
                                     Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(2)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(3)).Loc)})
                                If MaxVol < SolvedVolume Then
                                    MaxVol = SolvedVolume
                                    MaxInd = j
                                    ' AttemptComplete starts False and is not changed in this
                                    ' method, so every permutation is evaluated and the largest
                                    ' volume wins.
                                    If AttemptComplete AndAlso SolvedVolume > 0 Then Exit For
                                End If
                            Next
                            ' OrdInds and the list entry are the same array, so adding one below
                            ' turns PermutationSolution(MaxInd) itself back into 1-based indices
                            ' before it is stored in VIndices.
                            OrdInds = PermutationSolution(MaxInd)
                            For k = 0 To OrdInds.Length - 1
                                OrdInds(k) += 1
                            Next
                            ' The best order is stored in both branches. A non-positive best
                            ' volume is also recorded as {element index, original volume, best
                            ' volume}.
                            If MaxVol > 0 Then
                                .VIndices = PermutationSolution(MaxInd)
                            Else
                                .VIndices = PermutationSolution(MaxInd)
                                ElementIssues.Add({i, OriginalVolume, MaxVol})
                            End If
                        End If
                    Case modMeshClasses.Elements.eType.Pyramid5
                        ' Pyramid
                        OriginalVolume = VolChecker.EquivPyramidVolume(
                            {Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(0)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(1)).Loc),
                             Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(2)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(3)).Loc),
                             Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(4)).Loc)})
                        ' Uses the same search as the tetrahedron case, with the pyramid volume
                        ' over five nodes.
                        If OriginalVolume <= 0 Then
                            NegatedCounter += 1
                            Dim SolvedVolume, MaxVol As Double
                            Dim PermutationSolution As List(Of Integer())
                            PermutationSolution = VolChecker.Permute(OrdInds)
                            MaxVol = -1
                            Dim MaxInd As Integer = -1
                            For j As Integer = 0 To PermutationSolution.Count - 1
                                OrdInds = PermutationSolution(j)
                                SolvedVolume = VolChecker.EquivPyramidVolume(
                                    {Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(0)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(1)).Loc),
                                     Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(2)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(3)).Loc),
                                     Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(4)).Loc)})
                                If MaxVol < SolvedVolume Then
                                    MaxVol = SolvedVolume
                                    MaxInd = j
                                    If AttemptComplete AndAlso SolvedVolume > 0 Then Exit For
                                End If
                            Next
                            OrdInds = PermutationSolution(MaxInd)
                            For k = 0 To OrdInds.Length - 1
                                OrdInds(k) += 1
                            Next
                            If MaxVol > 0 Then
                                .VIndices = PermutationSolution(MaxInd)
                            Else
                                .VIndices = PermutationSolution(MaxInd)
                                ElementIssues.Add({i, OriginalVolume, MaxVol})
                            End If
                        End If
                    Case modMeshClasses.Elements.eType.Wedge6
                        ' Wedge
                        OriginalVolume = VolChecker.EquivWedgeVolume(
                            {Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(0)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(1)).Loc),
                             Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(2)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(3)).Loc),
                             Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(4)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(5)).Loc)})
                        ' Uses the same search as the tetrahedron case, with the wedge volume over
                        ' six nodes.
                        If OriginalVolume <= 0 Then
                            NegatedCounter += 1
                            Dim SolvedVolume, MaxVol As Double
                            Dim PermutationSolution As List(Of Integer())
                            PermutationSolution = VolChecker.Permute(OrdInds)
                            MaxVol = -1
                            Dim MaxInd As Integer = -1
                            For j As Integer = 0 To PermutationSolution.Count - 1
                                OrdInds = PermutationSolution(j)
                                SolvedVolume = VolChecker.EquivWedgeVolume(
                                    {Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(0)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(1)).Loc),
                                     Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(2)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(3)).Loc),
                                     Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(4)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(5)).Loc)})
                                If MaxVol < SolvedVolume Then
                                    MaxVol = SolvedVolume
                                    MaxInd = j
                                    If AttemptComplete AndAlso SolvedVolume > 0 Then Exit For
                                End If
                            Next
                            OrdInds = PermutationSolution(MaxInd)
                            For k = 0 To OrdInds.Length - 1
                                OrdInds(k) += 1
                            Next
                            If MaxVol > 0 Then
                                .VIndices = PermutationSolution(MaxInd)
                            Else
                                .VIndices = PermutationSolution(MaxInd)
                                ElementIssues.Add({i, OriginalVolume, MaxVol})
                            End If
                        End If
                    Case modMeshClasses.Elements.eType.Hex8
                        ' Cube
                        OriginalVolume = VolChecker.EquivCubeVolume(
                            {Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(0)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(1)).Loc),
                             Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(2)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(3)).Loc),
                             Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(4)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(5)).Loc),
                             Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(6)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(7)).Loc)})
                        ' Uses the same search as the tetrahedron case, with the volume over all
                        ' eight hexahedron nodes.
                        If OriginalVolume <= 0 Then
                            NegatedCounter += 1
                            Dim SolvedVolume, MaxVol As Double
                            Dim PermutationSolution As List(Of Integer())
                            PermutationSolution = VolChecker.Permute(OrdInds)
                            MaxVol = -1
                            Dim MaxInd As Integer = -1
                            For j As Integer = 0 To PermutationSolution.Count - 1
                                OrdInds = PermutationSolution(j)
                                SolvedVolume = VolChecker.EquivCubeVolume(
                                    {Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(0)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(1)).Loc),
                                     Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(2)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(3)).Loc),
                                     Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(4)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(5)).Loc),
                                     Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(6)).Loc), Point3Ds.CPt3D(VolMesh.Vertex(OrdInds(7)).Loc)})
                                If MaxVol < SolvedVolume Then
                                    MaxVol = SolvedVolume
                                    MaxInd = j
                                    If AttemptComplete AndAlso SolvedVolume > 0 Then Exit For
                                End If
                            Next
                            OrdInds = PermutationSolution(MaxInd)
                            For k = 0 To OrdInds.Length - 1
                                OrdInds(k) += 1
                            Next
                            If MaxVol > 0 Then
                                .VIndices = PermutationSolution(MaxInd)
                            Else
                                .VIndices = PermutationSolution(MaxInd)
                                ElementIssues.Add({i, OriginalVolume, MaxVol})
                            End If
                        End If
                End Select
            End With
        Next
        ' Ends the progress line before the summary.
        StatusUpdate("", True)
        If NegatedCounter > 0 Then
            StatusUpdate(LANG.Translate("Modified", " ") & NegatedCounter & " " & LANG.Translate("element orders"), True)
        Else
            StatusUpdate(LANG.Translate("No Elements modified"), True)
        End If
        If ElementIssues.Count > 0 Then
            StatusUpdate(LANG.Translate("The following elements still have issues", ":"), True)
            For i As Integer = 0 To ElementIssues.Count - 1
                ' The recorded arrays are Double arrays because the literal mixes an Integer with
                ' Doubles. The element index is converted back with CInt and written as a 0-based
                ' position, all on one status line.
                Dim Issue() As Double = CType(ElementIssues(i), Double())
                StatusUpdate(CInt(Issue(0)) & " ", False)
            Next
            StatusUpdate("", True)
        End If

    End Sub

#End Region

End Class

' Splits loaded OBJ geometry into separate bodies and copies it into the window's global Vertices,
' Edges and Bodies arrays, and separately scans STL triangles for boundary edges that meet in a T.
' FindOBJBodies reads only OBJ.Body(0), numbers each distinct facet side, and groups facets that
' share a side into connected bodies. It rewrites OBJ.Body and then hands off to OBJtoGlobal,
' which it also calls directly when splitting is switched off. OBJtoGlobal builds named vertices,
' one deduplicated edge list shared by all bodies, per-body extents and per-facet features with
' edge direction flags. FindTouchingTriangles works only on STL and shares no state with the other
' two methods.
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Media3D
Imports LogicNP.CryptoLicensing
Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design
Imports System.Web
Imports System.Windows.Input


Partial Public Class f
    Inherits Window

#Region "Variable Declarations"

#End Region


    ''' <summary>
    ''' Returns triangles {neighbour, point, opposing point} where a boundary point lies strictly
    ''' inside the segment from its neighbour to a third boundary point. Returns Nothing, not an
    ''' empty list, when there are none.
    ''' </summary>
    Private Function FindTouchingTriangles() As List(Of Point3D())

        Dim R As New List(Of Point3D())
        ' Value 1 means the edge was seen once. Any repeat sets it to 2, so the count never goes
        ' past 2.
        Dim DictOfAllEdges As New Dictionary(Of Tuple(Of Point3D, Point3D), Integer)

        Dim F, G, V As Integer
        Dim P() As Point3D
        Dim PairSet() As Point3D
        Dim KeyPair As Tuple(Of Point3D, Point3D)

        Dim SW As New Stopwatch
        SW.Start()

        For F = 0 To STL.Length - 1

            P = STL(F).P.Clone

            ' ---------------------- just one permutation of the vertices is needed; the rest are equivalent
            PairSet = New Point3D() {P(0), P(1)}
            ' Sorting the two ends gives A-B and B-A the same key, so one triangle side shared by
            ' two triangles is counted as one edge.
            Array.Sort(PairSet, New Point3DComparer())
            KeyPair = New Tuple(Of Point3D, Point3D)(PairSet(0), PairSet(1))
            If DictOfAllEdges.ContainsKey(KeyPair) Then
                DictOfAllEdges(KeyPair) = 2
            Else
                DictOfAllEdges.Add(KeyPair, 1)
            End If

            PairSet = New Point3D() {P(0), P(2)}
            Array.Sort(PairSet, New Point3DComparer())
            KeyPair = New Tuple(Of Point3D, Point3D)(PairSet(0), PairSet(1))
            If DictOfAllEdges.ContainsKey(KeyPair) Then
                DictOfAllEdges(KeyPair) = 2
            Else
                DictOfAllEdges.Add(KeyPair, 1)
            End If

            PairSet = New Point3D() {P(1), P(2)}
            Array.Sort(PairSet, New Point3DComparer())
            KeyPair = New Tuple(Of Point3D, Point3D)(PairSet(0), PairSet(1))
            If DictOfAllEdges.ContainsKey(KeyPair) Then
                DictOfAllEdges(KeyPair) = 2
            Else
                DictOfAllEdges.Add(KeyPair, 1)
            End If
            ' -----------------------------

        Next

        Dim LoneEdges As New List(Of Tuple(Of Point3D, Point3D))

        ' Edges still at 1 belong to only one triangle. On a closed mesh every edge reaches 2, and
        ' the list stays empty.
        For Each KVP In DictOfAllEdges
            If DictOfAllEdges(KVP.Key) = 1 Then
                LoneEdges.Add(New Tuple(Of Point3D, Point3D)(KVP.Key.Item1, KVP.Key.Item2))
            End If
        Next
        DictOfAllEdges.Clear()

        ' With no boundary edges there is nothing to test, so the method returns Nothing early.
        If LoneEdges.Count = 0 Then
            SW.Stop()
            Dim D As Long = SW.ElapsedMilliseconds
            Return Nothing
        End If

        '-----------

        Dim LoneEdge_Pairs(LoneEdges.Count - 1) As Tuple(Of Point3D, Point3D)
        ' Maps each endpoint to the indexes of the lone edges that touch it. Each edge index is
        ' filed under both of its ends.
        Dim dPointPair_to_ListEdges As New Dictionary(Of Point3D, List(Of Integer))
        Dim EdgeVertex1, EdgeVertex2 As Point3D

        For F = 0 To LoneEdges.Count - 1
            EdgeVertex1 = LoneEdges(F).Item1
            EdgeVertex2 = LoneEdges(F).Item2
            Dim TheSharedVertexPair As New Tuple(Of Point3D, Point3D)(EdgeVertex1, EdgeVertex2)
            LoneEdge_Pairs(F) = TheSharedVertexPair
            Dim TheListOfEdges As New List(Of Integer)
            TheListOfEdges.Add(F)

            If dPointPair_to_ListEdges.ContainsKey(EdgeVertex1) Then
                dPointPair_to_ListEdges(EdgeVertex1).Add(F)
            Else
                dPointPair_to_ListEdges.Add(EdgeVertex1, TheListOfEdges)
            End If

            If dPointPair_to_ListEdges.ContainsKey(EdgeVertex2) Then
                dPointPair_to_ListEdges(EdgeVertex2).Add(F)
            Else
                dPointPair_to_ListEdges.Add(EdgeVertex2, New List(Of Integer) From {F})
            End If

        Next


        ' For each boundary point, only the first lone edge listed for it is used to choose the
        ' neighbour (Point_Not_InQuestion).
        For Each KVP In dPointPair_to_ListEdges

            Dim PointInQuestion As Point3D = KVP.Key
            Dim PairSet2() As Point3D = New Point3D() {LoneEdge_Pairs(KVP.Value(0)).Item1, LoneEdge_Pairs(KVP.Value(0)).Item2}
            Dim Point_Not_InQuestion As Point3D
            If KVP.Key = PairSet2(0) Then
                Point_Not_InQuestion = PairSet2(1)
            Else
                Point_Not_InQuestion = PairSet2(0)
            End If
            ' Gathers the far ends of every lone edge at the neighbour, leaving out the neighbour
            ' and the point itself. These are the candidate opposing points.
            Dim L As New List(Of Integer)(dPointPair_to_ListEdges(Point_Not_InQuestion))
            Dim FromVertices As New List(Of Point3D)

            For F = 0 To L.Count - 1
                Dim NextPoint As Point3D = LoneEdge_Pairs(L(F)).Item1
                If Not FromVertices.Contains(NextPoint) Then
                    If NextPoint <> Point_Not_InQuestion AndAlso NextPoint <> PointInQuestion Then
                        FromVertices.Add(NextPoint)
                    End If
                End If
                NextPoint = LoneEdge_Pairs(L(F)).Item2
                If Not FromVertices.Contains(NextPoint) Then
                    If NextPoint <> Point_Not_InQuestion AndAlso NextPoint <> PointInQuestion Then
                        FromVertices.Add(NextPoint)
                    End If
                End If
            Next

            Dim Index_Opposing_Intersect As Integer = -1
            Dim VectorReference As Vector3D = Point3D.Subtract(PointInQuestion, Point_Not_InQuestion)

            For F = 0 To FromVertices.Count - 1
                Dim VectorSecondary As Vector3D = Point3D.Subtract(FromVertices(F), Point_Not_InQuestion)
                ' The collinearity test needs an exact zero cross product. It has no tolerance, so
                ' round-off in the coordinates can make a nearly collinear candidate fail.
                If Vector3D.CrossProduct(VectorReference, VectorSecondary) = New Vector3D(0, 0, 0) Then
                    Dim Ratio_RefSec As Double
                    ' The ratio comes from the first axis where both vectors are non-zero.
                    ' Example: neighbour (0,0,0), point (1,0,0), candidate (3,0,0) gives 1/3.
                    If VectorSecondary.X <> 0 AndAlso VectorReference.X <> 0 Then
                        Ratio_RefSec = VectorReference.X / VectorSecondary.X
                    ElseIf VectorSecondary.Y <> 0 AndAlso VectorReference.Y <> 0 Then
                        Ratio_RefSec = VectorReference.Y / VectorSecondary.Y
                    ElseIf VectorSecondary.Z <> 0 AndAlso VectorReference.Z <> 0 Then
                        Ratio_RefSec = VectorReference.Z / VectorSecondary.Z
                    End If
                    ' A ratio strictly between 0 and 1 means the point lies between the neighbour
                    ' and the candidate. If several candidates pass, the last one wins.
                    If 0 < Ratio_RefSec AndAlso Ratio_RefSec < 1 Then
                        Index_Opposing_Intersect = F
                    End If
                End If
            Next

            If Index_Opposing_Intersect > -1 Then
                Dim OpposingPoint As Point3D = FromVertices(Index_Opposing_Intersect)
                Dim TriArray As Point3D() = New Point3D() {Point_Not_InQuestion, PointInQuestion, OpposingPoint}
                ' The comparer-based Contains keeps the same triangle from being added twice when
                ' it is reached from more than one point.
                If Not R.Contains(TriArray, New Point3DArrayEqualityComparer()) Then
                    R.Add(TriArray)
                End If
            End If
        Next

        SW.Stop()
        Dim D2 As Long = SW.ElapsedMilliseconds

        If R.Count = 0 Then Return Nothing

        Return R

    End Function


    ''' <summary>
    ''' Splits OBJ.Body(0) into bodies of facets that are connected through shared sides, rewrites
    ''' OBJ.Body with one entry per body, then calls OBJtoGlobal.
    ''' </summary>
    Private Sub FindOBJBodies(VertexToNudge As ArrayList)

        Dim I, J As Integer

        'remember original OBJ Object before making new stuff
        Dim OBJ_BeforeMulti As New OBJBody(OBJ.Body)

        ' Any LoadBehavior other than 1 keeps the single body as loaded.
        If CFG.LoadBehavior <> 1 Then
            OBJtoGlobal(VertexToNudge)
            Exit Sub
        End If

        StatusUpdate(LANG.Translate("Checking for multiple Bodies", "... "), False)

        'first record every vertex in every facet
        Dim VF(OBJ.Body(0).Facet.Sum(Function(Fc) Fc.Vertices.Length)) As List(Of Integer)

        'then convert that to unique vertices and when doing so re-reference within facets the local vertex number
        Dim FG(OBJ.Body(0).Facet.Length - 1) As FacetGroup

        'first set up every facet with the number of vertices it has
        For I = 0 To FG.Length - 1
            ' Each FacetGroup is sized by its facet's last side index. It later holds that facet's
            ' side numbers in place of vertex indexes.
            FG(I) = New FacetGroup(OBJ.Body(0).Facet(I).Vertices.Length - 1)
        Next  'Facets

        Dim QuickRef As New Dictionary(Of Long, Integer)
        Dim UniqueVNum As Integer = 0

        For I = 0 To OBJ.Body(0).Facet.Length - 1
            With OBJ.Body(0).Facet(I)
                ' Sides run between consecutive vertices. The closing side, from the last vertex
                ' back to the first, is handled after this loop.
                For J = 0 To OBJ.Body(0).Facet(I).Vertices.Length - 2

                    Dim U, V, W As Integer
                    U = .Vertices(J)
                    V = .Vertices(J + 1)

                    Dim CompareKey As Long
                    If U > V Then
                        'then properly this will be an "Edge Case"...or not unique
                        CompareKey = U * 1000000000L + V
                    Else
                        ' The key puts the larger index first, so it is the same in either
                        ' direction: vertices 5 and 12 give 12000000005. The Long literal keeps
                        ' the product from overflowing Integer, and keys stay distinct while
                        ' indexes are below one billion.
                        CompareKey = V * 1000000000L + U
                    End If

                    ' The first facet to use a side gives it the next side number. Later facets
                    ' reuse that number and add themselves to VF.
                    If Not QuickRef.ContainsKey(CompareKey) Then
                        QuickRef.Add(CompareKey, UniqueVNum)
                        FG(I).Vertices(J) = UniqueVNum
                        If VF(UniqueVNum) Is Nothing Then VF(UniqueVNum) = New List(Of Integer)
                        VF(UniqueVNum).Add(I)
                        UniqueVNum += 1
                    Else
                        W = QuickRef(CompareKey)
                        VF(W).Add(I)
                        FG(I).Vertices(J) = W
                    End If

                Next

                'need to do the last index wraparound
                J = .Vertices.Length - 1
                Dim U2, V2, W2 As Integer
                U2 = .Vertices(J)
                V2 = .Vertices(0)

                Dim CompareKey2 As Long
                If U2 > V2 Then
                    'then properly this will be an "Edge Case"...or not unique
                    CompareKey2 = U2 * 1000000000L + V2
                Else
                    CompareKey2 = V2 * 1000000000L + U2
                End If

                If Not QuickRef.ContainsKey(CompareKey2) Then
                    QuickRef.Add(CompareKey2, UniqueVNum)
                    FG(I).Vertices(J) = UniqueVNum
                    If VF(UniqueVNum) Is Nothing Then VF(UniqueVNum) = New List(Of Integer)
                    VF(UniqueVNum).Add(I)
                    UniqueVNum += 1
                Else
                    W2 = QuickRef(CompareKey2)
                    VF(W2).Add(I)
                    FG(I).Vertices(J) = W2
                End If


            End With
        Next

        ' VF was allocated with the total facet side count + 1 slots. This trims it to the side numbers
        ' actually assigned.
        ReDim Preserve VF(UniqueVNum - 1)

        Dim SolidsFound As Boolean = False

        Dim Facet_Processed(OBJ.Body(0).Facet.Length - 1) As Boolean
        ' Starts with 1001 group slots and grows by 101 whenever GroupIndex passes the end.
        Dim Groups_of_Facets(1000) As List(Of Integer)

        Dim GroupIndex As Integer = -1

        Do
            GroupIndex += 1

            If GroupIndex > Groups_of_Facets.Length - 1 Then
                ReDim Preserve Groups_of_Facets(Groups_of_Facets.Length + 100)
            End If
            Groups_of_Facets(GroupIndex) = New List(Of Integer)

            SolidsFound = False

            Dim FindIndex_Facet As Integer
            ' The seed of each body is the lowest-indexed facet not yet assigned to a body.
            For I = 0 To Facet_Processed.Length - 1
                If Not Facet_Processed(I) Then
                    FindIndex_Facet = I
                    SolidsFound = True
                    Exit For
                End If
            Next

            If Not SolidsFound Then Exit Do

            Dim KeepGoing As Boolean = False
            Dim List1_Verts As New List(Of Integer)
            Dim List2_Facets As New List(Of Integer)
            Dim ListFoundFacetIndexes As New List(Of Integer)
            Dim StartIndex As Integer = 0

            With FG(FindIndex_Facet)
                For I = 0 To .Vertices.Length - 1
                    List1_Verts.Add(.Vertices(I))
                Next
            End With

            Groups_of_Facets(GroupIndex).Add(FindIndex_Facet)
            Facet_Processed(FindIndex_Facet) = True

            ' Each pass looks up every facet that contains a newly listed side. Unassigned facets
            ' join the group and add their own sides, and the loop ends when a pass adds none.
            Do 'for each vertex on the original facet loop...itterate throught the list...whenever we find a facet we haven't checked we add it

                ListFoundFacetIndexes.Clear()
                ' Records the list length before this pass appends anything, marking where the
                ' newly added sides will begin.
                Dim FromNext As Integer = List1_Verts.Count
                For I = StartIndex To List1_Verts.Count - 1
                    List2_Facets = VF(List1_Verts(I)) 'all the facets this vertex is inside of
                    For J = 0 To List2_Facets.Count - 1
                        ListFoundFacetIndexes.Add(List2_Facets(J))
                    Next
                Next

                KeepGoing = False
                ' One facet can appear many times in the found list. Facet_Processed makes it join
                ' only once.
                For I = 0 To ListFoundFacetIndexes.Count - 1 ' the candidate facet
                    Dim ProposedIndex As Integer = ListFoundFacetIndexes(I)

                    'check candidate to see if processed
                    If Not Facet_Processed(ProposedIndex) Then
                        'if not processed add its vertices and consider "honestly found"

                        Groups_of_Facets(GroupIndex).Add(ProposedIndex)
                        Facet_Processed(ProposedIndex) = True

                        KeepGoing = True 'then rinse repeat loop again

                        ' The next pass then scans only the sides appended in this pass.
                        StartIndex = FromNext 'if vertices added already only add una solamente vertices during future loops - more efficient better less repetition

                        'add it as a processed facet - and add its vertices
                        For J = 0 To FG(ProposedIndex).Vertices.Length - 1
                            List1_Verts.Add(FG(ProposedIndex).Vertices(J))
                        Next
                    End If
                Next

            Loop While KeepGoing

        Loop While SolidsFound

        ' The last outer pass allocates a group, finds no seed and exits, so that empty group is
        ' dropped. With zero facets GroupIndex becomes -1 and the arrays end up empty.
        GroupIndex -= 1
        ReDim Preserve Groups_of_Facets(GroupIndex)

        ' ReDim without Preserve replaces the body array. The facet data is therefore read back
        ' from OBJ_BeforeMulti below.
        ReDim OBJ.Body(GroupIndex)

        For K As Integer = 0 To GroupIndex
            OBJ.Body(K) = New OBJFacet(Groups_of_Facets(K).Count - 1, True, 2)
            With OBJ.Body(K)
                For I = 0 To Groups_of_Facets(K).Count - 1
                    ' Facets keep their original vertex indexes into the shared OBJ.Vertex, listed
                    ' in the order the flood fill reached them.
                    .Facet(I).Vertices = OBJ_BeforeMulti.Body(0).Facet(Groups_of_Facets(K)(I)).Vertices
                Next
            End With
        Next

        OBJ_BeforeMulti = Nothing

        OBJ.SizeColor(OBJ.Vertex.Length - 1)

        StatusUpdate(LANG.Translate("Found", " ") & OBJ.Body.Length, True)

        OBJtoGlobal(VertexToNudge)

    End Sub

    ''' <summary>
    ''' Fills Vertices, Bodies and Edges from OBJ, builds each body's facet features with edge
    ''' direction flags, then runs the follow-up setup steps.
    ''' </summary>
    Private Sub OBJtoGlobal(VertsToNudge As ArrayList)

        Dim I, J, K As Integer
        Dim P1, P2 As Integer
        Dim Vtx As Point3D

        StatusUpdate(LANG.Translate("Parsing Data", "... "), False)

        'add to vertex
        Dim StartIndex As Integer = 0

        ReDim Vertices(OBJ.Vertex.Length - 1)

        J = 0
        For I = StartIndex To OBJ.Vertex.Length - 1
            ' Vertex names count from 1 ("Vertex1" for index 0), while edge names below count from
            ' 0.
            Vertices(I) = New Vertex(New Point3D(OBJ.Vertex(J).X, OBJ.Vertex(J).Y, OBJ.Vertex(J).Z), "Vertex" & (I + 1).ToString, OBJ.Color(J))
            J += 1
        Next

        Dim StartIndexB As Integer = 0
        ReDim Bodies(OBJ.Body.Length - 1)

        ' The name falls back from the base name to the file name, and then to "Body".
        If UseFileBaseName Is Nothing Then UseFileBaseName = UseFileName
        If UseFileBaseName Is Nothing Then UseFileBaseName = "Body"

        For I = StartIndexB To OBJ.Body.Length - 1
            Bodies(I) = New BodyGeom
            ' With base "part", the bodies are named "part", "part_1", "part_2" and so on.
            If I > StartIndexB Then
                Bodies(I).Name = UseFileBaseName & "_" & I.ToString
            Else
                Bodies(I).Name = UseFileBaseName.ToString
            End If

            ' The extents start reversed, so a body with no facets keeps MinX = Double.MaxValue
            ' and MaxX = Double.MinValue.
            Dim MinX, MinY, MinZ, MaxX, MaxY, MaxZ As Double
            MinX = Double.MaxValue
            MinY = Double.MaxValue
            MinZ = Double.MaxValue
            MaxX = Double.MinValue
            MaxY = Double.MinValue
            MaxZ = Double.MinValue

            For J = 0 To OBJ.Body(I - StartIndexB).Facet.Length - 1
                For K = 0 To OBJ.Body(I - StartIndexB).Facet(J).Vertices.Length - 1
                    P1 = OBJ.Body(I - StartIndexB).Facet(J).Vertices(K)
                    Vtx = New Point3D(OBJ.Vertex(P1).X, OBJ.Vertex(P1).Y, OBJ.Vertex(P1).Z)
                    If Vtx.X > MaxX Then MaxX = Vtx.X
                    If Vtx.Y > MaxY Then MaxY = Vtx.Y
                    If Vtx.Z > MaxZ Then MaxZ = Vtx.Z
                    If Vtx.X < MinX Then MinX = Vtx.X 'for extent
                    If Vtx.Y < MinY Then MinY = Vtx.Y
                    If Vtx.Z < MinZ Then MinZ = Vtx.Z
                Next
            Next
            Bodies(I).ExtentMax = New Point3D(MaxX, MaxY, MaxZ)
            Bodies(I).ExtentMin = New Point3D(MinX, MinY, MinZ)

        Next
        'Next OBJ Body

        Dim EI As Integer = 0
        ' EI is the total number of facet sides, an upper bound on the number of unique edges.
        ' ReDim Edges(EI) gives EI+1 slots, and the array is trimmed after deduplication.
        For J = 0 To OBJ.Body.Length - 1
            For K = 0 To OBJ.Body(J).Facet.Length - 1
                EI += OBJ.Body(J).Facet(K).Vertices.Length
            Next
        Next
        ReDim Edges(EI)


        ' One dictionary serves all bodies, so a side shared by two bodies becomes a single edge.
        Dim Edge_Dict As New Dictionary(Of Long, Integer)
        Dim EdgeIndex, EdgeIndex2 As Integer

        EdgeIndex = 0

        For J = 0 To OBJ.Body.Length - 1
            For K = 0 To OBJ.Body(J).Facet.Length - 1
                With OBJ.Body(J).Facet(K)
                    For I = 0 To .Vertices.Length - 2

                        Dim KeyHash As Long
                        Dim NewEdge() As Integer = New Integer(1) {}
                        P1 = .Vertices(I)
                        P2 = .Vertices(I + 1)

                        ' Edges store the smaller vertex index first. Vertices 7 and 3 give the
                        ' key 3000000007 and the edge (3,7).
                        If P1 < P2 Then
                            KeyHash = P2 + P1 * 1000000000L
                            NewEdge(0) = P1
                            NewEdge(1) = P2
                        Else
                            KeyHash = P1 + P2 * 1000000000L
                            NewEdge(0) = P2
                            NewEdge(1) = P1
                        End If

                        If Not Edge_Dict.ContainsKey(KeyHash) Then
                            Edge_Dict(KeyHash) = EdgeIndex
                            Edges(EdgeIndex) = New EdgeGeom(NewEdge)
                            EdgeIndex += 1

                        End If
                    Next

                    'Wraparound!
                    P1 = .Vertices(.Vertices.Length - 1)
                    P2 = .Vertices(0)
                    Dim NewEdge2() As Integer = New Integer(1) {}

                    Dim KeyHash2 As Long
                    If P1 < P2 Then
                        KeyHash2 = P2 + P1 * 1000000000L
                        NewEdge2(0) = P1
                        NewEdge2(1) = P2
                    Else
                        KeyHash2 = P1 + P2 * 1000000000L
                        NewEdge2(0) = P2
                        NewEdge2(1) = P1
                    End If

                    If Not Edge_Dict.ContainsKey(KeyHash2) Then
                        Edge_Dict(KeyHash2) = EdgeIndex
                        Edges(EdgeIndex) = New EdgeGeom(NewEdge2)
                        EdgeIndex += 1

                    End If

                End With
            Next
        Next

        ' Trims to the edges actually created. With no facets EdgeIndex is 0, and Edges becomes
        ' empty.
        ReDim Preserve Edges(EdgeIndex - 1)

        For I = 0 To Edges.Length - 1
            Edges(I).Name = "Edge" & I
        Next

        'Record Features 
        For J = StartIndexB To Bodies.Length - 1
            ' Each body gets one feature per facet. Each feature gets one edge slot per side,
            ' holding the global edge index plus a flag.
            Bodies(J).SizeFeatures(OBJ.Body(J).Facet.Length - 1)
            For I = 0 To OBJ.Body(J).Facet.Length - 1

                Bodies(J).Feature(I).SizeEdges(OBJ.Body(J).Facet(I).Vertices.Length - 1)

                For K = 0 To OBJ.Body(J).Facet(I).Vertices.Length - 2

                    Dim KeyHash As Long

                    P1 = OBJ.Body(J).Facet(I).Vertices(K)
                    P2 = OBJ.Body(J).Facet(I).Vertices(K + 1)

                    If P1 < P2 Then
                        KeyHash = P2 + P1 * 1000000000L
                        ' EdgeFlip is True when the side runs from the edge's stored first point
                        ' to its second.
                        Bodies(J).Feature(I).EdgeFlip(K) = True
                    Else
                        KeyHash = P1 + P2 * 1000000000L
                        Bodies(J).Feature(I).EdgeFlip(K) = False
                    End If

                    ' The lookup always finds the key, because the edge pass above built the same
                    ' keys from the same sides.
                    Bodies(J).Feature(I).Edge(K) = Edge_Dict(KeyHash)

                Next

                'need to do the last index wraparound
                K = OBJ.Body(J).Facet(I).Vertices.Length - 1

                Dim KeyHash2 As Long
                P1 = OBJ.Body(J).Facet(I).Vertices(K)
                P2 = OBJ.Body(J).Facet(I).Vertices(0)

                ' The closing side is assigned the opposite sense here. The pass below toggles
                ' this flag whenever the loop fails to close.
                If P1 < P2 Then
                    KeyHash2 = P2 + P1 * 1000000000L
                    Bodies(J).Feature(I).EdgeFlip(K) = False
                Else
                    KeyHash2 = P1 + P2 * 1000000000L
                    Bodies(J).Feature(I).EdgeFlip(K) = True
                End If

                Bodies(J).Feature(I).Edge(K) = Edge_Dict(KeyHash2)
            Next
        Next

        'FIX nonTypical Features (redundant redundant)
        For I = 0 To Bodies.Length - 1
            For J = 0 To Bodies(I).Feature.Length - 1
                With Bodies(I).Feature(J)

                    If .EdgeFlip(0) = True Then P1 = Edges(.Edge(0)).P(0) Else P1 = Edges(.Edge(0)).P(1)
                    If .EdgeFlip(.EdgeFlip.Length - 1) = True Then P2 = Edges(.Edge(.Edge.Length - 1)).P(1) Else P2 = Edges(.Edge(.Edge.Length - 1)).P(0)

                    If P1 <> P2 Then
                        .EdgeFlip(.EdgeFlip.Length - 1) = Not .EdgeFlip(.EdgeFlip.Length - 1)
                    End If

                End With
            Next
        Next
        'set color
        For I = 0 To Bodies.Length - 1
            ' Every body gets the same default colour.
            Bodies(I).Color = Colors.Ivory
        Next
        'set edge UseEdge
        For I = 0 To Bodies.Length - 1
            For J = 0 To Bodies(I).Feature.Length - 1
                Bodies(I).Feature(J).SetEdgeUse(Bodies(I).Feature(J).Edge.Length - 1, True)
            Next
        Next
        'set Edge UseEdge
        For I = 0 To Edges.Length - 1
            Edges(I).UseEdge = True
        Next
        For I = 0 To Bodies.Length - 1
            For J = 0 To Bodies(I).Feature.Length - 1
                Bodies(I).Feature(J).SetAsHoleFeature(Bodies(I).Feature(J).Edge.Length - 1, False)
            Next
        Next

        ' Runs only after Vertices, Edges and Bodies are all filled. CalculateCentroids follows
        ' it.
        AssociateVertices()

        CalculateCentroids(-1)

        If _DEMO_ONLY_ Then InitLoadedData()

    End Sub


#Region "External Program Settings"

#End Region


End Class

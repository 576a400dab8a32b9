' Keeps the window's mesh data (the shared vertices, edges and faces lists, plus separate body,
' edge and vertex arrays) consistent after geometry is pruned or edited, by compacting lists and
' rewriting every index that points into them. ReduceToUsedData works on body, edge and vertex
' arrays and returns renumbered clones. InitializeData and ApplyChanges change the shared lists in
' place and then rebuild the point-keyed lookup dictionaries, use-by links, face vertex lists,
' reference points and display data. Removals build an old-to-new index map and push it through
' the level that refers to the removed items: edge removal remaps face edge indices, and vertex
' removal remaps edge endpoints. Faces read edges and edges read vertices, so the rebuild steps
' run bottom-up: vertex data first, then edge endpoints, then face vertex lists and centroids,
' then the dictionaries keyed on those reference points.
Imports System.Math
Imports System.Windows.Media.Media3D
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Threading

Partial Public Class windowFixer2
    Inherits System.Windows.Window


    ''' <summary>
    ''' Returns the bodies flagged in BodiesBeingUsed, together with only the edges and vertices
    ''' they reach, renumbered densely in the order they are first met. When every flag is True, or
    ''' the flag array is empty, the original arrays themselves are returned rather than copies.
    ''' </summary>
    Private Function ReduceToUsedData(PassedBodies() As BodyGeom, PassedEdges() As EdgeGeom, PassedVertices() As Vertex, BodiesBeingUsed() As Boolean) As Tuple(Of BodyGeom(), EdgeGeom(), Vertex())
        Dim IsAllDataUsed As Boolean = True
        For BodyIndex As Integer = 0 To BodiesBeingUsed.Length - 1
            If BodiesBeingUsed(BodyIndex) = False Then
                IsAllDataUsed = False
                Exit For
            End If
        Next

        If IsAllDataUsed = True Then
            Return New Tuple(Of BodyGeom(), EdgeGeom(), Vertex())(PassedBodies, PassedEdges, PassedVertices)
        Else
            ' The output arrays start at source size, which is the most they can need, and are
            ' trimmed with ReDim Preserve once the target counters are final.
            Dim UsedBodies(PassedBodies.Length - 1) As BodyGeom
            Dim UsedEdges(PassedEdges.Length - 1) As EdgeGeom
            Dim UsedVerts(PassedVertices.Length - 1) As Vertex
            ' Each dictionary maps a source index to its target index. It also serves as the
            ' visited set, so an edge or vertex shared by several features or bodies is copied
            ' only once and every reference to it gets the same new index.
            Dim BodySourceToTargetDict = New Dictionary(Of Integer, Integer)
            Dim EdgeSourceToTargetDict = New Dictionary(Of Integer, Integer)
            Dim VertSourceToTargetDict = New Dictionary(Of Integer, Integer)
            Dim BodyTargetIndex As Integer = 0
            Dim EdgeTargetIndex As Integer = 0
            Dim VertTargetIndex As Integer = 0
            'Start by establishing used bodies
            Try
                For BodySourceIndex As Integer = 0 To PassedBodies.Length - 1
                    ' Example: flags {True, False, True} map body 0 to 0 and body 2 to 1. The
                    ' edges and vertices of body 1 are copied only if a used body also references
                    ' them.
                    If BodiesBeingUsed(BodySourceIndex) Then
                        ' The body is entered in the map before its edges are walked, so the
                        ' AssocBody and UseBody lookups below can find the current body.
                        BodySourceToTargetDict.Add(BodySourceIndex, BodyTargetIndex)
                        UsedBodies(BodyTargetIndex) = BodyDataClone(PassedBodies(BodySourceIndex))
                        For FeatureIndex As Integer = 0 To PassedBodies(BodySourceIndex).Feature.Length - 1
                            UsedBodies(BodyTargetIndex).Feature(FeatureIndex) = FeatureDataClone(PassedBodies(BodySourceIndex).Feature(FeatureIndex))
                            With PassedBodies(BodySourceIndex).Feature(FeatureIndex)
                                For EdgeIndex As Integer = 0 To .Edge.Length - 1
                                    Dim UsedEdgeindex As Integer
                                    ' An edge already copied through an earlier feature or body is
                                    ' only pointed at, not cloned again.
                                    If EdgeSourceToTargetDict.TryGetValue(.Edge(EdgeIndex), UsedEdgeindex) = True Then
                                        UsedBodies(BodyTargetIndex).Feature(FeatureIndex).Edge(EdgeIndex) = UsedEdgeindex
                                    Else
                                        UsedBodies(BodyTargetIndex).Feature(FeatureIndex).Edge(EdgeIndex) = EdgeTargetIndex
                                        UsedEdges(EdgeTargetIndex) = EdgeDataClone(PassedEdges(.Edge(EdgeIndex)))
                                        ' AssocBody and each UseBody body index are looked up in
                                        ' the body map, which at this point holds only the current
                                        ' and earlier used bodies. A reference to any other body
                                        ' raises KeyNotFoundException.
                                        UsedEdges(EdgeTargetIndex).AssocBody = BodySourceToTargetDict(PassedEdges(.Edge(EdgeIndex)).AssocBody)
                                        UsedEdges(EdgeTargetIndex).UseEdge = True
                                        ' EdgeDataClone hands back an empty UseBody, so this loop
                                        ' is its only filler. Only the body half (Item1) of each
                                        ' pair is renumbered; Item2 is copied as it stands.
                                        For UseIndex = 0 To PassedEdges(.Edge(EdgeIndex)).UseBody.Count - 1
                                            Dim IndexA As Integer = PassedEdges(.Edge(EdgeIndex)).UseBody(UseIndex).Item1
                                            Dim IndexB As Integer = PassedEdges(.Edge(EdgeIndex)).UseBody(UseIndex).Item2
                                            Dim NewIndexA As Integer = BodySourceToTargetDict(IndexA)
                                            Dim NewIndexB As Integer = IndexB
                                            UsedEdges(EdgeTargetIndex).UseBody.Add(New Tuple(Of Integer, Integer)(NewIndexA, NewIndexB))
                                        Next
                                        For PIndex As Integer = 0 To PassedEdges(.Edge(EdgeIndex)).P.Length - 1
                                            Dim NewVertIndex As Integer
                                            ' A vertex shared with an edge copied earlier keeps
                                            ' the target index it received then.
                                            If VertSourceToTargetDict.TryGetValue(PassedEdges(.Edge(EdgeIndex)).P(PIndex), NewVertIndex) = True Then
                                                UsedEdges(EdgeTargetIndex).P(PIndex) = NewVertIndex
                                            Else
                                                UsedEdges(EdgeTargetIndex).P(PIndex) = VertTargetIndex
                                                UsedVerts(VertTargetIndex) = VertexDataClone(PassedVertices(PassedEdges(.Edge(EdgeIndex)).P(PIndex)))
                                                ' A newly copied vertex gets a fresh UsedBy list
                                                ' naming only the body that first reached it. Later
                                                ' bodies that reach the same vertex through the
                                                ' dictionary branch are not added to it.
                                                UsedVerts(VertTargetIndex).UsedBy = New Collections.ArrayList()
                                                UsedVerts(VertTargetIndex).UsedBy.Add(BodyTargetIndex)
                                                VertSourceToTargetDict.Add(PassedEdges(.Edge(EdgeIndex)).P(PIndex), VertTargetIndex)
                                                VertTargetIndex += 1
                                            End If
                                        Next
                                        EdgeSourceToTargetDict.Add(.Edge(EdgeIndex), EdgeTargetIndex)
                                        EdgeTargetIndex += 1
                                    End If
                                Next
                            End With
                        Next
                        BodyTargetIndex += 1
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try

            ' If no body was used, the counters stay 0 and ReDim to upper bound -1 gives empty
            ' arrays.
            ReDim Preserve UsedBodies(BodyTargetIndex - 1)
            ReDim Preserve UsedEdges(EdgeTargetIndex - 1)
            ReDim Preserve UsedVerts(VertTargetIndex - 1)

            ' Feature vertex lists are remapped in a second pass because vertices only get numbers
            ' while edges are walked. A VertexPoints entry that no copied edge reached has no map
            ' entry and keeps its source index.
            For BodyIndex = 0 To UsedBodies.Length - 1
                For FeatureIndex = 0 To UsedBodies(BodyIndex).Feature.Length - 1
                    With UsedBodies(BodyIndex).Feature(FeatureIndex)
                        ' The array is cloned before its entries are rewritten, so the rewrite
                        ' lands in a new array rather than in the one the cloned feature started
                        ' with.
                        .VertexPoints = .VertexPoints.Clone
                        For VertexIndex = 0 To .VertexPoints.Length - 1
                            Dim UsedVertIndex As Integer
                            If VertSourceToTargetDict.TryGetValue(.VertexPoints(VertexIndex), UsedVertIndex) = True Then
                                .VertexPoints(VertexIndex) = UsedVertIndex
                            Else
                                UsedVertIndex = UsedVertIndex
                            End If
                        Next
                    End With
                Next
            Next

            Return New Tuple(Of BodyGeom(), EdgeGeom(), Vertex())(UsedBodies, UsedEdges, UsedVerts)
        End If
    End Function
    ''' <summary>
    ''' Copies the scalar fields and takes a shallow Array.Clone of Feature. ReduceToUsedData then
    ''' overwrites each Feature element with a FeatureDataClone copy before editing its edge
    ''' indices.
    ''' </summary>
    Private Function BodyDataClone(OriginalBody As BodyGeom) As BodyGeom
        Return New BodyGeom With {
         .Feature = OriginalBody.Feature.Clone,
         .Color = OriginalBody.Color,
         .ExtentMax = OriginalBody.ExtentMax,
         .ExtentMin = OriginalBody.ExtentMin,
         .Name = OriginalBody.Name,
         .NumEdges = OriginalBody.NumEdges,
         .NumVertices = OriginalBody.NumVertices,
         .SurfaceArea = OriginalBody.SurfaceArea,
         .Volume = OriginalBody.Volume
        }
    End Function
    Private Function FeatureDataClone(OriginalFeature As FeatureGeom) As FeatureGeom
        Return New FeatureGeom(OriginalFeature)
    End Function
    ''' <summary>
    ''' Copies the edge field by field, giving it its own AssocFeats list and P array. UseBody
    ''' starts empty because ReduceToUsedData refills it with renumbered body indices; any other
    ''' caller gets an edge with no UseBody entries.
    ''' </summary>
    Private Function EdgeDataClone(OriginalEdge As EdgeGeom) As EdgeGeom
        Dim TargetEdge As New EdgeGeom
        With OriginalEdge
            TargetEdge.AssocBody = .AssocBody
            TargetEdge.AssocFeats = New List(Of Integer)(.AssocFeats)
            TargetEdge.Color = .Color
            TargetEdge.Length = .Length
            TargetEdge.Name = .Name
            TargetEdge.P = .P.Clone
            TargetEdge.UseBody = New List(Of Tuple(Of Integer, Integer))
            TargetEdge.UseEdge = .UseEdge
        End With
        Return TargetEdge
    End Function
    Private Function VertexDataClone(OriginaVertex As Vertex) As Vertex
        Return New Vertex(OriginaVertex)
    End Function
    ''' <summary>
    ''' The order matters. Vertex use is judged from edge flags, so edges are marked first. Edges
    ''' are compacted (remapping face edge indices) before vertices, because vertex compaction
    ''' rewrites endpoints on the already compacted edges list. The dictionaries and display data
    ''' are rebuilt only after both lists have their final indices.
    ''' </summary>
    Private Sub InitializeData()
        MarkUsedEdges()
        MarkUsedVertices()
        edges = RemoveUnusedEdges(edges)
        vertices = RemoveUnusedVertices(vertices)
        UpdatePtDict()
        UpdateEdgeDict()
        UpdateFaceDict()
        updateEdgeUseBy()
        UpdateEdgeVertexDisplayData(True)
    End Sub
    Private Sub MarkAllAsUnused()
        For VertIndex As Integer = 0 To vertices.Count - 1
            vertices(VertIndex).isUsed = False
        Next
        For EdgeIndex As Integer = 0 To edges.Count - 1
            edges(EdgeIndex).isUsed = False
        Next
    End Sub
    ''' <summary>
    ''' Clears every edge flag, then flags each edge referenced by at least one face. A face edge
    ''' index outside the edges list throws.
    ''' </summary>
    Private Sub MarkUsedEdges()
        For EdgeIndex As Integer = 0 To edges.Count - 1
            edges(EdgeIndex).isUsed = False
        Next
        For FaceIndex As Integer = 0 To faces.Count - 1
            For EdgeIndex As Integer = 0 To faces(FaceIndex).Edge.Length - 1
                edges(faces(FaceIndex).Edge(EdgeIndex)).isUsed = True
            Next
        Next
    End Sub
    ''' <summary>
    ''' Must follow MarkUsedEdges, because a vertex counts as used only when it is an endpoint of an
    ''' edge that is already flagged.
    ''' </summary>
    Private Sub MarkUsedVertices()
        For VertIndex As Integer = 0 To vertices.Count - 1
            vertices(VertIndex).isUsed = False
        Next
        For EdgeIndex As Integer = 0 To edges.Count - 1
            With edges(EdgeIndex)
                If .isUsed Then
                    vertices(.P0).isUsed = True
                    vertices(.P1).isUsed = True
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Each old index maps to the number of used edges before it, which is the new index of a kept
    ''' edge. Example: flags {True, False, True} give 0→0, 1→1, 2→1, so a face holding edge 2 is
    ''' rewritten to 1. Unused edges get entries too, but after MarkUsedEdges no face refers to
    ''' them.
    ''' </summary>
    Private Function RemoveUnusedEdges(_e As List(Of gEdge)) As List(Of gEdge)
        Dim ReplacementDict As New Dictionary(Of Integer, Integer)
        Dim Replacements As New List(Of gEdge)
        Dim EdgeIndex As Integer
        Dim i As Integer = 0
        For EdgeIndex = 0 To _e.Count - 1
            ReplacementDict.Add(EdgeIndex, i)
            If _e(EdgeIndex).isUsed Then
                Replacements.Add(_e(EdgeIndex))
                i += 1
            End If
        Next

        ' As a side effect this replaces the faces field with remapped clones, so faces already
        ' use the new numbering once the caller assigns the returned list to edges.
        faces = ReplaceEdgeReferences(faces, ReplacementDict)

        Return New List(Of gEdge)(Replacements)
    End Function
    ''' <summary>
    ''' Uses the same counting map as RemoveUnusedEdges, here over the isUsed flags set by
    ''' MarkUsedVertices.
    ''' </summary>
    Private Function RemoveUnusedVertices(_v As List(Of gVertex)) As List(Of gVertex)
        Dim ReplacementDict As New Dictionary(Of Integer, Integer)
        Dim Replacements As New List(Of gVertex)
        Dim vIndex As Integer
        Dim i As Integer = 0
        For vIndex = 0 To _v.Count - 1
            ReplacementDict.Add(vIndex, i)
            If _v(vIndex).isUsed Then
                Replacements.Add(_v(vIndex))
                i += 1
            End If
        Next

        ' The one-argument overload rewrites endpoints on the edges field, so that field must
        ' already hold the compacted edge list, as InitializeData arranges.
        ReplaceVertexReferences(ReplacementDict)

        Return New List(Of gVertex)(Replacements)
    End Function
    ''' <summary>
    ''' Returns a new list of cloned faces with their edge indices translated. An index missing from
    ''' the map is left unchanged.
    ''' </summary>
    Private Function ReplaceEdgeReferences(_faces As List(Of gFace), ReplacementDictionary As Dictionary(Of Integer, Integer)) As List(Of gFace)
        Dim thisFace As gFace
        Dim i As Integer
        Dim j As Integer
        Dim Replacement As Integer

        Dim NewFaces As New List(Of gFace)

        For i = 0 To _faces.Count - 1
            thisFace = _faces(i).Clone
            With thisFace
                For j = 0 To .Edge.Length - 1
                    If ReplacementDictionary.TryGetValue(.Edge(j), Replacement) Then
                        .Edge(j) = Replacement
                    End If
                Next
            End With
            NewFaces.Add(thisFace)
        Next

        Return NewFaces

    End Function
    ''' <summary>
    ''' Writes each lookup straight back into P0 and P1 by passing them as the out argument of
    ''' TryGetValue. RemoveUnusedVertices supplies an entry for every old index, so each lookup
    ''' finds a value.
    ''' </summary>
    Private Sub ReplaceVertexReferences(ReplacementDictionary As Dictionary(Of Integer, Integer))
        For EdgeIndex As Integer = 0 To edges.Count - 1
            With edges(EdgeIndex)
                ReplacementDictionary.TryGetValue(.P0, .P0)
                ReplacementDictionary.TryGetValue(.P1, .P1)
            End With
        Next

    End Sub
    ''' <summary>
    ''' Unlike the overload above, this one assigns only when a lookup succeeds, so endpoints absent
    ''' from the map keep their current index.
    ''' </summary>
    Private Sub ReplaceVertexReferences(ByRef _Edges As List(Of gEdge), ReplacementDictionary As Dictionary(Of Integer, Integer))
        Dim NewValue As Integer
        With _Edges
            For EdgeIndex As Integer = 0 To .Count - 1
                With .Item(EdgeIndex)
                    If ReplacementDictionary.TryGetValue(.P0, NewValue) Then .P0 = NewValue
                    If ReplacementDictionary.TryGetValue(.P1, NewValue) Then .P1 = NewValue
                End With
            Next
        End With
    End Sub
    ''' <summary>
    ''' Translates the VertList entries of every face in the faces field through the map. Entries
    ''' that are not in the map are kept.
    ''' </summary>
    Private Sub UpdateFaceVertLists(ReplacementDictionary As Dictionary(Of Integer, Integer))
        Dim ReplacementValue As Integer
        With faces
            For FaceIndex As Integer = 0 To .Count - 1
                With .Item(FaceIndex)
                    For i As Integer = 0 To .VertList.Count - 1
                        If ReplacementDictionary.TryGetValue(.VertList(i), ReplacementValue) Then .VertList(i) = ReplacementValue
                    Next
                End With
            Next
        End With
    End Sub
    ''' <summary>
    ''' Rebuilds each face's ordered vertex loop from its edges. The first edge supplies two
    ''' vertices, in the order set by Reverse(0), and each middle edge adds the vertex it brings.
    ''' The last edge is skipped because it only closes the loop back to the start.
    ''' </summary>
    Private Function GenerateFaceVertList(_faces As List(Of gFace)) As List(Of gFace)
        Dim FaceEdgeVertList As New List(Of Integer)
        Dim CurrentVertValue As Integer

        For faceindex As Integer = 0 To _faces.Count - 1
            With _faces(faceindex)
                FaceEdgeVertList.Clear()
                If .Reverse(0) Then
                    FaceEdgeVertList.Add(edges(.Edge(0)).P0)
                    FaceEdgeVertList.Add(edges(.Edge(0)).P1)
                Else
                    FaceEdgeVertList.Add(edges(.Edge(0)).P1)
                    FaceEdgeVertList.Add(edges(.Edge(0)).P0)
                End If
                ' Example: edge 0 with P0=4 and P1=7 and Reverse(0) False gives {7, 4}. Edge 1
                ' with P0=4 and P1=9 finds 4 already present and adds 9, giving {7, 4, 9}.
                For EdgeIndex As Integer = 1 To .Edge.Length - 2
                    CurrentVertValue = edges(.Edge(EdgeIndex)).P0
                    If FaceEdgeVertList.Contains(CurrentVertValue) = False Then
                        FaceEdgeVertList.Add(CurrentVertValue)
                    Else
                        FaceEdgeVertList.Add(edges(.Edge(EdgeIndex)).P1)
                    End If
                Next
                ' A copy is stored because FaceEdgeVertList is cleared and reused for the next
                ' face.
                .VertList = New List(Of Integer)(FaceEdgeVertList)
            End With
        Next

        ' The faces are changed in place, and the same list is returned.
        Return _faces
    End Function
    ''' <summary>
    ''' Single-face version of the routine above, used right after a facet is created. It uses a
    ''' fresh buffer on each call.
    ''' </summary>
    Private Function GenerateFaceVertList(_face As gFace) As gFace
        Dim FaceEdgeVertList As New List(Of Integer)
        Dim CurrentVertValue As Integer

        With _face
            If .Reverse(0) Then
                FaceEdgeVertList.Add(edges(.Edge(0)).P0)
                FaceEdgeVertList.Add(edges(.Edge(0)).P1)
            Else
                FaceEdgeVertList.Add(edges(.Edge(0)).P1)
                FaceEdgeVertList.Add(edges(.Edge(0)).P0)
            End If
            For EdgeIndex As Integer = 1 To .Edge.Length - 2
                CurrentVertValue = edges(.Edge(EdgeIndex)).P0
                If FaceEdgeVertList.Contains(CurrentVertValue) = False Then
                    FaceEdgeVertList.Add(CurrentVertValue)
                Else
                    FaceEdgeVertList.Add(edges(.Edge(EdgeIndex)).P1)
                End If
            Next
            .VertList = New List(Of Integer)(FaceEdgeVertList)
        End With

        Return _face
    End Function

    ''' <summary>
    ''' Maps each vertex reference point to the lowest index at that exact Point3D (component-wise
    ''' equality). Later vertices at the same position are not keyed, so a lookup by point finds the
    ''' first one.
    ''' </summary>
    Private Sub UpdatePtDict()
        _ptDict = New Dictionary(Of Point3D, Integer)
        For i As Integer = 0 To vertices.Count - 1
            If _ptDict.ContainsKey(vertices(i).RefPoint) = False Then _ptDict.Add(vertices(i).RefPoint, i)
        Next
    End Sub
    ''' <summary>
    ''' Same first-index-wins rule, keyed on each edge's RefPoint.
    ''' </summary>
    Private Sub UpdateEdgeDict()
        _edgeDict = New Dictionary(Of Point3D, Integer)
        For i As Integer = 0 To edges.Count - 1
            If _edgeDict.ContainsKey(edges(i).RefPoint) = False Then _edgeDict.Add(edges(i).RefPoint, i)
        Next
    End Sub
    ''' <summary>
    ''' Same first-index-wins rule, keyed on face RefPoints, which UpdateFaceReferencePoint sets to
    ''' centroids.
    ''' </summary>
    Private Sub UpdateFaceDict()
        _faceDict = New Dictionary(Of Point3D, Integer)
        For i As Integer = 0 To faces.Count - 1
            If _faceDict.ContainsKey(faces(i).RefPoint) = False Then
                _faceDict.Add(faces(i).RefPoint, i)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Resets each edge's stored end positions from the current positions of its P0 and P1
    ''' vertices. Both must be valid vertex indices. The list is changed in place and returned as
    ''' is.
    ''' </summary>
    Private Function UpdateEdgeReferencePoint(ByRef _edges As List(Of gEdge)) As List(Of gEdge)
        Dim P1, P2 As Point3D
        With _edges
            For i As Integer = 0 To .Count - 1
                With .Item(i)
                    P1 = vertices(.P0).RefPoint
                    P2 = vertices(.P1).RefPoint
                    .SetEndPoints = New Tuple(Of Point3D, Point3D)(P1, P2)
                End With
            Next
        End With
        Return _edges
    End Function
    ''' <summary>
    ''' Single-edge form of the refresh above.
    ''' </summary>
    Private Function UpdateEdgeReferencePoint(ByRef _edge As gEdge) As gEdge
        Dim P1, P2 As Point3D
        With _edge
            P1 = vertices(.P0).RefPoint
            P2 = vertices(.P1).RefPoint
            .SetEndPoints = New Tuple(Of Point3D, Point3D)(P1, P2)
        End With
        Return _edge
    End Function
    ''' <summary>
    ''' Sets each face's RefPoint to the centroid of its vertex positions. The three-slot buffer is
    ''' shared across faces and fits triangular faces. A VertList longer than three raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Function UpdateFaceReferencePoint(ByRef _faces As List(Of gFace)) As List(Of gFace)

        Dim FacePt(2) As Point3D
        With _faces
            For i = 0 To .Count - 1
                With .Item(i)
                    For n = 0 To .VertList.Count - 1
                        FacePt(n) = vertices(.VertList(n)).RefPoint
                    Next
                    .RefPoint = GetCentroid(FacePt)
                End With
            Next
        End With

        Return _faces
    End Function
    ''' <summary>
    ''' Single-face centroid refresh with the same three-slot limit.
    ''' </summary>
    Private Function UpdateFaceReferencePoint(_face As gFace) As gFace
        Dim FacePt(2) As Point3D
        With _face
            For n = 0 To .VertList.Count - 1
                FacePt(n) = vertices(.VertList(n)).RefPoint
            Next
            .RefPoint = GetCentroid(FacePt)
        End With
        Return _face
    End Function

    ''' <summary>
    ''' Replays Changes(StartIndex..EndIndex) onto the shared lists, then relinks derived data at
    ''' each update point. A negative StartIndex first rebuilds everything from scratch; a negative
    ''' EndIndex applies no changes at all. The flags below record which derived structures the
    ''' changes invalidated, and the relink block runs only the rebuild steps that match them.
    ''' </summary>
    Private Sub ApplyChanges(StartIndex As Integer, EndIndex As Integer, ByRef Changes As List(Of Change), Optional UpdateDisplayData As Boolean = True)
        'Speed up the process by establishing which elements do not need updating, and therefore don't
        'get visited in the update.

        'Local variable used to trigger the update of the displaydata
        Dim ModifiedVertIndexes As New List(Of Integer)

        'Local trackers to determine which when we can skip updating data that we know
        'will not be affected by the current change.
        Dim VertListChanged As Boolean = False 'The list of vertices has been changed in some way (move, create, delete)
        Dim VertDictRequiresUpdate As Boolean = False 'The data in the vertices has changed, and verts need to be referenced for this object
        Dim EdgeDictRequiresUpdate As Boolean = False 'The data in the edge has changed, and edge need to be referenced for this object
        Dim FaceListChanged As Boolean = False 'The list of faces has been changed in some way (move, create, delete) 
        Dim FaceDictRequiresUpdate As Boolean = False 'The data in the faces has changed, and faces need to be referenced for this object
        Dim IsAutoFixRequired As Boolean = False 'The current changes are going to require faces vert and other data to be recalculated.
        ' Holds face indices, not vertex indices: the faces touching a moved vertex, plus newly
        ' created faces. Their vertex lists are regenerated by the subset update.
        Dim ModifiedUsedByVertIndexes As New List(Of Integer) 'List of faces which reference moved vertices
        ' Snapshot of the face groups, taken before facets are deleted. A non-empty snapshot
        ' forces face relinking and UpdateGroupIndices.
        Dim GroupedFaces As New List(Of Point3D())
        ' Set once the auto-fix has recomputed edge use-by, so the edge block below does not
        ' repeat that work.
        Dim NeighborChangesOccured As Boolean = False
        'Used only with the initialize option. Initialize is normally called once the program is loaded, or after the 
        'file emd has been reset.  Prior to the initialization call (assuming the begin flag was included) the List(Of _Change)
        'should have been reset to empty.

        If StartIndex < 0 Then
            'This call will cause a complete update of all program elements, including the
            'establishment of neighborhood data
            GenerateLocals()
            ' Full initialization builds the locals, compacts the data, links vertices and edges,
            ' and then derives neighbor information from those links.
            InitializeData()
            updateVertexEdgeUseBy()
            UpdateNeighborInfo(False, False)
            _neighborInfoIsVertexBased = False
            _requireNeighborRefresh = False

            'Assume everything is affected
            VertListChanged = True
            VertDictRequiresUpdate = True
            EdgeDictRequiresUpdate = True
            FaceDictRequiresUpdate = True
            IsAutoFixRequired = True
            FaceListChanged = True
        End If

        ' StartIndex -1 becomes 0, so the loop covers the range from the start. StartIndex -1 with
        ' EndIndex -1 only reinitializes.
        If EndIndex >= 0 Then
            'If the start index still equals -1, assume from begin to end
            If StartIndex = -1 Then StartIndex = 0
            For ChangeIndex As Integer = StartIndex To EndIndex
                Dim c As Change = Changes(ChangeIndex).Clone
                If c.moveVertex IsNot Nothing Then
                    Dim VertMods As New List(Of Tuple(Of Integer, Vector3D))(c.moveVertex)

                    For VertModIndex = 0 To VertMods.Count - 1
                        Dim VM As Tuple(Of Integer, Vector3D) = VertMods(VertModIndex)
                        Dim TranslateVector As Vector3D = VM.Item2
                        Dim OriginalPt, TargetPt As Point3D
                        OriginalPt = vertices(VM.Item1).RefPoint
                        ' Moves are relative. Example: a vertex at (1, 2, 3) with vector (0, 0, 5)
                        ' goes to (1, 2, 8).
                        TargetPt = New Point3D(OriginalPt.X + TranslateVector.X, OriginalPt.Y + TranslateVector.Y, OriginalPt.Z + TranslateVector.Z)
                        vertices(VM.Item1).SetLocation = TargetPt
                        ModifiedVertIndexes.Add(VM.Item1)

                        ' Each face using the moved vertex is recorded once, for the later
                        ' vertex-list regeneration.
                        For FaceLinkIndex As Integer = 0 To vertices(VM.Item1).usedByFace.Count - 1
                            Dim LinkedFaceIndex As Integer = vertices(VM.Item1).usedByFace(FaceLinkIndex)
                            If ModifiedUsedByVertIndexes.Contains(LinkedFaceIndex) = False Then ModifiedUsedByVertIndexes.Add(LinkedFaceIndex)
                        Next
                    Next
                    VertListChanged = True
                    VertDictRequiresUpdate = True
                    EdgeDictRequiresUpdate = True
                    FaceDictRequiresUpdate = True
                    IsAutoFixRequired = True
                End If
                If c.createVertex IsNot Nothing Then
                    Dim vertices_raw As New List(Of Point3D)(c.createVertex)
                    For VertIndex = 0 To vertices_raw.Count - 1
                        ' New vertices are appended, so existing indices stay valid.
                        vertices.Add(New gVertex(vertices_raw(VertIndex), vSize))
                    Next
                    VertDictRequiresUpdate = True
                    VertListChanged = True
                    FaceDictRequiresUpdate = True
                End If
                If c.deleteVertex IsNot Nothing Then
                    Dim vertexIndexes As New List(Of Integer)(c.deleteVertex)
                    ' Removal runs from the highest index down, so each removal leaves lower
                    ' pending indices in place. Example: deleting {2, 5} removes 5 and then 2; the
                    ' other order would shift old 5 to 4. A repeated index removes a second,
                    ' different item.
                    vertexIndexes.Sort()
                    For VertIndex = vertexIndexes.Count - 1 To 0 Step -1
                        vertices.RemoveAt(vertexIndexes(VertIndex))
                    Next
                    VertListChanged = True
                    FaceDictRequiresUpdate = True
                    IsAutoFixRequired = True
                End If
                If c.modifyEdge IsNot Nothing Then
                    Dim Mods As New List(Of Tuple(Of Integer, Integer(), Point3D))(c.modifyEdge)
                    For ModIndex = 0 To Mods.Count - 1
                        Dim edgeMod As Tuple(Of Integer, Integer(), Point3D) = Mods(ModIndex)
                        With edges(edgeMod.Item1)
                            .isVisible = True
                            Dim pList As Integer() = edgeMod.Item2.Clone

                            ' Only the first two entries of the index array become the endpoints.
                            ' The stored end positions are read from those vertices, so they must
                            ' already exist.
                            .P0 = pList(0)
                            .P1 = pList(1)

                            .SetEndPoints = New Tuple(Of Point3D, Point3D)(vertices(.P0).RefPoint, vertices(.P1).RefPoint)
                        End With
                    Next
                    VertListChanged = True
                    EdgeDictRequiresUpdate = True
                    FaceDictRequiresUpdate = True
                End If
                If c.deleteEdge IsNot Nothing Then
                    Dim EdgeIndexes As New List(Of Integer)(c.deleteEdge)
                    EdgeIndexes.Sort()
                    ' Highest index first, as with vertex deletion, for the same reason.
                    For EdgeIndex = EdgeIndexes.Count - 1 To 0 Step -1
                        edges.RemoveAt(EdgeIndexes(EdgeIndex))
                    Next
                    VertListChanged = True
                    VertDictRequiresUpdate = True
                    FaceDictRequiresUpdate = True
                    IsAutoFixRequired = True
                End If
                If c.createEdge IsNot Nothing Then
                    Dim edges_raw As New List(Of Tuple(Of Integer(), Point3D))(c.createEdge)
                    For EdgeIndex As Integer = 0 To edges_raw.Count - 1
                        ' Built from the first two entries of the index array, with end positions
                        ' taken from the current vertices.
                        Dim edge As Integer() = edges_raw(EdgeIndex).Item1.Clone
                        Dim P1 As Point3D = vertices(edge(0)).RefPoint
                        Dim P2 As Point3D = vertices(edge(1)).RefPoint
                        Dim NewEdge As New gEdge(edge(0), edge(1), P1, P2, eSize)
                        NewEdge.isVisible = True
                        edges.Add(NewEdge)
                    Next
                    VertListChanged = True
                    EdgeDictRequiresUpdate = True
                    FaceDictRequiresUpdate = True
                End If
                If c.deleteFacet IsNot Nothing Then
                    'Some of the faces are being removed, and will impact the group dictionary
                    GroupedFaces = New List(Of Point3D())
                    ' The groups are captured before any face is removed, while face indices still
                    ' match the group data.
                    GroupedFaces = GetGroupedDictionary()
                    Dim FacetIndexes As New List(Of Integer)(c.deleteFacet)
                    FacetIndexes.Sort()
                    For FacetIndex = FacetIndexes.Count - 1 To 0 Step -1
                        faces.RemoveAt(FacetIndexes(FacetIndex))
                    Next
                    VertListChanged = True
                    VertDictRequiresUpdate = True
                    EdgeDictRequiresUpdate = True
                    FaceDictRequiresUpdate = True
                End If
                If c.createFacet IsNot Nothing Then
                    Dim facets_raw As List(Of Tuple(Of Integer(), Boolean())) = c.createFacet
                    For FacetIndex As Integer = 0 To facets_raw.Count - 1
                        Dim newface As New gFace(facets_raw(FacetIndex).Item1.Clone, facets_raw(FacetIndex).Item2.Clone)
                        newface.isVisible = True
                        ' Before the Add, faces.Count equals the index the new face will take.
                        ModifiedUsedByVertIndexes.Add(faces.Count)
                        ' The normal is computed from the edge indices and their reverse flags, so
                        ' the edges the new face references must already be present.
                        newface.Normal = GetNormal(newface.Edge, newface.Reverse)
                        faces.Add(newface)
                        'Update face vertlist 
                        Dim ListIndex As Integer = faces.Count - 1
                        faces(ListIndex) = GenerateFaceVertList(faces(ListIndex))
                    Next
                    VertListChanged = True
                    VertDictRequiresUpdate = True
                    EdgeDictRequiresUpdate = True
                    FaceDictRequiresUpdate = True
                End If
                If c.flipNormal IsNot Nothing Then
                    For FlipIndex As Integer = 0 To c.flipNormal.Count - 1
                        Dim FlipFaceIndex As Integer = c.flipNormal(FlipIndex)
                        ' Each listed face is replaced by the result of FlipFaceNormal.
                        faces(FlipFaceIndex) = FlipFaceNormal(faces(FlipFaceIndex))
                    Next
                    VertListChanged = True
                    FaceDictRequiresUpdate = True
                End If
                ' An update point is each change flagged RequireUpdate, plus the last change in
                ' the range. The flags and collected indices are not cleared between update
                ' points, so a later update point in the same call repeats the earlier rebuilds as
                ' well.
                If c.RequireUpdate OrElse ChangeIndex = EndIndex Then
                    If IsAutoFixRequired Then
                        '*************************************************************
                        'Remove all duplicate vertexes
                        Dim CleanupResults As Tuple(Of List(Of gVertex), Dictionary(Of Integer, Integer)) = RemoveIdenticalVertices(vertices)
                        ' Coincident vertices are merged. The returned map from old index to
                        ' surviving index is then applied to both edge endpoints and face vertex
                        ' lists, so every reference follows a merged vertex.
                        vertices = CleanupResults.Item1
                        'Assume that any vertex cleanup is going to have affect the containing faces
                        If ModifiedUsedByVertIndexes.Count > 0 Then UpdateFaceSubsetVertList(ModifiedUsedByVertIndexes)
                        ReplaceVertexReferences(edges, CleanupResults.Item2)
                        UpdateFaceVertLists(CleanupResults.Item2)

                        '*************************************************************
                        'Remove all zero length edges and redirect references
                        Dim CleanupResults2 As Tuple(Of List(Of gEdge), Dictionary(Of Integer, Integer)) = RemoveCollapsedEdges(edges)
                        edges = CleanupResults2.Item1
                        faces = ReplaceEdgeReferences(faces, CleanupResults2.Item2)
                        faces = RemoveZeroAreaFaces(faces)

                        Dim CleanupResults3 As Tuple(Of List(Of gEdge), List(Of Integer), Dictionary(Of Integer, Integer)) = RemoveIdenticalEdges(edges, False)
                        edges = CleanupResults3.Item1
                        faces = ReplaceEdgeReferences(faces, CleanupResults3.Item3)
                        updateEdgeUseBy()

                        NeighborChangesOccured = True
                    End If

                    '*************************************************************
                    'apply the required re-linking

                    If VertDictRequiresUpdate Then
                        UpdatePtDict()
                        updateVertexUseBy()
                    End If

                    ' Refreshes the stored end positions only on edges linked to a moved vertex.
                    ' An index now beyond the vertex list, which can happen once merging has
                    ' shrunk it, is skipped.
                    If ModifiedVertIndexes.Count > 0 Then
                        For VertIndex As Integer = 0 To ModifiedVertIndexes.Count - 1
                            If ModifiedVertIndexes(VertIndex) <= vertices.Count - 1 Then
                                With vertices(ModifiedVertIndexes(VertIndex))
                                    'Check to see if any edge reference or face referenes need to be updated
                                    Dim LinkToEdges As List(Of Integer) = .usedByEdge
                                    For EdgeLinkIndex = 0 To LinkToEdges.Count - 1
                                        With edges(LinkToEdges(EdgeLinkIndex))
                                            ' P0 is tested first, so at most one end of each
                                            ' linked edge is updated here.
                                            If .P0 = ModifiedVertIndexes(VertIndex) Then
                                                .SetPoint1 = vertices(ModifiedVertIndexes(VertIndex)).RefPoint
                                            ElseIf .P1 = ModifiedVertIndexes(VertIndex) Then
                                                .SetPoint2 = vertices(ModifiedVertIndexes(VertIndex)).RefPoint
                                            End If
                                        End With
                                    Next
                                End With
                            End If
                        Next
                    End If


                    If EdgeDictRequiresUpdate Then
                        ' Every edge's end positions are recomputed before the edge dictionary is
                        ' rebuilt, because the dictionary is keyed on edge reference points.
                        edges = UpdateEdgeReferencePoint(edges)
                        UpdateEdgeDict()
                        If NeighborChangesOccured = False Then updateEdgeUseBy()
                    End If

                    ' FaceListChanged is set only in the full-initialization branch. During
                    ' ordinary replays, face vertex lists are regenerated just for the collected
                    ' faces.
                    If FaceListChanged = True Then
                        faces = GenerateFaceVertList(faces)
                    Else
                        If ModifiedUsedByVertIndexes.Count > 0 Then UpdateFaceSubsetVertList(ModifiedUsedByVertIndexes)
                    End If

                    If FaceDictRequiresUpdate OrElse GroupedFaces.Count > 0 Then
                        ' Centroids are refreshed first because the face dictionary is keyed on
                        ' them. The list is changed in place, so ignoring the return value loses
                        ' nothing. Neighbor information and normals are rebuilt after the
                        ' dictionary.
                        UpdateFaceReferencePoint(faces)
                        UpdateFaceDict()
                        UpdateNeighborInfo(False, False)
                        UpdateNormalData()
                    End If

                    If GroupedFaces IsNot Nothing AndAlso GroupedFaces.Count > 0 Then
                        'LoadFaceIndex exists as a part of the list item.
                        'A change in facet replaces one facet, with another, but maintains face index
                        'For that reason we don't see any changes to the group dictionary
                        'keyed items. Consequently, the GroupDictionary data will only need
                        'to insert a group if one needs to be added.  Otherwise, only 
                        'group indexes need to be reset (range <= indexes
                        UpdateGroupIndices(GroupedFaces)
                    End If
                End If
            Next
        End If

        ' The display is rebuilt only when a change touched geometry or initialization ran. The
        ' undo/redo buttons are refreshed on every call.
        If VertListChanged Then
            UpdateVisibleFaceIndices()
            UpdateEdgeVertexDisplayData(True)
            UpdateDisplay(True, True, True)
        End If
        UpdateUndoRedoButton()
        ' Forces a full garbage collection at the end of every call.
        GC.Collect()
    End Sub

End Class

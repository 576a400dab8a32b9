' Splits a body's three-edge features into patches: groups of connected features whose normals
' point in similar directions, each with its boundary edges grouped by neighbouring patch and put
' in walking order. The pipeline takes candidates by edge count, flood-fills them into clusters
' through shared vertices, splits by the angle of each normal to a seed, reconnects through shared
' edges, splits again by the angle between adjacent features, reconnects once more, and finally
' builds Patch records. The body, edge and vertex arrays and the current groups live in fields
' that every step reads, so an entry point must store them before any step runs. Both angle
' properties are read during the run and need setting beforehand. The public Get methods rerun a
' prefix of the same pipeline to expose intermediate results.
Imports System.Math
Imports System.Windows.Media.Media3D

Namespace NURBS
''' <summary>
''' Holds its inputs and intermediate results in fields; calling any entry point again overwrites
''' the stored inputs and candidate lists, and the longer entry points also replace the groups and
''' patches.
''' </summary>
Public Class PatchSeparator
    Private _body As BodyGeom
    Private _bIndex As Integer
    ''' <summary>
    ''' Indexed by edge number, the values found in each feature's Edge array; P(0) and P(1) are
    ''' vertex numbers and AssocFeats lists the features that use the edge.
    ''' </summary>
    Private _edges() As EdgeGeom
    ''' <summary>
    ''' Indexed by vertex number; its length sizes the vertex flags in the closed-loop split.
    ''' </summary>
    Private _vertices() As Vertex

    ''' <summary>
    ''' Feature numbers with exactly three edges, in ascending order; only these can seed or join a
    ''' cluster.
    ''' </summary>
    Private _candidates As List(Of Integer)
    ''' <summary>
    ''' Feature numbers with any other edge count; the vertex flood fill refuses to pull these into
    ''' a cluster.
    ''' </summary>
    Private _exclusions As List(Of Integer)

    ''' <summary>
    ''' Result of the most recent grouping step; each inner list holds feature numbers.
    ''' </summary>
    Private _groups As List(Of List(Of Integer))

    Private _patches As List(Of Patch)

    ''' <summary>
    ''' In degrees; SplitByIncrementalAngle converts it to radians before comparing.
    ''' </summary>
    Private _incAngle As Double
    ''' <summary>
    ''' In degrees; compared directly with Vector3D.AngleBetween, which also returns degrees.
    ''' </summary>
    Private _rangeAngle As Double

    ''' <summary>
    ''' Receives a message from SortBoundaryOrder when an edge set lacks exactly two end vertices;
    ''' nothing in this class reads it back.
    ''' </summary>
    Private _err As Object

#Region "Properties"
    ''' <summary>
    ''' Setting this only replaces the stored body; every entry point overwrites it again from its
    ''' Body argument.
    ''' </summary>
    Public Property CombinedBody As BodyGeom
        Set(value As BodyGeom)
            _body = value
        End Set
        Get
            Return _body
        End Get
    End Property
    ''' <summary>
    ''' Must be set before GetPatches, GetIncrementalItems or GetPatchItems run; the parameterized
    ''' constructor runs before it can be set, so that path uses 0.
    ''' </summary>
    Public Property IncrementalAngle As Double
        Set(value As Double)
            _incAngle = value
        End Set
        Get
            Return _incAngle
        End Get
    End Property

    ''' <summary>
    ''' Must be set before GetPatches, GetRangeItems or GetPatchItems run; the parameterized
    ''' constructor path uses 0.
    ''' </summary>
    Public Property AngleRange As Double
        Set(value As Double)
            _rangeAngle = value
        End Set
        Get
            Return _rangeAngle
        End Get
    End Property

    ''' <summary>
    ''' Nothing until an entry point has run FindNurbsCandidates.
    ''' </summary>
    Public ReadOnly Property NURBSCandidates As List(Of Integer)
        Get
            Return _candidates
        End Get
    End Property

    ''' <summary>
    ''' Returns the same list as Patches; it stays Nothing until GetPatches (also run by the
    ''' parameterized constructor) or GetPatchItems completes.
    ''' </summary>
    Public ReadOnly Property FeaturePatches As List(Of Patch)
        Get
            Return _patches
        End Get
    End Property


    ''' <summary>
    ''' Passed to every Patch created, alongside its sequence number.
    ''' </summary>
    Public ReadOnly Property BodyIndex As Integer
        Get
            Return _bIndex
        End Get
    End Property


    Public ReadOnly Property Patches As List(Of Patch)
        Get
            Return _patches
        End Get
    End Property
#End Region

#Region "Constructors"
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Runs the whole pipeline at once while both angle fields are still 0: the range split then
    ''' only joins normals whose angle to the seed rounds to 0.000 degrees, and the incremental
    ''' split only accepts neighbours whose dot product rounds to 1 at six places.
    ''' </summary>
    Public Sub New(Body As BodyGeom, Edges() As EdgeGeom, Vertices() As Vertex, BodyIndex As Integer)
        GetPatches(Body, Edges, Vertices, BodyIndex)
    End Sub

    ''' <summary>
    ''' Order matters: the range split groups features by direction alone, so two far-apart
    ''' triangles can share a group, and the following edge-based CombineByConnection breaks such
    ''' groups into edge-connected pieces; the same reconnection follows the incremental split. The
    ''' first flood fill goes through shared vertices and the later ones only through shared edges,
    ''' so features touching at a single corner stay together at first but can be separated later.
    ''' </summary>
    Public Sub GetPatches(Body As BodyGeom, Edges() As EdgeGeom, Vertices() As Vertex, BodyIndex As Integer)
        _body = Body
        _bIndex = BodyIndex
        _vertices = Vertices
        _edges = Edges

        ' Runs first because SplitByIncrementalAngle takes Acos of a plain dot product, which
        ' equals the cosine of the angle only for unit-length normals.
        NormalizeNormals()

        Dim ids = FindNurbsCandidates(_body)
        _candidates = ids.Item1
        _exclusions = ids.Item2

        ' Vertex-based flood fill over the candidates; excluded features act as walls.
        _groups = CombineByConnection(_candidates, _exclusions, Vertices)
        ' Resolves to the grouped overload, because _groups is a list of lists.
        _groups = SplitByAngleRange(_groups, _rangeAngle)
        ' Nothing as Exclusions lets the edge-based overload accept any feature of the same group.
        _groups = CombineByConnection(_groups, Nothing, Vertices)
        _groups = SplitByIncrementalAngle(_groups, _incAngle)
        _groups = CombineByConnection(_groups, Nothing, Vertices)
        ' Group order becomes patch numbering.
        _patches = FindPatchData(_groups)
    End Sub
#End Region

#Region "Subs and Functions"
    ''' <summary>
    ''' Unit-length normals are left as they are, so calling this from several entry points changes
    ''' nothing after the first call.
    ''' </summary>
    Private Sub NormalizeNormals()
        For i As Integer = 0 To _body.Feature.Length - 1
            _body.Feature(i).Normal.Normalize()
        Next
    End Sub
    ''' <summary>segregate candidates for NURBS by the # of boundary edges</summary>
    Private Function FindNurbsCandidates(Body As BodyGeom) As Tuple(Of List(Of Integer), List(Of Integer))
        Dim candidates As New List(Of Integer)
        Dim exclusions As New List(Of Integer)
        For i As Integer = 0 To Body.Feature.Length - 1
            ' Only an exact count of 3 qualifies; a feature with 4 edges goes to exclusions. Every
            ' feature number lands in exactly one of the two lists.
            If Body.Feature(i).Edge.Length = 3 Then
                candidates.Add(i)
            Else
                exclusions.Add(i)
            End If
        Next
        Return New Tuple(Of List(Of Integer), List(Of Integer))(candidates, exclusions)
    End Function
    ''' <summary>
    ''' Flood fill through shared vertices: from each not-yet-taken feature it visits the
    ''' unprocessed vertices of the cluster, pulls in every non-excluded feature using them,
    ''' refreshes the vertex list, and stops when a pass adds nothing. Exclusions must not be
    ''' Nothing here. Clusters come out in the order their seeds appear in Features.
    ''' </summary>
    Private Function CombineByConnection(Features As List(Of Integer), Exclusions As List(Of Integer), Verts() As Vertex) As List(Of List(Of Integer))
        Dim Groups As New List(Of List(Of Integer))
        Dim i, j, k, f As Integer
        Dim expand As Boolean
        Dim taken(Features.Count - 1) As Boolean
        ' One flag per vertex number, shared by all clusters: a vertex's users are examined only
        ' once during the whole call, since after that pass every non-excluded feature using it
        ' already belongs to some cluster.
        Dim processedVert(Verts.Length) As Boolean
        For i = 0 To Features.Count - 1                                                     '< For each candidate
            f = Features.Item(i)                                                            '<   get the feature number
            ' taken is sized by the number of features but indexed by feature number, so it grows
            ' on demand; with 50 candidates and feature 812 it becomes 10813 flags long.
            If f > taken.Length - 1 Then                                                    '<   Make sure there are enough taken members
                ReDim Preserve taken(f + 10000)                                             '<     (for large projects)
            End If
            If Not taken(f) Then                                                            '<   If not already tsken
                Dim Cluster As New List(Of Integer)                                         '<     Create a new cluster list
                Dim vList As New List(Of Integer)
                Cluster.Add(f)                                                              '<     Add feature to the cluster
                taken(f) = True
                With _body.Feature(f)
                    For j = 0 To .VertexPoints.Length - 1
                        vList.Add(.VertexPoints(j))
                    Next
                End With
                Do                                                                          '<     As long as new vertex are added to the list
                    expand = False
                    For j = 0 To vList.Count - 1                                            '<       For each vertex in the list
                        If Not processedVert(vList(j)) Then
                            Dim v As Vertex = Verts(vList(j))
                            For k = 0 To v.UsedBy.Count - 1                                 '<         For each feature that vertex is used by
                                ' Each UsedBy entry is an Integer array whose second element is
                                ' read as the feature number.
                                Dim fN As Integer = CType(v.UsedBy(k), Integer())(1)
                                If Not Cluster.Contains(fN) Then                            '<           If the feature is not already in the cluster
                                    If Not Exclusions.Contains(fN) Then
                                        Cluster.Add(fN)                                     '<             add it
                                        If fN > taken.Length - 1 Then                       '<             and make sure we don't schedule it again
                                            ReDim Preserve taken(fN + 10000)
                                        End If
                                        taken(fN) = True
                                        expand = True
                                    End If
                                End If
                            Next
                            processedVert(vList(j)) = True
                        End If
                    Next
                    If Not expand Then Exit Do                                               '<       If no new vertices were added, then we are done
                    ' Rebuilds the vertex worklist from every feature now in the cluster; vertices
                    ' already handled are skipped on the next pass by the processedVert check.
                    For j = 0 To Cluster.Count - 1
                        Dim feat As FeatureGeom = _body.Feature(Cluster(j))
                        For k = 0 To feat.VertexPoints.Length - 1
                            Dim vert As Integer = feat.VertexPoints(k)
                            If Not vList.Contains(vert) Then
                                vList.Add(vert)
                            End If
                        Next
                    Next
                Loop While expand
                If Cluster.Count > 0 Then
                    Groups.Add(Cluster)
                End If
            End If
        Next
        Return Groups
    End Function
    ''' <summary>
    ''' Edge-based flood fill run inside each given group separately: features join a cluster only
    ''' if they share an edge with it and belong to the same input group, so one group can come back
    ''' as several edge-connected clusters. Output keeps the input group order.
    ''' </summary>
    Private Function CombineByConnection(Groups As List(Of List(Of Integer)), Exclusions As List(Of Integer), Verts() As Vertex) As List(Of List(Of Integer))
        Dim AllGroups As New List(Of List(Of Integer))
        Dim i, j, k, f As Integer
        Dim expand As Boolean

        For g As Integer = 0 To Groups.Count - 1
            ' Recreated per group so flags from one group never block features of another; sized
            ' by group size but indexed by feature number, hence the growth below.
            Dim taken(Groups(g).Count - 1) As Boolean
            ' One flag per edge number, reset for each group so an edge shared with another group
            ' is examined again there.
            Dim processedEdges(_edges.Length - 1) As Boolean
            For i = 0 To Groups(g).Count - 1
                f = Groups(g)(i)
                If f > taken.Length - 1 Then
                    ReDim Preserve taken(f + 10000)
                End If
                If Not taken(f) Then
                    Dim Cluster As New List(Of Integer)
                    Dim eList As New List(Of Integer)
                    Cluster.Add(f)
                    taken(f) = True
                    With _body.Feature(f)
                        For j = 0 To .Edge.Length - 1
                            eList.Add(.Edge(j))
                        Next
                    End With
                    Do
                        expand = False
                        For j = 0 To eList.Count - 1
                            If Not processedEdges(eList(j)) Then
                                '<               Once an edge is processed once, we can't process it again. 
                                '<               On some projects, due to section splitting and reconnecting, there are 
                                '<               situations where this can happen a LOT.
                                Dim ed As EdgeGeom = _edges(eList(j))
                                For k = 0 To ed.AssocFeats.Count - 1
                                    Dim fN As Integer = ed.AssocFeats(k)
                                    If fN > taken.Length - 1 Then
                                        ReDim Preserve taken(fN + 10000)
                                    End If
                                    If Not taken(fN) Then                        ' we only care about features in the groups provided -    
                                        ' Restricts growth to the current group, which is what
                                        ' lets this overload split a group without merging it into
                                        ' others.
                                        If Groups(g).Contains(fN) Then
                                            If Not Cluster.Contains(fN) Then
                                                If Exclusions Is Nothing Then
                                                    Cluster.Add(fN)
                                                    taken(fN) = True
                                                    expand = True
                                                Else
                                                    If Not Exclusions.Contains(fN) Then
                                                        Cluster.Add(fN)
                                                        taken(fN) = True
                                                        expand = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                processedEdges(eList(j)) = True
                            End If
                        Next
                        If Not expand Then Exit Do
                        ' Same worklist refresh as the vertex version, but collecting edges.
                        For j = 0 To Cluster.Count - 1
                            For k = 0 To _body.Feature(Cluster(j)).Edge.Length - 1
                                Dim Edg As Integer = _body.Feature(Cluster(j)).Edge(k)
                                If Not eList.Contains(Edg) Then
                                    eList.Add(Edg)
                                End If
                            Next
                        Next
                    Loop While expand
                    If Cluster.Count > 0 Then
                        AllGroups.Add(Cluster)
                    End If
                End If
            Next
        Next
        Return AllGroups
    End Function
    ''' <summary>
    ''' Splits each group by growing regions across shared edges from a seed, accepting a neighbour
    ''' only when its normal is within MaxAngleDeviation degrees of the feature it was reached from,
    ''' so the direction can drift gradually across a region. Each group is reseeded from its first
    ''' untaken feature until the count of added features reaches the group size.
    ''' </summary>
    Private Function SplitByIncrementalAngle(Groups As List(Of List(Of Integer)), MaxAngleDeviation As Double) As List(Of List(Of Integer))
        Dim NewGroups As New List(Of List(Of Integer))
        Dim i, j, k, e As Integer
        ' Degrees to radians, e.g. 10 becomes about 0.1745.
        Dim maxAngle As Double = (MaxAngleDeviation / 180) * PI

        ' A Nothing input or a Nothing first group returns Nothing; an empty list returns an empty
        ' list.
        If Groups Is Nothing Then Return Nothing
        If Groups.Count = 0 Then Return NewGroups
        If Groups(0) Is Nothing Then Return Nothing

        For n As Integer = 0 To Groups.Count - 1                                    '< for each group
            Dim newGroup As New List(Of Integer)
            ' Indexed by feature number, sized by group size and grown as needed; kept for the
            ' whole group, so a feature added to one region is not added to a later region of that
            ' group.
            Dim processed(Groups(n).Count) As Boolean
            Dim taken(Groups(n).Count - 1) As Boolean
            Dim checkList As New List(Of Integer)
            ' Sized for three edges per feature but indexed by edge number, growing on demand.
            Dim processedEdge(Groups(n).Count * 3 - 1) As Boolean
            Dim LastIndex As Integer = 0
            Dim addedSoFar As Integer = 0

            Do                                                                      '< do until all included or no more can be added
                checkList = New List(Of Integer)
                newGroup = New List(Of Integer)
                ' Picks the first group member not yet taken as the next seed; if every member is
                ' taken, LastIndex keeps its previous value.
                For i = 0 To Groups(n).Count - 1
                    If Groups(n)(i) > taken.Length - 1 Then                         '<< debugging code
                        ReDim Preserve taken(Groups(n)(i) + 1000)
                    End If
                    If Not taken(Groups(n)(i)) Then
                        LastIndex = i
                        Exit For
                    End If
                Next
                checkList.Add(Groups(n)(LastIndex))
                newGroup.Add(Groups(n)(LastIndex))
                addedSoFar += 1
                ' checkList acts as a first-in, first-out queue: each handled entry is removed at
                ' index 0 and i steps back, so the front entry is always the one processed, and
                ' features added during a pass are processed before the loop ends.
                Do
                    For i = 0 To checkList.Count - 1
                        ' The For bound is fixed when the loop starts, so this guards against the
                        ' list having shrunk below i.
                        If i > checkList.Count - 1 Then Exit For
                        Dim leadNormal As Vector3D = _body.Feature(checkList(i)).Normal
                        For j = 0 To _body.Feature(checkList(i)).Edge.Length - 1            '< for each edge of the feature in question
                            e = _body.Feature(checkList(i)).Edge(j)                                 '<   get the edge
                            If e > processedEdge.Length - 1 Then
                                ReDim Preserve processedEdge(e + 1000)
                            End If
                            If Not processedEdge(e) Then                                           '<   if not already checked
                                ' Features sharing edge e; the feature under test is skipped by
                                ' the condition below.
                                Dim tempEdges() As Integer = _edges(e).AssocFeats.ToArray
                                If tempEdges Is Nothing Then 
                                    ReDim tempEdges(0 to 1)
                                    tempEdges(0) = -1
                                    tempEdges(1) = -1
                                End If
                                For k = 0 To tempEdges.Length - 1                                   '<     for each associated feature
                                    If tempEdges(k) <> checkList(i) AndAlso _
                                        Groups(n).Contains(tempEdges(k)) AndAlso tempEdges(k) >= 0 Then
                                        ' Taken features are passed over; an index at or beyond
                                        ' taken.Length - 1 is treated as not taken.
                                        If tempEdges(k) < taken.Length - 1 AndAlso taken(tempEdges(k)) Then
                                            '<     this feature already included 
                                        ElseIf Not (Math.Abs(Acos(Round(Vector3D.DotProduct(leadNormal, _body.Feature(tempEdges(k)).Normal), 6))) <= maxAngle) Then
                                            '<     angle is too great
                                            Exit For
                                        Else
                                            If tempEdges(k) > processed.Length - 1 Then                     '<      debugging code
                                                ReDim Preserve processed(tempEdges(k) + 1000)
                                            End If
                                            If Not processed(tempEdges(k)) Then                             '<     if not processed
                                                processed(tempEdges(k)) = True                              '<       mark as processed
                                                newGroup.Add(tempEdges(k))                                  '<       add to the group
                                                addedSoFar += 1
                                                checkList.Add(tempEdges(k))                                 '<       add to the check list
                                                ' The edge is marked only when it led to an
                                                ' addition, so an edge rejected here can be tried
                                                ' again from another feature.
                                                processedEdge(e) = True
                                                Exit For
                                            Else
                                                k = k
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        If  checkList(i) > taken.Length - 1 Then             ' debug - make sure we have enough taken members
                            ReDim Preserve taken(checkList(i) + 1000)
                        End If
                        ' Once its edges are scanned the feature is taken, so it cannot seed a
                        ' later region.
                        taken(checkList(i)) = True
                        If i = checkList.Count - 1 Then
                            checkList.RemoveAt(i)
                            Exit For
                        End If
                        checkList.RemoveAt(i)
                        i -= 1
                    Next
                Loop While checkList.Count > 0
                ' Drops a final entry equal to the one before it, the only duplicate check made on
                ' the region.
                If newGroup.Count > 1 Then
                    If newGroup(newGroup.Count - 2) = newGroup(newGroup.Count - 1) Then
                        newGroup.RemoveAt(newGroup.Count - 1)
                    End If
                End If
                If newGroup.Count > 0 Then NewGroups.Add(newGroup)
            Loop While addedSoFar < Groups(n).Count
        Next

        Return NewGroups
    End Function
    ''' <summary>
    ''' Seeds a group with the first unprocessed candidate and adds every unprocessed candidate
    ''' whose normal is within the given degrees of the seed's normal, measured in radians through
    ''' Acos of the dot product and rounded to 3 places. Grouping is by direction only, with no
    ''' adjacency test.
    ''' </summary>
    Private Function SplitByAngleRange(Candidates As List(Of Integer), AngleRangeInDegrees As Double) As List(Of List(Of Integer))

        Dim Groups As New List(Of List(Of Integer))
        Dim maxAngle As Double = (AngleRangeInDegrees / 180) * PI
        Dim angle As Double
        Dim i, j As Integer
        Dim processed(Candidates.Count - 1) As Boolean
        For i = 0 To Candidates.Count - 1
            If Not processed(i) Then
                Dim newgroup As New List(Of Integer)
                newgroup.Add(Candidates(i))
                Dim normal As Vector3D = _body.Feature(Candidates(i)).Normal
                processed(i) = True
                For j = 0 To Candidates.Count - 1
                    If Not processed(j) Then
                        angle = Round(Acos(Vector3D.DotProduct(normal, _body.Feature(Candidates(j)).Normal)), 3)
                        If angle >= 0 AndAlso angle <= maxAngle Then
                            newgroup.Add(Candidates(j))
                            processed(j) = True
                        End If
                    End If
                Next
                If newgroup.Count > 0 Then Groups.Add(newgroup)
            End If
        Next
        Return Groups
    End Function
    ''' <summary> split edge groups into new groups by feature angle</summary>
    Private Function SplitByAngleRange(Connected As List(Of List(Of Integer)), AngleRangeInDegrees As Double) As List(Of List(Of Integer))
        Dim Groups As New List(Of List(Of Integer))
        ' Used as degrees, matching Vector3D.AngleBetween.
        Dim maxAngle As Double = AngleRangeInDegrees
        Dim angle As Double
        Dim i, j, k As Integer
        For i = 0 To Connected.Count - 1
            Dim processed(Connected(i).Count - 1) As Boolean
            Dim avgVector As Vector3D = FindAverageVector(Connected(i))
            For j = 0 To Connected(i).Count - 1                                             '< for each feature in the group
                If Not processed(j) Then                                                    '<   if it has not been processed
                    ' Linear scan for the smallest angle; ties keep the earlier index.
                    Dim closest As Double = Double.MaxValue
                    Dim closestIndex As Integer = -1
                    For k = 0 To Connected(i).Count - 1                                     '<     and checking it
                        If Not processed(k) Then                                            '<       if not already processed
                            Dim angle2 As Double = Abs(Vector3D.AngleBetween(avgVector, _body.Feature(Connected(i)(k)).Normal)) '< get the angle to the average vector
                            If angle2 < closest Then
                                closest = angle2
                                closestIndex = k
                            End If
                        End If
                    Next
                    Dim newgroup As New List(Of Integer)        
                    Dim checkVector As Vector3D
                    ' closestIndex stays -1 only when no angle compared below Double.MaxValue, for
                    ' instance when every remaining angle is NaN; j itself then seeds the group.
                    If closestIndex > -1 Then
                        newgroup.Add(Connected(i)(closestIndex))                    '<     create a new group with this feature as the initial content
                        checkVector = _body.Feature(Connected(i)(closestIndex)).Normal
                        processed(closestIndex) = True
                    Else
                        newgroup.Add(Connected(i)(j))                    '<     create a new group with this feature as the initial content
                        checkVector = _body.Feature(Connected(i)(j)).Normal
                        processed(j) = True
                    End If
                    ' Members are tested against the seed's normal, not the average, so a range of
                    ' 20 admits features up to 20 degrees from the seed in any direction.
                    For k = 0 To Connected(i).Count - 1                                     '<     and checking it's angle to all the rest
                        If Not processed(k) Then                                            '<       if not already processed
                            ' Rounding to 3 places lets 5.0004 count as 5.0 under a range of 5.
                            angle = Round(Vector3D.AngleBetween(checkVector, _body.Feature(Connected(i)(k)).Normal), 3) '<         then get the angle between it and the initial feature 
                            If angle >= 0 AndAlso angle <= maxAngle Then                    '<         and if the angle is within tolerance, 
                                newgroup.Add(Connected(i)(k))                          '<           add it to the group
                                processed(k) = True
                            End If
                        End If
                    Next
                    If newgroup.Count > 0 Then Groups.Add(newgroup)
                End If
            Next
        Next
        Return Groups
    End Function
    ''' <summary>
    ''' Builds one Patch per group, then derives boundaries in stages that each depend on the
    ''' previous one: boundary edges per patch, an edge-to-patch map over all patches, boundary
    ''' edges grouped by neighbouring patch, and finally each set's end vertices and walking order.
    ''' </summary>
    Private Function FindPatchData(Groups As List(Of List(Of Integer))) As List(Of Patch)
        Dim PatchData As New List(Of Patch)
        Dim LastIndex As Integer = -1
        For i As Integer = 0 To Groups.Count - 1
            LastIndex += 1
            ' LastIndex always equals i here, so patches are numbered 0, 1, 2 and so on in group
            ' order.
            Dim newPatch As New Patch(_bIndex, LastIndex)
            newPatch.FeatureList = Groups(i)
            newPatch.FeatureBoundary = FindBoundaryEdges(Groups(i))
            PatchData.Add(newPatch)
        Next
        ' Must be complete for all patches before any split, since each patch looks up which other
        ' patches share its boundary edges.
        Dim PatchDictionary = GeneratePatchToEdgeDictionary(PatchData)
        For i As Integer = 0 To PatchData.Count - 1
            SplitBoundaryIntoSets(PatchData(i), PatchDictionary)
        Next
        PatchDictionary = Nothing
        For i As Integer = 0 To PatchData.Count - 1
            ' Replaces each patch's unordered sets with ordered ones, and so needs BoundarySets
            ' from the previous loop.
            PatchData(i).BoundarySets = OrderBoundaryLists(PatchData(i))
        Next

        Return PatchData

    End Function
    ''' <summary>Find the average normal for a group of features</summary>
    Private Function FindAverageVector(Group As List(Of Integer)) As Vector3D
        ' Takes the midpoint of the per-axis minimum and maximum rather than the arithmetic mean:
        ' normals (0,0,1), (0,0,1) and (1,0,0) give (0.5, 0, 0.5), whereas the mean would be about
        ' (0.33, 0, 0.67). The result is not normalized.
        Dim MaxX As Double = Double.MinValue
        Dim MinX As Double = Double.MaxValue
        Dim MaxY As Double = Double.MinValue
        Dim MinY As Double = Double.MaxValue
        Dim MaxZ As Double = Double.MinValue
        Dim MinZ As Double = Double.MaxValue
        For i As Integer = 0 To Group.Count - 1
            Dim vect As Vector3D = _body.Feature(Group(i)).Normal
            If vect.X > MaxX Then
                MaxX = vect.X
            End If
            If vect.X < MinX Then
                MinX = vect.X
            End If
            If vect.Y > MaxY Then
                MaxY = vect.Y
            End If
            If vect.Y < MinY Then
                MinY = vect.Y
            End If
            If vect.Z > MaxZ Then
                MaxZ = vect.Z
            End If
            If vect.Z < MinZ Then
                MinZ = vect.Z
            End If
        Next
        Return New Vector3D((MaxX + MinX) / 2, (MaxY + MinY) / 2, (MaxZ + MinZ) / 2)
    End Function
    ''' <summary>
    ''' An edge used by exactly one feature of the list is on the boundary; interior edges are
    ''' shared by two. Triangles with edges {3,5,7} and {7,8,9} give [3,5,8,9], in ascending edge
    ''' number because the count array is scanned in order.
    ''' </summary>
    Private Function FindBoundaryEdges(FeatureList As List(Of Integer)) As List(Of Integer)
        Dim output As New List(Of Integer)
        Dim eCount As Integer() = New Integer(_edges.Length - 1) {}
        For i As Integer = 0 To FeatureList.Count - 1
            Dim Feat = _body.Feature(FeatureList(i))
            For j As Integer = 0 To Feat.Edge.Length - 1
                eCount(Feat.Edge(j)) += 1
            Next
        Next
        For j As Integer = 0 To eCount.Length - 1
            If eCount(j) = 1 Then output.Add(j)
        Next
        Return output
    End Function
    ''' <summary>
    ''' Maps each boundary edge number to the IDs of the patches that have it on their boundary; an
    ''' edge between two patches gets two entries, an edge with no neighbouring patch gets one.
    ''' </summary>
    Private Function GeneratePatchToEdgeDictionary(ByRef PatchList As List(Of Patch)) As Dictionary(Of Integer, List(Of Integer))
        Dim Dictionary As New Dictionary(Of Integer, List(Of Integer))
        ' it's enough to just go to the feature list in the patch, because the patch 
        '   records don't share features between patches
        Dim val As List(Of Integer) = Nothing
        For i As Integer = 0 To PatchList.Count - 1                                     '< for each feature group
            With PatchList(i)
                For j As Integer = 0 To .FeatureBoundary.Count - 1                        '< for each edge in the feature boundary
                    ' The list fetched here is appended to and then replaced by a copy of itself
                    ' under the same key.
                    If Dictionary.TryGetValue(.FeatureBoundary(j), val) Then
                        val.Add(PatchList(i).PatchID)
                        Dictionary(.FeatureBoundary(j)) = New List(Of Integer)(val)
                    Else
                        val = New List(Of Integer)
                        val.Add(PatchList(i).PatchID)
                        Dictionary.Add(.FeatureBoundary(j), val)
                    End If
                Next
            End With
        Next
        Return Dictionary
    End Function
    ''' <summary>
    ''' Groups the patch's boundary edges by the patch on the other side. If edge 17 maps to {2,5}
    ''' and edge 20 to {2}, patch 2 gets set {17} for neighbour 5 and set {20} for neighbour -1.
    ''' BoundarySets and BoundaryNeighbor are filled in the same dictionary order, so index i of one
    ''' matches index i of the other.
    ''' </summary>
    Private Sub SplitBoundaryIntoSets(ByRef SourcePatch As Patch, ByRef PatchDictionary As Dictionary(Of Integer, List(Of Integer)))
        Dim NeighNList As New Dictionary(Of Integer, List(Of Integer))
        Dim SourceList As List(Of Integer) = Nothing
        Dim VerifList As List(Of Integer) = Nothing
        With SourcePatch.FeatureBoundary
            For i As Integer = 0 To .Count - 1                                          '< for each boundary edge, get the neighobors
                If PatchDictionary.TryGetValue(.Item(i), VerifList) Then
                    ' An edge owned by one patch gets -1 as its partner, so all such edges gather
                    ' into one set keyed -1. This also changes the list stored in the dictionary.
                    If VerifList.Count = 1 Then VerifList.Add(-1)
                    For j As Integer = 0 To VerifList.Count - 1                   '< if the neighbor is a new boundary
                        If VerifList(j) <> SourcePatch.PatchID Then
                            If NeighNList.TryGetValue(VerifList(j), SourceList) Then      '< retrieve the existing list
                                SourceList.Add(.Item(i))
                                NeighNList(VerifList(j)) = SourceList
                            Else                                                            '< or. add a new one
                                SourceList = New List(Of Integer)
                                SourceList.Add(.Item(i))
                                NeighNList.Add(VerifList(j), SourceList)
                            End If
                        End If
                    Next
                Else
                    ' Every boundary edge was entered by GeneratePatchToEdgeDictionary, so a miss
                    ' can only come from a boundary edge not registered when the map was built.
                    Throw New Exception("Patch Data incomplete/inconsistent")
                End If
            Next
        End With

        Dim NeighborlistList As New List(Of List(Of Integer))
        Dim NeighborIDList As New List(Of Integer)
        For Each kvp As KeyValuePair(Of Integer, List(Of Integer)) In NeighNList
            NeighborlistList.Add(kvp.Value)
            NeighborIDList.Add(kvp.Key)
        Next
        SourcePatch.BoundarySets = NeighborlistList
        SourcePatch.BoundaryNeighbor = NeighborIDList
    End Sub
    ''' <summary>
    ''' For each boundary set, finds its two end vertices, splitting any closed loop into two open
    ''' chains first, then orders each set's edges into a walk. Returns Nothing when the patch has
    ''' no boundary sets.
    ''' </summary>
    Private Function OrderBoundaryLists(SourcePatch As Patch) As List(Of List(Of Integer))
        Dim ndx As Integer = 0
        If SourcePatch.BoundarySets Is Nothing Then
            ndx = 0
        Else
            ' The condition re-reads BoundarySets.Count each pass, so sets that AddBoundarySet
            ' appends during the loop also get end points.
            Do
                Dim tList = GetBoundaryEnds(SourcePatch.BoundarySets(ndx))
                ' A closed loop has no vertex used once. Its first half replaces the loop in place
                ' so endPoints stays aligned with BoundarySets, and the other half is appended for
                ' a later pass.
                If tList.Count = 0 Then '< entire section is a closed loop of edges
                    Dim sList As List(Of List(Of Integer)) = SplitClosedEdgeBoundary(SourcePatch.BoundarySets(ndx))
                    SourcePatch.BoundarySets(ndx) = sList(0)
                    tList = GetBoundaryEnds(SourcePatch.BoundarySets(ndx))
                    For i As Integer = 1 To sList.Count - 1
                        SourcePatch.AddBoundarySet(sList(i))
                    Next
                ElseIf tList.Count <> 2 Then
                    Throw New Exception("Error finding suitable end points in loop. Please report.")
                End If
                ' One entry per set, added in set order, which is the pairing endPoints(i) relies
                ' on below.
                SourcePatch.endPoints.Add(tList)
                ndx += 1
            Loop While ndx < SourcePatch.BoundarySets.Count

            Dim retlist As New List(Of List(Of Integer))
            With SourcePatch
                For i As Integer = 0 To .BoundarySets.Count - 1
                    retlist.Add(SortBoundaryOrder(.endPoints(i), SourcePatch, .BoundarySets(i)))
                Next
            End With

            Return retlist
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns vertices that appear in exactly one edge of the list. Edges (1-2), (2-3), (3-4) give
    ''' 1 and 4; a closed triangle gives none; a T-shaped set gives three. A single edge returns
    ''' both its vertices, and an empty list throws.
    ''' </summary>
    Private Function GetBoundaryEnds(EdgeList As List(Of Integer)) As List(Of Integer)
        If EdgeList.Count < 2 Then
            If EdgeList.Count = 1 Then
                Return New List(Of Integer) From {
                             _edges(EdgeList(0)).P(0), _edges(EdgeList(0)).P(1)}
            Else
                Throw New Exception("Invalid Edge Count detected. Please report.")
            End If
        End If

        Dim eDict As New Dictionary(Of Integer, Integer)
        Dim v1, v2, c As Integer
        For i = 0 To EdgeList.Count - 1
            v1 = _edges(EdgeList(i)).P(0)
            v2 = _edges(EdgeList(i)).P(1)
            If eDict.TryGetValue(v1, c) Then
                eDict(v1) = c + 1
            Else
                eDict.Add(v1, 1)
            End If
            If eDict.TryGetValue(v2, c) Then
                eDict(v2) = c + 1
            Else
                eDict.Add(v2, 1)
            End If
        Next
        Dim ends As New List(Of Integer)
        For Each kvp As KeyValuePair(Of Integer, Integer) In eDict
            If kvp.Value = 1 Then
                ends.Add(kvp.Key)
            End If
        Next
        Return ends
    End Function
    ''' <summary>
    ''' Splits a closed edge loop into two lists by growing the first from EdgeList(0) through edges
    ''' touching an already used vertex, until it passes half the edges or stops growing; the rest
    ''' form the second list. For a square a(1-2), b(2-3), c(3-4), d(4-1), b and c join in the first
    ''' pass, then the size check (3 &gt; 4 \ 2) ends the scan, giving [a, b, c] and [d].
    ''' </summary>
    Private Function SplitClosedEdgeBoundary(EdgeList As List(Of Integer), Optional Fraction As Integer = 2) As List(Of List(Of Integer))
        Dim VertUsed(_vertices.Length - 1) As Boolean
        Dim j, maxVal As Integer
        Dim used As Boolean
        Dim List1 As New List(Of Integer)
        Dim UsedDict As New Dictionary(Of Integer, Boolean)
        maxVal = -1
        List1.Add(EdgeList(0))
        UsedDict.Add(EdgeList(0), True)
        With _edges(EdgeList(0))
            VertUsed(.P(0)) = True
            VertUsed(.P(1)) = True
        End With
        Dim found As Boolean
        Do
            found = False
            ' Each pass scans the whole list in order, so several edges can join in one pass when
            ' they appear in chain order.
            For i As Integer = 1 To EdgeList.Count - 1
                If List1.Count > EdgeList.Count \ 2 Then Exit For       ' we want to keep the lists relatively 
                With _edges(EdgeList(i))                                 ' the same size, its ok if one is bigger
                    If VertUsed(.P(0)) OrElse VertUsed(.P(1)) Then
                        If Not UsedDict.TryGetValue(EdgeList(i), used) Then
                            List1.Add(EdgeList(i))
                            UsedDict.Add(EdgeList(i), True)
                            VertUsed(.P(0)) = True
                            VertUsed(.P(1)) = True
                            found = True
                        End If
                    End If
                End With
            Next
        Loop While List1.Count < EdgeList.Count \ Fraction AndAlso found <> False
        For i As Integer = 0 To EdgeList.Count - 1
            maxVal = Max(maxVal, EdgeList(i))
        Next
        ' Flags indexed by edge number up to the largest in the loop, marking members of the first
        ' list.
        Dim Lst As Boolean() = New Boolean(maxVal) {}
        For i As Integer = 0 To List1.Count - 1
            Lst(List1(i)) = True
        Next
        Dim List2 As New List(Of Integer)
        For j = 0 To EdgeList.Count - 1
            If Not Lst(EdgeList(j)) Then
                List2.Add(EdgeList(j))
            End If
        Next
        ' The sizes disagree only when an edge in the first list appears more than once in
        ' EdgeList; the split is still returned.
        If List2.Count + List1.Count <> EdgeList.Count Then
            MsgBox("Error Splitting Edge Group. Please report.")
        End If
        Return New List(Of List(Of Integer)) From {List1, List2}
    End Function
    ''' <summary>
    ''' Orders an open chain of boundary edges: finds the two terminal edges, identifies the patch
    ''' feature owning each, chooses the starting end vertex from that feature's EdgeFlip flags, and
    ''' lets ArrageEdges walk the chain from there. A one-edge set is returned as is, and any
    ''' exception returns Nothing.
    ''' </summary>
    Private Function SortBoundaryOrder(ends As List(Of Integer), Parent As Patch, EdgeList As List(Of Integer)) As List(Of Integer)
        Dim StartEdge As New List(Of Integer)
        Dim AEDG1() As Integer
        Dim AEDG2() As Integer
        Dim Sourcefeat1 As Integer
        Dim Sourcefeat2 As Integer
        Try
            ' Only records the message; processing continues with whatever ends holds.
            If ends.Count <> 2 Then
                _err = "Edge section is not closed. Please report"
            End If
            If EdgeList.Count > 1 Then
                ' Collects the first two edges, in list order, that touch either end vertex; in an
                ' open chain these are the two terminal edges, since interior edges touch no end.
                For i As Integer = 0 To EdgeList.Count - 1
                    If ends.Contains(_edges(EdgeList(i)).P(0)) OrElse ends.Contains(_edges(EdgeList(i)).P(1)) Then
                        StartEdge.Add(EdgeList(i))
                        If StartEdge.Count = 2 Then Exit For
                    End If
                Next
                ' Reorders so that StartEdge(0) is the edge touching ends(0).
                If _edges(StartEdge.Item(0)).P(0) <> ends(0) AndAlso _edges(StartEdge.Item(0)).P(1) <> ends(0) Then StartEdge.Reverse()
                AEDG1 = _edges(StartEdge.Item(0)).AssocFeats.ToArray
                AEDG2 = _edges(StartEdge.Item(1)).AssocFeats.ToArray
                If AEDG1 Is Nothing Then AEDG1 = New Integer() {-1, -1}
                If AEDG2 Is Nothing Then AEDG2 = New Integer() {-1, -1}
                ' The owning feature is whichever of the edge's first two associated features
                ' belongs to this patch; if neither does, a message is shown and Sourcefeat keeps
                ' its default of 0.
                If Parent.FeatureList.Contains(AEDG1(0)) Then
                    Sourcefeat1 = AEDG1(0)
                ElseIf Parent.FeatureList.Contains(AEDG1(1)) Then
                    Sourcefeat1 = AEDG1(1)
                Else
                    MsgBox("Error finding source feature")
                End If
                If Parent.FeatureList.Contains(AEDG2(0)) Then
                    Sourcefeat2 = AEDG2(0)
                ElseIf Parent.FeatureList.Contains(AEDG2(1)) Then
                    Sourcefeat2 = AEDG2(1)
                Else
                    MsgBox("Error finding source feature")
                End If
                Dim StartVertex As Integer = -1
                For j As Integer = 0 To _body.Feature(Sourcefeat1).Edge.Length - 1
                    ' ends(0) is chosen when it is the head of its start edge as the feature orients it:
                    ' P(1) when the edge is not flipped, P(0) when it is. Otherwise ends(1) is
                    ' tested the same way against the second start edge's feature.
                    If _body.Feature(Sourcefeat1).Edge(j) = StartEdge(0) AndAlso _
                        ((_edges(_body.Feature(Sourcefeat1).Edge(j)).P(0) = ends(0) AndAlso _body.Feature(Sourcefeat1).EdgeFlip(j) = True) OrElse _
                        (_edges(_body.Feature(Sourcefeat1).Edge(j)).P(1) = ends(0) AndAlso _body.Feature(Sourcefeat1).EdgeFlip(j) = False)) Then
                        StartVertex = ends(0)
                        Exit For
                    End If
                Next
                ' If neither end qualifies, StartVertex stays -1; ArrageEdges then finds no map
                ' entry for it and throws, and the Catch below returns Nothing.
                If StartVertex = -1 Then
                    For j As Integer = 0 To _body.Feature(Sourcefeat2).Edge.Length - 1
                        If _body.Feature(Sourcefeat2).Edge(j) = StartEdge(1) AndAlso _
                            ((_edges(_body.Feature(Sourcefeat2).Edge(j)).P(0) = ends(1) AndAlso _body.Feature(Sourcefeat2).EdgeFlip(j) = True) OrElse _
                            (_edges(_body.Feature(Sourcefeat2).Edge(j)).P(1) = ends(1) AndAlso _body.Feature(Sourcefeat2).EdgeFlip(j) = False)) Then
                            StartVertex = ends(1)
                            Exit For
                        End If
                    Next
                End If
                If StartVertex = -1 Then
                    MsgBox("start point not found")
                End If
                Return ArrageEdges(EdgeList, StartVertex)
            Else
                ' A single edge needs no ordering or start vertex.
                Return New List(Of Integer) From {EdgeList(0)}
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Walks the chain from StartingVertex, each step taking the first unused edge at the current
    ''' vertex and moving to its far end. Edges e5 (3-4), e2 (1-2), e9 (2-3) walked from vertex 1
    ''' give [e2, e9, e5].
    ''' </summary>
    Private Function ArrageEdges(EdgeList As List(Of Integer), StartingVertex As Integer) As List(Of Integer)
        Dim output As New List(Of Integer)
        Dim v2e As New List(Of Integer)
        Dim vertex As Integer = StartingVertex
        Dim used(EdgeList.Count - 1) As Boolean
        Dim VertByEdge As New Dictionary(Of Integer, List(Of Integer))
        ' Maps each vertex number to the positions in EdgeList of the edges using it; positions
        ' rather than edge numbers, so used can be indexed directly.
        For i As Integer = 0 To EdgeList.Count - 1
            Dim j As Integer = 0
            Do
                Dim key As Integer = _edges(EdgeList(i)).P(j)
                If VertByEdge.TryGetValue(key, v2e) Then
                    VertByEdge(key).Add(i)
                Else
                    v2e = New List(Of Integer)
                    v2e.Add(i)
                    VertByEdge.Add(key, v2e)
                End If
                j += 1
            Loop While j <= 1
        Next

        ' Makes one step per edge; a step that finds no usable edge at the current vertex adds
        ' nothing, leaving output shorter than the input.
        For i As Integer = 0 To EdgeList.Count - 1
            v2e = New List(Of Integer)(VertByEdge.Item(vertex))
            For j As Integer = 0 To v2e.Count - 1
                If Not used(v2e(j)) Then
                    Dim k As Integer = 0
                    Do
                        ' Tests P(0) first, then P(1); the first endpoint differing from the
                        ' current vertex becomes the next vertex.
                        If Not _edges(EdgeList(v2e(j))).P(k) = vertex Then
                            vertex = _edges(EdgeList(v2e(j))).P(k)
                            used(v2e(j)) = True
                            output.Add(EdgeList(v2e(j)))
                            GoTo NextEdge 'if we get here, we found the next vertex retrieved. Exit the for loop.
                        End If
                        k += 1
                    Loop While k <= 1
                    ' Reached only when both endpoints of the edge equal the current vertex; the
                    ' step ends without adding it.
                    Exit For
                End If
            Next
NextEdge:
        Next
        ' A short output is reported but still returned.
        If output.Count <> EdgeList.Count Then
            MsgBox("Edge List is incomplete. Please report.")
        End If
        Return output
    End Function

    ' These methods are added for the UI - they allow us to show the results of each step to the user
    ''' <summary>Returns the candidates for NURBS surfaces</summary>
    Public Function GetCandidates(Body As BodyGeom, Edges() As EdgeGeom, Vertices() As Vertex, BodyIndex As Integer) As List(Of Integer)
        ' Stores the inputs and runs only the edge-count split, without normalizing normals.
        _body = Body
        _bIndex = BodyIndex
        _vertices = Vertices
        _edges = Edges

        Dim ids = FindNurbsCandidates(_body)
        _candidates = ids.Item1
        _exclusions = ids.Item2
        Return _candidates
    End Function
    ''' <summary>
    ''' Stops after the range split without the edge-based reconnection, so a returned group can
    ''' contain features that are not edge-connected. Normals are not normalized on this path.
    ''' </summary>
    Public Function GetRangeItems(Body As BodyGeom, Edges() As EdgeGeom, Vertices() As Vertex, BodyIndex As Integer) As List(Of List(Of Integer))
        _body = Body
        _bIndex = BodyIndex
        _vertices = Vertices
        _edges = Edges

        Dim ids = FindNurbsCandidates(_body)
        _candidates = ids.Item1
        _exclusions = ids.Item2

        _groups = CombineByConnection(_candidates, _exclusions, Vertices)
        _groups = SplitByAngleRange(_groups, _rangeAngle)
        Return _groups
    End Function
    ''' <summary>
    ''' Returns the vertex-connected clusters, the first grouping step only.
    ''' </summary>
    Public Function GetConnectedItems(Body As BodyGeom, Edges() As EdgeGeom, Vertices() As Vertex, BodyIndex As Integer) As List(Of List(Of Integer))
        _body = Body
        _bIndex = BodyIndex
        _vertices = Vertices
        _edges = Edges

        Dim ids = FindNurbsCandidates(_body)
        _candidates = ids.Item1
        _exclusions = ids.Item2

        _groups = CombineByConnection(_candidates, _exclusions, Vertices)
        Return _groups
    End Function
    ''' <summary>
    ''' Skips the range split, so the incremental split works on whole vertex-connected clusters
    ''' before the results are reconnected by shared edges.
    ''' </summary>
    Public Function GetIncrementalItems(Body As BodyGeom, Edges() As EdgeGeom, Vertices() As Vertex, BodyIndex As Integer) As List(Of List(Of Integer))
        _body = Body
        _bIndex = BodyIndex
        _vertices = Vertices
        _edges = Edges

        NormalizeNormals()

        Dim ids = FindNurbsCandidates(_body)
        _candidates = ids.Item1
        _exclusions = ids.Item2

        _groups = CombineByConnection(_candidates, _exclusions, Vertices)
        _groups = SplitByIncrementalAngle(_groups, _incAngle)
        _groups = CombineByConnection(_groups, Nothing, Vertices)
        Return _groups
    End Function
    ''' <summary>
    ''' Runs the same steps as GetPatches and returns the final groups; the Patch records are left
    ''' in Patches and FeaturePatches.
    ''' </summary>
    Public Function GetPatchItems(Body As BodyGeom, Edges() As EdgeGeom, Vertices() As Vertex, BodyIndex As Integer) As List(Of List(Of Integer))
        _body = Body
        _bIndex = BodyIndex
        _vertices = Vertices
        _edges = Edges

        NormalizeNormals()

        Dim ids = FindNurbsCandidates(_body)
        _candidates = ids.Item1
        _exclusions = ids.Item2

        _groups = CombineByConnection(_candidates, _exclusions, Vertices)
        _groups = SplitByAngleRange(_groups, _rangeAngle)
        _groups = CombineByConnection(_groups, Nothing, Vertices)
        _groups = SplitByIncrementalAngle(_groups, _incAngle)
        _groups = CombineByConnection(_groups, Nothing, Vertices)
        _patches = FindPatchData(_groups)

        Return _groups
    End Function
#End Region
End Class
End Namespace

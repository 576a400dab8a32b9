' Supports mesh decimation with three helpers. OverlapCheck tests whether any stored point lies
' strictly inside any stored triangle, using barycentric coordinates. CloneGeomData returns
' element-by-element clones of face, edge and vertex arrays. ParallelEdgeCost works on the arrays
' it is handed and rates collapsing an edge in each direction. It first writes the edge's current
' length into the edge array, then mixes that length with the angles between vertex normals and
' adds penalties for neighbouring facets that would collapse or flip.
Imports System.Windows.Media.Media3D
Namespace Decimate


Public Class OverlapCheck
    Private _verts As List(Of Point3D) = New List(Of Point3D)
    Private _facets As List(Of Point3D()) = New List(Of Point3D())
    ''' <summary>
    ''' Only the first three points of each facet are kept as its triangle. Every point of every
    ''' facet goes into the vertex list, so a point shared by several facets appears several times.
    ''' </summary>
    Public Sub New(ByVal Facets As List(Of Point3D()))
        For ctr As Integer = 0 To Facets.Count - 1
            _facets.Add(New Point3D() {Facets(ctr)(0), Facets(ctr)(1), Facets(ctr)(2)})
            For c As Integer = 0 To Facets(ctr).Length - 1
                _verts.Add(Facets(ctr)(c))
            Next
        Next
    End Sub
    ''' <summary>
    ''' Keeps the first three points of each facet, but takes the tested points from the separate
    ''' Vertices array instead of from the facets.
    ''' </summary>
    Public Sub New(ByVal Facets As List(Of Point3D()), ByVal Vertices As Point3D())
        For ctr As Integer = 0 To Facets.Count - 1
            _facets.Add(New Point3D() {Facets(ctr)(0), Facets(ctr)(1), Facets(ctr)(2)})
        Next
        For ctr As Integer = 0 To Vertices.Length - 1
            _verts.Add(Vertices(ctr))
        Next
    End Sub
    Private UV As List(Of Tuple(Of Vector3D, Vector3D)) = New List(Of Tuple(Of Vector3D, Vector3D))
    Private Sub GenerateUVData()
        For f As Integer = 0 To _facets.Count - 1
            Dim u As Vector3D
            Dim v As Vector3D
            u = Point3D.Subtract(_facets(f)(1), _facets(f)(0))
            v = Point3D.Subtract(_facets(f)(2), _facets(f)(0))
            UV.Add(New Tuple(Of Vector3D, Vector3D)(u, v))
        Next
    End Sub
    ''' <summary>
    ''' Projects each point onto each triangle's plane and solves for barycentric coordinates alpha
    ''' (along u) and beta (along v). The strict bounds exclude points on edges or corners, so a
    ''' triangle's own corners (alpha or beta equal to 0 or 1) never count. Example: u=(1,0,0),
    ''' v=(0,1,0), w0=(0.25,0.25,0) gives uu=vv=1, uv=0, wu=wv=0.25, d=1, alpha=beta=0.25, sum 0.5,
    ''' so the result is True.
    ''' </summary>
    Public Function HasOverlaps() As Boolean
        For vertIndex As Integer = 0 To _verts.Count - 1
            For facIndex As Integer = 0 To _facets.Count - 1
                Dim w0 As Vector3D
                Dim u As Vector3D
                Dim v As Vector3D
                Dim alpha As Double
                Dim beta As Double
                w0 = Point3D.Subtract(_verts(vertIndex), _facets(facIndex)(0))
                u = Point3D.Subtract(_facets(facIndex)(1), _facets(facIndex)(0))
                v = Point3D.Subtract(_facets(facIndex)(2), _facets(facIndex)(0))
                Dim uv As Double = Vector3D.DotProduct(u, v)
                Dim wu As Double = Vector3D.DotProduct(u, w0)
                Dim vv As Double = Vector3D.DotProduct(v, v)
                Dim wv As Double = Vector3D.DotProduct(v, w0)
                Dim uu As Double = Vector3D.DotProduct(u, u)
                ' d is the Gram determinant of u and v, shared by both barycentric solutions.
                Dim d As Double = uu * vv - uv * uv
                alpha = (vv * wu - uv * wv) / d
                If alpha > 0 AndAlso alpha < 1 Then
                    ' Beta is computed only once alpha is already known to lie in range.
                    beta = (uu * wv - uv * wu) / d
                    If beta > 0 AndAlso beta < 1 AndAlso alpha + beta < 1 Then
                        Return True
                    End If
                End If
            Next
        Next
        Return False
    End Function
End Class

Public Class CloneGeomData
    Private _f() As FeatureGeom
    Private _e() As EdgeGeom
    Private _v() As Vertex
    Private _parNum As Integer = -1
    Public Sub New(ByVal OriginalFaces() As FeatureGeom, ByVal OriginalEdges() As EdgeGeom, ByVal OriginalVertices() As Vertex)
        _f = OriginalFaces
        _e = OriginalEdges
        _v = OriginalVertices
    End Sub
    Public Sub New(ByVal OriginalFaces() As FeatureGeom, ByVal OriginalEdges() As EdgeGeom, ByVal OriginalVertices() As Vertex, ByVal ParallelTasks As Integer)
        _f = OriginalFaces
        _e = OriginalEdges
        _v = OriginalVertices
        _parNum = ParallelTasks
    End Sub

    Public Function GetClonedFacets() As FeatureGeom()
        ' Cloning happens only when the object was built without a task count, or with a negative
        ' one. Otherwise every getter returns Nothing.
        If _parNum < 0 Then
            Dim out(_f.Length - 1) As FeatureGeom
            For index As Integer = 0 To _f.Length - 1
                out(index) = _f(index).Clone
            Next
            Return out
        End If
        Return Nothing
    End Function
    Public Function GetClonedEdges() As EdgeGeom()
        If _parNum < 0 Then
            Dim out(_e.Length - 1) As EdgeGeom
            For index As Integer = 0 To _e.Length - 1
                out(index) = _e(index).Clone
            Next
            Return out
        End If
        Return Nothing
    End Function
    Public Function GetClonedVerts() As Vertex()
        If _parNum < 0 Then
            Dim out(_v.Length - 1) As Vertex
            For index As Integer = 0 To _v.Length - 1
                out(index) = _v(index).Clone
            Next
            Return out
        End If
        Return Nothing
    End Function
End Class
Public Class ParallelEdgeCost
    Private _facets() As FeatureGeom
    Private _edges() As EdgeGeom
    Private _verts() As Vertex
    Private _edgePower As Double
    Private _vertexPower As Double

    ''' <summary>
    ''' Stores the caller's arrays themselves, so length updates made here land in the caller's edge
    ''' array.
    ''' </summary>
    Public Sub New(ByRef Facets() As FeatureGeom, ByRef Edges() As EdgeGeom, ByRef Vertices() As Vertex, ByVal vertexPower As Double, ByVal edgePower As Double)
        _verts = Vertices
        _edges = Edges
        _facets = Facets
        _vertexPower = vertexPower
        _edgePower = edgePower
    End Sub

    ''' <summary>
    ''' Returns {-1, -1} for a zero-length edge. Otherwise element 0 is the cost of moving P(0) onto
    ''' P(1) and element 1 the reverse, each rounded to 7 places.
    ''' </summary>
    Public Function GetCost(ByVal EdgeIndex As Integer) As Double()
        Return UpdateEdgeCost(EdgeIndex)
    End Function
    Private Function UpdateEdgeCost(ByVal EdgeIndex As Integer) As Double()
        UpdateEdgeLength(EdgeIndex)
        If _edges(EdgeIndex).Length = 0 Then
            Return {-1, -1}
        End If
        Return GetEdgeCost(_edges(EdgeIndex))
    End Function

    Private Sub UpdateEdgeLength(ByVal EdgeIndex As Integer)
        ' Refreshes the stored length from the current endpoint locations before any cost check,
        ' so a collapse that moved a vertex is reflected here.
        _edges(EdgeIndex).Length = Point3D.Subtract(_verts(_edges(EdgeIndex).P(0)).Location, _verts(_edges(EdgeIndex).P(1)).Location).Length
    End Sub
    Private Function GetEdgeCost(ByVal edge As EdgeGeom) As Double()
        With edge
            Dim spreadV1 As Vector3D
            Dim spreadV2 As Vector3D
            spreadV1 = _verts(.P(0)).VertNormal
            spreadV2 = _verts(.P(1)).VertNormal
            ' Rounding the normals to 5 places keeps tiny floating noise out of the angle
            ' measurements below.
            spreadV1 = New Vector3D(Math.Round(spreadV1.X, 5), Math.Round(spreadV1.Y, 5), Math.Round(spreadV1.Z, 5))
            spreadV2 = New Vector3D(Math.Round(spreadV2.X, 5), Math.Round(spreadV2.Y, 5), Math.Round(spreadV2.Z, 5))
            Dim v0usedby As Integer = _verts(.P(0)).UsedBy.Count
            Dim v1usedby As Integer = _verts(.P(1)).UsedBy.Count
            Dim f1 As Vector3D = _facets(.AssocFeats(0)).Normal
            ' A boundary edge with a single associated facet leaves f2 at zero, so only one facet
            ' normal is subtracted.
            Dim f2 As Vector3D = New Vector3D(0, 0, 0)
            If .AssocFeats.Count > 1 Then
                f2 = _facets(.AssocFeats(1)).Normal
            End If

            'this one removes the assoc facets
            Dim vX As Vector3D = New Vector3D(spreadV1.X * v0usedby - f1.X - f2.X, spreadV1.Y * v0usedby - f1.Y - f2.Y, spreadV1.Z * v0usedby - f1.Z - f2.Z)
            Dim vY As Vector3D = New Vector3D(spreadV2.X * v1usedby - f1.X - f2.X, spreadV2.Y * v1usedby - f1.Y - f2.Y, spreadV2.Z * v1usedby - f1.Z - f2.Z)

            Dim vSum As Vector3D = Vector3D.Add(vX, vY)

            ' Vector3D.AngleBetween returns degrees. ax belongs to P(0)'s normal and ay to P(1)'s,
            ' and each angle is paired with the opposite-direction penalty.
            Dim ax As Double = Vector3D.AngleBetween(vSum, spreadV1)
            Dim ay As Double = Vector3D.AngleBetween(vSum, spreadV2)


            Dim costPenalty() As Double = GetCollapsePenalty(.P(0), .P(1))
            ' All four branches compute Length^edgePower * angle^vertexPower + penalty; the
            ' earlier branches only skip Math.Pow when a power is 1. Example: length 2, edgePower
            ' 1, vertexPower 2, ay=10 and no penalty give 2*100 = 200.
            If _edgePower = 1 AndAlso _vertexPower = 1 Then
                Return {Math.Round(.Length * ay + costPenalty(0), 7), Math.Round(.Length * ax + costPenalty(1), 7)}
            ElseIf _edgePower = 1 Then
                Return {Math.Round(.Length * Math.Pow(ay, _vertexPower) + costPenalty(0), 7), Math.Round(.Length * Math.Pow(ax, _vertexPower) + costPenalty(1), 7)}
            ElseIf _vertexPower = 1 Then

                Dim dis As Double = Math.Pow(.Length, _edgePower)
                Return {Math.Round(dis * ay + costPenalty(0), 7), Math.Round(dis * ax + costPenalty(1), 7)}
            End If

            Dim dis2 As Double = Math.Pow(.Length, _edgePower)
            Return {Math.Round(dis2 * Math.Pow(ay, _vertexPower) + costPenalty(0), 7), Math.Round(dis2 * Math.Pow(ax, _vertexPower) + costPenalty(1), 7)}
        End With
    End Function

    ''' <summary>
    ''' Element 0 scores moving P0 onto P1's location and element 1 the reverse. Facets that hold
    ''' both endpoints are skipped because the collapse removes them. A degenerate resulting facet
    ''' adds 1000, and one whose normal turns more than 90 degrees adds 100000. A Nothing facet in
    ''' either vertex's list returns MaxValue for both directions.
    ''' </summary>
    Private Function GetCollapsePenalty(ByVal P0 As Integer, ByVal P1 As Integer) As Double()
        Dim out(1) As Double
        Dim loc0 As Point3D = _verts(P0).Location
        Dim loc1 As Point3D = _verts(P1).Location
        Dim ctr As Integer
        For ctr = 0 To _verts(P0).UsedBy.Count - 1
            Dim facetIndex As Integer = CInt(_verts(P0).UsedBy(ctr))
            If _facets(facetIndex) Is Nothing Then
                Return {Double.MaxValue, Double.MaxValue}
            End If
            Dim points As New List(Of Point3D)
            Dim alreadyContained As Boolean = False
            For vertIndex As Integer = 0 To _facets(facetIndex).VertexPoints.Length - 1
                Dim vPoint As Integer = _facets(facetIndex).VertexPoints(vertIndex)
                ' Builds the facet as it would look after the collapse, with P0 replaced by P1's
                ' position and the vertex order kept so the normal's orientation is comparable.
                If vPoint = P0 Then
                    points.Add(loc1)
                Else
                    If vPoint = P1 Then
                        alreadyContained = True
                    End If
                    points.Add(_verts(vPoint).Location)
                End If
            Next

            If Not alreadyContained Then
                Dim nm As Vector3D = FacetNormal(points)
                ' The normal is unnormalised, so its length is twice the triangle's area; below
                ' 0.000001 the moved facet is treated as collapsed to a line or point.
                If nm.Length < 0.000001 Then
                    out(0) += 1000
                ElseIf Vector3D.AngleBetween(_facets(facetIndex).Normal, nm) > 90 Then
                    out(0) += 100000
                End If
            End If
        Next
        ' Mirrors the first loop with the roles swapped: P1 moves to P0's location and the result
        ' goes to out(1).
        For ctr = 0 To _verts(P1).UsedBy.Count - 1
            Dim facetIndex As Integer = CInt(_verts(P1).UsedBy(ctr))
            If _facets(facetIndex) Is Nothing Then
                Return {Double.MaxValue, Double.MaxValue}
            End If
            Dim points As New List(Of Point3D)
            Dim alreadyContained As Boolean = False
            For vertIndex As Integer = 0 To _facets(facetIndex).VertexPoints.Length - 1
                Dim vPoint As Integer = _facets(facetIndex).VertexPoints(vertIndex)
                If vPoint = P1 Then
                    points.Add(loc0)
                Else
                    If vPoint = P0 Then
                        alreadyContained = True
                    End If
                    points.Add(_verts(vPoint).Location)
                End If
            Next
            If Not alreadyContained Then
                Dim nm As Vector3D = FacetNormal(points)
                If nm.Length < 0.000001 Then
                    out(1) += 1000
                ElseIf Vector3D.AngleBetween(_facets(facetIndex).Normal, nm) > 90 Then
                    out(1) += 100000
                End If
            End If
        Next
        Return out
    End Function

    ''' <summary>
    ''' Only the first three points are used. The cross product is returned unnormalised and rounded
    ''' to 7 places, so its direction follows the winding and its length follows the area.
    ''' </summary>
    Private Function FacetNormal(ByVal Vertices As List(Of Point3D)) As Vector3D
        Dim outVector As Vector3D
        Dim u As Vector3D
        Dim v As Vector3D
        u = Point3D.Subtract(Vertices(1), Vertices(0))
        v = Point3D.Subtract(Vertices(2), Vertices(0))
        Dim tempVector = Vector3D.CrossProduct(u, v)
        outVector = New Vector3D(Math.Round(tempVector.X, 7), Math.Round(tempVector.Y, 7), Math.Round(tempVector.Z, 7))
        Return outVector
    End Function
End Class
End Namespace

' Finds mesh edges that pass through, or run along, triangles of the same body, for a given range
' of edge indices so separate ranges can be handled by separate calls. For each edge of a body
' shown as "FULL", every triangle is first screened with its bounding sphere and then tested in
' one of two ways. If the edge crosses the triangle's plane, the crossing point is tested against
' the triangle using the precomputed side vectors and dot products in the UV data. If the edge
' runs parallel to the plane, it is tested against each side of the triangle for collinear overlap
' or crossing. Each hit is returned as a string "B<body>F<triangle>E<edge>".
Option Compare Text

Imports InStep
Imports InStep.Decimate
Imports System.Windows.Media.Media3D

Namespace Global.CybeDex
Public Class ParallelOverlapDetection

#Region " Class Member Declarations "

    ''' <summary>
    ''' Per body and per triangle: the corner V0, the sides U and V, their dot products and the
    ''' shared denominator .UV2_UUVV, all used by the inside-triangle test.
    ''' </summary>
    Private _UVData() As UVComponents
    ''' <summary>
    ''' Per body and per triangle: bounding spheres given by Center and Radius, used to skip
    ''' triangles that are far from an edge.
    ''' </summary>
    Private _Spheres() As SphereRep
    Private edges() As EdgeGeom
    Private vertices() As Vertex
    Private bodies() As BodyGeom
    Private bodiesDisplay() As BodyDisplay

#End Region

#Region " Constructos "

    ''' <summary>
    ''' The arrays are stored as references, not copies. Overlaps_PARALLEL reads from them and
    ''' assigns nothing into them.
    ''' </summary>
    Public Sub New(ByRef _bodies() As BodyGeom, ByRef _edges() As EdgeGeom, ByRef _vertices() As Vertex, ByRef _bodyDisplay() As BodyDisplay, ByVal UVData() As UVComponents, ByVal Spheres() As SphereRep)
        _UVData = UVData
        _Spheres = Spheres
        bodies = _bodies
        bodiesDisplay = _bodyDisplay
        edges = _edges
        vertices = _vertices
    End Sub

#End Region

#Region " Parallel Edge to Triangle Overlap Detection "

    ''' <summary>
    ''' Checks edges _edgeStart through _edgeEnd, inclusive, and returns the hit strings in the
    ''' order they were found, or Nothing if there are none. Hits are gathered in a local list, so
    ''' each call builds its own output.
    ''' </summary>
    Public Function Overlaps_PARALLEL(_edgeStart As Integer, _edgeEnd As Integer) As String()
        Dim edgeIndex, bodyIndex, fIndex, indIndex, V0index As Integer
        Dim checkE() As Integer
        ' checkF receives a triangle's three vertex indices and featEdges its three edge indices.
        ' Both are replaced by arrays read from the data.
        Dim checkF(2), featEdges(2) As Integer
        Dim lineStart, lineEnd, vertex0, vertex1 As Point3D
        Dim Vlist, Plist, vec2 As Vector3D
        Dim alpha, beta, gamma, delta, denom As Double
        Dim u0, v0 As Double
        Dim vlen, vec2len As Double
        Dim midPoint As Point3D
        Dim midVector As Vector3D
        Dim Radius As Double
        Dim results As New List(Of String)
        Dim FinalResults() As String
        Dim resultsCount As Integer = 0

        'LOOP THROUGH ALL FEATURES AND CHECK FOR INTERSECTIONS
        Try
            For edgeIndex = _edgeStart To _edgeEnd
                ' checkE lists the triangles that use this edge, padded with -1 up to two items.
                ' Only checkE(0) and checkE(1) are compared further down.
                If edges(edgeIndex).AssocFeats.Count > 1 Then
                    checkE = edges(edgeIndex).AssocFeats.ToArray
                Else
                    If edges(edgeIndex).AssocFeats.Count = 1 Then
                        checkE = New Integer() {edges(edgeIndex).AssocFeats(0), -1}
                    Else
                        checkE = New Integer() {-1, -1}
                    End If
                End If
                bodyIndex = edges(edgeIndex).AssocBody

                ' Edges whose body index is at or past the end of the body array, and edges with
                ' UseEdge False, are not tested.
                If bodyIndex >= bodies.Length OrElse edges(edgeIndex).UseEdge = False Then Continue For 'Check that edge is from visible body.

                ' Under Option Compare Text this match ignores case. If bodiesDisplay is Nothing,
                ' no edge is tested and the function returns Nothing.
                If bodiesDisplay IsNot Nothing AndAlso bodiesDisplay(bodyIndex).Representation = "FULL" Then
                    ' indIndex and V0index hold the edge's two vertex indices, which are used
                    ' later to skip triangles that share a vertex with the edge.
                    indIndex = edges(edgeIndex).P(0)
                    V0index = edges(edgeIndex).P(1)
                    vertex0 = vertices(indIndex).Location
                    vertex1 = vertices(V0index).Location
                    'NOW WITH THE POINTS, CHECK FOR CONSISTENCY
                    midPoint = New Point3D((vertex0.X + vertex1.X) / 2, (vertex0.Y + vertex1.Y) / 2, (vertex0.Z + vertex1.Z) / 2)
                    Vlist = Point3D.Subtract(vertex1, vertex0)
                    vlen = Vlist.Length
                    ' Half the edge length. A sphere of this radius around the midpoint encloses
                    ' the whole edge.
                    Radius = vlen / 2

                    For fIndex = 0 To bodies(bodyIndex).Feature.Length - 1
                        midVector = Point3D.Subtract(midPoint, _Spheres(bodyIndex).Center(fIndex))
                        vec2len = midVector.Length
                        ' If the distance between the centers is larger than the two radii added
                        ' together, the two spheres cannot touch. Example: radii 1 and 0.5 with
                        ' centers 2 apart give 2 > 1.5, so the triangle is skipped.
                        If vec2len > _Spheres(bodyIndex).Radius(fIndex) + Radius Then Continue For 'EDGE IS TOO FAR AWAY FROM PLANE TO BOTHER CHECKING.
                        If checkE(0) <> fIndex AndAlso checkE(1) <> fIndex Then 'DO NOT CHECK EDGE AGAINST PLANE IF IT CONTAINS A REFERENCE TO THAT PLANE.
                            With bodies(bodyIndex).Feature(fIndex)
                                ' denom is the dot product of the normal and the edge direction.
                                ' Zero means the edge is perpendicular to the normal, which makes
                                ' it parallel to the plane.
                                denom = Vector3D.DotProduct(.Normal, Vlist)
                                If denom <> 0 Then 'EDGE IS NOT PARALLEL TO PLANE
                                    ' Solving the plane equation for the point vertex0 + beta *
                                    ' Vlist gives beta = Normal·(V0 - vertex0) / denom. Only 0 <
                                    ' beta < 1 is a crossing strictly between the endpoints, so
                                    ' touching at an endpoint does not count. Example: vertex0 at
                                    ' height 0, the plane at height 2 and an edge rising by 4 give
                                    ' beta = 0.5.
                                    alpha = Vector3D.DotProduct(.Normal, Point3D.Subtract(_UVData(bodyIndex).V0(fIndex), vertex0))
                                    beta = alpha / denom
                                    If beta < 1 AndAlso beta > 0 Then
                                        'EDGE INTERSECTS PLANE, NOW CHECK FOR TRIANGLE INTERSECTION
                                        With _UVData(bodyIndex)
                                            'DO NOT CHECK EDGE AGAINST TRIANGLE IF EDGE CONTAINS A VERTEX OF THAT TRIANGLE
                                            checkF = .Verts(fIndex).Ints
                                            ' A triangle that shares a vertex with the edge meets
                                            ' it at that common corner, so such pairs are skipped.
                                            If checkF(0) = indIndex OrElse checkF(1) = indIndex OrElse checkF(2) = indIndex OrElse _
                                                checkF(0) = V0index OrElse checkF(1) = V0index OrElse checkF(2) = V0index Then
                                                Continue For
                                            End If
                                            'CHECK EDGE
                                            Plist = Point3D.Subtract(New Point3D(vertex0.X + beta * Vlist.X, vertex0.Y + beta * Vlist.Y, vertex0.Z + beta * Vlist.Z), .V0(fIndex))
                                            ' Plist is the crossing point measured from V0. Its
                                            ' dot products with U and V feed the solve for the
                                            ' point's two triangle coordinates.
                                            u0 = Vector3D.DotProduct(Plist, .U(fIndex))
                                            v0 = Vector3D.DotProduct(Plist, .V(fIndex))
                                            ' The point counts as inside only when alpha and beta
                                            ' each lie strictly between 0 and 1 and their sum is
                                            ' below 1. A point exactly on a side or a corner fails
                                            ' these tests.
                                            alpha = (.UdotV(fIndex) * v0 - .VdotV(fIndex) * u0) / .UV2_UUVV(fIndex)
                                            If alpha <= 0 OrElse alpha >= 1 Then Continue For
                                            beta = (.UdotV(fIndex) * u0 - .UdotU(fIndex) * v0) / .UV2_UUVV(fIndex)
                                            If beta <= 0 OrElse beta >= 1 Then Continue For
                                            If alpha + beta >= 1 Then Continue For
                                            'STRING FORMAT: B#F#E#
                                            results.Add("B" & bodyIndex.ToString & "F" & fIndex.ToString & "E" & edgeIndex.ToString)
                                            resultsCount += 1
                                        End With
                                    End If
                                Else 'EDGE IS COPLANAR TO PLANE.
                                    'DO NOT CHECK EDGE AGAINST PLANE IF PLANE IS DEFINED BY EDGE.
                                    featEdges = .Edge
                                    ' A parallel edge that is one of the triangle's own sides lies
                                    ' on the triangle by definition, so it is skipped.
                                    If featEdges(0) = edgeIndex OrElse featEdges(1) = edgeIndex OrElse featEdges(2) = edgeIndex Then Continue For
                                    'CHECK FOR INTERSECTIONS
                                    'FOR EACH EDGE, CHECK CONSISTENCY IF HAS ANY SAME VERTICES
                                    'IF NOT CHECK VECTOR SCALAR
                                    'CHECK IF VERTEX ON PLANE IS ON EDGE
                                    'DO NOT CHECK EDGE AGAINST TRIANGLE IF EDGE CONTAINS A VERTEX OF THAT TRIANGLE
                                    checkF = _UVData(bodyIndex).Verts(fIndex).Ints
                                    If checkF(0) = indIndex OrElse checkF(1) = indIndex OrElse checkF(2) = indIndex OrElse _
                                        checkF(0) = V0index OrElse checkF(1) = V0index OrElse checkF(2) = V0index Then
                                        Continue For
                                    End If
                                    'CHECK EDGE
                                    'CURRENTLY CHECKING FOR INTERSECTIONS THROUGH EDGES
                                    For Each index As Integer In .Edge
                                        ' delta is the edge length and scales Vlist to a unit
                                        ' direction for the alignment test. The triangle side is
                                        ' described as lineStart + beta * vec2.
                                        delta = vlen
                                        lineStart = vertices(edges(index).P(0)).Location
                                        vec2 = Point3D.Subtract(vertices(edges(index).P(1)).Location, lineStart)
                                        vec2len = vec2.Length
                                        ' Unit directions are compared to 7 decimals. A side
                                        ' running the same way or the opposite way counts as
                                        ' aligned.
                                        If (Math.Round(vec2.X / vec2len, 7) = Math.Round(Vlist.X / delta, 7) AndAlso Math.Round(vec2.Y / vec2len, 7) = Math.Round(Vlist.Y / delta, 7) AndAlso Math.Round(vec2.Z / vec2len, 7) = Math.Round(Vlist.Z / delta, 7)) OrElse (Math.Round(-vec2.X / vec2len, 7) = Math.Round(Vlist.X / delta, 7) AndAlso Math.Round(-vec2.Y / vec2len, 7) = Math.Round(Vlist.Y / delta, 7) AndAlso Math.Round(-vec2.Z / vec2len, 7) = Math.Round(Vlist.Z / delta, 7)) Then 'EDGES ARE ALIGNED
                                            'UNIQUE CASE
                                            lineEnd = vertices(edges(index).P(1)).Location
                                            ' Collinearity is tested on the first axis where the
                                            ' edge direction is nonzero. gamma places the side's
                                            ' start on the edge's line by that coordinate, and the
                                            ' other two coordinates must then match to 7 decimals.
                                            ' beta does the same for the side's end. Every branch
                                            ' ends in Continue For or GoTo InLine, so InLine is
                                            ' reached only when both ends of the side lie on the
                                            ' edge's line.
                                            If Vlist.X <> 0 Then
                                                gamma = Math.Round((lineStart.X - vertex0.X) / Vlist.X, 7) 'SEE IF THEY ARE IN ONE LINE
                                                If Math.Round(vertex0.Y + gamma * Vlist.Y, 7) <> Math.Round(lineStart.Y, 7) OrElse Math.Round(vertex0.Z + gamma * Vlist.Z, 7) <> Math.Round(lineStart.Z, 7) Then
                                                    Continue For
                                                Else
                                                    beta = Math.Round((lineEnd.X - vertex0.X) / Vlist.X, 7) 'SEE IF ENDPOINT IS IN LINE
                                                    If Math.Round(vertex0.Y + beta * Vlist.Y, 7) <> Math.Round(lineEnd.Y, 7) Then Continue For
                                                    If Math.Round(vertex0.Z + beta * Vlist.Z, 7) <> Math.Round(lineEnd.Z, 7) Then
                                                        Continue For
                                                    Else
                                                        GoTo InLine
                                                    End If
                                                End If
                                            ElseIf Vlist.Y <> 0 Then
                                                gamma = Math.Round((lineStart.Y - vertex0.Y) / Vlist.Y, 7) 'SEE IF THEY ARE IN ONE LINE
                                                If Math.Round(vertex0.X + gamma * Vlist.X, 7) <> Math.Round(lineStart.X, 7) OrElse Math.Round(vertex0.Z + gamma * Vlist.Z, 7) <> Math.Round(lineStart.Z, 7) Then
                                                    Continue For
                                                Else
                                                    beta = Math.Round((lineEnd.Y - vertex0.Y) / Vlist.Y, 7) 'SEE IF ENDPOINT IS IN LINE
                                                    If Math.Round(vertex0.X + beta * Vlist.X, 7) <> Math.Round(lineEnd.X, 7) Then Continue For
                                                    If Math.Round(vertex0.Z + beta * Vlist.Z, 7) <> Math.Round(lineEnd.Z, 7) Then
                                                        Continue For
                                                    Else
                                                        GoTo InLine
                                                    End If
                                                End If
                                            Else
                                                gamma = Math.Round((lineStart.Z - vertex0.Z) / Vlist.Z, 7) 'SEE IF THEY ARE IN ONE LINE
                                                If Math.Round(vertex0.X + gamma * Vlist.X, 7) <> Math.Round(lineStart.X, 7) OrElse Math.Round(vertex0.Y + gamma * Vlist.Y, 7) <> Math.Round(lineStart.Y, 7) Then
                                                    Continue For
                                                Else
                                                    beta = Math.Round((lineEnd.Z - vertex0.Z) / Vlist.Z, 7) 'SEE IF ENDPOINT IS IN LINE
                                                    If Math.Round(vertex0.X + beta * Vlist.X, 7) <> Math.Round(lineEnd.X, 7) OrElse Math.Round(vertex0.Y + beta * Vlist.Y, 7) <> Math.Round(lineEnd.Y, 7) Then
                                                        Continue For
                                                    Else
                                                        GoTo InLine
                                                    End If
                                                End If
                                            End If
' gamma and beta give the side's start and end as fractions along the edge, and a hit needs at
' least one of them strictly inside the edge. Example: an edge from (0,0,0) to (2,0,0) and a side
' from (1,0,0) to (3,0,0) give gamma = 0.5, which is a hit.
InLine:
                                            'POINT IS ON LINE, IF
                                            If (gamma > 0 AndAlso gamma < 1) OrElse (beta > 0 AndAlso beta < 1) Then
                                                results.Add("B" & bodyIndex.ToString & "F" & fIndex.ToString & "E" & edgeIndex.ToString)
                                                resultsCount += 1
                                                ' Exit For leaves the loop over the triangle's
                                                ' sides, so one triangle adds at most one string for
                                                ' a given edge.
                                                Exit For
                                            Else 'OVERLAP EDGE NOT ON EDGE ON ISSUE OF BOUND.
                                                Continue For
                                            End If
                                        Else 'EDGES ARE NOT ALIGNED
                                            ' For sides that are not aligned, the two lines
                                            ' vertex0 + gamma * Vlist and lineStart + beta * vec2
                                            ' are intersected. og marks that beta was solved on an
                                            ' axis where the edge does not move but the side does.
                                            ' sg marks the reverse case, where gamma was solved.
                                            ' xg, yg and zg record which axis was used.
                                            Dim og As Boolean = False
                                            Dim sg As Boolean = False
                                            Dim xg As Boolean = False
                                            Dim yg As Boolean = False
                                            Dim zg As Boolean = False
                                            If Vlist.X = 0 Then
                                                If vec2.X <> 0 Then
                                                    ' Example: an edge from (0,0,0) to (0,2,0) and a
                                                    ' side from (-1,1,0) to (1,1,0) have Vlist.X = 0 and
                                                    ' vec2.X = 2, so beta = (0 - -1) / 2 = 0.5.
                                                    beta = (vertex0.X - lineStart.X) / (vec2.X)
                                                    og = True 'orientation along X = True
                                                    xg = True
                                                Else
                                                    og = False
                                                End If
                                            End If
                                            ' The Y and Z tests run only while no axis has been
                                            ' found yet, so the first qualifying axis in X, Y, Z
                                            ' order is the one used.
                                            If og = False AndAlso Vlist.Y = 0 Then
                                                If vec2.Y <> 0 Then
                                                    beta = (vertex0.Y - lineStart.Y) / vec2.Y
                                                    og = True
                                                    yg = True
                                                Else
                                                    og = False
                                                End If
                                            End If
                                            If og = False AndAlso Vlist.Z = 0 Then
                                                If vec2.Z <> 0 Then
                                                    beta = (vertex0.Z - lineStart.Z) / vec2.Z
                                                    og = True
                                                    zg = True
                                                Else
                                                    og = False
                                                End If
                                            End If
                                            ' The search for gamma runs only when beta was not
                                            ' found, and it checks the axes in the same X, Y, Z
                                            ' order.
                                            If og = False Then
                                                'CHECK SECOND LINE
                                                If vec2.X = 0 Then
                                                    If Vlist.X <> 0 Then
                                                        gamma = (lineStart.X - vertex0.X) / (Vlist.X)
                                                        sg = True
                                                        xg = True
                                                    Else
                                                        sg = False
                                                    End If
                                                End If
                                                If sg = False AndAlso vec2.Y = 0 Then
                                                    If Vlist.Y <> 0 Then
                                                        gamma = (lineStart.Y - vertex0.Y) / (Vlist.Y)
                                                        sg = True
                                                        yg = True
                                                    Else
                                                        sg = False
                                                    End If
                                                End If
                                                If sg = False AndAlso vec2.Z = 0 Then
                                                    If Vlist.Z <> 0 Then
                                                        gamma = (lineStart.Z - vertex0.Z) / (Vlist.Z)
                                                        sg = True
                                                        zg = True
                                                    Else
                                                        sg = False
                                                    End If
                                                End If
                                            End If
                                            ' When no single axis works, beta is solved from two
                                            ' coordinates together: writing gamma in terms of Y
                                            ' and substituting it into X gives alpha / denom.
                                            ' Double division by a zero Vlist.Y gives Infinity or
                                            ' NaN, not an exception, which is why Vlist.Y = 0 also
                                            ' moves the solve to the X and Z pair and then to the
                                            ' Y and Z pair.
                                            If sg = False AndAlso og = False Then
                                                ' gamma starts at -1 so it stays outside (0, 1) when
                                                ' beta is out of range or the third coordinate does
                                                ' not match.
                                                gamma = -1
                                                alpha = vertex0.X - lineStart.X + (lineStart.Y - vertex0.Y) * Vlist.X / Vlist.Y
                                                denom = vec2.X - Vlist.X * vec2.Y / Vlist.Y
                                                If denom = 0 OrElse Vlist.Y = 0 Then
                                                    'Z LINE CASES:
                                                    alpha = vertex0.X - lineStart.X + (lineStart.Z - vertex0.Z) * Vlist.X / Vlist.Z
                                                    denom = vec2.X - Vlist.X * vec2.Z / Vlist.Z
                                                    If denom = 0 OrElse Vlist.Z = 0 Then
                                                        alpha = vertex0.Y - lineStart.Y + (lineStart.Z - vertex0.Z) * Vlist.Y / Vlist.Z
                                                        denom = vec2.Y - Vlist.Y * vec2.Z / Vlist.Z
                                                        If denom = 0 Then Continue For 'Only option left is for all three coordinates to be zero.
                                                        beta = Math.Round(alpha / denom, 7)
                                                        If beta > 0 AndAlso beta < 1 Then gamma = (lineStart.Z + beta * vec2.Z - vertex0.Z) / Vlist.Z
                                                        If Math.Round(lineStart.X + beta * vec2.X, 7) <> Math.Round(vertex0.X + gamma * Vlist.X, 7) Then gamma = -1
                                                    Else
                                                        beta = Math.Round(alpha / denom, 7)
                                                        If beta > 0 AndAlso beta < 1 Then gamma = (lineStart.Z + beta * vec2.Z - vertex0.Z) / Vlist.Z
                                                        If Math.Round(lineStart.Y + beta * vec2.Y, 7) <> Math.Round(vertex0.Y + gamma * Vlist.Y, 7) Then gamma = -1
                                                    End If
                                                Else
                                                    beta = Math.Round(alpha / denom, 7)
                                                    If beta > 0 AndAlso beta < 1 Then gamma = (lineStart.Y + beta * vec2.Y - vertex0.Y) / Vlist.Y
                                                    If Math.Round(lineStart.Z + beta * vec2.Z, 7) <> Math.Round(vertex0.Z + gamma * Vlist.Z, 7) Then gamma = -1
                                                End If
                                                ' Rounding to 7 decimals turns a gamma of 0.99999999
                                                ' into 1, which fails the open-interval test, so
                                                ' crossings that close to an endpoint are not
                                                ' recorded.
                                                gamma = Math.Round(gamma, 7)
                                                If gamma > 0 AndAlso gamma < 1 Then
                                                    results.Add("B" & bodyIndex.ToString & "F" & fIndex.ToString & "E" & edgeIndex.ToString)
                                                    resultsCount += 1
                                                    Exit For
                                                Else
                                                    Continue For
                                                End If
                                            End If
                                            ' From here one parameter is known. The other comes
                                            ' from a coordinate where its direction is nonzero,
                                            ' and the third coordinate must match. These matches
                                            ' compare to 7 decimals, like the checks
                                            ' above.
                                            beta = Math.Round(beta, 7)
                                            gamma = Math.Round(gamma, 7)
                                            ' In this branch, a beta outside (0, 1) records
                                            ' nothing, and the loop moves on to the next side.
                                            If og Then
                                                If beta > 0 AndAlso beta < 1 Then
                                                    If xg Then
                                                        ' gamma is taken from another axis where the edge
                                                        ' moves, and the remaining axis must agree to 7
                                                        ' decimals. A mismatch sets gamma to -1, so the
                                                        ' lines are treated as not meeting.
                                                        If Vlist.Y <> 0 Then
                                                            ' Continuing the example: gamma = (1 + 0.5 * 0 - 0)
                                                            ' / 2 = 0.5 and both Z values are 0, so the pair is
                                                            ' recorded.
                                                            gamma = (lineStart.Y + beta * vec2.Y - vertex0.Y) / (Vlist.Y)
                                                            If Math.Round(lineStart.Z + beta * vec2.Z, 7) <> Math.Round(vertex0.Z + gamma * Vlist.Z, 7) Then gamma = -1
                                                        Else
                                                            gamma = (lineStart.Z + beta * vec2.Z - vertex0.Z) / (Vlist.Z)
                                                            If Math.Round(lineStart.Y + beta * vec2.Y, 7) <> Math.Round(vertex0.Y + gamma * Vlist.Y, 7) Then gamma = -1
                                                        End If
                                                    ElseIf yg Then
                                                        If Vlist.X <> 0 Then
                                                            gamma = (lineStart.X + beta * vec2.X - vertex0.X) / (Vlist.X)
                                                            If Math.Round(lineStart.Z + beta * vec2.Z, 7) <> Math.Round(vertex0.Z + gamma * Vlist.Z, 7) Then gamma = -1
                                                        Else
                                                            gamma = (lineStart.Z + beta * vec2.Z - vertex0.Z) / (Vlist.Z)
                                                            If Math.Round(lineStart.X + beta * vec2.X, 7) <> Math.Round(vertex0.X + gamma * Vlist.X, 7) Then gamma = -1
                                                        End If
                                                    ElseIf zg Then
                                                        If Vlist.X <> 0 Then
                                                            gamma = (lineStart.X + beta * vec2.X - vertex0.X) / (Vlist.X)
                                                            If Math.Round(lineStart.Y + beta * vec2.Y, 7) <> Math.Round(vertex0.Y + gamma * Vlist.Y, 7) Then gamma = -1
                                                        Else
                                                            gamma = (lineStart.Y + beta * vec2.Y - vertex0.Y) / (Vlist.Y)
                                                            If Math.Round(lineStart.X + beta * vec2.X, 7) <> Math.Round(vertex0.X + gamma * Vlist.X, 7) Then gamma = -1
                                                        End If
                                                    End If
                                                    If gamma > 0 AndAlso gamma < 1 Then
                                                        results.Add("B" & bodyIndex.ToString & "F" & fIndex.ToString & "E" & edgeIndex.ToString)
                                                        resultsCount += 1
                                                        Exit For
                                                    Else
                                                        Continue For
                                                    End If
                                                End If
                                            Else
                                                ' In the sg case gamma is already known, and beta is
                                                ' found the same way from the side's direction, with
                                                ' beta set to -1 on a mismatch.
                                                If gamma > 0 AndAlso gamma < 1 Then
                                                    If xg Then
                                                        If vec2.Y <> 0 Then
                                                            beta = (vertex0.Y + gamma * Vlist.Y - lineStart.Y) / (vec2.Y)
                                                            If Math.Round(lineStart.Z + beta * vec2.Z, 7) <> Math.Round(vertex0.Z + gamma * Vlist.Z, 7) Then beta = -1
                                                        Else
                                                            beta = (vertex0.Z + gamma * Vlist.Z - lineStart.Z) / (vec2.Z)
                                                            If Math.Round(lineStart.Y + beta * vec2.Y, 7) <> Math.Round(vertex0.Y + gamma * Vlist.Y, 7) Then beta = -1
                                                        End If
                                                    ElseIf yg Then
                                                        If vec2.X <> 0 Then
                                                            beta = (vertex0.X + gamma * Vlist.X - lineStart.X) / (vec2.X)
                                                            If Math.Round(lineStart.Z + beta * vec2.Z, 7) <> Math.Round(vertex0.Z + gamma * Vlist.Z, 7) Then beta = -1
                                                        Else
                                                            beta = (vertex0.Z + gamma * Vlist.Z - lineStart.Z) / (vec2.Z)
                                                            If Math.Round(lineStart.X + beta * vec2.X, 7) <> Math.Round(vertex0.X + gamma * Vlist.X, 7) Then beta = -1
                                                        End If
                                                    ElseIf zg Then
                                                        If vec2.X <> 0 Then
                                                            beta = (vertex0.X + gamma * Vlist.X - lineStart.X) / (vec2.X)
                                                            If Math.Round(lineStart.Y + beta * vec2.Y, 7) <> Math.Round(vertex0.Y + gamma * Vlist.Y, 7) Then beta = -1
                                                        Else
                                                            beta = (vertex0.Y + gamma * Vlist.Y - lineStart.Y) / (vec2.Y)
                                                            If Math.Round(lineStart.X + beta * vec2.X, 7) <> Math.Round(vertex0.X + gamma * Vlist.X, 7) Then beta = -1
                                                        End If
                                                    End If
                                                    ' A beta outside (0, 1) here also moves on to the
                                                    ' next side without recording anything.
                                                    If beta > 0 AndAlso beta < 1 Then
                                                        results.Add("B" & bodyIndex.ToString & "F" & fIndex.ToString & "E" & edgeIndex.ToString)
                                                        resultsCount += 1
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next 'For edge
                                End If 'Denom 'If triangle is comprised of edge, check all edge alignments just incase some edges are unused.
                            End With
                        End If
                    Next 'For feature
                End If 'Check that body is visible.
            Next 'For Edge
        Catch ex As Exception
        End Try

        ' Because the Catch is empty, an exception ends the scan where it happened, and the hits
        ' found before it are still returned.
        If results.Count > 0 Then
            ReDim FinalResults(results.Count - 1)
            results.CopyTo(FinalResults)
            Return FinalResults
        Else
            ' When no overlap is found, callers receive Nothing, not an empty array.
            Return Nothing
        End If

    End Function

#End Region

End Class

End Namespace

' Edits the mesh held in the Edges, Vertices and Bodies arrays: it splits edges that more than two
' facets share, flags edges no facet references, and moves, scales or rotates the vertices of one
' body. EdgeNudge needs AssociateEdges to fill each edge's AssocBody and AssocFeats, and it uses
' TrianglesIntersect to test each candidate split. Unless told not to, the transform methods call
' AssociateVertices first. They then pick vertices by the body index at the start of their UsedBy
' data, change Location in place and call RefreshDisplayData for that body.
Imports System.Windows.Media.Media3D

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns how many over-shared edges were split so that no two of their facets intersect, or 0
    ''' when no edge is listed by more than two facets. Each such edge gets a copy offset slightly
    ''' along the average normal of its facets. Facets are then moved between the old and new edge
    ''' until an assignment without intersections is found.
    ''' </summary>
    Private Function EdgeNudge() As Integer

        AssociateEdges()

        ' The F suffix makes this a Single literal widened to Double, so the offset is close to
        ' 1e-5 but not exactly that value.
        Dim Tolerance As Double = 0.00001F
        Dim BadEdges As New List(Of Integer)
        Dim NumEdges As Integer
        ' NumFacets(e) counts how many facets, across all bodies, list edge e. It grows if a facet
        ' names an index past the end of Edges.
        Dim NumFacets(Edges.Length - 1) As Integer
        Dim Bad As Boolean
        Dim i, j, k As Integer, n As Integer, m As Integer
        Dim q As Integer
        Dim EdgeAvg As Vector3D
        Dim NewEdge As Integer, NewVert1, NewVert2 As Integer

        For i = 0 To Bodies.Length - 1
            For j = 0 To Bodies(i).Feature.Length - 1
                For k = 0 To Bodies(i).Feature(j).Edge.Length - 1
                    m = Bodies(i).Feature(j).Edge(k)
                    If m > NumFacets.Length - 1 Then
                        ReDim Preserve NumFacets(m)
                    End If
                    NumFacets(m) += 1
                Next
            Next
        Next

        Bad = False

        For i = 0 To NumFacets.Length - 1
            ' Only an edge listed by three or more facets is treated as needing a split.
            If NumFacets(i) > 2 Then
                BadEdges.Add(i)
                Bad = True
            End If
        Next

        If Bad = False Then
            Return 0
        End If

        For i = 0 To BadEdges.Count - 1

            n = BadEdges(i)

            With Edges(n)

                ' Averages the normals of the facets tied to this edge; the new copy is pushed
                ' along this direction.
                EdgeAvg = New Vector3D
                For j = 0 To .AssocFeats.Count - 1
                    EdgeAvg += Bodies(.AssocBody).Feature(.AssocFeats(j)).Normal
                Next
                EdgeAvg /= .AssocFeats.Count

            End With

            ' Appends one edge and two vertices. The new vertices are the original endpoints
            ' shifted by Tolerance times EdgeAvg, so the copy runs parallel to the old edge.
            NewEdge = Edges.Length
            ReDim Preserve Edges(NewEdge)
            NewVert1 = Vertices.Length
            NewVert2 = NewVert1 + 1
            ReDim Preserve Vertices(NewVert2)

            Vertices(NewVert1).Location = Vertices(Edges(n).P(0)).Location + Tolerance * EdgeAvg
            Vertices(NewVert2).Location = Vertices(Edges(n).P(1)).Location + Tolerance * EdgeAvg

            ReDim Edges(NewEdge).P(1)
            Edges(NewEdge).P(0) = NewVert1
            Edges(NewEdge).P(1) = NewVert2

            'Create Array to hold the faces associated with the edge
            With Edges(BadEdges(i))
                Dim Faces(.AssocFeats.Count - 1) As Integer
                Dim Indexes() As Integer

                For k = 0 To .AssocFeats.Count - 1
                    Faces(k) = .AssocFeats(k)
                Next

                ' Indexes(k) records where in facet Faces(k)'s Edge array the edge n sits, so that
                ' slot can be switched between n and NewEdge. If n appears more than once the last
                ' slot wins; if it is absent the slot stays 0.
                ReDim Indexes(Faces.Length - 1)
                For k = 0 To Faces.Length - 1
                    With Bodies(.AssocBody).Feature(Faces(k))

                        For m = 0 To .Edge.Length - 1
                            If .Edge(m) = n Then
                                Indexes(k) = m
                            End If
                        Next

                    End With
                Next

                Dim Flips(Faces.Length - 1) As Boolean

                ' The bits of m choose the old or new edge for each facet. With 3 facets m runs 0
                ' to 7, and m = 5 (binary 101) gives Flips = True, False, True, which moves facets
                ' 0 and 2 to NewEdge. m = 0 keeps every facet on the original edge.
                For m = 0 To CInt(2 ^ Faces.Length) - 1

                    For k = 0 To Flips.Length - 1
                        If (m \ CInt(2 ^ k)) Mod 2 = 0 Then
                            Flips(k) = False
                        Else
                            Flips(k) = True
                        End If
                    Next
                    For k = 0 To Faces.Length - 1
                        If Flips(k) Then
                            Bodies(.AssocBody).Feature(Faces(k)).Edge(Indexes(k)) = NewEdge
                        Else
                            Bodies(.AssocBody).Feature(Faces(k)).Edge(Indexes(k)) = n
                        End If
                    Next

                    ' The first assignment with no intersecting pair is kept and counted. If none
                    ' passes, the facets are left on NewEdge from the last try and the edge isn't
                    ' counted.
                    Bad = False
                    For k = 0 To Faces.Length - 1
                        For q = k + 1 To Faces.Length - 1
                            If TrianglesIntersect(.AssocBody, New Integer() {Faces(k), Faces(q)}) Then
                                Bad = True
                                Exit For
                            End If
                        Next
                    Next
                    If Bad = False Then
                        NumEdges += 1
                        Exit For
                    End If
                Next

            End With

        Next

        Return NumEdges

    End Function

    ''' <summary>
    ''' Tests two triangular faces of one body. Each face's three edges should span three
    ''' distinct vertices; only the first three distinct vertices found are used.
    ''' </summary>
    Private Function TrianglesIntersect(ByVal body As Integer, ByVal Facets() As Integer) As Boolean
        ' Returns False when the triangles are shown to be apart, either because facet 0 lies
        ' wholly on one side of facet 1's plane or because their spans along the planes' meeting
        ' line don't overlap; otherwise it returns True.
        Dim eq(5), d2 As Double
        Dim Normal As Vector3D
        Dim Verts(5) As Integer
        Dim Pt As Point3D
        Dim i, k As Integer
        Dim Facet1(2), Facet2(2) As Integer

        ' -1 marks an empty slot so Contains can tell a stored vertex index from an unused slot.
        For i = 0 To 2
            Facet1(i) = -1
            Facet2(i) = -1
        Next i

        With Bodies(body).Feature(Facets(0))
            For i = 0 To 2
                Verts(2 * i) = Edges(.Edge(i)).P(0)
                Verts(2 * i + 1) = Edges(.Edge(i)).P(1)
            Next i
            ' Keeps the first three distinct endpoints out of the face's six. For example, edges
            ' (4,7),(7,9),(9,4) give Facet1 = 4,7,9.
            For i = 0 To 5
                If k <= 2 AndAlso Not Facet1.Contains(Verts(i)) Then
                    Facet1(k) = Verts(i)
                    k += 1
                End If
            Next i
        End With


        With Bodies(body).Feature(Facets(1))

            For i = 0 To 2
                Verts(2 * i) = Edges(.Edge(i)).P(0)
                Verts(2 * i + 1) = Edges(.Edge(i)).P(1)
            Next i
            ' k must restart here; for the first face it begins at its default of 0.
            k = 0
            For i = 0 To 5
                If k <= 2 AndAlso Not Facet2.Contains(Verts(i)) Then
                    Facet2(k) = Verts(i)
                    k += 1
                End If
            Next i

        End With

        With Bodies(body).Feature(Facets(1))

            ' Facet 1's plane passes through the first endpoint of its first edge, with the
            ' facet's stored normal.
            Pt = Vertices(Edges(.Edge(0)).P(0)).Location
            Normal = .Normal

        End With

        'ax + by + cz + d = 0
        '(x-x0)A + (y-y0)B + (z-z0)C = 0
        'Ax -x0*A + By -y0*B + Cz -z0*C = 0
        'x0*A = -D
        'y0*B = -E
        'z0*C = -F

        Dim A, B, C, D, E, F As Double
        A = Normal.X
        D = -Pt.X * A
        B = Normal.Y
        E = -Pt.Y * B
        C = Normal.Z
        F = -Pt.Z * C
        ' d2 is -(A*x0 + B*y0 + C*z0), so each eq value below is the signed distance to facet 1's
        ' plane, scaled by the normal's length.
        d2 = D + E + F

        With Bodies(body).Feature(Facets(0))

            Pt = Vertices(Facet1(0)).Location
            eq(0) = A * Pt.X + B * Pt.Y + C * Pt.Z + d2
            Pt = Vertices(Facet1(1)).Location
            eq(1) = A * Pt.X + B * Pt.Y + C * Pt.Z + d2
            Pt = Vertices(Facet1(2)).Location
            eq(2) = A * Pt.X + B * Pt.Y + C * Pt.Z + d2

        End With

        ' All three values of one strict sign return False. For example, 0.2, 0.5, 0.1 returns
        ' False, while 0.2, -0.1, 0.3, or any zero value, goes on to the interval test.
        If (eq(0) > 0 AndAlso eq(1) > 0 AndAlso eq(2) > 0) OrElse _
           (eq(0) < 0 AndAlso eq(1) < 0 AndAlso eq(2) < 0) Then 'All same side

            Return False

        Else

            Dim ProjectionVector As Vector3D

            '1. Project the Points of the face onto a line that is perpendicular to this face.
            ProjectionVector = Vector3D.CrossProduct(Bodies(body).Feature(Facets(0)).Normal, Bodies(body).Feature(Facets(1)).Normal)
            Dim FacetPts(5) As Point3D

            'Project Plane1

            Dim Proj1(2), Proj2(2) As Double

            For i = 0 To 2

                Proj1(i) = Vector3D.DotProduct(ProjectionVector, CVector3d(Vertices(Facet1(i)).Location))

            Next

            'Project Plane2

            For i = 0 To 2

                Proj2(i) = Vector3D.DotProduct(ProjectionVector, CVector3d(Vertices(Facet2(i)).Location))

            Next

            ' After sorting, index 0 holds each span's minimum and index 2 its maximum. For spans
            ' 1..3 and 4..6, Proj2(0) = 4 > Proj1(2) = 3, so the method returns False.
            Array.Sort(Proj1)
            Array.Sort(Proj2)

            If Proj1(2) > Proj2(2) AndAlso Proj1(0) > Proj2(2) Then

                Return False

            ElseIf Proj2(2) > Proj1(2) AndAlso Proj2(0) > Proj1(2) Then

                Return False

            End If

            Return True

        End If

    End Function

    ''' <summary>
    ''' Copies the components into a vector so a location can be passed to DotProduct.
    ''' </summary>
    Private Function CVector3d(ByVal pt As Point3D) As Vector3D

        Return New Vector3D(pt.X, pt.Y, pt.Z)

    End Function

    Private Function CPoint3d(ByVal vct As Vector3D) As Point3D

        Return New Point3D(vct.X, vct.Y, vct.Z)

    End Function

    ''' <summary>
    ''' Clears UseEdge on each edge that no facet in any body lists and returns how many there were.
    ''' Listed edges keep their current UseEdge value.
    ''' </summary>
    Private Function MarkUnusedEdges() As Integer

        Dim i, j, k, m As Integer
        Dim EdgeCount(Edges.Length - 1) As Integer
        Dim UnusedCount As Integer

        For i = 0 To Bodies.Length - 1
            For j = 0 To Bodies(i).Feature.Length - 1
                For k = 0 To Bodies(i).Feature(j).Edge.Length - 1
                    m = Bodies(i).Feature(j).Edge(k)
                    If m > EdgeCount.Length - 1 Then
                        ReDim Preserve EdgeCount(m)
                    End If
                    EdgeCount(m) += 1
                Next
            Next
        Next

        UnusedCount = 0

        For i = 0 To EdgeCount.Length - 1

            If EdgeCount(i) = 0 Then
                Edges(i).UseEdge = False
                UnusedCount += 1
            End If

        Next

        Return UnusedCount

    End Function

    Private Sub UpdateBodySolidInformation()
        Dim i As Integer

        For i = 0 To Bodies.Length - 1

            Bodies(i).Refresh()

        Next

    End Sub

    ''' <summary>
    ''' Moves by TranslateVector each used vertex whose UsedBy(0) starts with BodyNum, then
    ''' refreshes that body's display. Passing False for RefreshAssociation reuses the existing
    ''' UsedBy data, which must then already match the mesh.
    ''' </summary>
    Private Sub TranslateBody(ByRef BodyNum As Integer, ByRef TranslateVector As Vector3D, Optional RefreshAssociation As Boolean = True)

        Dim i As Integer

        If RefreshAssociation Then
            AssociateVertices()
        End If

        For i = 0 To Vertices.Length - 1

            With Vertices(i)

                If .VertUsed Then
                    ' A vertex shared by several bodies moves only with the body whose index comes
                    ' first in UsedBy(0).
                    If CType(.UsedBy(0), Integer())(0) = BodyNum Then
                        .Location += TranslateVector
                    End If
                End If

            End With

        Next i

        RefreshDisplayData(BodyNum, False)

    End Sub

    ''' <summary>
    ''' Scales each axis separately about CenterPoint. For example, center (1,0,0), vertex (3,2,0)
    ''' and ScaleVector (2,0.5,1) give offset (2,2,0) and new location (5,1,0).
    ''' </summary>
    Private Sub ScaleBody(ByRef BodyNum As Integer, ByRef ScaleVector As Vector3D, ByRef CenterPoint As Point3D, _
                          Optional RefreshAssociation As Boolean = True)
        Dim VertVect As Vector3D
        Dim i As Integer

        If RefreshAssociation Then
            AssociateVertices()
        End If

        For i = 0 To Vertices.Length - 1

            With Vertices(i)

                If .VertUsed Then
                    If CType(.UsedBy(0), Integer())(0) = BodyNum Then
                        VertVect = .Location - CenterPoint
                        .Location = New Point3D(CenterPoint.X + VertVect.X * ScaleVector.X, _
                                                CenterPoint.Y + VertVect.Y * ScaleVector.Y, _
                                                CenterPoint.Z + VertVect.Z * ScaleVector.Z)
                    End If
                End If

            End With

        Next i

        RefreshDisplayData(BodyNum, False)

    End Sub

    Private Sub RotateBody(ByRef BodyNum As Integer, RotateVector As Vector3D, ByRef CenterPoint As Point3D, Optional RefreshAssociation As Boolean = True)
        Dim matrix As Matrix3D
        Dim i As Integer
        Dim q1, q2, q3 As Quaternion

        If RefreshAssociation Then
            AssociateVertices()
        End If

        ' The WPF Quaternion constructor takes its angle in degrees, so RotateVector's components
        ' are degrees about X, Y and Z.
        q1 = New Quaternion(New Vector3D(1, 0, 0), RotateVector.X)
        q2 = New Quaternion(New Vector3D(0, 1, 0), RotateVector.Y)
        q3 = New Quaternion(New Vector3D(0, 0, 1), RotateVector.Z)

        Dim OutputQuaternion As Quaternion

        OutputQuaternion = New Quaternion

        ' Quaternion multiplication doesn't commute, so changing the X, Y, Z order changes the
        ' result whenever more than one angle is non-zero.
        OutputQuaternion = Quaternion.Multiply(q1, q2)
        OutputQuaternion = Quaternion.Multiply(OutputQuaternion, q3)

        matrix = Matrix3D.Identity
        ' RotateAt makes the matrix turn points around CenterPoint rather than the origin.
        matrix.RotateAt(OutputQuaternion, CenterPoint)

        For i = 0 To Vertices.Length - 1

            With Vertices(i)

                If .VertUsed Then
                    If CType(.UsedBy(0), Integer())(0) = BodyNum Then
                        .Location = Point3D.Multiply(.Location, matrix)
                    End If
                End If

            End With

        Next i

        RefreshDisplayData(BodyNum, False)

    End Sub

End Class

' Checks and repairs solid elements in the shared VolMesh. CheckElement accepts an element only
' when each tested vertex, and optionally the stored centroid, lies strictly on the negative side
' of its face planes. The two Fix routines try vertex reorderings or a single vertex nudge until
' that check passes, and report success per element. CollapseElementVertices instead merges each
' listed element's vertices into one vertex and then renumbers. CheckElement, FindVolVertexUseBy
' and the Fix routines use VIndices directly as VolMesh.Vertex positions, while
' CollapseElementVertices subtracts 1, so the two offset routines shift every index between these
' forms and CheckVertexIndexZeroBased tells which form is current.
Imports InStep.moduleLANG
Imports InStep.eRenumberMethod
Imports InStep.eCore
Partial Class f
    Inherits System.Windows.Window

    '*****************************************************************************************
    'Offsets each vertex index.
    '*****************************************************************************************
    Private Sub OffsetVertexIndicesToZero()

        ' Shifts every stored index down by one in place, turning one-based connectivity into
        ' direct VolMesh.Vertex positions; elements with no VIndices are skipped. Nothing records
        ' the current form, so running it twice subtracts 2.
        For i As Integer = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(i)
                If .VIndices IsNot Nothing Then
                    For n As Integer = 0 To .VIndices.Length - 1
                        .VIndices(n) -= 1
                    Next
                End If
            End With
        Next
    End Sub

    '*****************************************************************************************
    'Offsets each vertex index.
    '*****************************************************************************************
    Private Sub OffsetVertexIndicesToOne()

        ' Inverse of the shift above: adds one to every index, so position 0 becomes index 1,
        ' again with no check of the current form.
        For i As Integer = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(i)
                If .VIndices IsNot Nothing Then
                    For n As Integer = 0 To .VIndices.Length - 1
                        .VIndices(n) += 1
                    Next
                End If
            End With
        Next
    End Sub

    '*****************************************************************************************
    'Checks whether any element has a vertex index equal to 0.
    '*****************************************************************************************
    Private Function CheckVertexIndexZeroBased() As Boolean

        ' Returns True at the first 0 found in any element; one-based indices never contain 0, so
        ' a hit means the zero-based form. A zero-based mesh whose elements never reference vertex
        ' 0 reads as one-based.
        Dim foundzero As Boolean = False

        For i As Integer = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(i)
                If .VIndices IsNot Nothing Then
                    For i2 = 0 To .VIndices.Length - 1
                        If .VIndices(i2) = 0 Then
                            foundzero = True
                            Return foundzero
                        End If
                    Next
                End If
            End With
        Next

        ' Reached when no element holds a 0, which includes an empty element array or every
        ' VIndices being Nothing.
        Return foundzero

    End Function

    '****************************************************************************************
    'For each vertex, find if used in an element
    '****************************************************************************************
    Private Sub FindVolVertexUseBy()

        ' Indices are used directly as array positions below, so VIndices must be zero-based when
        ' this runs.
        If VolMesh Is Nothing OrElse VolMesh.Vertex Is Nothing OrElse VolMesh.Element Is Nothing Then
            Exit Sub
        End If

        For n As Integer = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(n)
                If .VIndices IsNot Nothing Then
                    For p As Integer = 0 To .VIndices.Length - 1
                        ' The first reference creates the list and later ones append. Example:
                        ' vertex 4 used by elements 0 and 2 ends with UsedBy = {0, 2}. An element
                        ' listing a vertex twice appears twice, and a second run without
                        ' RemoveVolVertexUseBy appends again.
                        If VolMesh.Vertex(.VIndices(p)).UsedBy Is Nothing Then
                            Dim EL As New List(Of Integer)
                            EL.Add(n)
                            VolMesh.Vertex(.VIndices(p)).UsedBy = EL
                        Else
                            ' UsedBy is cast back to the List(Of Integer) created above before
                            ' appending.
                            CType(VolMesh.Vertex(.VIndices(p)).UsedBy, List(Of Integer)).Add(n)
                        End If
                    Next
                End If
            End With
        Next

    End Sub

    '*****************************************************************************************
    'Remove UsedBy property on each vertex.
    '*****************************************************************************************
    Private Sub RemoveVolVertexUseBy()

        ' Clearing every vertex lets FindVolVertexUseBy start again from empty lists.
        If VolMesh Is Nothing OrElse VolMesh.Vertex Is Nothing Then Exit Sub
        For i = 0 To VolMesh.Vertex.Length - 1
            VolMesh.Vertex(i).UsedBy = Nothing
        Next

    End Sub

    '****************************************************************************************
    'CheckElement checks elements after smoothing. If the new Element location is invalid, the
    'calling function will revert to original location.
    'If the centroid lies outside any checked face plane, then fails also.
    '****************************************************************************************
    Private Function CheckElement(ByRef Element As Elements, _
                                  CheckCentroid As Boolean, _
                                  CheckFullPlane As Boolean) As Boolean

        ' Elements with no connectivity are accepted as valid.
        If Element.VIndices Is Nothing Then Return True

        ' Each face becomes a Plane through three vertex positions in a fixed winding, and the
        ' other vertices must give a negative Plane.Distance. Zero counts as failure, so a vertex
        ' lying on a face plane (a flat or collapsed element) is rejected. Trailing notes number
        ' positions from 1, and types without a case fall through to the final Return True.
        Select Case Element.Type
            ' Surface types have no volume to test and always pass.
            Case modMeshClasses.Elements.eType.Tri3, modMeshClasses.Elements.eType.Tri6 'Quad(Planar), Quad ShellBody
                Return True
            Case modMeshClasses.Elements.eType.Quad4, modMeshClasses.Elements.eType.Quad8 'Tri(Planar), Tri ShellBody
                Return True
            Case modMeshClasses.Elements.eType.Tetra4, modMeshClasses.Elements.eType.Tetra10 'Tet, Tet10
                ' Only positions 0 to 3 are read, so Tetra10 midside nodes play no part; each face
                ' is tested against the one vertex not on it.
                Dim CheckP1 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(1)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(3)).Loc) '1,2,4
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(2)).Loc, CheckP1) >= 0 Then Return False

                Dim CheckP2 As New Plane(VolMesh.Vertex(Element.VIndices(1)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(2)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(3)).Loc) '2,3,4
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(0)).Loc, CheckP2) >= 0 Then Return False

                Dim CheckP3 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(3)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(2)).Loc) '1,4,3
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(1)).Loc, CheckP3) >= 0 Then Return False

                Dim CheckP4 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(2)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(1)).Loc) '1,3,2
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(3)).Loc, CheckP4) >= 0 Then Return False

                ' Centroid tests run only when requested and when a centroid is stored; otherwise
                ' they are skipped without failing.
                If CheckCentroid Then
                    If Element.Centroid IsNot Nothing Then
                        If Plane.Distance(Element.Centroid, CheckP1) >= 0 OrElse _
                        Plane.Distance(Element.Centroid, CheckP2) >= 0 OrElse _
                        Plane.Distance(Element.Centroid, CheckP3) >= 0 OrElse _
                        Plane.Distance(Element.Centroid, CheckP4) >= 0 Then

                            Return False
                        End If
                    End If
                End If

            Case modMeshClasses.Elements.eType.Pyramid5, modMeshClasses.Elements.eType.Pyramid13 'Pyramid, Pyramid13
                ' Each side triangle runs through the apex (position 5) and is tested against the
                ' two base vertices it does not contain.
                Dim CheckP1 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(1)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(4)).Loc) '1,2,5
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(2)).Loc, CheckP1) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(3)).Loc, CheckP1) >= 0 Then
                    Return False
                End If

                Dim CheckP2 As New Plane(VolMesh.Vertex(Element.VIndices(1)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(2)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(4)).Loc) '2,3,5
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(0)).Loc, CheckP2) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(3)).Loc, CheckP2) >= 0 Then
                    Return False
                End If

                Dim CheckP3 As New Plane(VolMesh.Vertex(Element.VIndices(2)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(3)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(4)).Loc) '3,4,5
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(0)).Loc, CheckP3) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(1)).Loc, CheckP3) >= 0 Then
                    Return False
                End If

                Dim CheckP4 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(4)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(3)).Loc) '1,5,4
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(1)).Loc, CheckP4) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(2)).Loc, CheckP4) >= 0 Then
                    Return False
                End If

                ' The quad base is split along the 1–3 diagonal. This half is always tested
                ' against the apex, and the other half only with CheckFullPlane, so a non-planar
                ' base is judged on one or both triangles.
                Dim CheckP5 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(3)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(2)).Loc) '1,4,3
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(4)).Loc, CheckP5) >= 0 Then
                    Return False
                End If

                If CheckFullPlane Then
                    Dim CheckP6 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                       VolMesh.Vertex(Element.VIndices(2)).Loc, _
                                       VolMesh.Vertex(Element.VIndices(1)).Loc) '1,3,2
                    If Plane.Distance(VolMesh.Vertex(Element.VIndices(4)).Loc, CheckP6) >= 0 Then
                        Return False
                    End If

                    If CheckCentroid AndAlso Element.Centroid IsNot Nothing Then
                        If Plane.Distance(Element.Centroid, CheckP6) >= 0 Then
                            Return False
                        End If
                    End If

                End If

                ' The centroid must also lie inside the five planes that are always built.
                If CheckCentroid Then
                    If Element.Centroid IsNot Nothing Then
                        If Plane.Distance(Element.Centroid, CheckP1) >= 0 OrElse _
                        Plane.Distance(Element.Centroid, CheckP2) >= 0 OrElse _
                        Plane.Distance(Element.Centroid, CheckP3) >= 0 OrElse _
                        Plane.Distance(Element.Centroid, CheckP4) >= 0 OrElse _
                        Plane.Distance(Element.Centroid, CheckP5) >= 0 Then

                            Return False
                        End If
                    End If
                End If

            Case modMeshClasses.Elements.eType.Wedge6, modMeshClasses.Elements.eType.Wedge15 'Prism (Wedge), Prism15
                ' Triangle 1,3,2 is tested against all three vertices of the opposite triangle.
                Dim CheckP1 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(2)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(1)).Loc) '1,3,2
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(3)).Loc, CheckP1) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(4)).Loc, CheckP1) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(5)).Loc, CheckP1) >= 0 Then
                    Return False
                End If

                ' Quad face 1-2-5-4 is split into 1,2,5 here and 1,5,4 below, with the second only
                ' under CheckFullPlane. Each half is tested against positions 3 and 6, which lie
                ' off that face.
                Dim CheckP2 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(1)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(4)).Loc) '1,2,5
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(2)).Loc, CheckP2) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(5)).Loc, CheckP2) >= 0 Then
                    Return False
                End If

                If CheckFullPlane Then
                    Dim CheckP3 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                       VolMesh.Vertex(Element.VIndices(4)).Loc, _
                                       VolMesh.Vertex(Element.VIndices(3)).Loc) '1,5,4
                    If Plane.Distance(VolMesh.Vertex(Element.VIndices(2)).Loc, CheckP3) >= 0 OrElse _
                          Plane.Distance(VolMesh.Vertex(Element.VIndices(5)).Loc, CheckP3) >= 0 Then
                        Return False
                    End If

                    If CheckCentroid AndAlso Element.Centroid IsNot Nothing Then
                        If Plane.Distance(Element.Centroid, CheckP3) >= 0 Then
                            Return False
                        End If
                    End If
                End If

                ' Quad faces 2-3-6-5 and 1-4-6-3 are tested only against the centroid: one
                ' triangle each by default, both halves with CheckFullPlane. With no stored
                ' centroid they are not tested.
                If CheckCentroid Then
                    If Element.Centroid IsNot Nothing Then
                        If Plane.Distance(Element.Centroid, CheckP1) >= 0 OrElse _
                        Plane.Distance(Element.Centroid, CheckP2) >= 0 Then
                            Return False
                        End If

                        Dim CheckP4 As New Plane(VolMesh.Vertex(Element.VIndices(1)).Loc, _
                                        VolMesh.Vertex(Element.VIndices(2)).Loc, _
                                        VolMesh.Vertex(Element.VIndices(5)).Loc) '2,3,6
                        If Plane.Distance(Element.Centroid, CheckP4) >= 0 Then
                            Return False
                        End If

                        If CheckFullPlane Then
                            Dim CheckP5 As New Plane(VolMesh.Vertex(Element.VIndices(1)).Loc, _
                                  VolMesh.Vertex(Element.VIndices(5)).Loc, _
                                  VolMesh.Vertex(Element.VIndices(4)).Loc) '2,6,5
                            If Plane.Distance(Element.Centroid, CheckP5) >= 0 Then
                                Return False
                            End If
                        End If

                        Dim CheckP6 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                           VolMesh.Vertex(Element.VIndices(3)).Loc, _
                                           VolMesh.Vertex(Element.VIndices(5)).Loc) '1,4,6
                        If Plane.Distance(Element.Centroid, CheckP6) >= 0 Then
                            Return False
                        End If

                        If CheckFullPlane Then
                            Dim CheckP7 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                               VolMesh.Vertex(Element.VIndices(5)).Loc, _
                                               VolMesh.Vertex(Element.VIndices(2)).Loc) '1,6,3
                            If Plane.Distance(Element.Centroid, CheckP7) >= 0 Then
                                Return False
                            End If
                        End If

                    End If
                End If

            Case modMeshClasses.Elements.eType.Hex8, modMeshClasses.Elements.eType.Hex20 'Brick, Brick20
                ' Quad faces 1-4-3-2, 1-2-6-5 and 2-3-7-6 are tested, each against the four
                ' vertices off it. The first triangle of each is always checked, the second only
                ' with CheckFullPlane; for example, plane 1,4,3 must have positions 5 to 8 all on
                ' its negative side.
                Dim CheckP1 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(3)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(2)).Loc) '1,4,3
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(4)).Loc, CheckP1) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(5)).Loc, CheckP1) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(6)).Loc, CheckP1) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(7)).Loc, CheckP1) >= 0 Then
                    Return False
                End If

                If CheckFullPlane Then
                    Dim CheckP2 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                       VolMesh.Vertex(Element.VIndices(2)).Loc, _
                                       VolMesh.Vertex(Element.VIndices(1)).Loc) '1,3,2
                    If Plane.Distance(VolMesh.Vertex(Element.VIndices(4)).Loc, CheckP2) >= 0 OrElse _
                    Plane.Distance(VolMesh.Vertex(Element.VIndices(5)).Loc, CheckP2) >= 0 OrElse _
                    Plane.Distance(VolMesh.Vertex(Element.VIndices(6)).Loc, CheckP2) >= 0 OrElse _
                    Plane.Distance(VolMesh.Vertex(Element.VIndices(7)).Loc, CheckP2) >= 0 Then
                        Return False
                    End If

                    If CheckCentroid AndAlso Element.Centroid IsNot Nothing Then
                        If Plane.Distance(Element.Centroid, CheckP2) >= 0 Then
                            Return False
                        End If
                    End If
                End If

                Dim CheckP3 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(1)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(5)).Loc) '1,2,6
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(2)).Loc, CheckP3) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(3)).Loc, CheckP3) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(6)).Loc, CheckP3) >= 0 OrElse _
                Plane.Distance(VolMesh.Vertex(Element.VIndices(7)).Loc, CheckP3) >= 0 Then
                    Return False
                End If

                If CheckFullPlane Then
                    Dim CheckP4 As New Plane(VolMesh.Vertex(Element.VIndices(0)).Loc, _
                                       VolMesh.Vertex(Element.VIndices(5)).Loc, _
                                       VolMesh.Vertex(Element.VIndices(4)).Loc) '1,6,5
                    If Plane.Distance(VolMesh.Vertex(Element.VIndices(2)).Loc, CheckP4) >= 0 OrElse _
                 Plane.Distance(VolMesh.Vertex(Element.VIndices(3)).Loc, CheckP4) >= 0 OrElse _
                 Plane.Distance(VolMesh.Vertex(Element.VIndices(6)).Loc, CheckP4) >= 0 OrElse _
                 Plane.Distance(VolMesh.Vertex(Element.VIndices(7)).Loc, CheckP4) >= 0 Then
                        Return False
                    End If

                    If CheckCentroid AndAlso Element.Centroid IsNot Nothing Then
                        If Plane.Distance(Element.Centroid, CheckP4) >= 0 Then
                            Return False
                        End If
                    End If
                End If

                Dim CheckP5 As New Plane(VolMesh.Vertex(Element.VIndices(1)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(2)).Loc, _
                                   VolMesh.Vertex(Element.VIndices(6)).Loc) '2,3,7
                If Plane.Distance(VolMesh.Vertex(Element.VIndices(0)).Loc, CheckP5) >= 0 OrElse _
                  Plane.Distance(VolMesh.Vertex(Element.VIndices(3)).Loc, CheckP5) >= 0 OrElse _
                  Plane.Distance(VolMesh.Vertex(Element.VIndices(4)).Loc, CheckP5) >= 0 OrElse _
                  Plane.Distance(VolMesh.Vertex(Element.VIndices(7)).Loc, CheckP5) >= 0 Then
                    Return False
                End If

                If CheckFullPlane Then
                    Dim CheckP6 As New Plane(VolMesh.Vertex(Element.VIndices(1)).Loc, _
                                       VolMesh.Vertex(Element.VIndices(6)).Loc, _
                                       VolMesh.Vertex(Element.VIndices(5)).Loc) '2,7,6
                    If Plane.Distance(VolMesh.Vertex(Element.VIndices(0)).Loc, CheckP6) >= 0 OrElse _
                        Plane.Distance(VolMesh.Vertex(Element.VIndices(3)).Loc, CheckP6) >= 0 OrElse _
                        Plane.Distance(VolMesh.Vertex(Element.VIndices(4)).Loc, CheckP6) >= 0 OrElse _
                        Plane.Distance(VolMesh.Vertex(Element.VIndices(7)).Loc, CheckP6) >= 0 Then
                        Return False
                    End If

                    If CheckCentroid AndAlso Element.Centroid IsNot Nothing Then
                        If Plane.Distance(Element.Centroid, CheckP6) >= 0 Then
                            Return False
                        End If
                    End If
                End If

                ' Centroid check against the always-built triangles; the second halves did their
                ' own centroid tests inside their CheckFullPlane blocks.
                If CheckCentroid Then
                    If Element.Centroid IsNot Nothing Then
                        If Plane.Distance(Element.Centroid, CheckP1) >= 0 OrElse _
                        Plane.Distance(Element.Centroid, CheckP3) >= 0 OrElse _
                        Plane.Distance(Element.Centroid, CheckP5) >= 0 Then

                            Return False
                        End If
                    End If
                End If

        End Select

        ' Reached by surface types, types with no case, and solids that pass every test.
        Return True

    End Function

    '*****************************************************************************************
    'CollapseElementVertices merges the vertices of each Element in ElementIndices into its
    'first vertex, placed at their midpoint.
    '*****************************************************************************************
    Private Sub CollapseElementVertices(ElementIndices As List(Of Integer))

        ' Keys are replaced vertices and values the vertices replacing them; a chain end is never
        ' a key, so lookups terminate at one kept vertex. Indices here are one-based, since each
        ' lookup subtracts 1.
        Dim d As New Dictionary(Of Integer, Integer) 'store replaced vertex with the first vertex of its Element
        Dim i1, n1, v1 As Integer
        Dim midpt As Point3Ds
        For i = 0 To ElementIndices.Count - 1
            ' The midpoint is the plain average over all positions, counting repeated indices each
            ' time. It uses current locations, so a vertex already moved by an earlier element
            ' contributes its moved location. Example: x values 0, 2, 4, 6 give x = 3.
            midpt = New Point3Ds(VolMesh.Vertex(VolMesh.Element(ElementIndices(i)).VIndices(0) - 1).Loc)
            Dim n As Integer = VolMesh.Element(ElementIndices(i)).VIndices.Length
            For n1 = 1 To n - 1
                Dim v As Point3Ds = VolMesh.Vertex(VolMesh.Element(ElementIndices(i)).VIndices(n1) - 1).Loc
                midpt.X += v.X
                midpt.Y += v.Y
                midpt.Z += v.Z
                v = Nothing
            Next
            midpt.X /= n
            midpt.Y /= n
            midpt.Z /= n

            With VolMesh.Element(ElementIndices(i))
                For n1 = 1 To .VIndices.Length - 1
                    ' Mappings are chained through their kept vertices, so a vertex shared by two
                    ' collapsed elements joins both groups. Each index is followed below to the
                    ' end of its chain.
                    Dim r0 As Integer = FindKeptVertex(d, .VIndices(0))
                    ' Both results are chain ends, so r1 cannot already be a key and Add cannot
                    ' throw; equal ends mean the two are already merged. Example: element A
                    ' {5,6,7} adds 6→5 and 7→5, then element B {7,8} finds end 5 for 7 and adds
                    ' 8→5.
                    Dim r1 As Integer = FindKeptVertex(d, .VIndices(n1))
                    If r1 <> r0 Then
                        d.Add(r1, r0)
                    End If
                Next
            End With

            ' The kept vertex takes this element's midpoint. A later listed element in the same
            ' group overwrites it; in the example, B's average of vertices 7 and 8 replaces A's
            ' midpoint at vertex 5.
            VolMesh.Vertex(FindKeptVertex(d, VolMesh.Element(ElementIndices(i)).VIndices(0)) - 1).Loc = New Point3Ds(midpt)

        Next

        'Change replaced vertices of all Element to the kept index
        For i1 = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(i1)
                If .VIndices IsNot Nothing Then
                    For n1 = 0 To .VIndices.Length - 1
                        ' The direct mapping is followed to its end because later merges may have
                        ' redirected it; indices not in d stay unchanged. This pass covers every
                        ' element, not only the collapsed ones.
                        If d.TryGetValue(.VIndices(n1), v1) Then
                            .VIndices(n1) = FindKeptVertex(d, v1)
                        End If
                    Next
                End If
            End With
        Next

        ' Called once, after every element refers only to kept vertices.
        ReorderVertexIDs(Nothing, Nothing, False)

        StatusUpdate(LANG.Translate("Done", ""), True)

    End Sub

    '*****************************************************************************************
    'Follows replaced vertices to the vertex that is finally kept.
    '*****************************************************************************************
    Private Function FindKeptVertex(d As Dictionary(Of Integer, Integer), v As Integer) As Integer
        ' Walks d until v is not a key. A vertex never replaced returns itself; with 8→5 and 7→5,
        ' input 8 returns 5.
        Dim nextV As Integer
        While d.TryGetValue(v, nextV)
            v = nextV
        End While
        Return v
    End Function

    '*****************************************************************************************
    'FixElementByPermutations tries different vertices ordering.
    'Returns list of booleans, True for Element successfully fixed. List 1:1 to ElementIndices.
    '*****************************************************************************************
    Private Function FixElementByPermutations(ElementIndices As List(Of Integer)) As List(Of Boolean)

        ' Centroids are generated only for the listed elements and before any reordering. Each
        ' permutation test copies that same centroid.
        Dim bv As New List(Of Boolean)
        For i = 0 To ElementIndices.Count - 1
            GenerateVolumeMeshCentroids(ElementIndices(i)) 'generate centroids of only these elements
        Next

        For i = 0 To ElementIndices.Count - 1

            Dim v As New VolMeshCheck
            ' The indices are cloned so the permutations come from a snapshot rather than the live
            ' element.
            Dim originalV() As Integer = CType(VolMesh.Element(ElementIndices(i)).VIndices.Clone, Integer())
            Dim InterationV As List(Of Integer()) = v.Permute(originalV)
            Dim success As Boolean = False
            Dim StoreE As New Elements

            For n As Integer = 0 To InterationV.Count - 1

                'create Element using current permutation of vertices
                StoreE = New Elements(VolMesh.Element(ElementIndices(i)))
                ' Each attempt works on a fresh copy, so a failing order never touches VolMesh.
                ' Both CheckElement flags are then set, giving the strictest test, and the first
                ' order in Permute's list that passes wins.
                StoreE.Centroid = New Point3Ds(VolMesh.Element(ElementIndices(i)).Centroid)
                StoreE.VIndices = CType(InterationV.Item(n).Clone, Integer())

                'check if *this* permutation of vertices is okay
                If CheckElement(StoreE, True, True) Then
                    success = True
                    Exit For
                End If

            Next

            ' bv(i) matches ElementIndices(i). On failure the element is left unchanged; StoreE
            ' then holds the last order tried and is discarded.
            bv.Add(success)
            'only now modify element if permutation successful
            If success Then VolMesh.Element(ElementIndices(i)) = StoreE.Clone

        Next

        ' Centroids are cleared for every listed element, whether it was fixed or not.
        For i = 0 To ElementIndices.Count - 1
            VolMesh.Element(ElementIndices(i)).Centroid = Nothing
        Next

        Return bv

    End Function


    '*****************************************************************************************
    'FixElementByVertexPush returns list of booleans; True for Element successfully pushed
    '*****************************************************************************************
    Private Function FixElementByVertexPush(ElementIndices As List(Of Integer), _
                                            PushDistance As Single) As List(Of Boolean)
        ' Tries pushing one vertex at a time in VIndices order. The first push that makes the
        ' element pass is kept and no later vertex is tried, so at most one vertex per element
        ' moves. VIndices must be zero-based here.
        Dim bv As New List(Of Boolean)

        For i = 0 To ElementIndices.Count - 1 'for each Element
            With VolMesh.Element(ElementIndices(i))
                Dim success As Boolean = False
                ' A failed push is undone before the next vertex is tried, so failed pushes do not
                ' add up. Centroid tests apply only if a centroid is already stored, since none is
                ' generated here. Any other element sharing the moved vertex changes too and is
                ' not checked here.
                For n = 0 To .VIndices.Length - 1 'for each node of that Element
                    'get current location
                    Dim OriginalV As Point3Ds = New Point3Ds(VolMesh.Vertex(.VIndices(n)).Loc)
                    'get normal from opposing face
                    Dim PushV As Vector3Ds = GetOpposingFaceNormal(VolMesh.Element(ElementIndices(i)), n)
                    ' Normalizing makes PushDistance the actual move length: with PushDistance 0.5
                    ' the vertex moves 0.5 units whatever the length of the returned normal.
                    PushV.Normalize()
                    'perturb vertex by PushDistance units (direction determined by GetOpposingFaceNormal)
                    VolMesh.Vertex(.VIndices(n)).Loc = Point3Ds.Add(VolMesh.Vertex(.VIndices(n)).Loc, _
                                                       Vector3Ds.Multiply(PushV, PushDistance))
                    'check Element
                    If CheckElement(VolMesh.Element(ElementIndices(i)), True, True) Then
                        ' Leaving the loop keeps this vertex at its pushed location.
                        success = True : Exit For
                    Else
                        'failed then reset this Element vertex location
                        VolMesh.Vertex(.VIndices(n)).Loc = OriginalV
                    End If
                Next
                bv.Add(success)
            End With
        Next

        Return bv

    End Function

End Class

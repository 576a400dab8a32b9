' Finds the boundary faces of a loaded finite element mesh and turns them into STL triangles or
' into shell elements. The one method writes every face of every element as a fixed-width string
' key and sorts the keys so that matching faces sit next to each other. It then keeps only the
' faces whose key occurs once. Each kept key is read back into 1-based vertex numbers plus a final
' order letter that sets the winding. The MeshAction argument then chooses between filling STL and
' rebuilding bodies from it, or replacing or extending VolMesh.Element with Quad4/Tri3 elements.
' Option Compare Text makes the string inequality tests below case-insensitive.
Option Compare Text
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Guid
Imports LogicNP

Partial Public Class f
    Inherits System.Windows.Window

#Region "Mesh Tools"
    ''' <summary>
    ''' Reads VolMesh.Element and VolMesh.Vertex and reports progress through StatusUpdate. With
    ''' ToSurface it overwrites STL and may set _SurfaceMeshLoaded. With Replace or Add it rewrites
    ''' or grows VolMesh.Element. The vertex list is never changed, so the new shell elements refer
    ''' to the existing vertex numbers.
    ''' </summary>
    Private Sub GetSurfacesFromMesh_CUR(Action As MeshAction)
        'NOTE: surfaces are ordered COUNTER-CLOCKWISE (CCW)!!!!
        If VolMesh.Element Is Nothing OrElse VolMesh.Element.Length < 2 Then
            MsgBox(LANG.Translate("This function requires a finite element mesh to be loaded"))
            Exit Sub
        End If

        StatusUpdate(LANG.Translate("Extracting Surface Data", "... "), False)

        ' Six is the largest face count any handled type produces (hexahedra), so this bound holds
        ' every key. For 1000 elements the array has 7001 slots, indices 0 to 7000.
        Dim Surfs(6 * VolMesh.Element.Length + 1000) As String
        Dim idx As Integer = 0
        For i = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(i)
                ' Elements with no vertex list, and element types not listed below, add no faces.
                If .VIndices IsNot Nothing Then
                    Select Case .Type
                        ' The quadratic variants (Tetra10, Pyramid13, Wedge15, Hex20) use the same
                        ' corner-only local index lists as their linear forms. Their faces are
                        ' therefore built from corner vertices alone.
                        Case modMeshClasses.Elements.eType.Tetra4, modMeshClasses.Elements.eType.Tetra10 'tetrahedra
                            Surfs(idx) = MeshFaceString({0, 2, 1}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({0, 1, 3}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({1, 2, 3}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({0, 3, 2}, i)
                            idx += 1

                        ' The square base is listed first, followed by four triangles that all
                        ' meet at local vertex 4, the apex.
                        Case modMeshClasses.Elements.eType.Pyramid5, modMeshClasses.Elements.eType.Pyramid13 'pyramids
                            Surfs(idx) = MeshFaceString({0, 3, 2, 1}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({0, 1, 4}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({1, 2, 4}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({2, 3, 4}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({3, 0, 4}, i)
                            idx += 1

                        ' Two triangular end caps come first (0-2-1 and 3-4-5), followed by the
                        ' three quadrilateral sides that join them.
                        Case modMeshClasses.Elements.eType.Wedge6, modMeshClasses.Elements.eType.Wedge15 'prisms
                            Surfs(idx) = MeshFaceString({0, 2, 1}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({3, 4, 5}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({0, 1, 4, 3}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({1, 2, 5, 4}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({2, 0, 3, 5}, i)
                            idx += 1

                        ' Faces 0-3-2-1 and 4-5-6-7 are opposite each other; the other four go
                        ' around the sides.
                        Case modMeshClasses.Elements.eType.Hex8, modMeshClasses.Elements.eType.Hex20 'hexahedra
                            Surfs(idx) = MeshFaceString({0, 3, 2, 1}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({0, 1, 5, 4}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({1, 2, 6, 5}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({2, 3, 7, 6}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({3, 0, 4, 7}, i)
                            idx += 1
                            Surfs(idx) = MeshFaceString({4, 5, 6, 7}, i)
                            idx += 1

                        ' Shell elements add their own single face. In a mesh that mixes shells
                        ' and solids, that face can pair up with a solid face and drop out; the
                        ' message at the empty-result check refers to this case.
                        Case modMeshClasses.Elements.eType.Quad4, modMeshClasses.Elements.eType.Quad8 'quadrangles
                            Surfs(idx) = MeshFaceString({0, 1, 2, 3}, i)
                            idx += 1

                        Case modMeshClasses.Elements.eType.Tri3, modMeshClasses.Elements.eType.Tri6 'triangles
                            Surfs(idx) = MeshFaceString({0, 1, 2}, i)
                            idx += 1
                    End Select
                End If
            End With
        Next
        ' Trims the buffer to the number of keys actually written, so the sort and the pairing
        ' loop see no empty slots.
        ReDim Preserve Surfs(idx - 1)

        ' Keys that agree in every character but the last differ only in their final letter. After
        ' sorting they sit next to each other, and that is what the pairing loop relies on.
        Array.Sort(Surfs)

        Dim UniqSurfs(Surfs.Length - 1) As String
        idx = 0
        ' The loop stops one short of the end so that Surfs(i + 1) stays in range. The last key is
        ' handled separately after the loop.
        For i = 0 To Surfs.Length - 2
            ' Compares the keys with their final order letter removed. A key is copied only when
            ' its vertex part differs from that of the next key, so a face shared by two elements
            ' is not copied.
            If Mid(Surfs(i), 1, Len(Surfs(i)) - 1) <> Mid(Surfs(i + 1), 1, Len(Surfs(i + 1)) - 1) Then
                UniqSurfs(idx) = Surfs(i)
                idx += 1
            Else
                ' In Visual Basic, changing the For variable inside the body changes where the
                ' loop goes next. Together with the Next step this jumps past the partner key, so
                ' both halves of the pair are dropped.
                i += 1
            End If
        Next
        ' Checks whether the last key matches the key before it. If its pair was already skipped
        ' in the loop, the two are equal and the last key is left out.
        If Mid(Surfs(Surfs.Length - 2), 1, Len(Surfs(Surfs.Length - 2)) - 1) <> Mid(Surfs(Surfs.Length - 1), 1, Len(Surfs(Surfs.Length - 1)) - 1) Then
            UniqSurfs(idx) = Surfs(Surfs.Length - 1)
            idx += 1
        End If
        ' An index of 0 here produces an empty array, which the next check catches.
        ReDim Preserve UniqSurfs(idx - 1)
        Surfs = Nothing 'free memory

        ' The result is empty when every face found a partner.
        If UniqSurfs.Length = 0 Then
            MsgBox(LANG.Translate("No surfaces are present. Make sure you are not extracting surfaces from a mesh that contains both solid and shell elements"), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, LANG.Translate("Extraction Failed"))
            StatusUpdate(LANG.Translate("Exit"), True)
            Exit Sub
        End If

        Dim p1, p2, p3, p4 As Point3Ds
        Dim surfOrder As String
        ' Every triangle created below gets this same color at all three corners.
        Dim clr As System.Windows.Media.Color = System.Windows.Media.Colors.White

        ' ToSurface rebuilds the shared STL triangle array. Any other action turns the faces into
        ' shell elements instead.
        If Action = MeshAction.ToSurface Then
            'ok to remove old mesh for surface
            Dim stdx As Integer = 0
            ' Each quadrilateral becomes two triangles, so twice the key count is the largest
            ' number needed.
            ReDim STL(UniqSurfs.Length * 2 - 1) 'Quad surfaces will generate 2 triangles
            For i = 0 To UniqSurfs.Length - 1
                ' A key with four 8-character fields plus the letter has 33 characters, and one
                ' with three fields has 25. The test at 26 therefore separates quadrilaterals from
                ' triangles.
                If UniqSurfs(i).Length > 26 Then
                    ' The fields hold 1-based vertex numbers, and 1 is subtracted to index
                    ' VolMesh.Vertex.
                    p1 = VolMesh.Vertex(CInt(Mid(UniqSurfs(i), 1, 8)) - 1).Loc
                    p2 = VolMesh.Vertex(CInt(Mid(UniqSurfs(i), 9, 8)) - 1).Loc
                    p3 = VolMesh.Vertex(CInt(Mid(UniqSurfs(i), 17, 8)) - 1).Loc
                    p4 = VolMesh.Vertex(CInt(Mid(UniqSurfs(i), 25, 8)) - 1).Loc
                    ' The final letter says in which order the four parsed points go around the
                    ' face.
                    surfOrder = Mid(UniqSurfs(i), Len(UniqSurfs(i)), 1)
                    Select Case surfOrder
                        ' For "T" the loop is p1 p2 p3 p4. It is split along the diagonal p1–p3
                        ' into (p1,p2,p3) and (p1,p3,p4). The normal is the cross product of two
                        ' edges of the first triangle and is not normalized.
                        Case "T" 'p1 p2 p3 p4
                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p1)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p2)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p3)
                            STL(stdx).Normal(0) = System.Windows.Media.Media3D.Vector3D.CrossProduct( _
                                Point3Ds.Subtract(p2, p1), Point3Ds.Subtract(p3, p1))
                            STL(stdx).Normal(1) = STL(stdx).Normal(0)
                            STL(stdx).Normal(2) = STL(stdx).Normal(0)
                            STL(stdx).Color(0) = clr
                            STL(stdx).Color(1) = clr
                            STL(stdx).Color(2) = clr

                            stdx += 1

                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p1)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p3)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p4)
                            ' The second triangle of the pair takes its normal and colors from the
                            ' first one, with no separate cross product.
                            STL(stdx).Normal = STL(stdx - 1).Normal
                            STL(stdx).Color = STL(stdx - 1).Color
                            stdx += 1

                        ' "F" is the reverse loop p4 p3 p2 p1, split into (p4,p3,p2) and
                        ' (p4,p2,p1).
                        Case "F" 'p4 p3 p2 p1 ' surf=p4 _p3 _p2 _p1
                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p4)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p3)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p2)
                            STL(stdx).Normal(0) = System.Windows.Media.Media3D.Vector3D.CrossProduct( _
                             Point3Ds.Subtract(p4, p1), Point3Ds.Subtract(p3, p1))
                            STL(stdx).Normal(1) = STL(stdx).Normal(0)
                            STL(stdx).Normal(2) = STL(stdx).Normal(0)
                            STL(stdx).Color(0) = clr
                            STL(stdx).Color(1) = clr
                            STL(stdx).Color(2) = clr

                            stdx += 1

                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p4)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p2)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p1)
                            STL(stdx).Normal = STL(stdx - 1).Normal
                            STL(stdx).Color = STL(stdx - 1).Color

                            stdx += 1

                        ' "A" is the loop p1 p3 p2 p4, split along p1–p2 into (p1,p3,p2) and
                        ' (p1,p2,p4).
                        Case "A" '"A" : 'p1 p3 p2 p4 'surf=p1 _p3 _p2 
                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p1)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p3)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p2)
                            STL(stdx).Normal(0) = System.Windows.Media.Media3D.Vector3D.CrossProduct( _
                             Point3Ds.Subtract(p3, p1), Point3Ds.Subtract(p2, p1))
                            STL(stdx).Normal(1) = STL(stdx).Normal(0)
                            STL(stdx).Normal(2) = STL(stdx).Normal(0)
                            STL(stdx).Color(0) = clr
                            STL(stdx).Color(1) = clr
                            STL(stdx).Color(2) = clr

                            stdx += 1

                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p1)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p2)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p4)
                            STL(stdx).Normal = STL(stdx - 1).Normal
                            STL(stdx).Color = STL(stdx - 1).Color

                            stdx += 1

                        ' "B" is the loop p1 p4 p2 p3, split into (p1,p4,p2) and (p1,p2,p3).
                        Case "B" '"B" : 'p1 p4 p2 p3 ' surf=p1 _p4 _p2
                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p1)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p4)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p2)
                            STL(stdx).Normal(0) = System.Windows.Media.Media3D.Vector3D.CrossProduct( _
                             Point3Ds.Subtract(p4, p1), Point3Ds.Subtract(p2, p1))
                            STL(stdx).Normal(1) = STL(stdx).Normal(0)
                            STL(stdx).Normal(2) = STL(stdx).Normal(0)
                            STL(stdx).Color(0) = clr
                            STL(stdx).Color(1) = clr
                            STL(stdx).Color(2) = clr

                            stdx += 1

                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p1)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p2)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p3)
                            STL(stdx).Normal = STL(stdx - 1).Normal
                            STL(stdx).Color = STL(stdx - 1).Color

                            stdx += 1

                        ' "C" is the loop p1 p3 p4 p2, split into (p1,p3,p4) and (p1,p4,p2).
                        Case "C" '"C" : 'p1 p3 p4 p2 'surf=p1 _p3 _p4
                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p1)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p3)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p4)
                            STL(stdx).Normal(0) = System.Windows.Media.Media3D.Vector3D.CrossProduct( _
                             Point3Ds.Subtract(p3, p1), Point3Ds.Subtract(p4, p1))
                            STL(stdx).Normal(1) = STL(stdx).Normal(0)
                            STL(stdx).Normal(2) = STL(stdx).Normal(0)
                            STL(stdx).Color(0) = clr
                            STL(stdx).Color(1) = clr
                            STL(stdx).Color(2) = clr

                            stdx += 1

                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p1)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p4)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p2)
                            STL(stdx).Normal = STL(stdx - 1).Normal
                            STL(stdx).Color = STL(stdx - 1).Color

                            stdx += 1

                        ' "D" is the loop p1 p2 p4 p3, split into (p1,p2,p4) and (p1,p4,p3).
                        Case "D" '"D" : 'p1 p2 p4 p3 'surf=p1 _p2 _p4
                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p1)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p2)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p4)
                            STL(stdx).Normal(0) = System.Windows.Media.Media3D.Vector3D.CrossProduct( _
                             Point3Ds.Subtract(p2, p1), Point3Ds.Subtract(p4, p1))
                            STL(stdx).Normal(1) = STL(stdx).Normal(0)
                            STL(stdx).Normal(2) = STL(stdx).Normal(0)
                            STL(stdx).Color(0) = clr
                            STL(stdx).Color(1) = clr
                            STL(stdx).Color(2) = clr

                            stdx += 1

                            STL(stdx) = New STLData
                            STL(stdx).P(0) = Point3Ds.CPt3D(p1)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p4)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p3)
                            STL(stdx).Normal = STL(stdx - 1).Normal
                            STL(stdx).Color = STL(stdx - 1).Color

                            stdx += 1

                        ' An unknown letter creates no triangles, and stdx stays where it was.
                        Case Else
                            MsgBox(LANG.Translate("Error in STL Surface Assignment from Mesh Surfaces. Please report to", " support@vendor.example"))
                    End Select
                Else 'triangles and lines
                    ' Three-vertex keys always make exactly one triangle.
                    p1 = VolMesh.Vertex(CInt(Mid(UniqSurfs(i), 1, 8)) - 1).Loc
                    p2 = VolMesh.Vertex(CInt(Mid(UniqSurfs(i), 9, 8)) - 1).Loc
                    p3 = VolMesh.Vertex(CInt(Mid(UniqSurfs(i), 17, 8)) - 1).Loc
                    STL(stdx) = New STLData
                    ' Only "T" (order as stored) and "F" (reversed) are handled for triangles.
                    Select Case Mid(UniqSurfs(i), Len(UniqSurfs(i)), 1)
                        Case "T"
                            STL(stdx).P(0) = Point3Ds.CPt3D(p1)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p2)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p3)
                            STL(stdx).Normal(0) = System.Windows.Media.Media3D.Vector3D.CrossProduct( _
                             Point3Ds.Subtract(p2, p1), Point3Ds.Subtract(p3, p1))
                            STL(stdx).Normal(1) = STL(stdx).Normal(0)
                            STL(stdx).Normal(2) = STL(stdx).Normal(0)
                            STL(stdx).Color(0) = clr
                            STL(stdx).Color(1) = clr
                            STL(stdx).Color(2) = clr
                        Case "F"
                            STL(stdx).P(0) = Point3Ds.CPt3D(p3)
                            STL(stdx).P(1) = Point3Ds.CPt3D(p2)
                            STL(stdx).P(2) = Point3Ds.CPt3D(p1)
                            STL(stdx).Normal(0) = System.Windows.Media.Media3D.Vector3D.CrossProduct( _
                             Point3Ds.Subtract(p3, p1), Point3Ds.Subtract(p2, p1))
                            STL(stdx).Normal(1) = STL(stdx).Normal(0)
                            STL(stdx).Normal(2) = STL(stdx).Normal(0)
                            STL(stdx).Color(0) = clr
                            STL(stdx).Color(1) = clr
                            STL(stdx).Color(2) = clr
                    End Select
                    stdx += 1
                End If

            Next
            ' Trims STL to the triangles actually written. For example, 10 quadrilateral keys and
            ' 4 triangle keys give a capacity of 28 and a final stdx of 24.
            ReDim Preserve STL(stdx - 1)

            StatusUpdate(LANG.Translate("Done"), True)

            Dim Objs As New ArrayList
            ' Builds OBJ data from the new STL array and splits it into bodies. The surface-mesh
            ' flag is set only when the first body has more than one feature.
            Objs = STLtoOBJ(True)
            FindOBJBodies(Objs)
            If Bodies(0).Feature.Length > 1 Then


                _SurfaceMeshLoaded = True

            End If

        Else

            ' Replace and Add both build a temporary Mesh first. Only the step after the loop
            ' differs between them.
            Dim stdx As Integer = 0
            Dim VStruct As New Mesh(UniqSurfs.Length * 2 - 1)
            Dim el(3) As Integer
            Try
                For i = 0 To UniqSurfs.Length - 1
                    If UniqSurfs(i).Length > 26 Then
                        ' Needs a fresh array on every pass because VIndices = el stores the array
                        ' reference. Reusing one array would make every element share the last
                        ' face's vertices.
                        el = New Integer() {0, 0, 0, 0}
                        surfOrder = Mid(UniqSurfs(i), Len(UniqSurfs(i)), 1)
                        Select Case surfOrder
                            Case "T" 'p1 p2 p3 p4
                                ' Unlike the STL path, the 1-based vertex numbers are stored as
                                ' they are, without subtracting 1.
                                el(0) = CInt(Mid(UniqSurfs(i), 1, 8))
                                el(1) = CInt(Mid(UniqSurfs(i), 9, 8))
                                el(2) = CInt(Mid(UniqSurfs(i), 17, 8))
                                el(3) = CInt(Mid(UniqSurfs(i), 25, 8))
                            Case "F" 'p4 p3 p2 p1 ' surf=p4 _p3 _p2 _p1
                                ' Fills el from the end, so el holds the four fields in reverse
                                ' order.
                                el(3) = CInt(Mid(UniqSurfs(i), 1, 8))
                                el(2) = CInt(Mid(UniqSurfs(i), 9, 8))
                                el(1) = CInt(Mid(UniqSurfs(i), 17, 8))
                                el(0) = CInt(Mid(UniqSurfs(i), 25, 8))
                            ' Each letter fills el so that el reads in the loop order the letter
                            ' names. For example, fields 12, 15, 20, 31 with "A" give el = {12,
                            ' 20, 15, 31}.
                            Case "A" '"A" : 'p1 p3 p2 p4 'surf=p1 _p3 _p2 
                                el(0) = CInt(Mid(UniqSurfs(i), 1, 8))
                                el(2) = CInt(Mid(UniqSurfs(i), 9, 8))
                                el(1) = CInt(Mid(UniqSurfs(i), 17, 8))
                                el(3) = CInt(Mid(UniqSurfs(i), 25, 8))
                            Case "B" '"B" : 'p1 p4 p2 p3 ' surf=p1 _p4 _p2
                                el(0) = CInt(Mid(UniqSurfs(i), 1, 8))
                                el(2) = CInt(Mid(UniqSurfs(i), 9, 8))
                                el(3) = CInt(Mid(UniqSurfs(i), 17, 8))
                                el(1) = CInt(Mid(UniqSurfs(i), 25, 8))
                            Case "C" '"C" : 'p1 p3 p4 p2 'surf=p1 _p3 _p4
                                el(0) = CInt(Mid(UniqSurfs(i), 1, 8))
                                el(3) = CInt(Mid(UniqSurfs(i), 9, 8))
                                el(1) = CInt(Mid(UniqSurfs(i), 17, 8))
                                el(2) = CInt(Mid(UniqSurfs(i), 25, 8))
                            Case "D" '"D" : 'p1 p2 p4 p3 'surf=p1 _p2 _p4
                                el(0) = CInt(Mid(UniqSurfs(i), 1, 8))
                                el(1) = CInt(Mid(UniqSurfs(i), 9, 8))
                                el(3) = CInt(Mid(UniqSurfs(i), 17, 8))
                                el(2) = CInt(Mid(UniqSurfs(i), 25, 8))
                            ' An unknown letter leaves el as all zeros, and the element is still
                            ' added below.
                            Case Else
                                MsgBox(LANG.Translate("Error in STL Surface Assignment from Mesh Surfaces. Please report to", " support@vendor.example"))
                        End Select
                        ' If storing the element fails, stdx is not advanced, so the next face
                        ' writes into the same slot.
                        Try

                            VStruct.Element(stdx) = New Elements(3)
                            VStruct.Element(stdx).VIndices = el
                            ' IDs run 1, 2, 3… in the order faces are stored, not the IDs of the
                            ' source elements.
                            VStruct.Element(stdx).ID = stdx + 1
                            ' Every four-vertex face becomes a Quad4, even when it came from a
                            ' quadratic element.
                            VStruct.Element(stdx).Type = modMeshClasses.Elements.eType.Quad4
                            stdx += 1
                        Catch ex As Exception
                            'continue
                        End Try

                    Else 'triangles and lines
                        el = New Integer() {0, 0, 0}
                        el(0) = CInt(Mid(UniqSurfs(i), 1, 8))
                        el(1) = CInt(Mid(UniqSurfs(i), 9, 8))
                        el(2) = CInt(Mid(UniqSurfs(i), 17, 8))
                        Dim surfType = Mid(UniqSurfs(i), Len(UniqSurfs(i)), 1)
                        Select Case surfType
                            Case "T"
                            Case "F"
                                ' Reversing the three numbers flips the triangle's winding.
                                Array.Reverse(el)
                        End Select
                        Try

                            VStruct.Element(stdx) = New Elements(2)
                            VStruct.Element(stdx).VIndices = el
                            VStruct.Element(stdx).ID = stdx + 1
                            VStruct.Element(stdx).Type = modMeshClasses.Elements.eType.Tri3
                            stdx += 1
                        Catch ex As Exception
                            'continue
                        End Try
                    End If
                Next
            Catch ex As Exception
                'continue
            End Try

            ' Trims the element array to the stdx elements actually stored.
            ReDim Preserve VStruct.Element(stdx - 1)
            ' Replace drops all existing elements and keeps only the shell faces. The vertex
            ' numbers still point into the unchanged VolMesh.Vertex.
            If Action = MeshAction.Replace Then
                'ok to remove old mesh for surface
                VolMesh.Element = VStruct.Element
                StatusUpdate(LANG.Translate("Hollowed with", " ") + VStruct.Element.Length.ToString + " " + LANG.Translate("Shell Elements"), True)
            ElseIf Action = MeshAction.Add Then
                'add to Volmesh
                Dim startdx As Integer = VolMesh.Element.Length
                Dim stridx As Integer = 0
                ' Makes room for the shell elements after the existing ones. With 100 existing
                ' elements and 40 new ones, the array grows to 140 and slots 100 to 139 get
                ' VStruct elements 0 to 39.
                ReDim Preserve VolMesh.Element(VolMesh.Element.Length + VStruct.Element.Length - 1)
                For i = startdx To VolMesh.Element.Length - 1
                    VolMesh.Element(i) = VStruct.Element(stridx)
                    stridx += 1
                Next
                ' The status message reports how many shell elements were appended.
                StatusUpdate(LANG.Translate("Added", " ") + VStruct.Element.Length.ToString + " " + LANG.Translate("Shell Elements"), True)
            End If
        End If

    End Sub

#End Region

End Class

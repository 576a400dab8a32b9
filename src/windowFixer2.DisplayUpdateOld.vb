' Rebuilds the 3D scene from the edge, vertex and face lists. It first works out which kinds are
' shown. Only when all three lists exist does it clear Fixer_Group3D and fill a new Model3DGroup
' with edge boxes, vertex boxes and facet triangles, each kind split into an unselected and a
' selected mesh with its own material. The three Update flags choose, per kind, between rebuilding
' the cached _lineGEOM, _pointGEOM or _facetGEOM and reusing the last one. Lights go in after the
' model, and the window title is refreshed with counts.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Media.Media3D

Partial Public Class windowFixer2
    Inherits System.Windows.Window

#Region " Model Loading Functions and Subroutines "


    Private Sub UpdateDisplay_OLD3(ByVal UpdateFacets As Boolean, ByVal UpdateLines As Boolean, ByVal UpdatePoints As Boolean)
        Dim W1 As New Stopwatch

        ' With _showSelectables on, only the kinds allowed for selection are shown; otherwise all
        ' three are shown. These flags change even when the rebuild below is skipped.
        If _showSelectables = True Then
            If _allowVertex = True Then
                _showVertices = True
            Else
                _showVertices = False
            End If
            If _allowEdge = True Then
                _showEdges = True
            Else
                _showEdges = False
            End If
            If _allowFacet = True Then
                _showFaces = True
            Else
                _showFaces = False
            End If
        Else
            _showVertices = True
            _showEdges = True
            _showFaces = True
        End If

        ' If any list is Nothing, the whole rebuild is skipped and the scene and title stay as
        ' they were.
        If Not faces Is Nothing AndAlso Not edges Is Nothing AndAlso Not vertices Is Nothing Then

            Fixer_Group3D.Children.Clear()

            ' Both counters are shared by the three sections and are reset to zero at the start of
            ' each rebuild.
            Dim vPos, vOffset As Integer

            ' A new group is made on every call; only the three cached sub-groups can carry over
            ' from earlier calls.
            Dim model As New Model3DGroup

            '-------------------------------------------------------
            'Do Lines as GeometryModel3D
            '-------------------------------------------------------
            W1.Start()
            If _showEdges = True Then
                ' When UpdateLines is False, the _lineGEOM from an earlier call is added
                ' unchanged, so edge visibility or selection changes show only after a rebuild.
                If UpdateLines = True Then
                    Dim ip0 As Integer
                    vPos = 0
                    vOffset = 0
                    _lineGEOM = New Model3DGroup
                    If Not edges Is Nothing Then
                        Dim normLine = Materials(2).Material
                        Dim selectLine = Materials(3).Material

                        Dim combinedLinesNorm, combinedLinesSelect As New MeshGeometry3D

                        For ip0 = 0 To edges.Count - 1
                            Dim edg As gEdge = edges.Item(ip0)

                            ' Invisible edges are left out. Each visible edge's box goes into
                            ' either the selected or the unselected mesh, each mesh paired with
                            ' its own counter variable.
                            If (edg.isVisible = True) Then
                                If (edg.isSelected = True) Then
                                    Dim ptList = edg.Points
                                    Dim nmList = edg.Normals

                                    AddBoxPoints(combinedLinesSelect, ptList, nmList, vOffset, False)
                                Else
                                    Dim ptList = edg.Points
                                    Dim nmList = edg.Normals

                                    AddBoxPoints(combinedLinesNorm, ptList, nmList, vPos, False)
                                End If

                            End If
                        Next ip0

                        ' Both models are added even when a mesh is empty, so a rebuilt _lineGEOM
                        ' always holds two children.
                        Dim gmNorm = New GeometryModel3D
                        Dim gmSelect = New GeometryModel3D
                        gmNorm.Geometry = combinedLinesNorm
                        gmNorm.Material = normLine
                        gmSelect.Geometry = combinedLinesSelect
                        gmSelect.Material = selectLine

                        _lineGEOM.Children.Add(gmNorm)
                        _lineGEOM.Children.Add(gmSelect)
                    End If
                End If
                model.Children.Add(_lineGEOM)

            End If
            W1.Stop()
            Dim wictr0 As Long = W1.ElapsedMilliseconds

            '-------------------------------------------------------
            'Do Points as GeometryModel3D
            '-------------------------------------------------------
            W1.Restart()
            If _showVertices = True Then
                ' Vertex boxes follow the same caching rule: with UpdatePoints False, the previous
                ' _pointGEOM is reused as it is.
                If UpdatePoints = True Then
                    Dim ip0 As Integer

                    vPos = 0
                    vOffset = 0
                    _pointGEOM = New Model3DGroup
                    If Not vertices Is Nothing Then
                        Dim normPoint = Materials(0).Material
                        Dim selectPoint = Materials(1).Material

                        Dim combinedPointNorm, combinedPointSelect As New MeshGeometry3D

                        For ip0 = 0 To vertices.Count - 1
                            Dim vert As gVertex = vertices.Item(ip0)

                            If (vert.isVisible = True) Then
                                If (vert.isSelected = True) Then
                                    AddBoxPoints(combinedPointSelect, vert.Points, vert.Normals, vOffset, True)
                                Else
                                    AddBoxPoints(combinedPointNorm, vert.Points, vert.Normals, vPos, True)
                                End If
                            End If

                        Next

                        Dim gmNorm = New GeometryModel3D
                        Dim gmSelect = New GeometryModel3D
                        gmNorm.Geometry = combinedPointNorm
                        gmNorm.Material = normPoint
                        gmSelect.Geometry = combinedPointSelect
                        gmSelect.Material = selectPoint


                        _pointGEOM.Children.Add(gmNorm)
                        _pointGEOM.Children.Add(gmSelect)

                    End If
                End If
                model.Children.Add(_pointGEOM)
            End If
            W1.Stop()
            Dim wictr1 As Long = W1.ElapsedMilliseconds

            '-------------------------------------------------------
            'Do Facets as GeometryModel3D
            '-------------------------------------------------------

            W1.Restart()
            If _showFaces = True Then
                If UpdateFacets = True Then
                    _facetGEOM = New Model3DGroup
                    vPos = 0
                    vOffset = 0
                    'For UNSELECTED create a triangle mesh, and get the material
                    Dim combinedPolyFront, combinedPolySelect As New MeshGeometry3D

                    Dim normalMatFront, normalMatBack, selectMatFront, selectMatBack As MaterialGroup
                    ' isTransparent picks one of two sets of four materials: unselected front and
                    ' back, and selected front and back.
                    If isTransparent = True Then
                        normalMatFront = Materials(4).Material
                        normalMatBack = Materials(6).Material

                        selectMatFront = Materials(5).Material
                        selectMatBack = Materials(7).Material
                    Else
                        normalMatFront = Materials(8).Material
                        normalMatBack = Materials(10).Material

                        selectMatFront = Materials(9).Material
                        selectMatBack = Materials(11).Material
                    End If


                    'Now create the MeshGeometry3D
                    'first add all the vertices (for the triangles) as Positions
                    For f1 = 0 To vertices.Count - 1
                        ' Every vertex becomes one shared position in list order, so a face's
                        ' VertList entries index Positions directly; the normals start at zero and
                        ' are summed below.
                        combinedPolyFront.Positions.Add(vertices(f1).RefPoint)
                        combinedPolyFront.Normals.Add(New Vector3D(0, 0, 0))
                    Next

                    For j = 0 To faces.Count - 1
                        Dim fc As gFace = faces(j)

                        ' Hidden faces add no triangles, but their vertices stay in the unselected
                        ' mesh's Positions.
                        If fc.isVisible = True Then
                            '----------------------------------------------------------------
                            'DO all SelectedFaces
                            '----------------------------------------------------------------
                            If fc.isSelected = True Then
                                'Vertices
                                combinedPolySelect.Positions.Add(vertices(fc.VertList(0)).RefPoint)
                                ' Selected faces get three fresh, unshared positions with the face
                                ' normal on each, which gives flat shading; only the first three
                                ' VertList entries are used.
                                combinedPolySelect.Positions.Add(vertices(fc.VertList(1)).RefPoint)
                                combinedPolySelect.Positions.Add(vertices(fc.VertList(2)).RefPoint)


                                'Normals
                                combinedPolySelect.Normals.Add(fc.Normal)
                                combinedPolySelect.Normals.Add(fc.Normal)
                                combinedPolySelect.Normals.Add(fc.Normal)


                                'Triangles
                                combinedPolySelect.TriangleIndices.Add(vOffset)
                                ' vOffset grows by three per selected face, so the second selected
                                ' face uses indices 3, 4 and 5, matching the positions just added.
                                vOffset = vOffset + 1
                                combinedPolySelect.TriangleIndices.Add(vOffset)
                                vOffset = vOffset + 1
                                combinedPolySelect.TriangleIndices.Add(vOffset)
                                vOffset = vOffset + 1

                            Else
                                '----------------------------------------------------------------
                                'DO all non-selected faces
                                '----------------------------------------------------------------

                                'Normals
                                combinedPolyFront.Normals(fc.VertList(0)) = combinedPolyFront.Normals(fc.VertList(0)) + fc.Normal
                                ' Each unselected face adds its normal to the shared normals of
                                ' its vertices. A vertex on faces with normals (0,0,1) and (1,0,0)
                                ' ends up with (1,0,1), a smoothed and unnormalized sum.
                                combinedPolyFront.Normals(fc.VertList(1)) = combinedPolyFront.Normals(fc.VertList(1)) + fc.Normal
                                combinedPolyFront.Normals(fc.VertList(2)) = combinedPolyFront.Normals(fc.VertList(2)) + fc.Normal


                                'Triangles
                                combinedPolyFront.TriangleIndices.Add(fc.VertList(0))
                                ' These indices point at the shared positions, so unselected
                                ' triangles reuse vertices instead of copying them.
                                combinedPolyFront.TriangleIndices.Add(fc.VertList(1))
                                combinedPolyFront.TriangleIndices.Add(fc.VertList(2))

                            End If

                        End If
                    Next


                    'CREATE GEOMETRY WITH BOTH ONES
                    Dim gmFront = New GeometryModel3D
                    Dim gmSelect = New GeometryModel3D

                    gmFront.Geometry = combinedPolyFront
                    gmFront.Material = normalMatFront
                    ' The back material gives the inside of the surface its own look.
                    gmFront.BackMaterial = normalMatBack

                    'CREATE GEOMETRY FOR THE SELECTED MESH
                    gmSelect.Geometry = combinedPolySelect
                    gmSelect.Material = selectMatFront
                    gmSelect.BackMaterial = selectMatBack


                    _facetGEOM.Children.Add(gmFront)
                    _facetGEOM.Children.Add(gmSelect)

                End If
                ' _facetGEOM is added whether it was just rebuilt or carried over.
                model.Children.Add(_facetGEOM)
            Else
                ' With faces hidden and UpdateFacets set, the facets are still rebuilt as a single
                ' mesh under a transparent material. Every face is included whatever its isVisible
                ' or isSelected state, and no back material is set.
                If UpdateFacets = True Then
                    _facetGEOM = New Model3DGroup
                    vPos = 0
                    vOffset = 0
                    'For UNSELECTED create a triangle mesh, and get the material
                    Dim combinedPoly As New MeshGeometry3D

                    Dim normalMat As New MaterialGroup
                    normalMat.Children.Add(New FacetMaterial(Colors.Transparent, 1, False, False).Material)

                    'Now create the MeshGeometry3D
                    'first add all the vertices (for the triangles) as Positions
                    For f1 = 0 To vertices.Count - 1
                        combinedPoly.Positions.Add(vertices(f1).RefPoint)
                    Next

                    For j = 0 To faces.Count - 1
                        Dim fc As gFace = faces(j)

                        combinedPoly.Normals.Add(fc.Normal)
                        combinedPoly.Normals.Add(fc.Normal)
                        combinedPoly.Normals.Add(fc.Normal)

                        ' The indices again refer to the shared vertex positions added above.
                        combinedPoly.TriangleIndices.Add(fc.VertList(0))
                        combinedPoly.TriangleIndices.Add(fc.VertList(1))
                        combinedPoly.TriangleIndices.Add(fc.VertList(2))
                    Next

                    Dim gm = New GeometryModel3D
                    gm.Geometry = combinedPoly
                    gm.Material = normalMat
                    _facetGEOM.Children.Add(gm)

                End If
                model.Children.Add(_facetGEOM)

            End If
            W1.Stop()
            Dim wictr2 As Long = W1.ElapsedMilliseconds


            ' The model goes in first, then the lights, which have to be added back after each
            ' Clear.
            Fixer_Group3D.Children.Add(model)

            Fixer_Group3D.Children.Add(_lights)

            W1.Stop()
            Dim bStr As String = ""
            Dim vertCtr, edgeCtr, faceCtr As Integer
            If faces Is Nothing Then faceCtr = 0 Else faceCtr = faces.Count
            If edges Is Nothing Then edgeCtr = 0 Else edgeCtr = edges.Count
            If vertices Is Nothing Then vertCtr = 0 Else vertCtr = vertices.Count

            ' A * marks pending changes: _changes must be non-empty and _lastChange above -1, and
            ' the IsNot Nothing test short-circuits before Count is read.
            If (_changes IsNot Nothing AndAlso _changes.Count > 0) And (_lastChange > -1) Then bStr = "*"
            ' For example, the title reads "F: 12 (E: 18 V: 8) *" for 12 faces, 18 edges and 8
            ' vertices with pending changes.
            Me.Title = "F: " & faceCtr.ToString & " (E: " & edgeCtr.ToString & " V: " & vertCtr.ToString & ") " & bStr

        End If

    End Sub
#End Region

#Region " Model Geometry "

#End Region

End Class

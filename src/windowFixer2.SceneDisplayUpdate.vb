' Rebuilds the window's WPF 3D scene from the Faces, Edges and Vertices collections, drawing each
' kind as its own Model3DGroup cached in _lineGEOM, _pointGEOM and _facetGEOM. Both builders
' follow the same path: choose which kinds are shown, lazily create the visible-index range lists,
' clear Fixer_Group3D, rebuild or reuse each cached group, add them with _lights back into the
' group, and write element counts into the window title. UpdateDisplay_NEW places one shared
' template box per edge or vertex through that element's transform. UpdateDisplay copies each
' element's own box into one mesh per selection state through AddBoxPoints. Both split faces into
' an indexed mesh for unselected faces and a copied-corner mesh for selected ones, and the update
' flags let a caller skip kinds whose cached group is still current.
Imports System.Windows.Media.Imaging.BmpBitmapDecoder
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization

Partial Public Class windowFixer2
    Inherits Window

#Region "Scene Variables"

#End Region

#Region "Change Handling Stuff"
#End Region

#Region "Feature Stuff"
#End Region

#Region "Updates all 3D Items"
    ''' <summary>
    ''' Builds the same scene as UpdateDisplay, but each visible edge or vertex becomes its own
    ''' GeometryModel3D that reuses one template mesh and is positioned by the element's transform,
    ''' so the model count grows with the number of visible elements. A flag passed as False keeps
    ''' the group stored by the previous rebuild of that kind instead of building a new one.
    ''' </summary>
    Private Sub UpdateDisplay_NEW(ByVal UpdateFacets As Boolean, ByVal UpdateLines As Boolean, ByVal UpdatePoints As Boolean)
        Dim sw As New Stopwatch
        sw.Start()

        ' When _showSelectables is True, each kind is shown only if its matching _allow flag is
        ' set; otherwise all three kinds are shown. These flags are written before the null check
        ' below, so they change even when the method then exits early.
        If _showSelectables = True Then

            If _allowVertex Then
                _showVertices = True
            Else
                _showVertices = False
            End If
            If _allowEdge Then
                _showEdges = True
            Else
                _showEdges = False
            End If

            If _allowFacet Then
                _showFaces = True
            Else
                _showFaces = False
            End If
        Else
            _showVertices = True
            _showEdges = True
            _showFaces = True
        End If
        'Recreate and clear the existing scene

        If Faces Is Nothing OrElse Edges Is Nothing OrElse Vertices Is Nothing Then Exit Sub
        ' The early exit above happens before the scene is cleared, so a missing collection leaves
        ' the previous scene on screen. Each visible list holds (first, last) index ranges; when
        ' absent it is created covering the whole collection, e.g. 40 faces give the single range
        ' (0, 39), while an empty collection gives an empty list and the loops below then do
        ' nothing.
        If _visibleFaces Is Nothing Then
            _visibleFaces = New List(Of Tuple(Of Integer, Integer))
            If Faces.Count > 0 Then _visibleFaces.Add(New Tuple(Of Integer, Integer)(0, Faces.Count - 1))
        End If
        If _visibleEdges Is Nothing Then
            _visibleEdges = New List(Of Tuple(Of Integer, Integer))
            If Edges.Count > 0 Then _visibleEdges.Add(New Tuple(Of Integer, Integer)(0, Edges.Count - 1))
        End If
        If _visibleVertices Is Nothing Then
            _visibleVertices = New List(Of Tuple(Of Integer, Integer))
            If Vertices.Count > 0 Then _visibleVertices.Add(New Tuple(Of Integer, Integer)(0, Vertices.Count - 1))
        End If
        ' Clear also removes _lights from the group, which is why the lights are added back at the
        ' end together with the new geometry.
        Fixer_Group3D.Children.Clear()

        Dim i As Integer
        Dim v As Integer
        Dim q As Integer
        Dim f As Integer
        ' ExtraSelectionOffset is the next free position index in the selected-face mesh; it
        ' starts at zero and grows by three for each selected face.
        Dim ExtraSelectionOffset As Integer

        ' DetailsGeom gathers the edge, vertex and face groups built in this pass so they enter
        ' Fixer_Group3D as a single child.
        Dim DetailsGeom As New Model3DGroup


        'Edges
        If _showEdges = True Then

            ' With UpdateLines False nothing is rebuilt and the _lineGEOM stored by an earlier
            ' call is added as it is.
            If UpdateLines Then
                q = 0
                _lineGEOM = New Model3DGroup
                If Edges IsNot Nothing Then
                    ' Unselected edges are drawn with Materials(2) and selected edges with
                    ' Materials(3).
                    Dim EditEdgeMaterial As MaterialGroup = Materials(2).Material
                    Dim SelEdgeMaterial As MaterialGroup = Materials(3).Material
                    Dim EditLineGEOM As MeshGeometry3D = New MeshGeometry3D
                    Dim TmpModel As New GeometryModel3D
                    Dim SelectionGEOM As New Model3DGroup
                    'create edge template
                    Dim Points As Point3D() = New gEdge().Points
                    Dim Normals As Vector3D() = New gEdge().Normals
                    ' The template box is built once from a default gEdge's points and normals;
                    ' every edge model below shares it and is placed only through its own
                    ' Transform.
                    AddBoxPoints(EditLineGEOM, Points, Normals, q, False)

                    ' A range whose Item2 is zero or more is inclusive, so (3, 5) draws edges 3, 4
                    ' and 5; a negative Item2, as in (7, -1), marks the single edge 7.
                    For i = 0 To _visibleEdges.Count - 1
                        Dim range As Tuple(Of Integer, Integer) = _visibleEdges(i)
                        If range.Item2 > -1 Then
                            For f = range.Item1 To range.Item2
                                With Edges(f)
                                    If .isVisible Then
                                        If .isSelected Then
                                            ' On this range path all models share the one template
                                            ' mesh, whereas the single-item path below gives each
                                            ' model its own clone of it.
                                            TmpModel = New GeometryModel3D(EditLineGEOM, SelEdgeMaterial)
                                        Else
                                            TmpModel = New GeometryModel3D(EditLineGEOM, EditEdgeMaterial)
                                        End If
                                        ' The edge's Transform alone decides where the template
                                        ' appears; edges that are not visible produce no model at
                                        ' all.
                                        TmpModel.Transform = .Transform
                                        SelectionGEOM.Children.Add(TmpModel)
                                    End If
                                End With
                            Next
                        Else
                            With Edges(range.Item1)
                                If .isVisible Then
                                    If .isSelected Then
                                        TmpModel = New GeometryModel3D(EditLineGEOM.Clone, SelEdgeMaterial)
                                    Else
                                        TmpModel = New GeometryModel3D(EditLineGEOM.Clone, EditEdgeMaterial)
                                    End If
                                    TmpModel.Transform = .Transform
                                    SelectionGEOM.Children.Add(TmpModel)
                                End If
                            End With
                        End If

                    Next
                    ' Storing the result in _lineGEOM lets later calls with UpdateLines False add
                    ' it again without rebuilding.
                    _lineGEOM = SelectionGEOM
                End If
            End If
            DetailsGeom.Children.Add(_lineGEOM)
        End If
        'Vertices
        If _showVertices = True Then
            ' Same caching rule as for edges: with UpdatePoints False the _pointGEOM from an
            ' earlier rebuild is reused.
            If UpdatePoints Then
                q = 0
                _pointGEOM = New Model3DGroup
                If Vertices IsNot Nothing Then
                    ' Going by the branches below, selected vertices get Materials(1), held in
                    ' EditPointMaterial, and unselected ones Materials(0), held in
                    ' SelPointMaterial.
                    Dim SelPointMaterial As MaterialGroup = Materials(0).Material
                    Dim EditPointMaterial As MaterialGroup = Materials(1).Material
                    Dim PointModel As New GeometryModel3D
                    ' The vertex template is filled from a default gVertex with CloseEnds True, so
                    ' AddBoxPoints indexes it through AddPointIndices rather than AddLineIndices.
                    Dim EditPointGEOM As MeshGeometry3D = New MeshGeometry3D
                    'create vertxe template
                    AddBoxPoints(EditPointGEOM, New gVertex().Points, New gVertex().Normals, q, True)

                    Dim SelectionGEOM As New Model3DGroup
                    For i = 0 To _visibleVertices.Count - 1
                        Dim range As Tuple(Of Integer, Integer) = _visibleVertices(i)
                        If range.Item2 > -1 Then
                            For v = range.Item1 To range.Item2
                                With Vertices(v)
                                    If .isVisible Then
                                        If .isSelected Then
                                            PointModel = New GeometryModel3D(EditPointGEOM, EditPointMaterial)
                                        Else
                                            PointModel = New GeometryModel3D(EditPointGEOM, SelPointMaterial)
                                        End If
                                        ' Vertices are positioned through their _transform field,
                                        ' while edges above use their Transform member.
                                        PointModel.Transform = ._transform
                                        SelectionGEOM.Children.Add(PointModel)
                                    End If
                                End With
                            Next
                        Else
                            With Vertices(range.Item1)
                                If .isVisible Then
                                    If .isSelected Then
                                        PointModel = New GeometryModel3D(EditPointGEOM, EditPointMaterial)
                                    Else
                                        PointModel = New GeometryModel3D(EditPointGEOM, SelPointMaterial)
                                    End If
                                    PointModel.Transform = ._transform
                                    SelectionGEOM.Children.Add(PointModel)
                                End If
                            End With
                        End If
                    Next
                    ' Stored so a later call with UpdatePoints False can add this group again
                    ' unchanged.
                    _pointGEOM = SelectionGEOM
                End If
            End If
            DetailsGeom.Children.Add(_pointGEOM)
        End If

        'Facets
        If _showFaces Then
            'done this way to unclutter the selection rendering process
            If UpdateFacets Then
                ' Faces are split into two meshes: unselected faces index straight into PointGEOM,
                ' which holds every vertex position once, while selected faces copy their three
                ' corners into EditGEOM so they can be drawn with a separate pair of materials.
                _facetGEOM = New Model3DGroup()
                q = 0
                Dim TransMaterial, TransBackMaterial, OpaqueMaterial, OpaqueBackMaterial As MaterialGroup
                Dim PointGEOM As MeshGeometry3D = New MeshGeometry3D
                Dim EditGEOM As MeshGeometry3D = New MeshGeometry3D
                ' isTransparent picks one of two material sets; when True, unselected faces use
                ' Materials(4) front and Materials(6) back and selected faces Materials(5) front
                ' and Materials(7) back, and when False the same roles use 8, 10, 9 and 11.
                If isTransparent Then
                    TransMaterial = Materials(4).Material
                    TransBackMaterial = Materials(6).Material
                    OpaqueMaterial = Materials(5).Material
                    OpaqueBackMaterial = Materials(7).Material
                Else
                    TransMaterial = Materials(8).Material
                    TransBackMaterial = Materials(10).Material
                    OpaqueMaterial = Materials(9).Material
                    OpaqueBackMaterial = Materials(11).Material
                End If
                Dim TransModel, OpaqueModel As GeometryModel3D

                'Setup the point space all at once
                For v = 0 To Vertices.Count - 1
                    ' Positions are loaded for every vertex, not only visible ones, so a face's
                    ' VertList entries can be used directly as triangle indices into PointGEOM.
                    PointGEOM.Positions.Add(Vertices(v).RefPoint)
                Next

                'load faces
                For i = 0 To _visibleFaces.Count - 1
                    'find the range of faces to load
                    Dim range As Tuple(Of Integer, Integer) = _visibleFaces(i)
                    If range.Item2 > -1 Then
                        For f = range.Item1 To range.Item2
                            With Faces(f)
                                If .isVisible Then
                                If .isSelected Then
                                    ' A selected face gets fresh positions in EditGEOM instead of
                                    ' referring to shared vertices, so its corners are independent
                                    ' of the unselected mesh.
                                    EditGEOM.Positions.Add(Vertices(.VertList(0)).RefPoint)
                                    EditGEOM.Positions.Add(Vertices(.VertList(1)).RefPoint)
                                    EditGEOM.Positions.Add(Vertices(.VertList(2)).RefPoint)

                                    EditGEOM.Normals.Add(.Normal)
                                    EditGEOM.Normals.Add(.Normal)
                                    EditGEOM.Normals.Add(.Normal)

                                    ' Each selected face adds exactly three positions before these
                                    ' indices, so ExtraSelectionOffset points at the first of
                                    ' them: the first selected face gets indices 0, 1, 2 and the
                                    ' second 3, 4, 5, whatever its vertex numbers are.
                                    EditGEOM.TriangleIndices.Add(ExtraSelectionOffset)
                                    ExtraSelectionOffset += 1
                                    EditGEOM.TriangleIndices.Add(ExtraSelectionOffset)
                                    ExtraSelectionOffset += 1
                                    EditGEOM.TriangleIndices.Add(ExtraSelectionOffset)
                                    ExtraSelectionOffset += 1
                                Else
                                    ' An unselected face appends its face normal three times and
                                    ' refers to the shared positions only through its three
                                    ' VertList indices.
                                    PointGEOM.Normals.Add(.Normal)
                                    PointGEOM.Normals.Add(.Normal)
                                    PointGEOM.Normals.Add(.Normal)

                                    PointGEOM.TriangleIndices.Add(.VertList(0))
                                    PointGEOM.TriangleIndices.Add(.VertList(1))
                                    PointGEOM.TriangleIndices.Add(.VertList(2))
                                End If
                                End If
                            End With

                        Next
                    Else
                        ' The single-face path repeats the range body for face range.Item1 alone.
                        With Faces(range.Item1)
                            If .isVisible Then
                                If .isSelected Then
                                    EditGEOM.Positions.Add(Vertices(.VertList(0)).RefPoint)
                                    EditGEOM.Positions.Add(Vertices(.VertList(1)).RefPoint)
                                    EditGEOM.Positions.Add(Vertices(.VertList(2)).RefPoint)

                                    EditGEOM.Normals.Add(.Normal)
                                    EditGEOM.Normals.Add(.Normal)
                                    EditGEOM.Normals.Add(.Normal)

                                    EditGEOM.TriangleIndices.Add(ExtraSelectionOffset)
                                    ExtraSelectionOffset += 1
                                    EditGEOM.TriangleIndices.Add(ExtraSelectionOffset)
                                    ExtraSelectionOffset += 1
                                    EditGEOM.TriangleIndices.Add(ExtraSelectionOffset)
                                    ExtraSelectionOffset += 1
                                Else
                                    PointGEOM.Normals.Add(.Normal)
                                    PointGEOM.Normals.Add(.Normal)
                                    PointGEOM.Normals.Add(.Normal)

                                    PointGEOM.TriangleIndices.Add(.VertList(0))
                                    PointGEOM.TriangleIndices.Add(.VertList(1))
                                    PointGEOM.TriangleIndices.Add(.VertList(2))
                                End If
                            End If
                        End With
                    End If
                Next


                ' Unselected faces become one model and selected faces another; both get a
                ' BackMaterial, so triangles seen from behind are drawn too.
                TransModel = New GeometryModel3D()
                OpaqueModel = New GeometryModel3D()
                TransModel.Geometry = PointGEOM
                TransModel.Material = TransMaterial
                TransModel.BackMaterial = TransBackMaterial

                OpaqueModel.Geometry = EditGEOM
                OpaqueModel.Material = OpaqueMaterial
                OpaqueModel.BackMaterial = OpaqueBackMaterial

                _facetGEOM.Children.Add(TransModel)
                _facetGEOM.Children.Add(OpaqueModel)

            End If
            ' With UpdateFacets False the _facetGEOM from an earlier rebuild is added again
            ' unchanged.
            DetailsGeom.Children.Add(_facetGEOM)


        Else
            'Show absolutely nothing on the screen - no matter what
            'This allows the clicking on invisible items
            If UpdateFacets Then
                ' Here every face is included regardless of isVisible or selection, and the
                ' visible ranges are ignored, so the whole surface is present in the scene while
                ' being drawn with a transparent FacetMaterial.
                _facetGEOM = New Model3DGroup()
                q = 0
                Dim PointGEOM As MeshGeometry3D = New MeshGeometry3D
                Dim PointMaterials As New MaterialGroup
                PointMaterials.Children.Add(New FacetMaterial(Colors.Transparent, 1, False, False).Material)
                Dim PointModel As GeometryModel3D
                'setup the points
                For v = 0 To Vertices.Count - 1
                    PointGEOM.Positions.Add(Vertices(v).RefPoint)
                Next
                'setup the face shapes
                For f = 0 To Faces.Count - 1
                    With Faces(f)
                        PointGEOM.Normals.Add(.Normal)
                        PointGEOM.Normals.Add(.Normal)
                        PointGEOM.Normals.Add(.Normal)

                        PointGEOM.TriangleIndices.Add(.VertList(0))
                        PointGEOM.TriangleIndices.Add(.VertList(1))
                        PointGEOM.TriangleIndices.Add(.VertList(2))
                    End With
                Next

                PointModel = New GeometryModel3D
                PointModel.Geometry = PointGEOM
                PointModel.Material = PointMaterials
                _facetGEOM.Children.Add(PointModel)
            End If
            DetailsGeom.Children.Add(_facetGEOM)
        End If

        ' The geometry goes in first and _lights after it; both had been removed by the Clear near
        ' the top.
        Fixer_Group3D.Children.Add(DetailsGeom)
        Fixer_Group3D.Children.Add(_lights)

        sw.Stop()

        Dim strex As String = ""
        Dim fc, ec, vc As Integer
        ' Counts come from the full collections, not from the visible ranges, so hidden items are
        ' still counted.
        If Faces Is Nothing Then fc = 0 Else fc = Faces.Count
        If Edges Is Nothing Then ec = 0 Else ec = Edges.Count
        If Vertices Is Nothing Then vc = 0 Else vc = Vertices.Count
        ' An asterisk is appended when the change list is non-empty and _lastChange is 0 or more;
        ' with 12 faces, 30 edges and 20 vertices the title then reads "F: 12 (E: 30 V: 20) *".
        If _changes IsNot Nothing AndAlso _changes.Count > 0 And _lastChange > -1 Then strex = "*"
        Me.Title = "F: " & fc.ToString & " (E: " & ec.ToString & " V: " & vc.ToString & ") " & strex

    End Sub


    ''' <summary>
    ''' Rebuilds faces, edges and vertices. With flags, only the kinds flagged True are rebuilt.
    ''' </summary>
    Private Sub UpdateDisplay()
        UpdateDisplay(True, True, True)
    End Sub

    ''' <summary>
    ''' Only UpdateFacets is required; the omitted line and point flags default to False, so
    ''' UpdateDisplay(True) rebuilds faces and reuses the cached edge and vertex groups. Each
    ''' visible element's own Points and Normals are copied into one mesh per selection state,
    ''' giving at most two models per kind however many elements are visible.
    ''' </summary>
    Private Sub UpdateDisplay(ByVal UpdateFacets As Boolean, Optional ByVal UpdateLines As Boolean = False, Optional ByVal UpdatePoints As Boolean = False)
        Dim sw As New Stopwatch
        sw.Start()

        ' Same visibility rule as in UpdateDisplay_NEW: with _showSelectables True each kind
        ' follows its _allow flag, otherwise all kinds are shown, and this is set before the null
        ' check.
        If _showSelectables = True Then

            If _allowVertex Then
                _showVertices = True
            Else
                _showVertices = False
            End If
            If _allowEdge Then
                _showEdges = True
            Else
                _showEdges = False
            End If

            If _allowFacet Then
                _showFaces = True
            Else
                _showFaces = False
            End If
        Else
            _showVertices = True
            _showEdges = True
            _showFaces = True
        End If
        'Recreate and clear the existing scene

        If Faces Is Nothing OrElse Edges Is Nothing OrElse Vertices Is Nothing Then Exit Sub
        ' As above, a missing range list is created covering the whole collection, e.g. (0, Count
        ' - 1), or left empty when the collection is empty.
        If _visibleFaces Is Nothing Then
            _visibleFaces = New List(Of Tuple(Of Integer, Integer))
            If Faces.Count > 0 Then _visibleFaces.Add(New Tuple(Of Integer, Integer)(0, Faces.Count - 1))
        End If
        If _visibleEdges Is Nothing Then
            _visibleEdges = New List(Of Tuple(Of Integer, Integer))
            If Edges.Count > 0 Then _visibleEdges.Add(New Tuple(Of Integer, Integer)(0, Edges.Count - 1))
        End If
        If _visibleVertices Is Nothing Then
            _visibleVertices = New List(Of Tuple(Of Integer, Integer))
            If Vertices.Count > 0 Then _visibleVertices.Add(New Tuple(Of Integer, Integer)(0, Vertices.Count - 1))
        End If
        ' Clearing here also drops _lights, which are added back after the new geometry.
        Fixer_Group3D.Children.Clear()

        Dim i As Integer
        Dim v As Integer
        Dim f As Integer
        ' EditPtr and EditEdgePtr count into the unselected vertex and edge meshes and SelPtr into
        ' the selected meshes; SelPtr is shared by edges, vertices and selected faces and reset to
        ' zero before each kind, because each kind writes into new meshes.
        Dim EditPtr As Integer
        Dim EditEdgePtr As Integer
        Dim SelPtr As Integer
        Dim DetailsGeom As New Model3DGroup


        'Edges
        If _showEdges = True Then

            If UpdateLines Then
                EditEdgePtr = 0
                SelPtr = 0
                _lineGEOM = New Model3DGroup
                If Edges IsNot Nothing Then
                    Dim EditEdgeMaterial As MaterialGroup = Materials(2).Material
                    Dim SelEdgeMaterial As MaterialGroup = Materials(3).Material
                    Dim EditLineGEOM As MeshGeometry3D = New MeshGeometry3D
                    Dim SelLineGEOM As MeshGeometry3D = New MeshGeometry3D
                    Dim EditLineModel, SelLineModel As GeometryModel3D
                    ' Ranges follow the same rule as elsewhere: (2, 4) covers edges 2, 3 and 4,
                    ' while a negative Item2 means only the edge at Item1.
                    For i = 0 To _visibleEdges.Count - 1
                        Dim range As Tuple(Of Integer, Integer) = _visibleEdges(i)
                        If range.Item2 > -1 Then
                            For f = range.Item1 To range.Item2
                                With Edges(f)
                                    If .isVisible Then
                                        If .isSelected Then
                                            ' AddBoxPoints appends this edge's own box and
                                            ' receives the counter of the mesh it goes into by
                                            ' reference, so each box in that mesh is indexed after
                                            ' the ones before it.
                                            AddBoxPoints(SelLineGEOM, .Points, .Normals, SelPtr, False)
                                        Else
                                            AddBoxPoints(EditLineGEOM, .Points, .Normals, EditEdgePtr, False)
                                        End If
                                    End If
                                End With
                            Next
                        Else
                            With Edges(range.Item1)
                                If .isVisible Then
                                    If .isSelected Then
                                        AddBoxPoints(SelLineGEOM, .Points, .Normals, SelPtr, False)
                                    Else
                                        AddBoxPoints(EditLineGEOM, .Points, .Normals, EditEdgePtr, False)
                                    End If
                                End If
                            End With
                        End If

                    Next

                    ' One model holds all unselected edge boxes and one all selected ones, each
                    ' with its own material, so selection changes only move boxes between the two
                    ' meshes.
                    EditLineModel = New GeometryModel3D()
                    SelLineModel = New GeometryModel3D()
                    EditLineModel.Geometry = EditLineGEOM
                    EditLineModel.Material = EditEdgeMaterial
                    SelLineModel.Geometry = SelLineGEOM
                    SelLineModel.Material = SelEdgeMaterial
                    _lineGEOM.Children.Add(EditLineModel)
                    _lineGEOM.Children.Add(SelLineModel)

                End If
            End If
            DetailsGeom.Children.Add(_lineGEOM)
        End If
        'Vertices
        If _showVertices = True Then
            If UpdatePoints Then
                EditPtr = 0
                SelPtr = 0
                _pointGEOM = New Model3DGroup
                If Vertices IsNot Nothing Then
                    ' Selected vertices go into SelPointGEOM, which is drawn with Materials(1)
                    ' below, and unselected ones into EditPointGEOM with Materials(0), the same
                    ' assignment as in UpdateDisplay_NEW.
                    Dim SelPointMaterial As MaterialGroup = Materials(0).Material
                    Dim EditPointMaterial As MaterialGroup = Materials(1).Material
                    Dim EditPointGEOM As MeshGeometry3D = New MeshGeometry3D
                    Dim SelPointGEOM As MeshGeometry3D = New MeshGeometry3D
                    Dim EditPointModel, SelPointModel As GeometryModel3D
                    For i = 0 To _visibleVertices.Count - 1
                        Dim range As Tuple(Of Integer, Integer) = _visibleVertices(i)
                        If range.Item2 > -1 Then
                            For v = range.Item1 To range.Item2
                                With Vertices(v)
                                    If .isVisible Then
                                        If .isSelected Then
                                            ' CloseEnds True routes each vertex box through
                                            ' AddPointIndices, while edges above use False and
                                            ' AddLineIndices.
                                            AddBoxPoints(SelPointGEOM, .Points, .Normals, SelPtr, True)
                                        Else
                                            AddBoxPoints(EditPointGEOM, .Points, .Normals, EditPtr, True)
                                        End If
                                    End If
                                End With
                            Next
                        Else
                            With Vertices(range.Item1)
                                If .isVisible Then
                                    If .isSelected Then
                                        AddBoxPoints(SelPointGEOM, .Points, .Normals, SelPtr, True)
                                    Else
                                        AddBoxPoints(EditPointGEOM, .Points, .Normals, EditPtr, True)
                                    End If
                                End If
                            End With
                        End If
                    Next
                    EditPointModel = New GeometryModel3D
                    SelPointModel = New GeometryModel3D
                    EditPointModel.Geometry = EditPointGEOM
                    EditPointModel.Material = SelPointMaterial
                    SelPointModel.Geometry = SelPointGEOM
                    SelPointModel.Material = EditPointMaterial

                    _pointGEOM.Children.Add(EditPointModel)
                    _pointGEOM.Children.Add(SelPointModel)
                End If
            End If
            DetailsGeom.Children.Add(_pointGEOM)
        End If

        'Facets
        If _showFaces Then
            'done this way to unclutter the selection rendering process
            If UpdateFacets Then
                ' Faces are again split into an indexed PointGEOM for unselected faces and a
                ' copied-corner EditGEOM for selected ones, with the material set chosen by
                ' isTransparent.
                _facetGEOM = New Model3DGroup()
                EditPtr = 0
                SelPtr = 0
                Dim TransMaterial, TransBackMaterial, OpaqueMaterial, OpaqueBackMaterial As MaterialGroup
                Dim PointGEOM As MeshGeometry3D = New MeshGeometry3D
                Dim EditGEOM As MeshGeometry3D = New MeshGeometry3D
                If isTransparent Then
                    TransMaterial = Materials(4).Material
                    TransBackMaterial = Materials(6).Material
                    OpaqueMaterial = Materials(5).Material
                    OpaqueBackMaterial = Materials(7).Material
                Else
                    TransMaterial = Materials(8).Material
                    TransBackMaterial = Materials(10).Material
                    OpaqueMaterial = Materials(9).Material
                    OpaqueBackMaterial = Materials(11).Material
                End If
                Dim TransModel, OpaqueModel As GeometryModel3D

                'Setup the point space all at once
                For v = 0 To Vertices.Count - 1
                    ' Each vertex starts with a zero normal that the face loop below adds into, so
                    ' PointGEOM has exactly one normal per position.
                    PointGEOM.Positions.Add(Vertices(v).RefPoint)
                    PointGEOM.Normals.Add(New Vector3D(0, 0, 0))
                Next

                'load faces
                For i = 0 To _visibleFaces.Count - 1
                    'find the range of faces to load
                    Dim range As Tuple(Of Integer, Integer) = _visibleFaces(i)
                    If range.Item2 > -1 Then
                        For f = range.Item1 To range.Item2
                            With Faces(f)
                                If .isVisible Then
                                If .isSelected Then
                                    EditGEOM.Positions.Add(Vertices(.VertList(0)).RefPoint)
                                    EditGEOM.Positions.Add(Vertices(.VertList(1)).RefPoint)
                                    EditGEOM.Positions.Add(Vertices(.VertList(2)).RefPoint)

                                    EditGEOM.Normals.Add(.Normal)
                                    EditGEOM.Normals.Add(.Normal)
                                    EditGEOM.Normals.Add(.Normal)

                                    ' Three positions were just added for this face, so SelPtr
                                    ' names them: the first selected face uses 0, 1, 2 and the
                                    ' next 3, 4, 5.
                                    EditGEOM.TriangleIndices.Add(SelPtr)
                                    SelPtr += 1
                                    EditGEOM.TriangleIndices.Add(SelPtr)
                                    SelPtr += 1
                                    EditGEOM.TriangleIndices.Add(SelPtr)
                                    SelPtr += 1
                                Else
                                    ' Adding the face normal into each corner's slot blends
                                    ' normals across shared vertices: a vertex used by unselected
                                    ' faces with normals (0,0,1) and (1,0,0) ends with (1,0,1),
                                    ' while a vertex used only by selected faces keeps (0,0,0)
                                    ' since those faces live in EditGEOM.
                                    PointGEOM.Normals(.VertList(0)) = PointGEOM.Normals(.VertList(0)) + .Normal
                                    PointGEOM.Normals(.VertList(1)) = PointGEOM.Normals(.VertList(1)) + .Normal
                                    PointGEOM.Normals(.VertList(2)) = PointGEOM.Normals(.VertList(2)) + .Normal

                                    PointGEOM.TriangleIndices.Add(.VertList(0))
                                    PointGEOM.TriangleIndices.Add(.VertList(1))
                                    PointGEOM.TriangleIndices.Add(.VertList(2))
                                End If
                                End If
                            End With

                        Next
                    Else
                        ' The single-face path repeats the range body for face range.Item1 only.
                        With Faces(range.Item1)
                            If .isVisible Then
                                If .isSelected Then
                                    EditGEOM.Positions.Add(Vertices(.VertList(0)).RefPoint)
                                    EditGEOM.Positions.Add(Vertices(.VertList(1)).RefPoint)
                                    EditGEOM.Positions.Add(Vertices(.VertList(2)).RefPoint)

                                    EditGEOM.Normals.Add(.Normal)
                                    EditGEOM.Normals.Add(.Normal)
                                    EditGEOM.Normals.Add(.Normal)

                                    EditGEOM.TriangleIndices.Add(SelPtr)
                                    SelPtr += 1
                                    EditGEOM.TriangleIndices.Add(SelPtr)
                                    SelPtr += 1
                                    EditGEOM.TriangleIndices.Add(SelPtr)
                                    SelPtr += 1
                                Else
                                    PointGEOM.Normals(.VertList(0)) = PointGEOM.Normals(.VertList(0)) + .Normal
                                    PointGEOM.Normals(.VertList(1)) = PointGEOM.Normals(.VertList(1)) + .Normal
                                    PointGEOM.Normals(.VertList(2)) = PointGEOM.Normals(.VertList(2)) + .Normal

                                    PointGEOM.TriangleIndices.Add(.VertList(0))
                                    PointGEOM.TriangleIndices.Add(.VertList(1))
                                    PointGEOM.TriangleIndices.Add(.VertList(2))
                                End If
                            End If
                        End With
                    End If
                Next


                ' Unselected faces form the first model and selected faces the second; both carry
                ' back materials so triangles facing away are still drawn.
                TransModel = New GeometryModel3D()
                OpaqueModel = New GeometryModel3D()
                TransModel.Geometry = PointGEOM
                TransModel.Material = TransMaterial
                TransModel.BackMaterial = TransBackMaterial

                OpaqueModel.Geometry = EditGEOM
                OpaqueModel.Material = OpaqueMaterial
                OpaqueModel.BackMaterial = OpaqueBackMaterial

                _facetGEOM.Children.Add(TransModel)
                _facetGEOM.Children.Add(OpaqueModel)

            End If
            ' With UpdateFacets False the previously built _facetGEOM is reused as it is.
            DetailsGeom.Children.Add(_facetGEOM)


        Else
            'Show absolutely nothing on the screen - no matter what
            'This allows the clicking on invisible items
            If UpdateFacets Then
                ' All faces are placed here regardless of visibility, selection or the visible
                ' ranges, using a transparent FacetMaterial, so the surface is in the scene while
                ' drawing nothing.
                _facetGEOM = New Model3DGroup()
                EditPtr = 0
                SelPtr = 0
                Dim PointGEOM As MeshGeometry3D = New MeshGeometry3D
                Dim PointMaterials As New MaterialGroup
                PointMaterials.Children.Add(New FacetMaterial(Colors.Transparent, 1, False, False).Material)
                Dim PointModel As GeometryModel3D
                'setup the points
                For v = 0 To Vertices.Count - 1
                    PointGEOM.Positions.Add(Vertices(v).RefPoint)
                Next
                'setup the face shapes
                For f = 0 To Faces.Count - 1
                    With Faces(f)
                        PointGEOM.Normals.Add(.Normal)
                        PointGEOM.Normals.Add(.Normal)
                        PointGEOM.Normals.Add(.Normal)

                        PointGEOM.TriangleIndices.Add(.VertList(0))
                        PointGEOM.TriangleIndices.Add(.VertList(1))
                        PointGEOM.TriangleIndices.Add(.VertList(2))
                    End With
                Next

                PointModel = New GeometryModel3D
                PointModel.Geometry = PointGEOM
                PointModel.Material = PointMaterials
                _facetGEOM.Children.Add(PointModel)
            End If
            DetailsGeom.Children.Add(_facetGEOM)
        End If

        ' Geometry first, then _lights, both removed by the Clear near the top.
        Fixer_Group3D.Children.Add(DetailsGeom)
        Fixer_Group3D.Children.Add(_lights)

        sw.Stop()

        Dim strex As String = ""
        Dim fc, ec, vc As Integer
        ' Counts come from the whole collections, so hidden items still count; the Nothing checks
        ' keep each count at zero for a missing collection.
        If Faces Is Nothing Then fc = 0 Else fc = Faces.Count
        If Edges Is Nothing Then ec = 0 Else ec = Edges.Count
        If Vertices Is Nothing Then vc = 0 Else vc = Vertices.Count
        ' The asterisk appears when _changes is non-empty and _lastChange is 0 or more, e.g. "F: 8
        ' (E: 18 V: 6) *".
        If _changes IsNot Nothing AndAlso _changes.Count > 0 And _lastChange > -1 Then strex = "*"
        Me.Title = "F: " & fc.ToString & " (E: " & ec.ToString & " V: " & vc.ToString & ") " & strex

    End Sub

    ''' <summary>
    ''' Appends all of Points and then all of Normals to Mesh in array order, then hands triangle
    ''' indexing to AddPointIndices when CloseEnds is True or to AddLineIndices otherwise. LastIndex
    ''' is ByRef, so the index helper works on the caller's own counter for this mesh, which the
    ''' callers keep separate for selected and unselected meshes.
    ''' </summary>
    Private Sub AddBoxPoints(ByRef Mesh As MeshGeometry3D, ByRef Points As Point3D(), ByRef Normals As Vector3D(), ByRef LastIndex As Integer, ByVal CloseEnds As Boolean)
        Dim p As Integer

        For p = 0 To Points.Length - 1
            Mesh.Positions.Add(Points(p))
        Next
        For p = 0 To Normals.Length - 1
            Mesh.Normals.Add(Normals(p))
        Next

        ' CloseEnds is True for vertex boxes and False for edge boxes in every call shown, so this
        ' choice separates the two index layouts.
        If CloseEnds Then
            AddPointIndices(Mesh, LastIndex)
        Else
            AddLineIndices(Mesh, LastIndex)
        End If
    End Sub

#End Region
End Class

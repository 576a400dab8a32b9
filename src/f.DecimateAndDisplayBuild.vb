' Runs mesh decimation on one chosen body of the loaded model and rebuilds the WPF 3D scene from
' the shared STL triangle array. LaunchDecimateTool sends the selected body's feature, along with
' Edges and Vertices, to the decimation window. It merges the returned triangles with those of the
' untouched bodies into STL, then rederives bodies, normals, areas and counts and runs the
' optional INI-driven follow-up steps. CreateDisplayFromArrays groups STL triangles into one mesh
' per body by each triangle's Tag, attaches materials and adds overlays. The RefreshDisplayData
' overloads chain saving, scene rebuild and camera recentering. FnPt is updated as work progresses
' so that an error report names the last step reached.
Option Compare Text

Imports InStep.eCAD
Imports LogicNP.CryptoLicensing
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports System.Security.Permissions
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports Microsoft.VisualBasic.Strings


Partial Public Class f
    Inherits System.Windows.Window

#Region "    Constructors, Dims, Seting Translation"

#End Region


    ''' <summary>
    ''' Holds one mesh per body, with the same index as Bodies and BodiesDisplay.
    ''' CreateDisplayFromArrays reallocates and refills it on every rebuild.
    ''' </summary>
    Private BodyMeshes() As MeshGeometry3D


#Region "Decimation Tools"

    ''' <summary>
    ''' Sets isInProcess for the duration of the tool and clears it on every exit path. FnName and
    ''' FnPt act as breadcrumbs; the catch block turns FnPt into an error tag.
    ''' </summary>
    Private Sub LaunchDecimateTool() Handles BtnLaunchDecimate.Click
        UserSteps.Add("tlbDecimateClick")
        isInProcess = True
        FnName = "MainDec"
        FnPt = 1
        Dim b As Integer
        ' The tool needs bodies with a feature plus non-empty Edges and Vertices. Without them the
        ' user is told and nothing is changed.
        If Bodies Is Nothing OrElse Bodies.Length = 0 OrElse Bodies(0).Feature Is Nothing OrElse Edges Is Nothing OrElse Edges.Length = 0 OrElse Vertices Is Nothing OrElse Vertices.Length = 0 Then
            MsgBox(AppLang.Trans("This function requires a file to be loaded", "..."))
            isInProcess = False
            Exit Sub
        End If
        FnPt = 2
        Try
            FnPt = 1000
            ' Edges and Vertices are associated first because the decimation window receives both
            ' arrays directly.
            AssociateEdges()
            FnPt = 10001
            AssociateVertices()
            FnPt = 10002
            b = 1
            FnPt = 10003
            ' With several bodies the user picks one from a checkbox list in which only body 0
            ' starts checked. A single body is used without asking.
            If Bodies.Length > 1 Then
                Dim SelBodies(Bodies.Length - 1) As Boolean
                Dim VisArr(3) As Boolean

                Dim w_ltv As New windowListSelection(LANG, VisArr)

                For i = 0 To Bodies.Length - 1
                    Dim cbItem As New CheckBox
                    cbItem.Tag = i
                    cbItem.Content = Bodies(i).Name
                    cbItem.IsChecked = i < 1

                    w_ltv.stackPanel.Children.Add(cbItem)
                Next
                FnPt = 10004
                w_ltv.ShowDialog()
                FnPt = 10005
                If w_ltv.isCancel Then
                    isInProcess = False
                    Exit Sub
                End If
                FnPt = 10006
                Dim SP As StackPanel = w_ltv.stackPanel
                b = -1
                ' Checkboxes were added in body order, so a child's position equals its body
                ' index. Only the first checked box counts: checking bodies 1 and 3 decimates body
                ' 1 alone.
                For i = 0 To SP.Children.Count - 1
                    If DirectCast(SP.Children(i), CheckBox).IsChecked.Value Then
                        b = i
                        Exit For
                    End If
                Next

                FnPt = 10007
                ' b stays -1 when nothing is checked, so the tool stops here instead of indexing
                ' Bodies with -1.
                If b = -1 Then
                    MsgBox("No items selected. Exiting Tool...")
                    Cursor = Nothing
                    isInProcess = False
                    Exit Sub
                End If
                FnPt = 10008
            ElseIf Bodies.Length = 1 Then
                b = 0
            End If
            FnPt = 10010
            ' Feature vertices and normals are refreshed so the window is built from the current
            ' geometry.
            UpdateFeatureVertices()

            FnPt = 10020
            UpdateFeatureNormals()

            FnPt = 10030

            Dim w_decimate As Decimate.windowDecimate

            ' The wait cursor covers only the window's construction and is cleared before the
            ' modal dialog opens.
            Cursor = Cursors.Wait
            w_decimate = New Decimate.windowDecimate(Bodies(b).Feature, Edges, Vertices, BodiesDisplay(b).Color)

            Cursor = Nothing

            FnName = "MainDec2"
            FnPt = 10040
            w_decimate.ShowDialog()
            FnPt = 10050
            ' The consolidation flag is read now because w_decimate is released further down,
            ' before tlbCombineFeatures needs the value.
            Dim BodyConsolidated As Boolean = False
            BodyConsolidated = w_decimate.BodyWasConsolidated
            FnPt = 10060
            ' The model is replaced only when the window returned triangles. An empty or missing
            ' result leaves STL and Bodies as they were.
            If w_decimate.OutputSTL IsNot Nothing AndAlso w_decimate.OutputSTL.Length > 0 Then
                Dim STLs As New List(Of STLData())
                ' Triangles of every body except the decimated one are gathered via ToSTL so they
                ' survive the replacement of STL.
                If Bodies.Length > 1 Then
                    For i = 0 To Bodies.Length - 1
                        If i <> b Then
                            STLs.Add(ToSTL(i))
                        End If
                    Next
                End If

                FnPt = 10070
                ' The decimated triangles come first, followed by the other bodies in index order.
                ' For 3 bodies with b = 1 the order is body 1's new triangles, then body 0, then
                ' body 2.
                Dim NEWSTL() As STLData = w_decimate.OutputSTL
                If STLs.Count > 0 Then
                    Dim ls As New List(Of STLData)(NEWSTL)
                    For i = 0 To STLs.Count - 1
                        For k = 0 To STLs(i).Length - 1
                            ls.Add(STLs(i)(k))
                        Next
                    Next
                    ReDim NEWSTL(ls.Count - 1)
                    ls.CopyTo(NEWSTL)
                    ls = Nothing
                End If

                FnPt = 10080
                If NEWSTL Is Nothing Then
                    isInProcess = False
                    Exit Sub
                End If

                ' STL is sized to the merged count and receives the same STLData references one
                ' for one. The final ReDim Preserve trims it to z entries, which equals
                ' NEWSTL.Length.
                ReDim STL(NEWSTL.Length - 1)
                Dim z = 0
                For i = 0 To NEWSTL.Length - 1
                    If z > STL.Length - 1 Then
                        ReDim Preserve STL(STL.Length + 100000)
                    End If
                    If STL(z) Is Nothing Then
                        STL(z) = New STLData
                    End If
                    STL(z) = NEWSTL(i)
                    z += 1
                Next
                ReDim Preserve STL(z - 1)

                FnPt = 10090
                ' Bodies are rederived from the new triangle array through the OBJ conversion, and
                ' the loaded-data state is reinitialised. Facet consolidation is marked as not
                ' done because the triangles changed.
                Dim ol = STLtoOBJ(True)
                FnPt = 10100
                FindOBJBodies(ol)
                FnPt = 10110
                _FacetsConsolidated = False
                InitLoadedData()

                FnPt = 10120
                ' An argument of -1 recomputes normals and areas for all bodies. Edge counts,
                ' vertex counts and surface areas are then refreshed per body.
                CalculateNormalsAndAreas(-1)

                FnPt = 10130
                For i = 0 To Bodies.Length - 1
                    With Bodies(i)
                        .NumEdges = NumberOfEdgesInBody(i)
                        .NumVertices = NumberOfVerticesInBody(i)
                        .SurfaceArea = BodySurfaceArea(i)
                    End With
                Next
                FnPt = 10140
                UpdateFeatureVertices()
                FnPt = 10150
                UpdateBodySolidInformation()
                FnPt = 10160
                ' Reselecting _SelBody refreshes the UI state that depends on the current
                ' selection after the bodies were rebuilt.
                BodySelected(_SelBody)
                FnPt = 10170
                w_decimate = Nothing
                Dim ok As Boolean
                FnPt = 10180
                ' Each follow-up step runs only when its INI key exists and is true. They run in a
                ' fixed order: normal fix, basic degeneracy removal, feature combination if the
                ' window consolidated bodies, error wizard, then the export prompt.
                If INI.TryGet("Run_PostDecimate_NormalFix", ok) Then
                    If ok Then
                        CheckNormals()
                        StatusUpdate("", False)
                    End If
                End If
                FnPt = 10190
                If INI.TryGet("Run_PostDecimate_BasicFix", ok) Then
                    If ok Then
                        tlbRemoveDegeneracies()
                        StatusUpdate("", False)
                    End If
                End If
                FnPt = 10200
                If BodyConsolidated Then
                    tlbCombineFeatures(Nothing, Nothing, -1)
                End If
                FnPt = 10210
                If INI.TryGet("Run_PostDecimate_Error_Check", ok) Then
                    If ok Then
                        RunImportAnalysisWizard(Me, Nothing)
                    End If
                End If
                FnPt = 10220

                GC.Collect()
                If INI.TryGet("Run_PostDecimate_Ask_Export", ok) Then
                    If ok Then
                        tlbExport(Me, Nothing)
                    End If
                End If

                FnPt = 10230
            End If
        Catch ex As Exception
            ' The exception is stored and submitted, then reported with a tag built from FnPt. A
            ' failure inside UpdateFeatureNormals, for example, is tagged "Decimate_S10020".
            ErrEx = ex : isInProcess = False
            SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "Decimate_S" & FnPt.ToString, ex)
        End Try
        isInProcess = False
    End Sub

#End Region

#Region "Creating the Geometry in the GeomTreeView"

    ''' <summary>
    ''' Rebuilds the whole scene from STL. EdgeThickness is the pen width in the unit-square
    ''' coordinates of the edge texture, so 0.01 is one percent of a facet's texture span.
    ''' </summary>
    Private Sub CreateDisplayFromArrays(Optional EdgeThickness As Double = 0.01)
        If Bodies Is Nothing Then Exit Sub

        Dim MainGroup3D As New Model3DGroup
        ' Each triangle maps its three corners to these texture points. The brush draws the
        ' outline of that same unit triangle, so a facet using it shows its three edges as a
        ' wireframe overlay.
        Dim pnts() As Point = {New Point(0, 0), New Point(0, 1), New Point(1, 1)}
        Dim EdgeTexture As New VisualBrush
        Dim dv As New DrawingVisual()
        Dim dc As DrawingContext = dv.RenderOpen()
        Dim pen As New Pen(Brushes.Black, EdgeThickness)
        dc.DrawLine(pen, New Point(0, 0), New Point(0, 1))
        dc.DrawLine(pen, New Point(0, 1), New Point(1, 1))
        dc.DrawLine(pen, New Point(1, 1), New Point(0, 0))

        dc.Close()
        EdgeTexture.Visual = dv

        ' Both the mono and stereo groups are cleared before UpdateDisplayProperties. An empty
        ' Bodies array therefore still leaves an empty scene rather than stale models.
        Group3D.Children.Clear()
        Group3D_Stereo.Children.Clear()


        UpdateDisplayProperties()
        If Bodies.Length = 0 Then Exit Sub

        ReDim BodyMeshes(Bodies.Length - 1)
        Dim BodyMeshModels(Bodies.Length - 1) As GeometryModel3D

        Dim mg As MaterialGroup = New MaterialGroup
        For i = 0 To BodyMeshes.Length - 1
            BodyMeshes(i) = New MeshGeometry3D
            BodyMeshModels(i) = New GeometryModel3D
        Next

        ' Triangles are not shared-vertex meshes: every corner is added as its own position, and
        ' the index is a running counter. In VB a local declared without an initializer inside a
        ' loop keeps its value between iterations. kStart therefore runs on across triangles and
        ' resets only when the Tag rises above the last one seen. This expects STL grouped by
        ' ascending Tag. For example, two body-0 triangles get indices 0 to 5, and the first
        ' body-1 triangle restarts at 0.
        Dim iProcessing As Integer
        For j = 0 To STL.Length - 1
            Dim idx As Integer = STL(j).Tag
            Dim kStart As Integer
            If idx > iProcessing Then kStart = 0 : iProcessing = idx
            For k = 0 To 2
                With BodyMeshes(idx)
                    .Positions.Add(STL(j).P(k))
                    .Normals.Add(STL(j).Normal(k))
                    .TriangleIndices.Add(kStart)
                    .TextureCoordinates.Add(pnts(k))
                    kStart += 1
                End With
            Next
        Next
        ' UpdateRepresentation runs after every mesh is filled and before the meshes are attached
        ' to models.
        UpdateRepresentation()

        For i = 0 To BodyMeshes.Length - 1
            BodyMeshModels(i).Geometry = BodyMeshes(i)
            BodyMeshModels(i).Transform = New Transform3DGroup

            ' The front material stacks only the enabled emissive, diffuse and specular materials,
            ' plus the edge overlay when edges are shown.
            mg = New MaterialGroup
            If BodiesDisplay(i).EmissiveIsEnabled Then mg.Children.Add(BodiesDisplay(i).EmissiveMat)
            If BodiesDisplay(i).DiffuseIsEnabled Then mg.Children.Add(BodiesDisplay(i).DiffuseMat)
            If BodiesDisplay(i).SpecularIsEnabled Then mg.Children.Add(BodiesDisplay(i).SpecularMat)
            If BodiesDisplay(i).ShowEdges Then
                mg.Children.Add(New DiffuseMaterial(EdgeTexture))
            End If

            BodyMeshModels(i).Material = mg

            ' The back face either reuses the front material or gets a dark grey whose alpha
            ' follows opacity. Opacity 0.5 gives 255 * 0.5 = 127.5, which the Byte conversion
            ' rounds to 128. Opacity 0 gets no grey layer, only the optional edges.
            If _
            BodiesDisplay(i).MaterialOnBothSides Then
                BodyMeshModels(i).BackMaterial = mg
            Else
                Dim bg As MaterialGroup = New MaterialGroup
                If BodiesDisplay(i).Opacity > 0 Then
                    Dim alph As Byte = 255 * BodiesDisplay(i).Opacity
                    Dim bd As SpecularMaterial = New SpecularMaterial(New SolidColorBrush(Color.FromArgb(alph, 30, 30, 30)), 100)
                    Dim bf As DiffuseMaterial = New DiffuseMaterial(New SolidColorBrush(Color.FromArgb(alph, 70, 70, 70)))

                    bg.Children.Add(bd)
                    bg.Children.Add(bf)
                End If
                If BodiesDisplay(i).ShowEdges Then
                    bg.Children.Add(New DiffuseMaterial(EdgeTexture))
                End If

                BodyMeshModels(i).BackMaterial = bg
            End If
        Next
        ' Opaque bodies are added before translucent ones, so the translucent surfaces are drawn
        ' later and blend over geometry that is already rendered.
        For i = 0 To BodyMeshModels.Length - 1
            If BodiesDisplay(i).Opacity = 1 Then
                MainGroup3D.Children.Add(BodyMeshModels(i))
                If _3DEnabled Then Group3D_Stereo.Children.Add(BodyMeshModels(i))
            End If
        Next
        For i = 0 To BodyMeshModels.Length - 1
            If BodiesDisplay(i).Opacity < 1 Then
                MainGroup3D.Children.Add(BodyMeshModels(i))
                If _3DEnabled Then Group3D_Stereo.Children.Add(BodyMeshModels(i))
            End If
        Next
        ' Each selected list item adds a bounding box. The item tag loses its first character and
        ' the rest is parsed as the body index, so a tag such as "x3" selects body 3.
        If _ShowSelected AndAlso _SelBody >= 0 AndAlso Bodies(_SelBody).Feature IsNot Nothing Then
            Dim SelBodIdx As New List(Of Integer)
            For v = 0 To GeomTreeView.SelectedItems.Count - 1
                Dim itm As ListViewItem = TryCast(GeomTreeView.SelectedItems(v), ListViewItem)
                If itm IsNot Nothing Then SelBodIdx.Add(CInt(Mid(itm.Tag.ToString, 2)))
            Next
            For v = 0 To SelBodIdx.Count - 1
                MainGroup3D.Children.Add(BoundingBoxDisplay(Bodies(SelBodIdx(v)).ExtentMax, Bodies(SelBodIdx(v)).ExtentMin))
            Next
        End If
        ' Each visible error pointer becomes an arrow. Its length is 25.4 times Size times the
        ' start-to-tip distance, and it is rotated from the +X axis onto the pointer direction.
        ' For direction (0,1,0) the axis is (0,0,1) with a 90 degree angle. An opposite direction
        ' such as (-1,0,0) has a zero cross product and falls back to the Z axis at 180 degrees.
        ' Exceptions are swallowed so that a bad pointer cannot stop the scene from being built.
        Try
            If _showIssueIndicatorsInErrWiz AndAlso ErrorPointer IsNot Nothing Then
                Dim ThisArrow As GeometryModel3D() = New GeometryModel3D(ErrorPointer.Length - 1) {}
                For i = 0 To ErrorPointer.Length - 1
                    With ErrorPointer(i)
                        If .Visible Then
                            ThisArrow(i) = New GeometryModel3D
                            ThisArrow(i).Geometry = GetArrowMesh(CDbl(25.4F) * .Size * Point3D.Subtract(.TipPoint, .StartPoint).Length)
                            Dim transGroup As New Transform3DGroup
                            Dim diffVec As Vector3D = Point3D.Subtract(.TipPoint, .StartPoint)
                            Dim axis As Vector3D = Vector3D.CrossProduct(New Vector3D(1, 0, 0), diffVec)
                            Dim angle As Double = Math.Acos(Vector3D.DotProduct(New Vector3D(1, 0, 0), diffVec) / diffVec.Length) * 180 / Math.PI
                            If axis.LengthSquared = 0 Then axis = New Vector3D(0, 0, 1)
                            If Double.IsNaN(angle) Then angle = 0
                            Dim QRot As New QuaternionRotation3D(New Quaternion(axis, angle))
                            transGroup.Children.Add(New RotateTransform3D(QRot, New Point3D(0, 0, 0)))
                            ' The rotated arrow is moved to TipPoint, the point being indicated.
                            transGroup.Children.Add(New TranslateTransform3D(CVector3d(.TipPoint)))
                            ThisArrow(i).Transform = transGroup
                            ThisArrow(i).Material = .Material
                            ThisArrow(i).BackMaterial = .BackMaterial

                            MainGroup3D.Children.Add(ThisArrow(i))
                            If _3DEnabled Then Group3D_Stereo.Children.Add(ThisArrow(i))
                        End If
                    End With
                Next
            End If
        Catch ex As Exception

        End Try
        ' The assembled group is added to Group3D as a single child, and the view is then
        ' recentred on the new content.
        If MainGroup3D IsNot Nothing Then Group3D.Children.Add(MainGroup3D)
        SetCenter()
    End Sub

    ''' <summary>
    ''' Follows the same mesh build as CreateDisplayFromArrays, without texture coordinates, edge
    ''' overlay or selection boxes. Non-double-sided bodies share one grey back material with alpha
    ''' 155, models go directly into Group3D, and arrows are placed at StartPoint with no zero-axis
    ''' or NaN handling.
    ''' </summary>
    Private Sub CreateDisplayFromArrays_ORIG()
        If Bodies Is Nothing Then Exit Sub

        Group3D.Children.Clear()
        Group3D_Stereo.Children.Clear()


        UpdateDisplayProperties()
        ReDim BodyMeshes(Bodies.Length - 1)
        Dim BodyMeshModels(Bodies.Length - 1) As GeometryModel3D

        Dim mg As MaterialGroup = New MaterialGroup
        For i = 0 To BodyMeshes.Length - 1
            BodyMeshes(i) = New MeshGeometry3D
            BodyMeshModels(i) = New GeometryModel3D
        Next
        Dim iProcessing As Integer
        For j = 0 To STL.Length - 1
            Dim idx As Integer = STL(j).Tag
            Dim kStart As Integer
            If idx > iProcessing Then kStart = 0 : iProcessing = idx
            For k = 0 To 2
                With BodyMeshes(idx)
                    .Positions.Add(STL(j).P(k))
                    .Normals.Add(STL(j).Normal(k))
                    .TriangleIndices.Add(kStart)
                    kStart += 1
                End With
            Next
        Next
        UpdateRepresentation()

        Dim largeMG As MaterialGroup = New MaterialGroup
        Dim bd As SpecularMaterial = New SpecularMaterial(New SolidColorBrush(Color.FromArgb(155, 30, 30, 30)), 100)
        Dim bf As DiffuseMaterial = New DiffuseMaterial(New SolidColorBrush(Color.FromArgb(155, 70, 70, 70)))

        largeMG.Children.Add(bd)
        largeMG.Children.Add(bf)

        For i = 0 To BodyMeshes.Length - 1
            BodyMeshModels(i).Geometry = BodyMeshes(i)
            BodyMeshModels(i).Transform = New Transform3DGroup

            mg = New MaterialGroup
            If BodiesDisplay(i).EmissiveIsEnabled Then mg.Children.Add(BodiesDisplay(i).EmissiveMat)
            If BodiesDisplay(i).DiffuseIsEnabled Then mg.Children.Add(BodiesDisplay(i).DiffuseMat)
            If BodiesDisplay(i).SpecularIsEnabled Then mg.Children.Add(BodiesDisplay(i).SpecularMat)

            BodyMeshModels(i).Material = mg

            If BodiesDisplay(i).MaterialOnBothSides Then
                BodyMeshModels(i).BackMaterial = mg
            Else
                BodyMeshModels(i).BackMaterial = largeMG
            End If
        Next

        For i = 0 To BodyMeshModels.Length - 1
            If BodiesDisplay(i).Opacity = 1 Then
                Group3D.Children.Add(BodyMeshModels(i))
                If _3DEnabled Then Group3D_Stereo.Children.Add(BodyMeshModels(i))
            End If
        Next
        For i = 0 To BodyMeshModels.Length - 1
            If BodiesDisplay(i).Opacity < 1 Then
                Group3D.Children.Add(BodyMeshModels(i))
                If _3DEnabled Then Group3D_Stereo.Children.Add(BodyMeshModels(i))
            End If
        Next
        Try
            For i = 0 To Text.Length - 1
            Next
        Catch

        End Try

        Try
            If ErrorPointer IsNot Nothing Then
                Dim ThisArrow As GeometryModel3D() = New GeometryModel3D(ErrorPointer.Length - 1) {}
                For i = 0 To ErrorPointer.Length - 1
                    With ErrorPointer(i)
                        If .Visible Then
                            ThisArrow(i) = New GeometryModel3D
                            ThisArrow(i).Geometry = GetArrowMesh(CDbl(25.4F) * .Size * Point3D.Subtract(.TipPoint, .StartPoint).Length)
                            Dim transGroup As New Transform3DGroup
                            Dim diffVec As Vector3D = Point3D.Subtract(.TipPoint, .StartPoint)
                            Dim axis As Vector3D = Vector3D.CrossProduct(New Vector3D(1, 0, 0), diffVec)
                            Dim angle As Double = Math.Acos(Vector3D.DotProduct(New Vector3D(1, 0, 0), diffVec) / diffVec.Length) * 180 / Math.PI
                            Dim QRot As New QuaternionRotation3D(New Quaternion(axis, angle))
                            transGroup.Children.Add(New RotateTransform3D(QRot, New Point3D(0, 0, 0)))
                            transGroup.Children.Add(New TranslateTransform3D(CVector3d(.StartPoint)))
                            ThisArrow(i).Transform = transGroup
                            ThisArrow(i).Material = .Material
                            ThisArrow(i).BackMaterial = .BackMaterial

                            Group3D.Children.Add(ThisArrow(i))
                            If _3DEnabled Then Group3D_Stereo.Children.Add(ThisArrow(i))
                        End If
                    End With
                Next
            End If
        Catch
        End Try
        SetCenter()
    End Sub
    ''' <summary>
    ''' Applies the app culture on every key release, but only F5 triggers the full refresh.
    ''' </summary>
    Private Sub RefreshDisplayData(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        SetCulture(AppInfo.AppCulture)
        If e.Key = System.Windows.Input.Key.F5 Then
            If CFG.ViewType.ToLower <> "flat" Then VertexNormalsCalc(-1, True)
            SaveGSTL()
            CreateDisplayFromArrays()
            ReCenterCamera()
        End If
    End Sub
    ''' <summary>
    ''' Vertex normals are recalculated for every body unless the view type is flat. The data is
    ''' then saved, the scene rebuilt and the camera recentred.
    ''' </summary>
    Private Sub RefreshDisplayData()
        If CFG.ViewType.ToLower <> "flat" Then VertexNormalsCalc(-1, True)
        SaveGSTL()
        CreateDisplayFromArrays()
        ReCenterCamera()
    End Sub

    ''' <summary>
    ''' The scene is rebuilt from STL before the given body's normals, area, centroids and extents
    ''' are recalculated. Those recalculations are skipped when UpdateBody is not below
    ''' Bodies.Length.
    ''' </summary>
    Private Sub RefreshDisplayData(ByVal UpdateBody As Integer, ByVal ReAssociateVerts As Boolean)
        SaveGSTL()
        CreateDisplayFromArrays()
        If UpdateBody < Bodies.Length Then
            CalculateNormalsAndAreas(UpdateBody)
            Bodies(UpdateBody).SurfaceArea = BodySurfaceArea(UpdateBody)
            VertexNormalsCalc(UpdateBody, ReAssociateVerts)
            CalculateCentroids(UpdateBody)
            UpdateBodyExtents(UpdateBody)
        End If
        ReCenterCamera()
    End Sub
#End Region


End Class

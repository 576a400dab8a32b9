' Tools-menu handlers for a WPF window that edit a loaded finite element mesh, report on it and
' export the 3D scene. The mesh editors drop elements by type code on either side of 30, remove
' unused vertices, and run negative-volume and face-angle checks. All of them work on the shared
' VolMesh and must pass the _VolMeshLoaded and _FELicenseOK guards before touching it. The XAML
' export walks Bodies in parallel with BodiesDisplay, reads triangle corners through Edges and
' Vertices, collects lights from Group3D, and hands the result to a modal dialog. Block conversion
' rebuilds OBJ from body extents. Because Option Compare Text is on, string comparisons such as
' Representation = "FULL" ignore case.
Option Compare Text

Imports System.Math
Imports System.ComponentModel

Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

Imports Microsoft.Win32

Partial Class f
    Inherits System.Windows.Window

#Region " Windows Form Designer generated code "

#End Region

#Region " Model Data"
    ''' <summary>
    ''' Read in parallel with Bodies in the XAML export, using the same index i, so it must have at
    ''' least as many entries as Bodies; only entries whose Representation is "FULL" are exported.
    ''' </summary>
    Dim BodiesDisplay() As BodyDisplay
    ''' <summary>
    ''' Region names listed in the mesh statistics report; when it is Nothing the report shows
    ''' "N/A".
    ''' </summary>
    Dim VolMeshNames As String()
#End Region

#Region " Display Control Data "
#End Region

#Region " Language Variables "
#End Region

#Region " General Form Data"
#End Region

#Region " Tools Menu "

    ' Del Surf Mesh
    Private Sub tlbDelSurfMesh() Handles BtnDeleteSurfaceMesh.Click
        Try
            ' Records a breadcrumb for the error report that SubmitCurrentErrAsync sends if this
            ' handler fails.
            AppErrs.UserSteps.Add("tlbDelSurfClick")
            SetCulture(AppInfo.AppCulture)
            If _VolMeshLoaded = False Then 'All Vol Mesh Items required
                MsgBox(LANG.Translate("This function requires a finite element mesh to be loaded"))
                Exit Sub
            End If
            ' A failed license check exits without a message, unlike the mesh check above.
            If Not _FELicenseOK Then Exit Sub
            ' FnName and the FnPt values set below tell which stage of this handler was running
            ' when an error report is sent.
            AppErrs.FnName = "MainDelSurfMesh"

            Dim i, NumTria As Integer
            Dim ElemList As New ArrayList
            AppErrs.FnPt = 1
            NumTria = 0
            ' Keeps only elements whose type code is above 30 and drops every other element; the
            ' kept elements keep their original order.
            For i = 0 To VolMesh.Element.Length - 1
                If VolMesh.Element(i).Type > 30 Then ElemList.Add(VolMesh.Element(i))
            Next
            AppErrs.FnPt = 2
            ' The removed count is the original length minus the kept count; for example, 100
            ' elements with 40 kept reports 60 removed.
            NumTria = VolMesh.Element.Length - ElemList.Count
            ' When no element is kept this becomes ReDim (-1), which leaves a zero-length array
            ' rather than Nothing.
            ReDim VolMesh.Element(ElemList.Count - 1)
            For i = 0 To ElemList.Count - 1
                VolMesh.Element(i) = ElemList.Item(i)
            Next
            AppErrs.FnPt = 3
            If NumTria > 0 Then
                StatusUpdate(LANG.Translate("Removed", " ") & NumTria.ToString & " " & LANG.Translate("shell elements"), True)
            Else
                StatusUpdate(LANG.Translate("No shell elements found"), True)
            End If
            ' The flag is set even when no shell elements were found.
            _noSurfaceMesh = True
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    ' Del Vol Mesh
    Private Sub tlbDelVolMesh() Handles BtnDeleteVolMesh.Click
        Try
            AppErrs.UserSteps.Add("tlbDelVolMeshClick")
            SetCulture(AppInfo.AppCulture)
            If _VolMeshLoaded = False Then 'All Vol Mesh Items required
                MsgBox(LANG.Translate("This function requires a finite element mesh to be loaded"))
                Exit Sub
            End If
            If Not _FELicenseOK Then Exit Sub
            AppErrs.FnName = "MainDelVolMesh"
            Dim i, NumTria As Integer
            Dim VMesh As New Mesh
            AppErrs.FnPt = 1
            ' Sized to the full element count so the keep loop can write compactly without growing
            ' the array; the array is trimmed after the loop.
            ReDim VMesh.Element(VolMesh.Element.Length - 1)
            NumTria = 0
            AppErrs.FnPt = 2
            For i = 0 To VolMesh.Element.Length - 1
                ' Keeps only type codes below 30, the opposite side of the threshold used by the
                ' surface-mesh delete.
                If VolMesh.Element(i).Type < 30 Then
                    VMesh.Element(NumTria) = VolMesh.Element(i)
                    NumTria = NumTria + 1
                End If
            Next
            AppErrs.FnPt = 3
            ' Trims to the kept count; with zero kept this yields an empty array.
            ReDim Preserve VMesh.Element(NumTria - 1)
            ' NumTria is reused here: it now holds the number of removed elements instead of the
            ' number kept.
            NumTria = VolMesh.Element.Length - VMesh.Element.Length
            AppErrs.FnPt = 4
            ' Replaces VolMesh's element array with the compacted one.
            VolMesh.Element = VMesh.Element
            AppErrs.FnPt = 5
            If NumTria > 0 Then
                StatusUpdate(LANG.Translate("Removed", " ") & NumTria.ToString & " " & LANG.Translate("volumetric elements"), True)
            Else
                StatusUpdate(LANG.Translate("No volume elements found"), True)
            End If
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    ' Remove Unused Volumetric Vertices
    Private Sub tlbRemUnusedVolVerts() Handles BtnRemoveUnusedVolVerts.Click
        AppErrs.UserSteps.Add("tlbRemUnusedVolVertsClick")
        SetCulture(AppInfo.AppCulture)
        If _VolMeshLoaded = False Then 'All Vol Mesh Items required
            MsgBox(LANG.Translate("This function requires a finite element mesh to be loaded"))
            Exit Sub
        End If
        If Not _FELicenseOK Then Exit Sub
        AppErrs.FnName = "MainRemUnusedVolVerts"
        ' Only the vertex removal sits inside the Try; the guards above run unprotected.
        Try
            RemoveUnusedVertices(True)
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "ToolRemoveVolumeVerts", ex)
        End Try
    End Sub


    ' Export the current 3D scene to XAML.
    Private Sub tlbXAMLExport()
        SetCulture(AppInfo.AppCulture)
        Try
            ' With no bodies there is nothing to export, so the dialog is never shown.
            If Bodies Is Nothing Then Exit Sub
            Dim XAMLData As New XAMLCustomWriter
            '-- Set camera and background ---
            Dim i, Count, VC As Integer
            Dim MyArray As ArrayList

            Dim myColorsXAML As XAMLCustomWriter.Colors
            Dim myCustomLogoXAML As XAMLCustomWriter.Logo
            Dim myGraphicalXAML As XAMLCustomWriter.Graphical
            Dim myContent3DXAML As XAMLCustomWriter.Content3D
            Dim myControlXAML As XAMLCustomWriter.Control
            Dim myInitCameraLoc As XAMLCustomWriter.CameraSetting


            myContent3DXAML = New XAMLCustomWriter.Content3D
            ' The current display mode picks which background gradient is exported and whether
            ' stereo is switched on.
            If _3DEnabled Then
                myColorsXAML.BackgroundBottom = _3DBackColorBottom
                myColorsXAML.BackgroundTop = _3DBackColorTop
                myGraphicalXAML.UseStereo = True
            Else
                myColorsXAML.BackgroundBottom = _2DBackColorBottom
                myColorsXAML.BackgroundTop = _2DBackColorTop
                myGraphicalXAML.UseStereo = False
            End If
            myGraphicalXAML.PrimaryOpacity = V3D.Opacity
            myCustomLogoXAML.HyperLink = ""
            myCustomLogoXAML.Margin = New Thickness(0)
            myCustomLogoXAML.Source = ""
            ' The exported viewer size is fixed at 300 by 300 whatever the window size.
            myGraphicalXAML.Height = 300
            myGraphicalXAML.Width = 300
            myGraphicalXAML.Title = UseFileName
            myGraphicalXAML.ShowTriad = _TriadVisible
            myControlXAML.Margin = New Thickness(0)
            myControlXAML.Type = XAMLCustomWriter.Modifiers.None

            ' Process custom defined bodies
            ReDim myContent3DXAML.Display(BodiesDisplay.Length - 1)
            ' Copies only the "FULL" entries, packing them to the front, then trims the array to
            ' the number copied.
            Count = 0
            For i = 0 To BodiesDisplay.Length - 1
                If BodiesDisplay(i).Representation = "FULL" Then
                    myContent3DXAML.Display(Count) = BodiesDisplay(i)
                    Count += 1
                End If
            Next
            ReDim Preserve myContent3DXAML.Display(Count - 1)

            ' Add ambient lights
            Count = 0
            ' Lights are found by matching the child's ToString text, ignoring case. The first
            ' pass counts matches so the array can be sized exactly; the second pass fills it.
            ' Both passes must use the same test or the indexes drift.
            For i = 0 To Group3D.Children.Count - 1
                If Group3D.Children(i).ToString.ToUpper.Contains("AmbientLight".ToUpper) Then
                    Count += 1
                End If
            Next
            ReDim myContent3DXAML.Lights.AmbientLights(Count - 1)
            Count = 0
            For i = 0 To Group3D.Children.Count - 1
                Dim AmbientL As AmbientLight
                If Group3D.Children(i).ToString.ToUpper.Contains("AmbientLight".ToUpper) Then
                    AmbientL = Group3D.Children(i)
                    myContent3DXAML.Lights.AmbientLights(Count) = AmbientL.Color
                    Count += 1
                End If
            Next
            ' Add Directional Lights
            Count = 0
            For i = 0 To Group3D.Children.Count - 1
                If Group3D.Children(i).ToString.ToUpper.Contains("DirectionalLight".ToUpper) Then
                    Count += 1
                End If
            Next
            ReDim myContent3DXAML.Lights.DirectionalLights(Count - 1)
            Count = 0
            For i = 0 To Group3D.Children.Count - 1
                Dim DirectionalL As DirectionalLight
                If Group3D.Children(i).ToString.ToUpper.Contains("DirectionalLight".ToUpper) Then
                    DirectionalL = Group3D.Children(i)
                    ' Directional lights export both color and direction; ambient lights export
                    ' color only.
                    myContent3DXAML.Lights.DirectionalLights(Count).Color = DirectionalL.Color
                    myContent3DXAML.Lights.DirectionalLights(Count).Direction = DirectionalL.Direction
                    Count += 1
                End If
            Next
            ' Stereo lights are read from the second group only in 3D mode; otherwise the
            ' StereoLights arrays are left as they were.
            If _3DEnabled Then
                ' Add ambient lights
                Count = 0
                For i = 0 To Group3D_Stereo.Children.Count - 1
                    If Group3D_Stereo.Children(i).ToString.ToUpper.Contains("AmbientLight".ToUpper) Then
                        Count += 1
                    End If
                Next
                ReDim myContent3DXAML.StereoLights.AmbientLights(Count - 1)
                Count = 0
                For i = 0 To Group3D_Stereo.Children.Count - 1
                    Dim AmbientL As AmbientLight
                    If Group3D_Stereo.Children(i).ToString.ToUpper.Contains("AmbientLight".ToUpper) Then
                        AmbientL = Group3D_Stereo.Children(i)
                        myContent3DXAML.StereoLights.AmbientLights(Count) = AmbientL.Color
                        Count += 1
                    End If
                Next
                ' Add Directional Lights
                Count = 0
                For i = 0 To Group3D_Stereo.Children.Count - 1
                    If Group3D_Stereo.Children(i).ToString.ToUpper.Contains("DirectionalLight".ToUpper) Then
                        Count += 1
                    End If
                Next
                ReDim myContent3DXAML.StereoLights.DirectionalLights(Count - 1)
                Count = 0
                For i = 0 To Group3D_Stereo.Children.Count - 1
                    Dim DirectionalL As DirectionalLight
                    If Group3D_Stereo.Children(i).ToString.ToUpper.Contains("DirectionalLight".ToUpper) Then
                        DirectionalL = Group3D_Stereo.Children(i)
                        myContent3DXAML.StereoLights.DirectionalLights(Count).Color = DirectionalL.Color
                        myContent3DXAML.StereoLights.DirectionalLights(Count).Direction = DirectionalL.Direction
                        Count += 1
                    End If
                Next
            End If

            ' Create the Main body geometry
            Count = 0
            ' Counts "FULL" bodies again so Geometry has one slot per exported body, matching the
            ' Display array built above.
            For i = 0 To BodiesDisplay.Length - 1
                If BodiesDisplay(i).Representation = "FULL" Then Count += 1
            Next

            ReDim myContent3DXAML.Geometry(Count - 1)
            Count = 0
            Dim n1, n2, n As Integer
            Dim Dn(2) As Integer, DP(2) As Point3D

            ' Loops over Bodies but tests BodiesDisplay(i), so the two arrays must line up index
            ' for index.
            For i = 0 To Bodies.Length - 1
                If BodiesDisplay(i).Representation = "FULL" Then
                    ' Each triangle takes three edge slots and emits three vertices, so the total
                    ' edge count is the exact vertex count; for example, a feature with 6 edge
                    ' entries gives 2 triangles and 6 vertices.
                    VC = 0
                    For n1 = 0 To Bodies(i).Feature.Length - 1
                        VC += Bodies(i).Feature(n1).Edge.Length
                    Next
                    ReDim myContent3DXAML.Geometry(Count).VertexLocation(VC - 1)
                    VC = 0
                    For n1 = 0 To Bodies(i).Feature.Length - 1
                        ' Each triangle is stored as three consecutive edges. The first edge gives
                        ' two corners in traversal order: EdgeFlip True means P(0) then P(1), and
                        ' False reverses them. The second edge gives the third corner as its
                        ' traversal end, P(1) when flipped and P(0) otherwise. The third edge is
                        ' implied, and the emitted winding follows the traversal.
                        For n2 = 0 To Bodies(i).Feature(n1).Edge.Length - 1 Step 3
                            If Bodies(i).Feature(n1).EdgeFlip(n2) Then
                                Dn(0) = Edges(Bodies(i).Feature(n1).Edge(n2)).P(0)
                                Dn(1) = Edges(Bodies(i).Feature(n1).Edge(n2)).P(1)
                            Else
                                Dn(0) = Edges(Bodies(i).Feature(n1).Edge(n2)).P(1)
                                Dn(1) = Edges(Bodies(i).Feature(n1).Edge(n2)).P(0)
                            End If
                            If Bodies(i).Feature(n1).EdgeFlip(n2 + 1) Then
                                Dn(2) = Edges(Bodies(i).Feature(n1).Edge(n2 + 1)).P(1)
                            Else
                                Dn(2) = Edges(Bodies(i).Feature(n1).Edge(n2 + 1)).P(0)
                            End If
                            For n = 0 To 2
                                ' Converts vertex indices to positions through the shared Vertices
                                ' table.
                                DP(n) = Vertices(Dn(n)).Location
                            Next
                            For n = 0 To 2
                                myContent3DXAML.Geometry(Count).VertexLocation(VC) = DP(n)
                                VC += 1
                            Next
                        Next
                    Next
                    Count += 1
                End If
            Next

            ' Set initial camera location
            Dim m, m_Transpose As Matrix3D
            ' m is built from the same components as the camera transform value, in the same
            ' order, with the offsets in the fourth row.
            m = New Matrix3D
            m_Transpose = Camera3D.Transform.Value
            m = New Matrix3D(m_Transpose.M11, m_Transpose.M12, m_Transpose.M13, m_Transpose.M14,
                                 m_Transpose.M21, m_Transpose.M22, m_Transpose.M23, m_Transpose.M24,
                                 m_Transpose.M31, m_Transpose.M32, m_Transpose.M33, m_Transpose.M34,
                                 m_Transpose.OffsetX, m_Transpose.OffsetY, m_Transpose.OffsetZ, m_Transpose.M44)
            ' The position picks up the transform's translation. Transforming a Vector3D by a
            ' Matrix3D ignores translation, so the look direction and axes are only rotated and
            ' scaled.
            myInitCameraLoc.CameraLocation = Point3D.Multiply(Camera3D.Position, m)
            myInitCameraLoc.CameraDirection = Vector3D.Multiply(Camera3D.LookDirection, m)
            myInitCameraLoc.YAxis = Vector3D.Multiply(New Vector3D(0, 1, 0), m)
            myInitCameraLoc.XAxis = Vector3D.Multiply(New Vector3D(1, 0, 0), m)
            ' Seeded with opposite extremes so the first body's extents always replace them.
            myInitCameraLoc.MaxT = New Point(System.Double.MinValue, System.Double.MinValue)
            myInitCameraLoc.MinT = New Point(System.Double.MaxValue, System.Double.MaxValue)

            ' All three axes collapse into one scalar range held in X: MaxT.X becomes the largest
            ' coordinate of any ExtentMax, and MinT.X the smallest of any ExtentMin. For example,
            ' min (-1,-5,0) and max (2,3,7) give MinT.X = -5 and MaxT.X = 7. The value is then
            ' copied into Y.
            For i = 0 To Bodies.Length - 1
                If Bodies(i).ExtentMax.X > myInitCameraLoc.MaxT.X Then myInitCameraLoc.MaxT.X = Bodies(i).ExtentMax.X
                If Bodies(i).ExtentMax.Y > myInitCameraLoc.MaxT.X Then myInitCameraLoc.MaxT.X = Bodies(i).ExtentMax.Y
                If Bodies(i).ExtentMax.Z > myInitCameraLoc.MaxT.X Then myInitCameraLoc.MaxT.X = Bodies(i).ExtentMax.Z
                If Bodies(i).ExtentMin.X < myInitCameraLoc.MinT.X Then myInitCameraLoc.MinT.X = Bodies(i).ExtentMin.X
                If Bodies(i).ExtentMin.Y < myInitCameraLoc.MinT.X Then myInitCameraLoc.MinT.X = Bodies(i).ExtentMin.Y
                If Bodies(i).ExtentMin.Z < myInitCameraLoc.MinT.X Then myInitCameraLoc.MinT.X = Bodies(i).ExtentMin.Z
            Next
            myInitCameraLoc.MaxT.Y = myInitCameraLoc.MaxT.X
            myInitCameraLoc.MinT.Y = myInitCameraLoc.MinT.X

            With XAMLData
                .CustomLogo = myCustomLogoXAML
                .Background = myColorsXAML
                .Visual = myGraphicalXAML
                .Controls = myControlXAML
                ' Falls back to a fresh empty Content3D when no display array was set.
                If Not myContent3DXAML.Display Is Nothing Then
                    .Content = myContent3DXAML
                Else
                    .Content = New XAMLCustomWriter.Content3D
                End If
                .InitCameraLocation = myInitCameraLoc
            End With
            Dim D As New windowXAML
            ' Passes a snapshot of the current viewport to the dialog as its background image.
            D.BackgroundImage = ViewPortToImage(False)
            D.XAMLData = XAMLData
            D.ShowDialog()
            ' ShowDialog is modal, so FilesToDelete is read only after the dialog closes; its
            ' paths are appended to TmpFilesToDelete.
            MyArray = D.FilesToDelete
            If MyArray.Count > 0 Then
                For i = 0 To MyArray.Count - 1
                    TmpFilesToDelete.Add(CStr(MyArray(i)))
                Next
            End If
        Catch ex As Exception
            ' Export errors go straight to ErrorHandling and are not sent through AppErrs as the
            ' mesh handlers do.
            ErrorHandling(ex.Message, "ToolXAMLExport", ex)
        End Try
    End Sub

    ' Export the current 3D scene as a Java applet.
    Private Sub tlbJAVAExport()
        SetCulture(AppInfo.AppCulture)
        Try
            ' All the work is delegated to WriteJavaApplet; this handler only sets the culture and
            ' reports errors.
            WriteJavaApplet()
        Catch ex As Exception
            ErrorHandling(ex.Message, "ToolJAVAExport", ex)
        End Try
    End Sub

    ' Shows statistics of the volume mesh.
    Private Sub tlbMeshInfo() Handles BtnMeshInfo.Click
        AppErrs.UserSteps.Add("tlbMeshInfoClick")
        SetCulture(AppInfo.AppCulture)
        ' Here the license check runs before the mesh check, so an unlicensed user gets no message
        ' even when no mesh is loaded.
        If _FELicenseOK = False Then Exit Sub
        If _VolMeshLoaded = False Then 'All Vol Mesh Items required
            MsgBox(AppLang.Trans("This function requires a finite element mesh to be loaded", "..."))
            Exit Sub
        End If
        Try
            Dim i, j As Integer
            Dim MaxX, MaxY, MaxZ, MinX, MinY, MinZ As Single
            ' The histogram is indexed directly by element type code, so codes must lie between 0
            ' and 320. A code outside that range throws and ends in the outer Catch.
            Dim NumElements(320) As Integer
            Dim myString As String


            ' Needs a vertex array and at least two elements. An empty but non-Nothing vertex
            ' array would still throw at Vertex(0) below.
            If VolMesh.Vertex Is Nothing OrElse VolMesh.Element Is Nothing OrElse VolMesh.Element.Length <= 1 Then
                MsgBox(LANG.Translate("No suitable mesh found"))
                Exit Sub
            End If
            'Get Bounding Box Info
            MaxX = VolMesh.Vertex(0).Loc.X
            MaxY = VolMesh.Vertex(0).Loc.Y
            MaxZ = VolMesh.Vertex(0).Loc.Z
            MinX = VolMesh.Vertex(0).Loc.X
            MinY = VolMesh.Vertex(0).Loc.Y
            MinZ = VolMesh.Vertex(0).Loc.Z
            Dim myPt As modMeshClasses.Point3Ds
            Try
                For j = 0 To VolMesh.Vertex.Length - 1
                    myPt = VolMesh.Vertex(j).Loc
                    If myPt.X > MaxX Then
                        MaxX = myPt.X
                    ElseIf myPt.X < MinX Then
                        MinX = myPt.X
                    End If
                    If myPt.Y > MaxY Then
                        MaxY = myPt.Y
                    ElseIf myPt.Y < MinY Then
                        MinY = myPt.Y
                    End If
                    If myPt.Z > MaxZ Then
                        MaxZ = myPt.Z
                    ElseIf myPt.Z < MinZ Then
                        MinZ = myPt.Z
                    End If
                    myPt = Nothing
                Next
            Catch exBounds As Exception

            End Try

            'Get Node Configuration 
            For j = 0 To VolMesh.Element.Length - 1
                ' Counts every element by its type code; only the twelve named types below are
                ' printed, so other codes are counted but not shown.
                NumElements(VolMesh.Element(j).Type) += 1
            Next

            myString = ""
            myString += "Mesh Statistics" & vbNewLine
            myString += "---------------" & vbNewLine
            myString += "Bounding box of the mesh:" & vbNewLine
            ' "0.000E+0" always shows the exponent sign; for example, a width of 12.5 prints as
            ' 1.250E+1.
            myString += "  Width(X):  " & Format(MaxX - MinX, "0.000E+0") & vbNewLine
            myString += "  Depth(Y):  " & Format(MaxY - MinY, "0.000E+0") & vbNewLine
            myString += "  Height(Z): " & Format(MaxZ - MinZ, "0.000E+0") & vbNewLine
            myString += vbNewLine
            myString += "Centroid of the mesh (x/y/z):" & vbNewLine
            ' The centroid is the centre of the bounding box, not an average of the vertices.
            ' "0.000E0" shows only negative exponent signs, so 6.25 prints as 6.250E0.
            myString += "  " & Format((MaxX + MinX) / 2, "0.000E0") & "/" & Format((MaxY + MinY) / 2, "0.000E0") & "/" & Format((MaxZ + MinZ) / 2, "0.000E0") & vbNewLine
            myString += vbNewLine
            myString += "Element Types (Quantity):" & vbNewLine
            If NumElements(FEtype.Tria3) > 0 Then myString += "  Tria3   (" & NumElements(FEtype.Tria3) & ")" & vbNewLine
            If NumElements(FEtype.Tria6) > 0 Then myString += "  Tria6   (" & NumElements(FEtype.Tria6) & ")" & vbNewLine
            If NumElements(FEtype.Quad4) > 0 Then myString += "  Quad4   (" & NumElements(FEtype.Quad4) & ")" & vbNewLine
            If NumElements(FEtype.Quad8) > 0 Then myString += "  Quad8   (" & NumElements(FEtype.Quad8) & ")" & vbNewLine
            If NumElements(FEtype.Tetra4) > 0 Then myString += "  Tetra4  (" & NumElements(FEtype.Tetra4) & ")" & vbNewLine
            If NumElements(FEtype.Tetra10) > 0 Then myString += "  Tetra10 (" & NumElements(FEtype.Tetra10) & ")" & vbNewLine
            If NumElements(FEtype.Pyram5) > 0 Then myString += "  Pyram5  (" & NumElements(FEtype.Pyram5) & ")" & vbNewLine
            If NumElements(FEtype.Pyram13) > 0 Then myString += "  Pyram13 (" & NumElements(FEtype.Pyram13) & ")" & vbNewLine
            If NumElements(FEtype.Penta6) > 0 Then myString += "  Penta6  (" & NumElements(FEtype.Penta6) & ")" & vbNewLine
            If NumElements(FEtype.Penta15) > 0 Then myString += "  Penta15 (" & NumElements(FEtype.Penta15) & ")" & vbNewLine
            If NumElements(FEtype.Hexa8) > 0 Then myString += "  Hexa8   (" & NumElements(FEtype.Hexa8) & ")" & vbNewLine
            If NumElements(FEtype.Hexa20) > 0 Then myString += "  Hexa20  (" & NumElements(FEtype.Hexa20) & ")" & vbNewLine
            myString += vbNewLine
            myString += "Vertices : " & VolMesh.Vertex.Length & vbNewLine
            myString += vbNewLine
            myString += "Named Regions:" & vbNewLine
            ' Lists region names from VolMeshNames, or "N/A" when none are set.
            If VolMeshNames Is Nothing Then
                myString += "  N/A" & vbNewLine
            Else
                For i = 0 To VolMeshNames.Length - 1
                    myString += "  " & VolMeshNames(i) & vbNewLine
                Next
            End If
            MsgBox(myString, MsgBoxStyle.Information, "")

        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "ToolMeshInfo", ex)
        End Try
    End Sub

    ' Negative volume checks - checks for negative volumes and bad face angles
    Private Sub tlbNegVolCheck() Handles BtnCheckNegVols.Click
        AppErrs.UserSteps.Add("tlbNegVolCheckClick")
        SetCulture(AppInfo.AppCulture)
        If _VolMeshLoaded = False Then 'All Vol Mesh Items required
            MsgBox(LANG.Translate("Please load Volume Mesh first"))
            Exit Sub
        End If
        If Not _FELicenseOK Then Exit Sub

        AppErrs.FnName = "MainNegVolCheck"
        AppErrs.FnPt = 1
        ' There is no Try here, so errors in either step go to the caller. LinearizeElements
        ' always runs before FaceAngleFix.
        LinearizeElements()
        AppErrs.FnPt = 2
        FaceAngleFix() 'Check angle after negative volumes

    End Sub

    ''' <summary>
    ''' Replaces OBJ with one axis-aligned box per body, built from the body's extents: eight
    ''' corners and twelve triangles each. There are no mesh or license guards.
    ''' </summary>
    Private Sub tlbConvertBodiesToBlocks() Handles Tools_ConvertToBlocks.Click
        AppErrs.UserSteps.Add("tlbConvBodiesToBlocks")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnPt = 1
        AppErrs.FnName = "MainConvBodiesBlocks"

        Dim i, j, c As Integer
        ' A factor of 1 leaves the extents unchanged.
        Dim myFac As Double = 1
        ' Both factors are written as Single literals and widened to Double, so their values
        ' differ very slightly from 0.001 and 0.0001.
        Dim PerturbFac1 As Double = 0.001F
        Dim PerturbFac2 As Double = 0.0001F
        ReDim OBJ.Body(Bodies.Length - 1)
        ' Sized at eight corners per body; this array is replaced again once all the corners are
        ' collected in V.
        ReDim OBJ.Vertex((Bodies.Length * 8) - 1)
        Dim myColors((Bodies.Length * 8) - 1) As Color
        Dim V As New List(Of Point3D)

        'Set up the vertices
        AppErrs.FnPt = 2
        c = 0
        For i = 0 To Bodies.Length - 1
            Dim myExtMin, myExtMax As Point3D

            'Scale the block to the dimensions provided
            myExtMax = Bodies(i).ExtentMax
            myExtMin = Bodies(i).ExtentMin
            myExtMax.X *= myFac
            myExtMax.Y *= myFac
            myExtMax.Z *= myFac
            myExtMin.X *= myFac
            myExtMin.Y *= myFac
            myExtMin.Z *= myFac
            'Perturb slightly 
            If myExtMax.X = myExtMin.X Then
                myExtMax.X += PerturbFac1
                myExtMin.X -= PerturbFac1
            End If
            If myExtMax.Y = myExtMin.Y Then
                myExtMax.Y += PerturbFac1
                myExtMin.Y -= PerturbFac1
            End If
            If myExtMax.Z = myExtMin.Z Then
                myExtMax.Z += PerturbFac1
                myExtMin.Z -= PerturbFac1
            End If
            myExtMax.X += PerturbFac2
            myExtMin.X -= PerturbFac2
            myExtMax.Y += PerturbFac2
            myExtMin.Y -= PerturbFac2
            myExtMax.Z += PerturbFac2
            myExtMin.Z -= PerturbFac2
            Dim pt As Point3D
            ' Corners 0 to 3 go around the max-Z face starting at (maxX, minY); corners 4 to 7
            ' repeat the same XY order at min Z. The facet indexes below rely on this order.
            pt = New Point3D(myExtMax.X, myExtMin.Y, myExtMax.Z) : V.Add(pt)
            pt = New Point3D(myExtMax.X, myExtMax.Y, myExtMax.Z) : V.Add(pt)
            pt = New Point3D(myExtMin.X, myExtMax.Y, myExtMax.Z) : V.Add(pt)
            pt = New Point3D(myExtMin.X, myExtMin.Y, myExtMax.Z) : V.Add(pt)

            pt = New Point3D(myExtMax.X, myExtMin.Y, myExtMin.Z) : V.Add(pt)
            pt = New Point3D(myExtMax.X, myExtMax.Y, myExtMin.Z) : V.Add(pt)
            pt = New Point3D(myExtMin.X, myExtMax.Y, myExtMin.Z) : V.Add(pt)
            pt = New Point3D(myExtMin.X, myExtMin.Y, myExtMin.Z) : V.Add(pt)

            ' Twelve facets, indexed 0 to 11, are filled in pairs per face: 0 and 1 on max Z, 2
            ' and 3 on max X, 4 and 5 on max Y, 6 and 7 on min X, 8 and 9 on min Y, and 10 and 11
            ' on min Z. Each index is offset by c, this body's first corner.
            OBJ.Body(i) = New OBJFacet(11, True)
            OBJ.Body(i).Facet(0).Vertices = {c, c + 1, c + 2}
            OBJ.Body(i).Facet(1).Vertices = {c + 2, c + 3, c}
            OBJ.Body(i).Facet(2).Vertices = {c, c + 4, c + 5}
            OBJ.Body(i).Facet(3).Vertices = {c, c + 5, c + 1}
            OBJ.Body(i).Facet(4).Vertices = {c + 1, c + 5, c + 6}
            OBJ.Body(i).Facet(5).Vertices = {c + 1, c + 6, c + 2}
            OBJ.Body(i).Facet(6).Vertices = {c + 2, c + 6, c + 7}
            OBJ.Body(i).Facet(7).Vertices = {c + 2, c + 7, c + 3}
            OBJ.Body(i).Facet(8).Vertices = {c + 3, c + 7, c + 4}
            OBJ.Body(i).Facet(9).Vertices = {c + 3, c + 4, c + 0}
            OBJ.Body(i).Facet(10).Vertices = {c + 4, c + 7, c + 6}
            OBJ.Body(i).Facet(11).Vertices = {c + 4, c + 6, c + 5}
            For k As Integer = 0 To 7
                ' j starts at its default of 0 and runs across all bodies, so myColors stays
                ' aligned with V and each body's eight corners take that body's color.
                myColors(j) = Bodies(i).Color
                j += 1
            Next
            c = c + 8
        Next
        AppErrs.FnPt = 10
        ' Reallocates the vertex and color arrays to the number of collected corners, eight per
        ' body, and fills them in the same order.
        ReDim OBJ.Vertex(V.Count - 1)
        ReDim OBJ.Color(V.Count - 1)
        For i = 0 To V.Count - 1
            OBJ.Vertex(i) = V(i)
            OBJ.Color(i) = myColors(i)
        Next
        AppErrs.FnPt = 20
        ' Runs once OBJ is complete, with vertices, colors and facets all set.
        OBJtoGlobal(Nothing)

    End Sub


#End Region

#Region " UI Sizing Parameters "
#End Region

End Class

' Renders the main 3D scene to a bitmap, derives a normal vector for each used vertex from the
' normals of the faces that share it, measures edges, and maps short entity keywords to long
' entity names and back. Vertex normals, edge lengths and spacing all read the same shared
' Vertices, Edges and Bodies arrays, which are linked by index: features list edge indices and
' edges list vertex indices in P(0) and P(1). ComputeEdgeLengths must fill Edges(i).Length before
' FindShortestSpacing reads it, and AssociateVertices must fill UsedBy before normals are
' averaged. Option Compare Text makes the = tests on strings in this file case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Windows.Controls.Primitives

Partial Public Class f
    Inherits System.Windows.Window

#Region "Componentes"


#End Region

    ''' <summary>
    ''' Builds one composite bitmap by rendering layers onto the same RenderTargetBitmap in turn: a
    ''' gradient background, the main viewport, the stereo viewport when 3D is on, then the triad.
    ''' Each later Render draws over what is already there, so this order sets which layer ends up
    ''' on top. With SaveToFile set it also asks for a file and writes the image there; the bitmap
    ''' is returned either way.
    ''' </summary>
    Private Function ViewPortToImage(ByVal SaveToFile As Boolean) As System.Windows.Media.Imaging.RenderTargetBitmap
        ' The image takes the on-screen size of the main grid, with ActualWidth and ActualHeight
        ' rounded to whole pixels by the Integer assignment.
        Dim w As Integer = GridMain3DView.ActualWidth
        Dim h As Integer = GridMain3DView.ActualHeight
        If SaveToFile = False Then
            w *= 1
            h *= 1
        End If
        ' At 96 dpi one device-independent unit is one pixel, so a 800 by 600 grid gives an 800 by
        ' 600 pixel image.
        Dim Img As New System.Windows.Media.Imaging.RenderTargetBitmap(w, h, 96, 96, System.Windows.Media.PixelFormats.Pbgra32)

        ' The background is drawn as its own rectangle because the viewports only render their 3D
        ' content and do not paint the window's gradient.
        Dim r As New System.Windows.Shapes.Rectangle
        r.Width = w
        r.Height = h
        Dim mb As New System.Windows.Media.LinearGradientBrush
        Dim gs0 As New System.Windows.Media.GradientStop
        Dim gs1 As New System.Windows.Media.GradientStop
        gs0.Offset = 0
        gs1.Offset = 1
        ' The gradient colours follow the current display mode, so the picture matches the
        ' backdrop the user sees in 3D or 2D mode.
        If _3DEnabled = True Then
            gs0.Color = _3DBackColorTop
            gs1.Color = _3DBackColorBottom
        Else
            gs0.Color = _2DBackColorTop
            gs1.Color = _2DBackColorBottom
        End If
        ' Brush points are relative to the filled shape by default, so (0,0) to (0,1) runs the
        ' gradient from top edge to bottom edge whatever the size.
        mb.StartPoint = New Windows.Point(0, 0)
        mb.EndPoint = New Windows.Point(0, 1)
        mb.GradientStops.Add(gs0)
        mb.GradientStops.Add(gs1)
        r.Fill = mb
        ' The rectangle is not in the visual tree, so it must be given a layout slot here or it
        ' would render with no size.
        r.Arrange(New System.Windows.Rect(0, 0, r.Width, r.Height))
        Img.Render(r)

        Dim ImgViewPort As New System.Windows.Controls.Viewport3D
        ' ImgViewPort now refers to V3D itself, so the Width and Height set here apply to the
        ' viewport on screen until they are restored after rendering.
        Dim OldW As Double = V3D.Width
        Dim OldH As Double = V3D.Height
        ImgViewPort = V3D
        ImgViewPort.Width = w
        ImgViewPort.Height = h
        ' Measure and Arrange force a layout pass at the image size, so the viewport renders at w
        ' by h rather than at whatever size it last had.
        ImgViewPort.Measure(New System.Windows.Size(w, h))
        ImgViewPort.Arrange(New System.Windows.Rect(0, 0, w, h))
        Img.Render(ImgViewPort)
        ' Restoring the saved Width and Height hands the on-screen viewport back to its previous
        ' layout after the capture.
        V3D.Width = OldW
        V3D.Height = OldH

        ' The stereo viewport is only drawn into the image when 3D mode is on, over the main
        ' viewport.
        If _3DEnabled = True Then
            ImgViewPort = New System.Windows.Controls.Viewport3D
            OldW = V3D_Stereo.Width
            OldH = V3D_Stereo.Height
            ImgViewPort = V3D_Stereo
            ImgViewPort.Width = w
            ImgViewPort.Height = h
            ImgViewPort.Measure(New System.Windows.Size(w, h))
            ImgViewPort.Arrange(New System.Windows.Rect(0, 0, w, h))
            Img.Render(ImgViewPort)
            V3D_Stereo.Width = OldW
            V3D_Stereo.Height = OldH
        End If

        ImgViewPort = New System.Windows.Controls.Viewport3D
        ImgViewPort = V3D_Triad
        ' The triad gets the size of its grid cell, not the whole image size, so it stays small in
        ' the capture.
        ImgViewPort.Width = CInt(GridTriadColumn.ActualWidth)
        ImgViewPort.Height = CInt(GridTriadRow.ActualHeight)
        ImgViewPort.Measure(New System.Windows.Size(CInt(GridTriadColumn.ActualWidth), CInt(GridTriadRow.ActualHeight)))
        ' The triad is placed at the bottom-left of the image: x is 0 and y is the main height
        ' minus the triad row height, so a 600 high view with a 100 high triad row puts it at y =
        ' 500.
        ImgViewPort.Arrange(New System.Windows.Rect(0, CInt(GridMain3DView.ActualHeight) - CInt(GridTriadRow.ActualHeight), CInt(GridTriadColumn.ActualWidth), CInt(GridTriadRow.ActualHeight)))
        Img.Render(ImgViewPort)

        If SaveToFile = True Then
            ' All four encoders get the finished frame before the dialog opens; only the one
            ' matching the chosen filter is ever saved.
            Dim Enc_Bmp As New System.Windows.Media.Imaging.BmpBitmapEncoder
            Dim Enc_Png As New System.Windows.Media.Imaging.PngBitmapEncoder
            Dim Enc_Jpg As New System.Windows.Media.Imaging.JpegBitmapEncoder
            Dim Enc_Gif As New System.Windows.Media.Imaging.GifBitmapEncoder
            Enc_Bmp.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(Img))
            Enc_Png.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(Img))
            Enc_Jpg.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(Img))
            Enc_Gif.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(Img))

            Dim f1 As New Microsoft.Win32.SaveFileDialog
            f1.OverwritePrompt = True
            ' The filter entries are in the order PNG, JPEG, BMP, GIF, and the Select Case below
            ' depends on that order, since FilterIndex is 1-based.
            f1.Filter = "PNG Files (*.png)|*.png| JPEG Files (*.jpg)|*.jpg| Bitmap Files (*.bmp)|*.bmp| GIF Files (*.gif)|*.gif"
            f1.FilterIndex = 1
            ' ShowDialog returns a nullable Boolean that is True only when the user confirms a
            ' file name, so a cancel writes nothing.
            If f1.ShowDialog = True Then
                ' File.Create replaces any existing file; the overwrite prompt set above is the
                ' only guard before that.
                Using l As Stream = IO.File.Create(f1.FileName)
                    ' The format comes from the filter the user picked, not from the extension
                    ' typed in the name, so "a.png" saved with the JPEG filter holds JPEG data.
                    Select Case f1.FilterIndex
                        Case 1
                            Enc_Png.Save(l)
                        Case 2
                            Enc_Jpg.Save(l)
                        Case 3
                            Enc_Bmp.Save(l)
                        Case 4
                            Enc_Gif.Save(l)
                    End Select
                End Using
            End If
        End If

        If SaveToFile = False Then
            w \= 1
            h \= 1
        End If

        ' The returned bitmap holds all rendered layers whether or not a file was written.
        Return Img
    End Function

    Private Sub UpdateHeaderQtyInfo()
        ' Writes the counts of bodies, edges and vertices after the base title, for example "
        ' (B:2 E:24 V:16)".
        MainWindow.Title = AppInfo.MainWindowBaseTitle & "  (B:" & Bodies.Length.ToString & " " & "E:" & Edges.Length.ToString & " " & "V:" & Vertices.Length.ToString & ")"
    End Sub

    ''' <summary>
    ''' Gives each used vertex a VertNormal computed from the distinct normals of every feature that
    ''' uses it. With ScaleToShortest False the result is a unit vector; with it True the unit
    ''' average is scaled either by the smallest adjoining feature area (UseSurfaceSizing True) or
    ''' by the shortest edge that meets the vertex.
    ''' </summary>
    Private Sub CalcVertexNormals(Optional ByVal UpdateVertexAssociations As Boolean = True, Optional ByVal ScaleToShortest As Boolean = False, Optional ByVal UseSurfaceSizing As Boolean = False, Optional ByVal PreventVectorCross As Boolean = True)

        Dim a As New ArrayList
        Dim tAVI() As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim j1 As Integer
        Dim j2 As Integer

        PreventVectorCross = False

        ' AssociateVertices refreshes each vertex's UsedBy list; skip it only when those lists are
        ' known to match the current Bodies.
        If UpdateVertexAssociations = True Then AssociateVertices()

        Dim IntlCommaDelim As Boolean
        Try
            Dim t1 As System.Windows.Media.Media3D.Vector3D
            If _intlCommaDelim = True Then
                t1 = System.Windows.Media.Media3D.Vector3D.Parse("0,1;0,2;0,3")
                IntlCommaDelim = False
            Else
                IntlCommaDelim = False
            End If
        Catch ex As Exception
            IntlCommaDelim = True
        End Try

        Dim VN() As Windows.Media.Media3D.Vector3D
        Dim VN_Avg As Windows.Media.Media3D.Vector3D
        Dim ChkPosNeg() As Double
        Dim Temp As Windows.Media.Media3D.Point3D
        Dim SkipEach As Boolean
        Dim ChkPosNeg1 As Boolean

        ' Each branch below repeats the same averaging step and differs only in how the unit
        ' average is scaled before it is stored.
        If ScaleToShortest = False Then
            For i1 = 0 To Vertices.Length - 1
                If Vertices(i1).VertUsed = True Then
                    ' Each UsedBy entry is an Integer array whose element 0 is a body index and
                    ' element 1 is a feature index in that body; the loop works on a copy of the
                    ' list.
                    a = CType(Vertices(i1).UsedBy.Clone, ArrayList)
                    ReDim VN(a.Count - 1)
                    For j1 = 0 To a.Count - 1
                        tAVI = CType(a.Item(j1), Integer())
                        ' One face normal is gathered per using feature, so VN starts with exactly
                        ' as many entries as UsedBy.
                        VN(j1) = Bodies(tAVI(0)).Feature(tAVI(1)).Normal
                    Next
                    ' Removing duplicate normals keeps several coplanar faces from outweighing one
                    ' other face: normals (0,0,1), (0,0,1), (1,0,0) reduce to two, average to
                    ' (0.5,0,0.5) and normalize to about (0.707,0,0.707).
                    Dim d1 As New Duplicates(VN, IntlCommaDelim)
                    VN = d1.RemoveDuplicates
                    ' Assigning Nothing sets the structure to the zero vector so the sum starts
                    ' from (0,0,0).
                    VN_Avg = Nothing
                    Do
                        SkipEach = False
                        For j1 = 0 To VN.Length - 1    'Average all face normal vectors
                            VN_Avg = VN_Avg + VN(j1)
                        Next
                        ' Dividing by the count before Normalize does not change the direction;
                        ' Normalize alone fixes the length at 1.
                        VN_Avg /= VN.Length
                        VN_Avg.Normalize()

                        If PreventVectorCross = True Then
                            ReDim ChkPosNeg(a.Count - 1)     'Check to see if dot product of avg vector and face normal is all-positive or all-negative
                            For j1 = 0 To a.Count - 1
                                tAVI = CType(a.Item(j1), Integer())
                                Temp = VN_Avg - Vertices(i1).Location
                                ChkPosNeg(j1) = Windows.Media.Media3D.Vector3D.DotProduct(Bodies(tAVI(0)).Feature(tAVI(1)).Normal, Temp - Vertices(i1).Location)
                            Next
                            If AllPosOrNeg(ChkPosNeg, j1) = False Then
                                SkipEach = True
                                If j1 = 1 Then
                                    ChkPosNeg1 = True
                                    AllPosOrNeg(ChkPosNeg, j1, ChkPosNeg1)
                                End If
                                VN(j1) *= 2
                            End If
                        End If

                    Loop While SkipEach = True
                    ' The stored normal in this branch always has unit length, as no scaling step
                    ' follows.
                    Vertices(i1).VertNormal = VN_Avg
                End If
            Next

        ElseIf UseSurfaceSizing = True Then

            ' Reached only when ScaleToShortest is True and UseSurfaceSizing is True; the
            ' direction is computed exactly as in the unit-length branch.
            For i1 = 0 To Vertices.Length - 1
                If Vertices(i1).VertUsed = True Then
                    a = CType(Vertices(i1).UsedBy.Clone, ArrayList)
                    ReDim VN(a.Count - 1)
                    For j1 = 0 To a.Count - 1
                        tAVI = CType(a.Item(j1), Integer())
                        VN(j1) = Bodies(tAVI(0)).Feature(tAVI(1)).Normal
                    Next
                    Dim d1 As New Duplicates(VN, IntlCommaDelim)
                    VN = d1.RemoveDuplicates
                    VN_Avg = Nothing
                    For j1 = 0 To VN.Length - 1
                        VN_Avg = VN_Avg + VN(j1)
                    Next
                    VN_Avg /= VN.Length
                    VN_Avg.Normalize()
                    ' One area slot per using feature; duplicates are kept here, as only the
                    ' smallest value is needed.
                    Dim tAreaFt() As Double
                    ReDim tAreaFt(a.Count - 1)
                    j2 = 0
                    For j1 = 0 To a.Count - 1
                        tAVI = CType(a.Item(j1), Integer())
                        Dim b As FeatureGeom = Bodies(tAVI(0)).Feature(tAVI(1))
                        tAreaFt(j2) = b.Area
                        j2 += 1
                        b = Nothing
                    Next
                    ' After an ascending sort, element 0 holds the smallest area, for example
                    ' areas 4, 9 and 2 give a scale of 2.
                    System.Array.Sort(tAreaFt)
                    ' The vector's length equals that smallest area, so normals shrink at vertices
                    ' touching small faces.
                    Vertices(i1).VertNormal = tAreaFt(0) * VN_Avg
                End If
            Next

        Else 'use shortest edge on feature to scale
            ' Reached when ScaleToShortest is True and UseSurfaceSizing is False; the vector is
            ' scaled by the shortest edge at the vertex.
            For i1 = 0 To Vertices.Length - 1
                If Vertices(i1).VertUsed = True Then
                    a = CType(Vertices(i1).UsedBy.Clone, ArrayList)
                    ReDim VN(a.Count - 1)
                    For j1 = 0 To a.Count - 1
                        tAVI = CType(a.Item(j1), Integer())
                        VN(j1) = Bodies(tAVI(0)).Feature(tAVI(1)).Normal
                    Next
                    Dim d1 As New Duplicates(VN, IntlCommaDelim)
                    VN = d1.RemoveDuplicates
                    VN_Avg = Nothing
                    For j1 = 0 To VN.Length - 1
                        VN_Avg = VN_Avg + VN(j1)
                    Next
                    VN_Avg /= VN.Length
                    VN_Avg.Normalize()
                    Dim tEdgeLen() As Double
                    ' Two slots are reserved per using feature, one for each of that feature's
                    ' edges that ends at this vertex.
                    ReDim tEdgeLen(a.Count * 2 - 1)
                    j2 = 0
                    For j1 = 0 To a.Count - 1
                        tAVI = CType(a.Item(j1), Integer())
                        Dim b As FeatureGeom = Bodies(tAVI(0)).Feature(tAVI(1))
                        For i2 = 0 To b.Edge.Length - 1
                            ' An edge touches this vertex when either endpoint index equals i1,
                            ' since P(0) and P(1) are indices into Vertices.
                            If Edges(b.Edge(i2)).P(0) = i1 OrElse Edges(b.Edge(i2)).P(1) = i1 Then
                                ' The length is recomputed from the endpoint locations here, so
                                ' this branch does not depend on Edges(i).Length being current.
                                tEdgeLen(j2) = (Vertices(Edges(b.Edge(i2)).P(0)).Location - Vertices(Edges(b.Edge(i2)).P(1)).Location).Length
                                j2 += 1
                            End If
                        Next
                        b = Nothing
                    Next
                    ' After the ascending sort element 0 is the shortest length; edges of 3 and 5
                    ' from one face and 4 and 2 from another give a scale of 2.
                    System.Array.Sort(tEdgeLen)
                    Vertices(i1).VertNormal = tEdgeLen(0) * VN_Avg
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the length of the shortest edge whose AssocBody equals BodyNum, or -1 when that body
    ''' has no edges; set UpdateAssocFirst to refresh AssocBody via AssociateEdges first.
    ''' </summary>
    Private Function FindShortestEdge(ByVal BodyNum As Integer, Optional ByVal UpdateAssocFirst As Boolean = False) As Double
        If UpdateAssocFirst Then AssociateEdges()
        ' Starting at Double.MaxValue lets the first matching edge always replace it.
        FindShortestEdge = Double.MaxValue

        For i1 = 0 To Edges.Length - 1
            Dim ThisEdge As EdgeGeom = Edges(i1)
            ' Lengths are measured from current vertex locations, not from the stored
            ' Edges(i).Length.
            If Edges(i1).AssocBody = BodyNum Then
                Dim tEdgeLength As Double = (Vertices(ThisEdge.P(0)).Location - Vertices(ThisEdge.P(1)).Location).Length
                If tEdgeLength < FindShortestEdge Then
                    FindShortestEdge = tEdgeLength
                End If
            End If
            ThisEdge = Nothing
        Next i1

        ' Still at MaxValue means no edge matched, which becomes the -1 sentinel callers can test.
        If FindShortestEdge = Double.MaxValue Then FindShortestEdge = -1

    End Function

    ''' <summary>
    ''' For each feature of the given body, divides the feature's area by its longest edge and
    ''' returns the smallest such quotient, or -1 if none qualifies. A 12-area face with edges 3, 4
    ''' and 5 gives 12 / 5 = 2.4.
    ''' </summary>
    Private Function FindShortestSpacing(ByVal BodyNum As Integer, Optional ByVal UpdateAssocFirst As Boolean = False) As Double
        If UpdateAssocFirst = True Then AssociateEdges()
        FindShortestSpacing = Double.MaxValue
        Dim SortEdgeLen() As Double
        Dim i, i1 As Integer

        ' Stored edge lengths are refreshed first because the loop below reads Edges(i).Length
        ' rather than measuring.
        ComputeEdgeLengths()

        ' Each feature's own edge list is copied into SortEdgeLen so it can be sorted without
        ' reordering b.Edge.
        For i = 0 To Bodies(BodyNum).Feature.Length - 1
            Dim b As FeatureGeom = Bodies(BodyNum).Feature(i)
            ReDim SortEdgeLen(b.Edge.Length - 1)
            For i1 = 0 To b.Edge.Length - 1
                SortEdgeLen(i1) = Edges(b.Edge(i1)).Length
            Next
            ' After the For loop i1 equals the edge count, so stepping back one gives the last
            ' index, which after sorting holds the longest edge.
            i1 -= 1
            System.Array.Sort(SortEdgeLen)
            ' Features whose longest edge is zero are skipped, which keeps the division from
            ' running on a zero length.
            If SortEdgeLen(i1) > 0 AndAlso b.Area / SortEdgeLen(i1) < FindShortestSpacing Then
                FindShortestSpacing = b.Area / SortEdgeLen(i1)
            End If
            b = Nothing
        Next

        ' MaxValue left unchanged means no feature produced a quotient, reported as -1.
        If FindShortestSpacing = Double.MaxValue Then FindShortestSpacing = -1

    End Function

    ''' <summary>
    ''' Stores in every edge the straight-line distance between its two endpoint vertices, for code
    ''' that reads Edges(i).Length.
    ''' </summary>
    Private Sub ComputeEdgeLengths()

        Dim Temp As Double
        For i = 0 To Edges.Length - 1
            ' Two endpoints at (0,0,0) and (3,4,0) give a length of 5.
            Temp = (Vertices(Edges(i).P(0)).Location - Vertices(Edges(i).P(1)).Location).Length
            Edges(i).Length = Temp
        Next

    End Sub

    ''' <summary>
    ''' Builds a fresh list of pairs each time it is called: Item1 is a short keyword and Item2 the
    ''' long entity name it stands for.
    ''' </summary>
    Private Function Entities() As List(Of Tuple(Of String, String))

        ' Order matters for lookups, as EntityNameConversion returns the first match; RPRRLT
        ' appears twice, so short-to-long gives REPRESENTATION_RELATIONSHIP and both long names
        ' map back to RPRRLT.
        Return New List(Of Tuple(Of String, String))( _
            New Tuple(Of String, String)() _
            {New Tuple(Of String, String)("CRTPNT", "CARTESIAN_POINT"), _
            New Tuple(Of String, String)("VERTEX", "VERTEX"), _
            New Tuple(Of String, String)("POINT", "POINT"), _
            New Tuple(Of String, String)("DRCTN", "DIRECTION"), _
            New Tuple(Of String, String)("VECTOR", "VECTOR"), _
            New Tuple(Of String, String)("EDGE", "EDGE"), _
            New Tuple(Of String, String)("CURVE", "CURVE"), _
            New Tuple(Of String, String)("EDGCRV", "EDGE_CURVE"), _
            New Tuple(Of String, String)("EDGLP", "EDGE_LOOP"), _
            New Tuple(Of String, String)("FCBND", "FACE_BOUND"), _
            New Tuple(Of String, String)("LINE", "LINE"), _
            New Tuple(Of String, String)("ORNEDG", "ORIENTED_EDGE"), _
            New Tuple(Of String, String)("ORNFC", "ORIENTED_FACE"), _
            New Tuple(Of String, String)("PLANE", "PLANE"), _
            New Tuple(Of String, String)("A2PL3D", "AXIS2_PLACEMENT_3D"), _
            New Tuple(Of String, String)("ABSR", "ADVANCED_BREP_SHAPE_REPRESENTATION"), _
            New Tuple(Of String, String)("ADVFAC", "ADVANCED_FACE"), _
            New Tuple(Of String, String)("ANNOCC", "ANNOTATION_OCCURRENCE"), _
            New Tuple(Of String, String)("ANNTXT", "ANNOTATION_TEXT"), _
            New Tuple(Of String, String)("ANTXMP", "ANNOTATION_TEXT_MAP"), _
            New Tuple(Of String, String)("ANTXOC", "ANNOTATION_TEXT_OCCURRENCE"), _
            New Tuple(Of String, String)("APPCNT", "APPLICATION_CONTEXT"), _
            New Tuple(Of String, String)("APCNEL", "APPLICATION_CONTEXT_ELEMENT"), _
            New Tuple(Of String, String)("ASCMUS", "ASSEMBLY_COMPONENT_USAGE"), _
            New Tuple(Of String, String)("AX1PLC", "AXIS1_PLACEMENT"), _
            New Tuple(Of String, String)("BCKCLR", "BACKGROUND_COLOUR"), _
            New Tuple(Of String, String)("BZRCRV", "BEZIER_CURVE"), _
            New Tuple(Of String, String)("BZRSRF", "BEZIER_SURFACE"), _
            New Tuple(Of String, String)("BNDCR", "BOUNDED_CURVE"), _
            New Tuple(Of String, String)("BNDSRF", "BOUNDED_SURFACE"), _
            New Tuple(Of String, String)("BRWTVD", "BREP_WITH_VOIDS"), _
            New Tuple(Of String, String)("BSPCR", "B_SPLINE_CURVE"), _
            New Tuple(Of String, String)("BSCWK", "B_SPLINE_CURVE_WITH_KNOTS"), _
            New Tuple(Of String, String)("BSPSR", "B_SPLINE_SURFACE"), _
            New Tuple(Of String, String)("BSSWK", "B_SPLINE_SURFACE_WITH_KNOTS"), _
            New Tuple(Of String, String)("CMRIMG", "CAMERA_IMAGE"), _
            New Tuple(Of String, String)("CMRMDL", "CAMERA_MODEL"), _
            New Tuple(Of String, String)("CMMDD3", "CAMERA_MODEL_D3"), _
            New Tuple(Of String, String)("CMRUSG", "CAMERA_USAGE"), _
            New Tuple(Of String, String)("CRTROP", "CARTESIAN_TRANSFORMATION_OPERATOR"), _
            New Tuple(Of String, String)("CTO3", "CARTESIAN_TRANSFORMATION_OPERATOR_3D"), _
            New Tuple(Of String, String)("CIRCLE", "CIRCLE"), _
            New Tuple(Of String, String)("CLSSHL", "CLOSED_SHELL"), _
            New Tuple(Of String, String)("COLOUR", "COLOUR"), _
            New Tuple(Of String, String)("CLRRGB", "COLOUR_RGB"), _
            New Tuple(Of String, String)("CLRSPC", "COLOUR_SPECIFICATION"), _
            New Tuple(Of String, String)("CONIC", "CONIC"), _
            New Tuple(Of String, String)("CNCSRF", "CONICAL_SURFACE"), _
            New Tuple(Of String, String)("CNFCST", "CONNECTED_FACE_SET"), _
            New Tuple(Of String, String)("CNBSUN", "CONVERSION_BASED_UNIT"), _
            New Tuple(Of String, String)("CRVSTY", "CURVE_STYLE"), _
            New Tuple(Of String, String)("CRSTFN", "CURVE_STYLE_FONT"), _
            New Tuple(Of String, String)("CSFP", "CURVE_STYLE_FONT_PATTERN"), _
            New Tuple(Of String, String)("CRSTRN", "CURVE_STYLE_RENDERING"), _
            New Tuple(Of String, String)("CYLSRF", "CYLINDRICAL_SURFACE"), _
            New Tuple(Of String, String)("DSGCNT", "DESIGN_CONTEXT"), _
            New Tuple(Of String, String)("DMNEXP", "DIMENSIONAL_EXPONENTS"), _
            New Tuple(Of String, String)("EBSR", "ELEMENTARY_BREP_SHAPE_REPRESENTATION"), _
            New Tuple(Of String, String)("ELMSRF", "ELEMENTARY_SURFACE"), _
            New Tuple(Of String, String)("ELLPS", "ELLIPSE"), _
            New Tuple(Of String, String)("FACE", "FACE"), _
            New Tuple(Of String, String)("FCTBRP", "FACETTED_BREP"), _
            New Tuple(Of String, String)("FBSR", "FACETTED_BREP_SHAPE_REPRESENTATION"), _
            New Tuple(Of String, String)("FCOTBN", "FACE_OUTER_BOUND"), _
            New Tuple(Of String, String)("FCSRF", "FACE_SURFACE"), _
            New Tuple(Of String, String)("FNDFTR", "FUNCTIONALLY_DEFINED_TRANSFORMATION"), _
            New Tuple(Of String, String)("GMRPCN", "GEOMETRIC_REPRESENTATION_CONTEXT"), _
            New Tuple(Of String, String)("GMRPIT", "GEOMETRIC_REPRESENTATION_ITEM"), _
            New Tuple(Of String, String)("GUAC", "GLOBAL_UNIT_ASSIGNED_CONTEXT"), _
            New Tuple(Of String, String)("HYPRBL", "HYPERBOLA"), _
            New Tuple(Of String, String)("LMWU", "LENGTH_MEASURE_WITH_UNIT"), _
            New Tuple(Of String, String)("LNGUNT", "LENGTH_UNIT"), _
            New Tuple(Of String, String)("LOOP", "LOOP"), _
            New Tuple(Of String, String)("MNSLBR", "MANIFOLD_SOLID_BREP"), _
            New Tuple(Of String, String)("MPPITM", "MAPPED_ITEM"), _
            New Tuple(Of String, String)("MSWTUN", "MEASURE_WITH_UNIT"), _
            New Tuple(Of String, String)("MCHCNT", "MECHANICAL_CONTEXT"), _
            New Tuple(Of String, String)("MDNA", "MECHANICAL_DESIGN_NAME_ASSIGNMENT"), _
            New Tuple(Of String, String)("MDPA", "MECHANICAL_DESIGN_PRESENTATION_AREA"), _
            New Tuple(Of String, String)("MDPR", "MECHANICAL_DESIGN_PRESENTATION_REPRESENTATION"), _
            New Tuple(Of String, String)("MDPDTF", "MECHANICAL_DESIGN_PRE_DEFINED_TEXT_FONT"), _
            New Tuple(Of String, String)("MDPDTS", "MECHANICAL_DESIGN_PRE_DEFINED_TEXT_STYLE"), _
            New Tuple(Of String, String)("NMDUNT", "NAMED_UNIT"), _
            New Tuple(Of String, String)("NMASS", "NAME_ASSIGNMENT"), _
            New Tuple(Of String, String)("ORCLSH", "ORIENTED_CLOSED_SHELL"), _
            New Tuple(Of String, String)("PRBL", "PARABOLA"), _
            New Tuple(Of String, String)("PATH", "PATH"), _
            New Tuple(Of String, String)("PLCMNT", "PLACEMENT"), _
            New Tuple(Of String, String)("PLNBX", "PLANAR_BOX"), _
            New Tuple(Of String, String)("PLNEXT", "PLANAR_EXTENT"), _
            New Tuple(Of String, String)("PAMWU", "PLANE_ANGLE_MEASURE_WITH_UNIT"), _
            New Tuple(Of String, String)("PLANUN", "PLANE_ANGLE_UNIT"), _
            New Tuple(Of String, String)("PNTSTY", "POINT_STYLE"), _
            New Tuple(Of String, String)("PLYLN", "POLYLINE"), _
            New Tuple(Of String, String)("PLYLP", "POLY_LOOP"), _
            New Tuple(Of String, String)("PRSAR", "PRESENTATION_AREA"), _
            New Tuple(Of String, String)("PRLYAS", "PRESENTATION_LAYER_ASSIGNMENT"), _
            New Tuple(Of String, String)("PRLYUS", "PRESENTATION_LAYER_USAGE"), _
            New Tuple(Of String, String)("PRSRPR", "PRESENTATION_REPRESENTATION"), _
            New Tuple(Of String, String)("PRSSZ", "PRESENTATION_SIZE"), _
            New Tuple(Of String, String)("PRSTAS", "PRESENTATION_STYLE_ASSIGNMENT"), _
            New Tuple(Of String, String)("PSBC", "PRESENTATION_STYLE_BY_CONTEXT"), _
            New Tuple(Of String, String)("PRSVW", "PRESENTATION_VIEW"), _
            New Tuple(Of String, String)("PRDFIT", "PRE_DEFINED_ITEM"), _
            New Tuple(Of String, String)("PDPS", "PRE_DEFINED_PRESENTATION_STYLE"), _
            New Tuple(Of String, String)("PDTF", "PRE_DEFINED_TEXT_FONT"), _
            New Tuple(Of String, String)("PRDCT", "PRODUCT"), _
            New Tuple(Of String, String)("PRDCTG", "PRODUCT_CATEGORY"), _
            New Tuple(Of String, String)("PRDCNT", "PRODUCT_CONTEXT"), _
            New Tuple(Of String, String)("PDRV", "PRODUCT_DATA_REPRESENTATION_VIEW"), _
            New Tuple(Of String, String)("PDRVWH", "PRODUCT_DATA_REPRESENTATION_VIEW_WITH_HLHSR"), _
            New Tuple(Of String, String)("PRDDFN", "PRODUCT_DEFINITION"), _
            New Tuple(Of String, String)("PRDFCN", "PRODUCT_DEFINITION_CONTEXT"), _
            New Tuple(Of String, String)("PRDFRL", "PRODUCT_DEFINITION_RELATIONSHIP"), _
            New Tuple(Of String, String)("PRDFSH", "PRODUCT_DEFINITION_SHAPE"), _
            New Tuple(Of String, String)("PRDFUS", "PRODUCT_DEFINITION_USAGE"), _
            New Tuple(Of String, String)("PRPC", "PRODUCT_RELATED_PRODUCT_CATEGORY"), _
            New Tuple(Of String, String)("PRDVRS", "PRODUCT_VERSION"), _
            New Tuple(Of String, String)("QSUNCR", "QUASI_UNIFORM_CURVE"), _
            New Tuple(Of String, String)("QSUNSR", "QUASI_UNIFORM_SURFACE"), _
            New Tuple(Of String, String)("RBSC", "RATIONAL_B_SPLINE_CURVE"), _
            New Tuple(Of String, String)("RBSS", "RATIONAL_B_SPLINE_SURFACE"), _
            New Tuple(Of String, String)("RPRSNT", "REPRESENTATION"), _
            New Tuple(Of String, String)("RPRCNT", "REPRESENTATION_CONTEXT"), _
            New Tuple(Of String, String)("RDSI", "REPRESENTATION_DEPENDENT_STYLED_ITEM"), _
            New Tuple(Of String, String)("RPRITM", "REPRESENTATION_ITEM"), _
            New Tuple(Of String, String)("RIWS", "REPRESENTATION_ITEM_WITHOUT_STYLE"), _
            New Tuple(Of String, String)("RPRMP", "REPRESENTATION_MAP"), _
            New Tuple(Of String, String)("RPRRLT", "REPRESENTATION_RELATIONSHIP"), _
            New Tuple(Of String, String)("RPRRLT", "REPRESENTATION_RELATIONSHIP_WITH_TRANSFORMATION"), _
            New Tuple(Of String, String)("SHDFRP", "SHAPE_DEFINITION_REPRESENTATION"), _
            New Tuple(Of String, String)("SHPRPR", "SHAPE_REPRESENTATION"), _
            New Tuple(Of String, String)("SUNT", "SI_UNIT"), _
            New Tuple(Of String, String)("SLDMDL", "SOLID_MODEL"), _
            New Tuple(Of String, String)("SPHSRF", "SPHERICAL_SURFACE"), _
            New Tuple(Of String, String)("STYITM", "STYLED_ITEM"), _
            New Tuple(Of String, String)("SRFC", "SURFACE"), _
            New Tuple(Of String, String)("SL", "SURFACE_OF_LINEAR_EXTRUSION"), _
            New Tuple(Of String, String)("SROFRV", "SURFACE_OF_REVOLUTION"), _
            New Tuple(Of String, String)("SRRNPR", "SURFACE_RENDERING_PROPERTIES"), _
            New Tuple(Of String, String)("SRSDST", "SURFACE_SIDE_STYLE"), _
            New Tuple(Of String, String)("SRSTBN", "SURFACE_STYLE_BOUNDARY"), _
            New Tuple(Of String, String)("SSCG", "SURFACE_STYLE_CONTROL_GRID"), _
            New Tuple(Of String, String)("SSPL", "SURFACE_STYLE_PARAMETER_LINE"), _
            New Tuple(Of String, String)("SRSTRN", "SURFACE_STYLE_RENDERING"), _
            New Tuple(Of String, String)("SSSC", "SURFACE_STYLE_SEGMENTATION_CURVE"), _
            New Tuple(Of String, String)("SRSTSL", "SURFACE_STYLE_SILHOUETTE"), _
            New Tuple(Of String, String)("SRSTUS", "SURFACE_STYLE_USAGE"), _
            New Tuple(Of String, String)("SWPSRF", "SWEPT_SURFACE"), _
            New Tuple(Of String, String)("SYMRPR", "SYMBOL_REPRESENTATION"), _
            New Tuple(Of String, String)("TLMI", "TEXT_LITERAL_MAPPED_ITEM"), _
            New Tuple(Of String, String)("TXLTSY", "TEXT_LITERAL_SYMBOL"), _
            New Tuple(Of String, String)("TXSTRP", "TEXT_STRING_REPRESENTATION"), _
            New Tuple(Of String, String)("TXTSYM", "TEXT_SYMBOL"), _
            New Tuple(Of String, String)("TPRPIT", "TOPOLOGICAL_REPRESENTATION_ITEM"), _
            New Tuple(Of String, String)("TRDSRF", "TOROIDAL_SURFACE"), _
            New Tuple(Of String, String)("UNFCRV", "UNIFORM_CURVE"), _
            New Tuple(Of String, String)("UNFSRF", "UNIFORM_SURFACE"), _
            New Tuple(Of String, String)("VRTLP", "VERTEX_LOOP"), _
            New Tuple(Of String, String)("VRTPNT", "VERTEX_POINT"), _
            New Tuple(Of String, String)("VDAR", "VIEW_DEPENDENT_ANNOTATION_REPRESENTATION"), _
            New Tuple(Of String, String)("VWVLM", "VIEW_VOLUME")})

    End Function

    ''' <summary>
    ''' Looks up RefName in the pair list, comparing without regard to case, and returns the
    ''' matching partner in upper case; ShortToLong picks which side is searched. A name found on
    ''' neither side comes back unchanged.
    ''' </summary>
    Private Function EntityNameConversion(ByRef RefName As String, _
        ByVal ShortToLong As Boolean, ByRef Entities As List(Of Tuple(Of String, String))) As String

        ' Short-to-long matches against Item1 and returns Item2, so "crtpnt" becomes
        ' "CARTESIAN_POINT".
        If ShortToLong = True Then
            For i = 0 To Entities.Count - 1
                If RefName.ToLower = Entities(i).Item1.ToLower Then
                    Return Entities(i).Item2.ToUpper
                End If
            Next i
        Else
            ' Long-to-short matches against Item2 and returns Item1, so "cartesian_point" becomes
            ' "CRTPNT".
            For i = 0 To Entities.Count - 1
                If RefName.ToLower = Entities(i).Item2.ToLower Then
                    Return Entities(i).Item1.ToUpper
                End If
            Next i
        End If

        ' Returning the input on no match lets callers pass any name through without checking
        ' first.
        Return RefName

    End Function

End Class

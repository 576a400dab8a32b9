' Option Compare Text makes the mode-string tests below case-insensitive. InflateSurface builds an
' offset copy of the selected body's surface. It appends a shifted duplicate of each of the body's
' vertices and edges, adds a reversed copy of each feature, and closes open boundaries with pairs
' of side triangles. TruncateSize cuts the model down to one body of at most 3000 features.
' FindEdgeLengths and FindNonManifoldVertices report on the current mesh. Every routine reads and
' rewrites the shared Vertices, Edges and Bodies arrays. Index maps built in one step of
' InflateSurface are consumed by the following steps, so that order must be kept.
Option Compare Text

#Region "Imports"

Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Microsoft.Win32

#End Region 'Imports

Partial Public Class f
    Inherits Window

#Region "Internal Routines"

    ''' <summary>
    ''' Runs in stages. It reads the mode, rebuilds associations and vertex normals, appends vertex
    ''' copies, then edge copies, then reversed features, then boundary side walls, and finally
    ''' recomputes normals and associations. Each stage indexes into arrays grown by the stage
    ''' before it.
    ''' </summary>
    Private Sub InflateSurface()
        Dim OffsetAmt As Double
        Dim OffsetVector As Vector3D
        Dim UseVector As Boolean = False
        Dim LocalVector As Boolean = False
        Dim LocalSurface As Boolean = False

        Dim IntersectPt As New Point3D
        Dim PtSameSide As Boolean = False
        Dim ConstantA, ConstantB As Double

        ' Without the inflation tool window there is no Selection or PreventCross to read, so the
        ' mesh is left unchanged.
        If _childInflations Is Nothing Then Exit Sub

        Dim OffsetSetting = _childInflations.Selection
        Dim DontCross As Boolean = _childInflations.PreventCross

        ' Item1 names the mode and Item2.X is the scalar. For const_factor the scalar is scaled by
        ' the body's shortest edge: a factor of 0.5 with a shortest edge of 2.0 gives an offset of
        ' 1.0. const_closefactor scales it by the shortest spacing instead.
        If OffsetSetting.Item1 = "const_value" Then
            OffsetAmt = OffsetSetting.Item2.X
        ElseIf OffsetSetting.Item1 = "const_factor" Then
            OffsetAmt = OffsetSetting.Item2.X * FindShortestEdge(_SelBody, False)
        ElseIf OffsetSetting.Item1 = "const_closefactor" Then
            OffsetAmt = OffsetSetting.Item2.X * FindShortestSpacing(_SelBody, False)
        ElseIf OffsetSetting.Item1 = "local_edge" Then
            ' The local modes keep the scalar distance and change only the flags passed to
            ' CalcVertexNormals below, so only the normal directions differ.
            LocalVector = True
            OffsetAmt = OffsetSetting.Item2.X
        ElseIf OffsetSetting.Item1 = "local_surface" Then
            LocalSurface = True
            OffsetAmt = OffsetSetting.Item2.X
        ElseIf InStr(OffsetSetting.Item1.ToLower, "global_vector") > 0 Then
            If InStr(OffsetSetting.Item1, ";") > 0 Then
                IntersectPt = Point3D.Parse(OffsetSetting.Item1.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)(1))
                OffsetVector = OffsetSetting.Item2
                UseVector = True
                PtSameSide = True
                ' ConstantA is the plane's d term, -(n·p0), so n·x + d = 0 holds at IntersectPt.
                ' ConstantB is |n|². For n = (0,0,2) and p0 = (0,0,1), A = -2 and B = 4.
                ConstantA = -(OffsetVector.X * IntersectPt.X + OffsetVector.Y *
                              IntersectPt.Y + OffsetVector.Z * IntersectPt.Z)
                ConstantB = OffsetVector.X ^ 2 + OffsetVector.Y ^ 2 + OffsetVector.Z ^ 2
            Else
                OffsetVector = OffsetSetting.Item2
                UseVector = True
            End If
        End If

        ' These are rebuilt before the normals are computed, and before the AssocFeats lookups
        ' made in the stitching stage below.
        AssociateVertices()
        AssociateEdges()
        If LocalVector Then
            ' All three branches pass DontCross. The second and third flags are what select the
            ' normal variant.
            CalcVertexNormals(False, True, False, DontCross)
        ElseIf LocalSurface Then
            CalcVertexNormals(False, True, True, DontCross)
        Else
            CalcVertexNormals(False, False, False, DontCross)
        End If

        ' An out-of-range selection falls back to body 0, which the remaining steps then inflate.
        If _SelBody > Bodies.Length - 1 OrElse _SelBody < 0 Then _SelBody = 0

        ' Add Vertices That Will be Inflated
        Dim VertOffset(Vertices.Length - 1) As Integer

        ' Vertices are counted first so that the array is grown only once. A vertex belongs to the
        ' body when the first entry of the Integer array in UsedBy(0) equals _SelBody.
        Dim NewVertCount As Integer = 0

        For N = 0 To Vertices.Length - 1
            If Vertices(N).VertUsed AndAlso DirectCast(Vertices(N).UsedBy(0), Integer())(0) = _SelBody Then NewVertCount += 1
        Next

        StatusUpdate(LANG.Translate("Offsetting Vertices", "..."), False)

        Dim VertCount = Vertices.Length
        Dim Cnt As Integer = VertCount - 1
        ' ReDim Preserve keeps every original index. Copies occupy indices VertCount through
        ' VertCount + NewVertCount - 1.
        ReDim Preserve Vertices(VertCount - 1 + NewVertCount)

        For N = 0 To VertCount - 1
            If Vertices(N).VertUsed AndAlso DirectCast(Vertices(N).UsedBy(0), Integer())(0) = _SelBody Then
                Cnt += 1
                ' VertOffset maps an original vertex to its copy. With 100 vertices and only
                ' vertices 3 and 7 selected, VertOffset(3) = 100 and VertOffset(7) = 101;
                ' unselected entries stay 0.
                VertOffset(N) = Cnt
                Vertices(Cnt) = New Vertex
                With Vertices(Cnt)
                    If Not UseVector Then
                        .Location = Point3D.Add(Vertices(N).Location, OffsetAmt * Vertices(N).VertNormal)
                    Else
                        If PtSameSide Then
                            ' Projection onto the plane: TVal = (n·v + A)/B. For vertex (1,1,5)
                            ' with the plane above, TVal = (10 - 2)/4 = 2, and the location
                            ' becomes (1,1,5 - 4) = (1,1,1), which lies on z = 1.
                            Dim TVal = (OffsetVector.X * Vertices(N).Location.X +
                                        OffsetVector.Y * Vertices(N).Location.Y +
                                        OffsetVector.Z * Vertices(N).Location.Z + ConstantA) / ConstantB
                            .Location = New Point3D(Vertices(N).Location.X - OffsetVector.X * TVal,
                                                    Vertices(N).Location.Y - OffsetVector.Y * TVal,
                                                    Vertices(N).Location.Z - OffsetVector.Z * TVal)
                        Else
                            ' Pure translation: every copy moves by the same vector, whatever its
                            ' normal.
                            .Location = Point3D.Add(Vertices(N).Location, OffsetVector)
                        End If
                    End If
                    ' The copy's normal is reversed to match the reversed features created for it
                    ' below.
                    .VertNormal = Vector3D.Multiply(-1, Vertices(N).VertNormal)
                    .Name = "Vertex" & Cnt.ToString
                    .VertUsed = True
                    .Color = Vertices(N).Color
                    .Tag = Vertices(N).Tag
                End With
            End If
        Next

        StatusUpdate(LANG.Translate("Done"), True)

        '+++++++++++++++++++ Determine Edges Not Needed +++++++++++++++++++++++
        Dim EdgeAssoc(Edges.Length - 1) As Boolean
        ' Counts how many used edge slots of the selected body's features reference each edge, so
        ' that open edges can be found.
        Dim EdgeCount(Edges.Length - 1) As Integer
        Dim NewEdgeCount As Integer = 0

        For FIdx = 0 To Bodies(_SelBody).Feature.Length - 1
            With Bodies(_SelBody).Feature(FIdx)
                For i = 0 To .Edge.Length - 1
                    If .EdgeUse(i) Then
                        EdgeCount(.Edge(i)) += 1
                    End If
                Next
            End With
        Next

        For N = 0 To EdgeCount.Length - 1
            ' A used edge of this body referenced by fewer than two faces is a boundary edge and
            ' gets side triangles. NewEdgeCount counts these edges and sizes the stitching arrays.
            If EdgeCount(N) < 2 AndAlso Edges(N).UseEdge Then
                If Edges(N).AssocBody = _SelBody Then
                    EdgeAssoc(N) = True
                    NewEdgeCount += 1
                End If
            Else
                ' Edges shared by two or more faces are interior. Their offset copies already
                ' meet, so no wall is needed there.
                EdgeAssoc(N) = False
            End If
        Next

        '++++++++++++++++++++++++++ Add New Edges Now ++++++++++++++++++++++++++++++
        Dim AddEdgeCount As Integer = 0
        ' Every used edge of the body gets a copy, not only the boundary ones.
        For N = 0 To Edges.Length - 1
            If Edges(N).AssocBody = _SelBody AndAlso Edges(N).UseEdge Then
                AddEdgeCount += 1
            End If
        Next

        EdgeCount = Nothing
        StatusUpdate(LANG.Translate("Creating New Edges", "..."), False)

        ' EdgeOffset maps an original edge to its copy, in the same way VertOffset does for
        ' vertices.
        Dim EdgeOffset(Edges.Length - 1) As Integer
        Dim OrigEdgeCount = Edges.Length
        ReDim Preserve Edges(OrigEdgeCount - 1 + AddEdgeCount)

        Cnt = OrigEdgeCount - 1
        For E = 0 To OrigEdgeCount - 1

            If Edges(E).AssocBody = _SelBody AndAlso Edges(E).UseEdge Then
                Cnt += 1
                EdgeOffset(E) = Cnt
                Edges(Cnt) = New EdgeGeom
                With Edges(Cnt)
                    ReDim .P(1)
                    ' The copy's endpoints are the offset copies of the original endpoints, so the
                    ' new edge lies on the offset surface.
                    .P(0) = VertOffset(Edges(E).P(0))
                    .P(1) = VertOffset(Edges(E).P(1))
                    .UseEdge = True
                End With
            End If
        Next
        StatusUpdate(LANG.Translate("Done"), True)

        '=====================================
        StatusUpdate(LANG.Translate("Creating Offset Features", "..."), False)

        Dim BodyIndex = _SelBody
        Dim FCount = Bodies(BodyIndex).Feature.Length

        ' The feature array is doubled: the copy of feature FIdx sits at FIdx + FCount. With 500
        ' features, the copies occupy indices 500 to 999.
        ReDim Preserve Bodies(BodyIndex).Feature(2 * FCount - 1)
        Dim ECount As Integer
        For FIdx = 0 To FCount - 1
            Bodies(BodyIndex).Feature(FIdx + FCount) = New FeatureGeom
            ReDim Bodies(BodyIndex).Feature(FIdx + FCount).Edge(Bodies(BodyIndex).Feature(FIdx).Edge.Length - 1)
            ReDim Bodies(BodyIndex).Feature(FIdx + FCount).EdgeFlip(Bodies(BodyIndex).Feature(FIdx).EdgeFlip.Length - 1)
            ReDim Bodies(BodyIndex).Feature(FIdx + FCount).EdgeUse(Bodies(BodyIndex).Feature(FIdx).EdgeUse.Length - 1)
            ' IsHoleEdge is sized only when the original feature has a non-empty one.
            If Bodies(BodyIndex).Feature(FIdx).IsHoleEdge IsNot Nothing AndAlso
               Bodies(BodyIndex).Feature(FIdx).IsHoleEdge.Length > 0 Then
                ReDim Bodies(BodyIndex).Feature(FIdx + FCount).IsHoleEdge(Bodies(BodyIndex).Feature(FIdx).IsHoleEdge.Length - 1)
            End If

            ' Every edge of a copy is marked used, whatever the original's EdgeUse says.
            For E = 0 To Bodies(BodyIndex).Feature(FIdx + FCount).EdgeUse.Length - 1
                Bodies(BodyIndex).Feature(FIdx + FCount).EdgeUse(E) = True
            Next

            If Bodies(BodyIndex).Feature(FIdx).IsHoleEdge IsNot Nothing Then
                For E = 0 To Bodies(BodyIndex).Feature(FIdx + FCount).IsHoleEdge.Length - 1
                    Bodies(BodyIndex).Feature(FIdx + FCount).IsHoleEdge(E) = False
                Next
            End If

            For E = 0 To Bodies(BodyIndex).Feature(FIdx).Edge.Length - 1
                Bodies(BodyIndex).Feature(FIdx + FCount).Edge(E) = EdgeOffset(Bodies(BodyIndex).Feature(FIdx).Edge(E))
            Next

            For E = 0 To Bodies(BodyIndex).Feature(FIdx + FCount).EdgeFlip.Length - 1
                ' Inverting each flip and swapping edges 1 and 2 walks the loop the other way.
                ' Edges (a,b,c) with flips (f0,f1,f2) become (a',c',b') with flips (!f0,!f2,!f1),
                ' matching the negated normal set below. Indices 1 and 2 are always read.
                Bodies(BodyIndex).Feature(FIdx + FCount).EdgeFlip(E) = Not Bodies(BodyIndex).Feature(FIdx).EdgeFlip(E)
            Next

            Dim Tmp = Bodies(BodyIndex).Feature(FIdx + FCount).Edge(1)
            Bodies(BodyIndex).Feature(FIdx + FCount).Edge(1) = Bodies(BodyIndex).Feature(FIdx + FCount).Edge(2)
            Bodies(BodyIndex).Feature(FIdx + FCount).Edge(2) = Tmp

            Dim bTmp = Bodies(BodyIndex).Feature(FIdx + FCount).EdgeFlip(1)
            Bodies(BodyIndex).Feature(FIdx + FCount).EdgeFlip(1) = Bodies(BodyIndex).Feature(FIdx + FCount).EdgeFlip(2)
            Bodies(BodyIndex).Feature(FIdx + FCount).EdgeFlip(2) = bTmp

            Bodies(BodyIndex).Feature(FIdx + FCount).Normal = Vector3D.Multiply(-1, Bodies(BodyIndex).Feature(FIdx).Normal)
            ' Each copy is typed TriangleInTriangleOut, whatever the original's type.
            Bodies(BodyIndex).Feature(FIdx + FCount).Type = FeatureType.TriangleInTriangleOut
        Next

        StatusUpdate(LANG.Translate("Done"), True)

        ' Attach New Triangles
        If NewEdgeCount <> 0 Then
            ' For a body without boundary edges, the result is the original plus its reversed
            ' copy, with no side walls.
            StatusUpdate(LANG.Translate("Attaching Offset Features", "..."), False)

            ' IsUsed marks vertices whose vertical edge (vertex to its copy) already exists, and
            ' CloseIndx holds that edge's index. FarIndx holds the diagonal added for the boundary
            ' edge that starts at the vertex.
            Dim IsUsed(Vertices.Length - 1) As Boolean
            Dim CloseIndx(Vertices.Length - 1) As Integer
            Dim FarIndx(Vertices.Length - 1) As Integer
            '=======================================================
            Dim EC As Integer = Edges.Length - 1
            Dim FC = Bodies(_SelBody).Feature.Length - 1
            ' Each boundary edge adds two triangles and one diagonal edge. Each boundary vertex
            ' adds one vertical edge, so for closed boundary loops the edge growth equals 2 *
            ' NewEdgeCount.
            ReDim Preserve Edges(Edges.Length - 1 + 2 * NewEdgeCount)
            ReDim Preserve Bodies(_SelBody).Feature(Bodies(_SelBody).Feature.Length - 1 + 2 * NewEdgeCount)
            ' Only original edges are scanned, so copies and newly added side edges are never
            ' stitched again.
            For E = 0 To OrigEdgeCount - 1
                If EdgeAssoc(E) Then
                    ' For boundary edge P0→P1 with copies P0' and P1', the first triangle uses the
                    ' vertical (P0,P0'), the copied edge (P0',P1') and the diagonal (P0,P1'). The
                    ' second triangle uses E, that diagonal and the vertical (P1,P1'). Together
                    ' they fill the quad P0,P1,P1',P0'.
                    If Not IsUsed(Edges(E).P(0)) Then
                        EC += 1
                        ' Slots added by ReDim Preserve start as Nothing and must be created
                        ' before use.
                        If Edges(EC) Is Nothing Then Edges(EC) = New EdgeGeom
                        With Edges(EC)
                            ReDim .P(1)
                            .P(0) = Edges(E).P(0)
                            .P(1) = VertOffset(Edges(E).P(0))
                            .UseEdge = True
                            .Name = "Edge" & EC.ToString
                        End With
                        ' Recording the vertical lets later boundary edges that share this vertex
                        ' reuse it instead of adding a duplicate.
                        CloseIndx(Edges(E).P(0)) = EC
                        EC += 1
                        If Edges(EC) Is Nothing Then Edges(EC) = New EdgeGeom
                        With Edges(EC)
                            ReDim .P(1)
                            .P(0) = Edges(E).P(0)
                            .P(1) = VertOffset(Edges(E).P(1))
                            .UseEdge = True
                            .Name = "Edge" & EC.ToString
                        End With
                        ' The second triangle of this same edge reads the diagonal back from
                        ' FarIndx.
                        FarIndx(Edges(E).P(0)) = EC
                        IsUsed(Edges(E).P(0)) = True

                        FC += 1
                        If Bodies(_SelBody).Feature(FC) Is Nothing Then Bodies(_SelBody).Feature(FC) = New FeatureGeom
                        With Bodies(_SelBody).Feature(FC)
                            ReDim .Edge(2)
                            ReDim .EdgeFlip(2)
                            ReDim .EdgeUse(2)
                            .EdgeUse(0) = True
                            .EdgeUse(1) = True
                            .EdgeUse(2) = True
                            ReDim .IsHoleEdge(2)
                            ' The triangle's edges are the vertical, the copy of E and the
                            ' diagonal, with flips True, True and False.
                            .Edge(0) = EC - 1
                            .Edge(1) = EdgeOffset(E)
                            .Edge(2) = EC
                            .EdgeFlip(0) = True
                            .EdgeFlip(1) = True
                            .EdgeFlip(2) = False
                            .Type = FeatureType.TriangleInTriangleOut

                            Dim NeedFlip As Boolean
                            ' Orientation is taken from how the first feature listed in AssocFeats
                            ' uses E. If that feature uses E unflipped, the new triangle's loop is
                            ' reversed.
                            Dim AssocFeats = Edges(E).AssocFeats.ToArray
                            If AssocFeats Is Nothing Then AssocFeats = {-1, -1}
                            For EE = 0 To Bodies(_SelBody).Feature(AssocFeats(0)).Edge.Length - 1
                                If Bodies(_SelBody).Feature(AssocFeats(0)).Edge(EE) = E Then
                                    NeedFlip = Not Bodies(_SelBody).Feature(AssocFeats(0)).EdgeFlip(EE)
                                    Exit For
                                End If
                            Next

                            If NeedFlip Then
                                ' The reversal reverses the edge order and inverts each flip.
                                ' Edges (a,b,c) with flips (T,T,F) become (c,b,a) with flips
                                ' (T,F,F).
                                Dim TEdge = CType(.Edge.Clone, Integer())
                                Dim TFlip = CType(.EdgeFlip.Clone, Boolean())
                                Dim TLast = .Edge.Length - 1
                                For EE = 0 To .Edge.Length - 1
                                    .Edge(EE) = TEdge(TLast - EE)
                                    .EdgeFlip(EE) = Not TFlip(TLast - EE)
                                Next
                            End If
                        End With

                    Else
                        ' P0 already has a vertical from an earlier boundary edge, so only the
                        ' diagonal is new and the first triangle reuses CloseIndx(P0).
                        EC += 1
                        If Edges(EC) Is Nothing Then Edges(EC) = New EdgeGeom
                        With Edges(EC)
                            ReDim .P(1)
                            .P(0) = Edges(E).P(0)
                            .P(1) = VertOffset(Edges(E).P(1))
                            .UseEdge = True
                            .Name = "Edge" & EC.ToString
                        End With
                        FarIndx(Edges(E).P(0)) = EC

                        FC += 1
                        If Bodies(_SelBody).Feature(FC) Is Nothing Then Bodies(_SelBody).Feature(FC) = New FeatureGeom
                        With Bodies(_SelBody).Feature(FC)
                            ReDim .Edge(2)
                            ReDim .EdgeFlip(2)
                            ReDim .EdgeUse(2)
                            .EdgeUse(0) = True
                            .EdgeUse(1) = True
                            .EdgeUse(2) = True
                            ReDim .IsHoleEdge(2)
                            .Edge(0) = CloseIndx(Edges(E).P(0))
                            .Edge(1) = EdgeOffset(E)
                            .Edge(2) = EC
                            .EdgeFlip(0) = True
                            .EdgeFlip(1) = True
                            .EdgeFlip(2) = False
                            .Type = FeatureType.TriangleInTriangleOut

                            Dim NeedFlip As Boolean
                            Dim AssocFeats = Edges(E).AssocFeats.ToArray
                            If AssocFeats Is Nothing Then AssocFeats = {-1, -1}
                            For EE = 0 To Bodies(_SelBody).Feature(AssocFeats(0)).Edge.Length - 1
                                If Bodies(_SelBody).Feature(AssocFeats(0)).Edge(EE) = E Then
                                    NeedFlip = Not Bodies(_SelBody).Feature(AssocFeats(0)).EdgeFlip(EE)
                                    Exit For
                                End If
                            Next

                            If NeedFlip Then
                                Dim TEdge = CType(.Edge.Clone, Integer())
                                Dim TFlip = CType(.EdgeFlip.Clone, Boolean())
                                Dim TLast = .Edge.Length - 1
                                For EE = 0 To .Edge.Length - 1
                                    .Edge(EE) = TEdge(TLast - EE)
                                    .EdgeFlip(EE) = Not TFlip(TLast - EE)
                                Next
                            End If
                        End With
                    End If


                    ' The second triangle closes the quad with E, this edge's diagonal and the
                    ' vertical at P1. That vertical is added now, or reused in the Else branch if
                    ' P1 was already stitched.
                    If Not IsUsed(Edges(E).P(1)) Then
                        EC += 1
                        If Edges(EC) Is Nothing Then Edges(EC) = New EdgeGeom
                        With Edges(EC)
                            ReDim .P(1)
                            .P(0) = Edges(E).P(1)
                            .P(1) = VertOffset(Edges(E).P(1))
                            .UseEdge = True
                            .Name = "Edge" & EC.ToString
                        End With
                        CloseIndx(Edges(E).P(1)) = EC
                        IsUsed(Edges(E).P(1)) = True

                        FC += 1
                        If Bodies(_SelBody).Feature(FC) Is Nothing Then Bodies(_SelBody).Feature(FC) = New FeatureGeom
                        With Bodies(_SelBody).Feature(FC)
                            ReDim .Edge(2)
                            ReDim .EdgeFlip(2)
                            ReDim .EdgeUse(2)
                            .EdgeUse(0) = True
                            .EdgeUse(1) = True
                            .EdgeUse(2) = True
                            ReDim .IsHoleEdge(2)
                            .Edge(0) = E
                            ' FarIndx(P0) was set a few steps above while handling this same edge,
                            ' so it is this edge's diagonal.
                            .Edge(1) = FarIndx(Edges(E).P(0))
                            .Edge(2) = EC
                            .EdgeFlip(0) = False
                            .EdgeFlip(1) = True
                            .EdgeFlip(2) = False
                            .Type = FeatureType.TriangleInTriangleOut

                            Dim NeedFlip As Boolean
                            Dim AssocFeats = Edges(E).AssocFeats.ToArray
                            If AssocFeats Is Nothing Then AssocFeats = {-1, -1}
                            For EE = 0 To Bodies(_SelBody).Feature(AssocFeats(0)).Edge.Length - 1
                                If Bodies(_SelBody).Feature(AssocFeats(0)).Edge(EE) = E Then
                                    NeedFlip = Not Bodies(_SelBody).Feature(AssocFeats(0)).EdgeFlip(EE)
                                    Exit For
                                End If
                            Next

                            If NeedFlip Then
                                Dim TEdge = CType(.Edge.Clone, Integer())
                                Dim TFlip = CType(.EdgeFlip.Clone, Boolean())
                                Dim TLast = .Edge.Length - 1
                                For EE = 0 To .Edge.Length - 1
                                    .Edge(EE) = TEdge(TLast - EE)
                                    .EdgeFlip(EE) = Not TFlip(TLast - EE)
                                Next
                            End If
                        End With

                    Else
                        FC += 1
                        If Bodies(_SelBody).Feature(FC) Is Nothing Then Bodies(_SelBody).Feature(FC) = New FeatureGeom
                        With Bodies(_SelBody).Feature(FC)
                            ReDim .Edge(2)
                            ReDim .EdgeFlip(2)
                            ReDim .EdgeUse(2)
                            .EdgeUse(0) = True
                            .EdgeUse(1) = True
                            .EdgeUse(2) = True
                            ReDim .IsHoleEdge(2)
                            .Edge(0) = E
                            .Edge(1) = FarIndx(Edges(E).P(0))
                            .Edge(2) = CloseIndx(Edges(E).P(1))
                            .EdgeFlip(0) = False
                            .EdgeFlip(1) = True
                            .EdgeFlip(2) = False
                            .Type = FeatureType.TriangleInTriangleOut

                            Dim NeedFlip As Boolean
                            Dim AssocFeats = Edges(E).AssocFeats.ToArray
                            If AssocFeats Is Nothing Then AssocFeats = {-1, -1}
                            For EE = 0 To Bodies(_SelBody).Feature(AssocFeats(0)).Edge.Length - 1
                                If Bodies(_SelBody).Feature(AssocFeats(0)).Edge(EE) = E Then
                                    NeedFlip = Not Bodies(_SelBody).Feature(AssocFeats(0)).EdgeFlip(EE)
                                    Exit For
                                End If
                            Next

                            If NeedFlip Then
                                Dim TEdge = CType(.Edge.Clone, Integer())
                                Dim TFlip = CType(.EdgeFlip.Clone, Boolean())
                                Dim TLast = .Edge.Length - 1
                                For EE = 0 To .Edge.Length - 1
                                    .Edge(EE) = TEdge(TLast - EE)
                                    .EdgeFlip(EE) = Not TFlip(TLast - EE)
                                Next
                            End If
                        End With
                    End If
                End If
            Next
            StatusUpdate(LANG.Translate("Done"), True)
        End If

        ' Indices and faces have changed, so normals, areas and associations are recomputed before
        ' the display is rebuilt.
        CalculateNormalsAndAreas(_SelBody)
        AssociateVertices()
        AssociateEdges()
        RefreshDisplayData(_SelBody, False)
        StatusUpdate(LANG.Translate("Inflation Complete", ": "), False)

        RunImportAnalysisWizard(Me, Nothing)

        Exit Sub
    End Sub

    ''' <summary>
    ''' When BasicOK is False, reduces the model to a single body of at most ChkLimit features.
    ''' Dropped items are only flagged unused; Edges and Vertices are not compacted. It returns True
    ''' with the total feature count of all bodies before the cut. When BasicOK is True, nothing
    ''' changes and (False, 0) is returned.
    ''' </summary>
    Private Function TruncateSize(ByRef BasicOK As Boolean) As Tuple(Of Boolean, Integer)
        'Returns whether capacity was reduced and the amount of total space required
        Dim FType As Boolean = False
        Dim TotalFeatSpace As Integer = 0
        Dim ChkLimit As Integer = 3000

        If Not BasicOK Then
            FType = True

            '-------------------------------------------------------
            'Find body with most features.
            Dim IsBodyWithMostFeatsIndex As Integer
            ' The kept body is the largest one, unless a body within ChkLimit is found. A body
            ' within the limit is only considered when it is also a new running maximum in index
            ' order. For counts 2000, 5000 and 2500, body 0 is kept.
            Dim FCount As Integer = -1
            Dim LargestNoTransformSize As Integer = -1
            Dim LargestNoTransformIndex As Integer = -1

            For B = 0 To Bodies.Length - 1
                TotalFeatSpace += Bodies(B).Feature.Length

                If Bodies(B).Feature.Length > FCount Then
                    IsBodyWithMostFeatsIndex = B
                    FCount = Bodies(B).Feature.Length
                    If FCount <= ChkLimit AndAlso FCount > LargestNoTransformSize Then
                        LargestNoTransformSize = FCount
                        LargestNoTransformIndex = IsBodyWithMostFeatsIndex
                    End If
                End If
            Next

            If LargestNoTransformIndex > -1 Then IsBodyWithMostFeatsIndex = LargestNoTransformIndex

            ' Every other body has its edges and vertices flagged unused. If the kept body has
            ' ChkLimit or more features, those from index ChkLimit on are flagged unused and
            ' trimmed. At exactly 3000 features the trim loop runs zero times.
            For X = 0 To Bodies.Length - 1
                If X <> IsBodyWithMostFeatsIndex Then
                    For FIdx = 0 To Bodies(X).Feature.Length - 1
                        With Bodies(X).Feature(FIdx)
                            For E = 0 To .Edge.Length - 1
                                Edges(.Edge(E)).UseEdge = False
                                Vertices(Edges(.Edge(E)).P(0)).VertUsed = False
                                Vertices(Edges(.Edge(E)).P(1)).VertUsed = False
                            Next
                        End With
                    Next
                ElseIf Bodies(IsBodyWithMostFeatsIndex).Feature.Length > ChkLimit - 1 Then
                    For FIdx = ChkLimit To Bodies(X).Feature.Length - 1
                        With Bodies(X).Feature(FIdx)
                            For E = 0 To .Edge.Length - 1
                                Edges(.Edge(E)).UseEdge = False
                                Vertices(Edges(.Edge(E)).P(0)).VertUsed = False
                                Vertices(Edges(.Edge(E)).P(1)).VertUsed = False
                            Next
                        End With
                    Next
                    ReDim Preserve Bodies(X).Feature(ChkLimit - 1)
                End If
            Next

            ' Edges and vertices of the first ChkLimit faces are set in use again, since a
            ' dropped face of this or any other body may have cleared one they share.
            If Bodies(IsBodyWithMostFeatsIndex).Feature.Length > ChkLimit - 1 Then
                For FIdx = 0 To ChkLimit - 1
                    With Bodies(IsBodyWithMostFeatsIndex).Feature(FIdx)
                        For E = 0 To .Edge.Length - 1
                            Edges(.Edge(E)).UseEdge = True
                            Vertices(Edges(.Edge(E)).P(0)).VertUsed = True
                            Vertices(Edges(.Edge(E)).P(1)).VertUsed = True
                        Next
                    End With
                Next
            End If

            ' The Bodies array is replaced by one element, so the kept body becomes index 0 and
            ' earlier body indices no longer apply.
            Dim TBodies(0) As BodyGeom
            TBodies(0) = Bodies(IsBodyWithMostFeatsIndex)
            ReDim Bodies(0)
            Bodies(0) = TBodies(0)
        End If

        Return New Tuple(Of Boolean, Integer)(FType, TotalFeatSpace)
    End Function

    ''' <summary>
    ''' Returns the shortest nonzero edge length and the lengths of all edges as Singles, indexed
    ''' like Edges. Unused edges are included. If there are no edges, or every length is zero, the
    ''' minimum defaults to 0.01.
    ''' </summary>
    Private Function FindEdgeLengths() As Tuple(Of Double, Single())
        Dim MinEdgeLen As Double = Double.MaxValue
        Dim ELengths(Edges.Length - 1) As Single
        For E = 0 To Edges.Length - 1
            With Edges(E)
                ELengths(E) = CSng(.Length)
                If .Length < MinEdgeLen AndAlso .Length <> 0 Then
                    MinEdgeLen = .Length
                End If
            End With
        Next
        If MinEdgeLen = Double.MaxValue Then MinEdgeLen = 0.01

        Return New Tuple(Of Double, Single())(MinEdgeLen, ELengths)
    End Function

    Private Function FindNonManifoldVertices() As List(Of Integer)
        If Edges Is Nothing Then Return Nothing
        If Bodies Is Nothing Then Return Nothing

        Dim FinalNonManifoldVerts As New List(Of Integer)

        ' Counts every edge slot of every body's features, regardless of EdgeUse.
        Dim EdgeCount(Edges.Length - 1) As Integer
        Dim NonManifoldEdges As New List(Of Integer)
        For B = 0 To Bodies.Length - 1
            If Bodies(B).Feature IsNot Nothing Then
                For FIdx = 0 To Bodies(B).Feature.Length - 1
                    For E = 0 To Bodies(B).Feature(FIdx).Edge.Length - 1
                        EdgeCount(Bodies(B).Feature(FIdx).Edge(E)) += 1
                    Next
                Next
            End If
        Next
        For E = 0 To EdgeCount.Length - 1
            ' An edge referenced by exactly one face is open.
            If EdgeCount(E) = 1 Then NonManifoldEdges.Add(E)
        Next
        If NonManifoldEdges.Count = 0 Then Return Nothing

        Dim VertCount(Vertices.Length - 1) As Integer
        For N = 0 To NonManifoldEdges.Count - 1
            VertCount(Edges(NonManifoldEdges(N)).P(0)) += 1
            VertCount(Edges(NonManifoldEdges(N)).P(1)) += 1
        Next

        For V = 0 To VertCount.Length - 1
            ' A vertex touching two or more open edges is returned. On an open square made of two
            ' triangles, all four corners qualify. No matches, or missing Edges or Bodies, give
            ' Nothing rather than an empty list.
            If VertCount(V) > 1 Then FinalNonManifoldVerts.Add(V)
        Next

        If FinalNonManifoldVerts.Count > 0 Then
            Return FinalNonManifoldVerts
        Else
            Return Nothing
        End If
    End Function

#End Region 'Internal Routines

#Region "Class Wide Variables"

    ''' <summary>
    ''' The tool window supplying the mode tuple and PreventCross flag. While it is Nothing,
    ''' InflateSurface does nothing.
    ''' </summary>
    Private _childInflations As windowToolInflation

#End Region 'Class Wide Variables
End Class

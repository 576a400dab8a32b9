' Repairs open boundaries in a mesh held in the shared Bodies, Edges and Vertices arrays, where
' each body owns features that are loops of edge indices and each edge stores two vertex indices
' in P. CloseHoles repeatedly calls AssociateEdges to find edges used by only one feature and
' fills them with new triangle features, adding a bridging edge when a hole has more than three
' edges, then recomputes normals, areas and vertex tags once at the end. RemoveWingFacets instead
' deletes facets that have two or more open edges and rebuilds the Bodies array. AssociateVertices
' records, for each vertex, the body/feature pairs that use it, and CalculateCentroids averages
' edge endpoints into each feature's centre point.
Imports System.Windows 

Imports System.Windows.Shapes
Imports System.Windows.Media.Media3D

Imports System.Collections.Generic

Partial Public Class f
    Inherits System.Windows.Window

#Region "    Shape Healing "

    ''' <summary>
    ''' Rebuilds each vertex's UsedBy list of {bodyIndex, featureIndex} pairs and its VertUsed flag
    ''' from the edge loops of every feature in every body.
    ''' </summary>
    Private Sub AssociateVertices()

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim f As Integer
        Dim v As Integer
        Dim Verts() As List(Of Integer)


        ' Resets every vertex first, so vertices no longer reached by any feature end up with
        ' VertUsed False and an empty list.
        For i = 0 To Vertices.Length - 1
            If Vertices(i).UsedBy IsNot Nothing Then Vertices(i).UsedBy.Clear()
            Vertices(i).VertUsed = False
        Next

        For i = 0 To Bodies.Length - 1
            ' Verts holds one endpoint list per feature of the current body and is rebuilt for
            ' each body.
            ReDim Verts(Bodies(i).Feature.Length - 1)
            For j = 0 To Bodies(i).Feature.Length - 1
                Verts(j) = New List(Of Integer)
                With Bodies(i).Feature(j)
                    For f = 0 To .Edge.Length - 1
                        Verts(j).Add(Edges(.Edge(f)).P(0))
                        Verts(j).Add(Edges(.Edge(f)).P(1))
                    Next
                End With
            Next

            For j = 0 To Verts.Length - 1
                ' In a closed loop each vertex is the endpoint of exactly two edges, so after
                ' sorting the duplicates sit side by side and stepping by two takes each vertex
                ' once. Example: edges (3,5),(5,7),(7,3) give 3,5,5,7,7,3, sorted to 3,3,5,5,7,7,
                ' and indices 0, 2 and 4 yield 3, 5 and 7.
                Verts(j).Sort()
                For k = 0 To Verts(j).Count - 1 Step 2
                    v = Verts(j).Item(k)
                    If Vertices(v).UsedBy Is Nothing Then Vertices(v).UsedBy = New System.Collections.ArrayList()
                    ' Each entry is a two-element array, index 0 the body and index 1 the feature
                    ' within that body.
                    Vertices(v).UsedBy.Add(New Integer() {i, j})
                    Vertices(v).VertUsed = True
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds the same UsedBy pairs by collecting, per vertex, the feature indices of the current
    ''' body and then keeping every second sorted entry.
    ''' </summary>
    Private Sub AssociateVertices_OLD0()

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim f As Integer
        Dim v As Integer
        Dim VertusedBy() As List(Of Integer)

        ReDim VertusedBy(Vertices.Length - 1)
        For i = 0 To Vertices.Length - 1
            If Vertices(i).UsedBy IsNot Nothing Then Vertices(i).UsedBy.Clear()
            Vertices(i).VertUsed = False
            VertusedBy(i) = New List(Of Integer)
        Next

        For j = 0 To Bodies.Length - 1
            For k = 0 To Bodies(j).Feature.Length - 1
                For f = 0 To Bodies(j).Feature(k).Edge.Length - 1
                    v = Bodies(j).Feature(k).Edge(f)
                    For i = 0 To 1
                        ' A feature index is added once for each edge end touching the vertex, so
                        ' a closed loop adds it twice per vertex.
                        VertusedBy(Edges(v).P(i)).Add(k)
                    Next
                Next

            Next

            For k = 0 To VertusedBy.Length - 1
                If VertusedBy(k).Count > 0 Then
                    Vertices(k).UsedBy = New System.Collections.ArrayList
                    VertusedBy(k).Sort()
                    ' Stepping by two keeps one copy of each feature index when each appears
                    ' exactly twice; the pair stores the current body j with that feature.
                    For i = 0 To VertusedBy(k).Count - 1 Step 2
                        Vertices(k).UsedBy.Add(New Integer() {j, VertusedBy(k).Item(i)})
                        Vertices(k).VertUsed = True
                    Next
                End If

            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds UsedBy by adding a body/feature pair for each endpoint of each edge, skipping repeats
    ''' within one feature.
    ''' </summary>
    Private Sub AssociateVertices_OLD()

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim f As Integer
        Dim v As Integer

        For i = 0 To Vertices.Length - 1
            If Vertices(i).UsedBy IsNot Nothing Then Vertices(i).UsedBy.Clear()
            Vertices(i).VertUsed = False
        Next

        For j = 0 To Bodies.Length - 1

            For k = 0 To Bodies(j).Feature.Length - 1
                ' One array instance is made per feature; ArrayList.Contains compares arrays by
                ' reference, so the check only suppresses repeats of this same instance, that is,
                ' from the same feature.
                Dim AssocBodyFeat() As Integer = {j, k}
                With Bodies(j).Feature(k)
                    For f = 0 To .Edge.Length - 1
                        For i = 0 To 1
                            v = Edges(.Edge(f)).P(i)
                            If Vertices(v).UsedBy Is Nothing Then Vertices(v).UsedBy = New System.Collections.ArrayList
                            If Vertices(v).UsedBy.Contains(AssocBodyFeat) = False Then
                                Vertices(v).UsedBy.Add(AssocBodyFeat)
                                Vertices(v).VertUsed = True
                            End If
                        Next
                    Next
                End With
            Next
        Next
    End Sub

    ''' <summary>
    ''' The default of -1 processes every body; any other value processes only that body index.
    ''' </summary>
    Private Sub CalculateCentroids(Optional ByVal UpdateBody As Integer = -1)
        'Calculates feature centre points, using vertex data

        Dim i As Integer
        Dim j As Integer
        Dim m As Integer
        Dim k As Integer
        Dim n As Integer
        Dim Verts() As Integer = {0, 0, 0}
        Dim X As Point3D


        m = Bodies.Length - 1
        n = 0
        ' Narrowing both bounds to UpdateBody makes the outer loop run once.
        If Not UpdateBody = -1 Then
            m = UpdateBody
            n = UpdateBody
        End If


        For j = n To m
            ' An exception inside a body skips that body's remaining features and the loop
            ' continues with the next body.
            Try
                For i = 0 To Bodies(j).Feature.Length - 1
                    If Bodies(j).Feature IsNot Nothing Then

                        With Bodies(j).Feature(i)
                            k = 0
                            If Not .Edge Is Nothing Then
                                ' Two slots per edge, one for each endpoint.
                                ReDim Verts(.Edge.Length * 2 - 1)

                                For m = 0 To .Edge.Length - 1
                                    Verts(k) = Edges(.Edge(m)).P(0)
                                    k = k + 1
                                    Verts(k) = Edges(.Edge(m)).P(1)
                                    k = k + 1
                                Next

                                X = New Point3D
                                X = Vertices(Verts(0)).Location

                                ' Every endpoint is summed, so in a closed loop each vertex counts
                                ' twice, which leaves the average equal to the plain vertex mean.
                                For m = 1 To Verts.Length - 1
                                    X.X = X.X + Vertices(Verts(m)).Location.X
                                    X.Y = X.Y + Vertices(Verts(m)).Location.Y
                                    X.Z = X.Z + Vertices(Verts(m)).Location.Z
                                Next
                                ' Example: a triangle at (0,0,0), (3,0,0) and (0,3,0) has six
                                ' endpoints summing to (6,6,0), so the centroid is (1,1,0).
                                X.X = X.X / Verts.Length
                                X.Y = X.Y / Verts.Length
                                X.Z = X.Z / Verts.Length

                                .Centroid = X
                            End If
                        End With
                    End If

                Next
            Catch ex As Exception

            End Try

        Next

    End Sub

    ''' <summary>
    ''' Returns the number of triangles added; Creases is incremented for each open edge that
    ''' touches fewer than two other open edges.
    ''' </summary>
    Private Function CloseHoles(Optional ByRef Creases As Integer = 0) As Integer
        'Closes holes by adding triangular facets along the open edges

        Dim Repeat As Boolean
        Dim Closed As Integer = 0
        Dim PinchWarned As Boolean = False

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim NewFeat As Integer
        Dim EdgeIdx As Integer
        Dim V0 As Integer
        Dim V1 As Integer
        Dim FarA As Integer
        Dim FarB As Integer
        Dim Opposite As Integer
        Dim StartVert As Integer
        Dim EndVert As Integer
        Dim EdgePts() As Integer
        Dim FeatEdges() As Integer
        Dim FeatFlips() As Boolean
        Dim TmpFlip As Boolean
        Dim Tri() As Integer
        Dim SwapEdges As Boolean

        ' Each pass rebuilds edge associations because the previous pass may have added edges and
        ' features; Repeat is set only when a bridging edge was created.
        Do
            Dim OpenEdges As New System.Collections.ArrayList
            Dim OpenBodies As New System.Collections.ArrayList
            Dim Linked As New System.Collections.ArrayList
            Dim LinkedIdx As New System.Collections.ArrayList
            Repeat = False
            ' AssociateEdges must run before the scan, since AssocFeats and AssocBody are read
            ' from its results.
            AssociateEdges()
            OpenEdges.Clear()
            OpenBodies.Clear()

            For i = 0 To Edges.Length - 1
                With Edges(i)
                    ' An edge is open when it has fewer than two associated features or its second
                    ' slot is -1; only edges marked UseEdge are considered.
                    If .AssocFeats.Count < 2 OrElse .AssocFeats(1) = -1 Then
                        If .UseEdge Then
                            OpenEdges.Add(i)
                            OpenBodies.Add(Edges(i).AssocBody)
                        End If
                    End If
                End With
            Next

            ' For each open edge, Linked collects the other open edges sharing either endpoint,
            ' and LinkedIdx their positions in OpenEdges.
            For i = 0 To OpenEdges.Count - 1
                V0 = Edges(CInt(OpenEdges(i))).P(0)
                V1 = Edges(CInt(OpenEdges(i))).P(1)
                Linked.Clear()
                LinkedIdx.Clear()
                For j = 0 To OpenEdges.Count - 1
                    If j <> i Then
                        EdgePts = Edges(CInt(OpenEdges(j))).P
                        If EdgePts.Contains(V0) OrElse EdgePts.Contains(V1) Then
                            Linked.Add(CInt(OpenEdges(j)))
                            LinkedIdx.Add(j)
                        End If
                    End If
                Next

                ' Zero or one neighbour counts as a crease, exactly two allows a triangle, and
                ' more than two is reported once per call as a pinch point.
                Select Case Linked.Count
                    Case 0
                        Creases += 1
                    Case 1
                        Creases += 1
                    Case 2
                        If Edges(CInt(Linked(0))) Is Nothing Then Edges(CInt(Linked(0))) = New modMeshClasses.EdgeGeom
                        With Edges(CInt(Linked(0)))
                            ' FarA is Linked(0)'s endpoint not shared with the open edge, and
                            ' Opposite is the open edge's endpoint not shared with Linked(0).
                            ' Example: open edge (4,9) and Linked(0) (9,12) give FarA 12 and
                            ' Opposite 4.
                            If .P(0) = V0 Then
                                FarA = .P(1)
                                Opposite = V1
                            ElseIf .P(1) = V0 Then
                                FarA = .P(0)
                                Opposite = V1
                            ElseIf .P(0) = V1 Then
                                FarA = .P(1)
                                Opposite = V0
                            Else
                                FarA = .P(0)
                                Opposite = V0
                            End If
                        End With

                        If Edges(CInt(Linked(1))) Is Nothing Then Edges(CInt(Linked(1))) = New modMeshClasses.EdgeGeom
                        With Edges(CInt(Linked(1)))
                            If .P(0) = V0 Then
                                FarB = .P(1)
                            ElseIf .P(1) = V0 Then
                                FarB = .P(0)
                            ElseIf .P(0) = V1 Then
                                FarB = .P(1)
                            Else
                                FarB = .P(0)
                            End If
                        End With

                        ' When both neighbours end at the same far vertex, the three open edges
                        ' already bound a triangular hole, so it is filled without adding an edge.
                        If FarA = FarB Then
                            With Bodies(CInt(OpenBodies(i)))
                                NewFeat = .Feature.Length
                                ReDim Preserve .Feature(NewFeat)
                            End With
                            ' Growing the Feature array by one leaves a new last slot, which is
                            ' filled with a fresh FeatureGeom here.
                            If Bodies(CInt(OpenBodies(i))).Feature(NewFeat) Is Nothing Then Bodies(CInt(OpenBodies(i))).Feature(NewFeat) = New modMeshClasses.FeatureGeom(True)
                            With Bodies(CInt(OpenBodies(i))).Feature(NewFeat)
                                .Type = FeatureGeom.FeatureType.Triangle
                                .Name = "Tria_" & (CInt(OpenBodies(i)) + 1).ToString & ":" & (NewFeat + 1).ToString
                                .Edge = New Integer(2) {}
                                .EdgeFlip = New Boolean(2) {}
                                .EdgeUse = New Boolean(2) {}
                                .FeatureHasVoids = False
                                .IsHoleEdge = New Boolean(2) {}
                                .Edge(0) = CInt(OpenEdges(i))
                                .Edge(1) = CInt(Linked(0))
                                .Edge(2) = CInt(Linked(1))
                                .EdgeUse(0) = True
                                .EdgeUse(1) = True
                                .EdgeUse(2) = True

                                ' Looks up how the feature that already owns the open edge
                                ' traverses it.
                                FeatEdges = Bodies(CInt(OpenBodies(i))).Feature(Edges(CInt(OpenEdges(i))).AssocFeats(0)).Edge
                                FeatFlips = Bodies(CInt(OpenBodies(i))).Feature(Edges(CInt(OpenEdges(i))).AssocFeats(0)).EdgeFlip
                                For k = 0 To FeatEdges.Length - 1
                                    If FeatEdges(k) = CInt(OpenEdges(i)) Then
                                        .EdgeFlip(0) = FeatFlips(k)
                                    End If
                                Next
                                ' Inverting that flip makes the new triangle run along the shared
                                ' edge in the opposite direction to its neighbour, keeping
                                ' orientation consistent.
                                If .EdgeFlip(0) Then
                                    .EdgeFlip(0) = False
                                Else
                                    .EdgeFlip(0) = True
                                End If

                                ' A True flip means the edge is walked from P(0) to P(1);
                                ' StartVert and EndVert follow that walking direction.
                                If .EdgeFlip(0) Then
                                    StartVert = Edges(.Edge(0)).P(0)
                                    EndVert = Edges(.Edge(0)).P(1)
                                Else
                                    StartVert = Edges(.Edge(0)).P(1)
                                    EndVert = Edges(.Edge(0)).P(0)
                                End If

                                ' If Linked(0) contains EndVert it follows edge 0 in the loop and
                                ' must start at EndVert; otherwise it closes the loop and must end
                                ' at StartVert, and SwapEdges marks that it belongs in slot 2.
                                If Edges(.Edge(1)).P.Contains(EndVert) Then
                                    SwapEdges = False
                                    If Edges(.Edge(1)).P(0) = EndVert Then
                                        .EdgeFlip(1) = True
                                    Else
                                        .EdgeFlip(1) = False
                                    End If
                                Else
                                    SwapEdges = True
                                    If Edges(.Edge(1)).P(1) = StartVert Then
                                        .EdgeFlip(1) = True
                                    Else
                                        .EdgeFlip(1) = False
                                    End If
                                End If

                                ' The other linked edge takes the remaining role: it starts at
                                ' EndVert when swapped, otherwise it must end at StartVert.
                                If SwapEdges Then
                                    If Edges(.Edge(2)).P(0) = EndVert Then
                                        .EdgeFlip(2) = True
                                    Else
                                        .EdgeFlip(2) = False
                                    End If
                                ElseIf Edges(.Edge(2)).P(1) = StartVert Then
                                    .EdgeFlip(2) = True
                                Else
                                    .EdgeFlip(2) = False
                                End If

                                ' After the swap, slots 0, 1 and 2 are in walking order around the
                                ' triangle.
                                If SwapEdges Then
                                    EdgeIdx = .Edge(1)
                                    .Edge(1) = .Edge(2)
                                    .Edge(2) = EdgeIdx
                                    TmpFlip = .EdgeFlip(1)
                                    .EdgeFlip(1) = .EdgeFlip(2)
                                    .EdgeFlip(2) = TmpFlip
                                End If

                                ' Each branch crosses the walking direction of edge 0 with that of
                                ' edge 1; subtracting P(0)-P(1) for an edge walked the other way
                                ' reverses its vector, so every branch yields the same
                                ' orientation.
                                If .EdgeFlip(0) And .EdgeFlip(1) Then
                                    .Normal = Vector3D.CrossProduct(Point3D.Subtract(Vertices(Edges(.Edge(0)).P(0)).Location, Vertices(Edges(.Edge(0)).P(1)).Location), Point3D.Subtract(Vertices(Edges(.Edge(1)).P(0)).Location, Vertices(Edges(.Edge(1)).P(1)).Location))
                                ElseIf .EdgeFlip(0) Then
                                    .Normal = Vector3D.CrossProduct(Point3D.Subtract(Vertices(Edges(.Edge(0)).P(1)).Location, Vertices(Edges(.Edge(0)).P(0)).Location), Point3D.Subtract(Vertices(Edges(.Edge(1)).P(0)).Location, Vertices(Edges(.Edge(1)).P(1)).Location))
                                ElseIf .EdgeFlip(1) Then
                                    .Normal = Vector3D.CrossProduct(Point3D.Subtract(Vertices(Edges(.Edge(0)).P(0)).Location, Vertices(Edges(.Edge(0)).P(1)).Location), Point3D.Subtract(Vertices(Edges(.Edge(1)).P(1)).Location, Vertices(Edges(.Edge(1)).P(0)).Location))
                                End If
                                .Normal.Normalize()
                            End With

                            ' Sorting the three positions lets each RemoveAt subtract the number
                            ' already removed. Example: positions 2, 5 and 7 become removals at 2,
                            ' 4 and 5.
                            Tri = New Integer() {i, CInt(LinkedIdx(0)), CInt(LinkedIdx(1))}
                            Array.Sort(Tri)
                            For k = 0 To 2
                                OpenEdges.RemoveAt(Tri(k) - k)
                                OpenBodies.RemoveAt(Tri(k) - k)
                            Next
                            ' Setting i to -1 makes the next iteration start again at 0, because
                            ' the list has shrunk and positions have shifted.
                            i = -1
                            Closed += 1
                            If OpenEdges.Count = 0 Then Exit For
                        Else
                            ' Otherwise only one triangle is added with a new edge across the
                            ' hole; the pass then exits so the next pass re-detects open edges,
                            ' including the new one.
                            Repeat = True
                            EdgeIdx = Edges.Length
                            ReDim Preserve Edges(EdgeIdx)
                            Edges(EdgeIdx) = New modMeshClasses.EdgeGeom
                            With Edges(EdgeIdx)
                                ' The new edge stores the larger vertex index first. Example:
                                ' Opposite 4 and FarA 12 give P = {12, 4}.
                                If Opposite > FarA Then
                                    .P = New Integer() {Opposite, FarA}
                                Else
                                    .P = New Integer() {FarA, Opposite}
                                End If
                                .UseEdge = True
                                .Name = "Edge" & EdgeIdx
                            End With

                            With Bodies(CInt(OpenBodies(i)))
                                NewFeat = .Feature.Length
                                ReDim Preserve .Feature(NewFeat)
                            End With
                            If Bodies(CInt(OpenBodies(i))).Feature(NewFeat) Is Nothing Then Bodies(CInt(OpenBodies(i))).Feature(NewFeat) = New modMeshClasses.FeatureGeom(True)
                            With Bodies(CInt(OpenBodies(i))).Feature(NewFeat)
                                .Type = FeatureGeom.FeatureType.Triangle
                                .Name = "Tria_" & (CInt(OpenBodies(i)) + 1).ToString & ":" & (NewFeat + 1).ToString
                                .Edge = New Integer(2) {}
                                .EdgeFlip = New Boolean(2) {}
                                .EdgeUse = New Boolean(2) {}
                                .FeatureHasVoids = False
                                .IsHoleEdge = New Boolean(2) {}
                                ' The triangle uses the open edge, its first neighbour and the new
                                ' bridging edge; the orientation steps below match those of the
                                ' three-edge case.
                                .Edge(0) = CInt(OpenEdges(i))
                                .Edge(1) = CInt(Linked(0))
                                .Edge(2) = EdgeIdx
                                .EdgeUse(0) = True
                                .EdgeUse(1) = True
                                .EdgeUse(2) = True

                                ' The owning feature is found through the edge's own AssocBody,
                                ' which equals OpenBodies(i) as recorded during the scan.
                                FeatEdges = Bodies(Edges(CInt(OpenEdges(i))).AssocBody).Feature(Edges(CInt(OpenEdges(i))).AssocFeats(0)).Edge
                                FeatFlips = Bodies(Edges(CInt(OpenEdges(i))).AssocBody).Feature(Edges(CInt(OpenEdges(i))).AssocFeats(0)).EdgeFlip
                                For k = 0 To FeatEdges.Length - 1
                                    If FeatEdges(k) = CInt(OpenEdges(i)) Then
                                        .EdgeFlip(0) = FeatFlips(k)
                                        Exit For
                                    End If
                                Next
                                If .EdgeFlip(0) Then
                                    .EdgeFlip(0) = False
                                Else
                                    .EdgeFlip(0) = True
                                End If

                                If .EdgeFlip(0) Then
                                    StartVert = Edges(.Edge(0)).P(0)
                                    EndVert = Edges(.Edge(0)).P(1)
                                Else
                                    StartVert = Edges(.Edge(0)).P(1)
                                    EndVert = Edges(.Edge(0)).P(0)
                                End If

                                If Edges(.Edge(1)).P.Contains(EndVert) Then
                                    SwapEdges = False
                                    If Edges(.Edge(1)).P(0) = EndVert Then
                                        .EdgeFlip(1) = True
                                    Else
                                        .EdgeFlip(1) = False
                                    End If
                                Else
                                    SwapEdges = True
                                    If Edges(.Edge(1)).P(1) = StartVert Then
                                        .EdgeFlip(1) = True
                                    Else
                                        .EdgeFlip(1) = False
                                    End If
                                End If

                                If SwapEdges Then
                                    If Edges(.Edge(2)).P(0) = EndVert Then
                                        .EdgeFlip(2) = True
                                    Else
                                        .EdgeFlip(2) = False
                                    End If
                                ElseIf Edges(.Edge(2)).P(1) = StartVert Then
                                    .EdgeFlip(2) = True
                                Else
                                    .EdgeFlip(2) = False
                                End If

                                If SwapEdges Then
                                    EdgeIdx = .Edge(1)
                                    .Edge(1) = .Edge(2)
                                    .Edge(2) = EdgeIdx
                                    TmpFlip = .EdgeFlip(1)
                                    .EdgeFlip(1) = .EdgeFlip(2)
                                    .EdgeFlip(2) = TmpFlip
                                End If

                                If .EdgeFlip(0) And .EdgeFlip(1) Then
                                    .Normal = Vector3D.CrossProduct(Point3D.Subtract(Vertices(Edges(.Edge(0)).P(0)).Location, Vertices(Edges(.Edge(0)).P(1)).Location), Point3D.Subtract(Vertices(Edges(.Edge(1)).P(0)).Location, Vertices(Edges(.Edge(1)).P(1)).Location))
                                ElseIf .EdgeFlip(0) Then
                                    .Normal = Vector3D.CrossProduct(Point3D.Subtract(Vertices(Edges(.Edge(0)).P(1)).Location, Vertices(Edges(.Edge(0)).P(0)).Location), Point3D.Subtract(Vertices(Edges(.Edge(1)).P(0)).Location, Vertices(Edges(.Edge(1)).P(1)).Location))
                                ElseIf .EdgeFlip(1) Then
                                    .Normal = Vector3D.CrossProduct(Point3D.Subtract(Vertices(Edges(.Edge(0)).P(0)).Location, Vertices(Edges(.Edge(0)).P(1)).Location), Point3D.Subtract(Vertices(Edges(.Edge(1)).P(1)).Location, Vertices(Edges(.Edge(1)).P(0)).Location))
                                End If
                                .Normal.Normalize()
                            End With

                            Closed += 1
                            ' Leaving the For loop here ends this pass; the Do loop repeats
                            ' because Repeat was set.
                            Exit For
                        End If
                    ' A vertex shared by more than two open edges cannot be resolved by this
                    ' pairing, so those edges are left open.
                    Case Else
                        If Not PinchWarned Then
                            StatusUpdate(LANG.Translate("Pinch Point detected. Hole closure tool cannot heal these items"), True)
                            PinchWarned = True
                        End If
                End Select
            Next
        Loop While Repeat

        ' Normals, areas and vertex tags are recomputed for all bodies once, after every pass has
        ' finished.
        CalculateNormalsAndAreas(-1)
        TagVertices()
        Return Closed
    End Function

    ''' <summary>
    ''' Deletes facets that have at least two open edges and returns how many were removed.
    ''' </summary>
    Private Function RemoveWingFacets() As Integer
        Dim Removed As Integer = 0
        AssociateEdges()
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim Facet() As Integer
        Dim OpenFacets As New List(Of Integer())
        Dim WingFeats() As modMeshClasses.IntegerArrayList
        Dim NewBodies() As modMeshClasses.BodyGeom

        ' An exception during the scan stops it and keeps whatever open facets were already
        ' collected.
        Try
            For i = 0 To Edges.Length - 1
                ' Each entry is {edgeIndex, bodyIndex, featureIndex}, naming the one feature that
                ' uses an open edge, whether that feature sits in slot 1 (slot 0 is -1) or in slot
                ' 0.
                If Edges(i).AssocFeats.Count > 1 AndAlso Edges(i).AssocFeats(0) = -1 Then
                    OpenFacets.Add(New Integer() {i, Edges(i).AssocBody, Edges(i).AssocFeats(1)})
                ElseIf Edges(i).AssocFeats.Count < 2 OrElse Edges(i).AssocFeats(1) = -1 Then
                    If Edges(i).AssocFeats.Count > 0 Then
                        OpenFacets.Add(New Integer() {i, Edges(i).AssocBody, Edges(i).AssocFeats(0)})
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

        ' With no open edges nothing changes and Bodies is left as it is.
        If OpenFacets.Count = 0 Then
            Return 0
        Else
            ReDim WingFeats(Bodies.Length - 1)
            For i = 0 To OpenFacets.Count - 1
                Facet = OpenFacets(i)
                If Facet(2) <> -1 Then
                    With Bodies(Facet(1)).Feature(Facet(2))
                        ' Only Edge(0), Edge(1) and Edge(2) are tested, so each feature examined
                        ' must have at least three edges; it is marked when any two of those three
                        ' are open.
                        If ((Edges(.Edge(0)).AssocFeats.Count < 2 OrElse Edges(.Edge(0)).AssocFeats(1) = -1) AndAlso (Edges(.Edge(1)).AssocFeats.Count < 2 OrElse Edges(.Edge(1)).AssocFeats(1) = -1)) OrElse _
                           (((Edges(.Edge(1)).AssocFeats.Count < 2 OrElse Edges(.Edge(1)).AssocFeats(1) = -1) AndAlso (Edges(.Edge(2)).AssocFeats.Count < 2 OrElse Edges(.Edge(2)).AssocFeats(1) = -1)) OrElse _
                            ((Edges(.Edge(0)).AssocFeats.Count < 2 OrElse Edges(.Edge(0)).AssocFeats(1) = -1) AndAlso (Edges(.Edge(2)).AssocFeats.Count < 2 OrElse Edges(.Edge(2)).AssocFeats(1) = -1))) Then
                            ' WingFeats is indexed by body and holds each marked feature index
                            ' once.
                            If WingFeats(Facet(1)) Is Nothing Then WingFeats(Facet(1)) = New modMeshClasses.IntegerArrayList
                            If Not WingFeats(Facet(1)).AL.Contains(Facet(2)) Then
                                WingFeats(Facet(1)).AL.Add(Facet(2))
                            End If
                        End If
                    End With
                End If
            Next

            ' Every body is passed to the BodyGeom constructor; only bodies with marked features
            ' then have their Feature array compacted.
            ReDim NewBodies(Bodies.Length - 1)
            For i = 0 To Bodies.Length - 1
                NewBodies(i) = New modMeshClasses.BodyGeom(Bodies(i))
                If WingFeats(i) IsNot Nothing AndAlso WingFeats(i).AL IsNot Nothing Then
                    For j = 0 To Bodies(i).Feature.Length - 1
                        If Not WingFeats(i).AL.Contains(j) Then
                            ' k is the next free slot in the compacted array; it stays 0 across
                            ' bodies with no marked features and is reset after each compacted
                            ' body.
                            NewBodies(i).Feature(k) = Bodies(i).Feature(j)
                            k += 1
                        Else
                            Removed += 1
                        End If
                    Next
                    ' Trims the array to the kept features. Feature indices after a removed one
                    ' shift down, so edge associations from AssociateEdges no longer match until
                    ' it runs again.
                    ReDim Preserve NewBodies(i).Feature(k - 1)
                    k = 0
                End If
            Next
            ' Replaces the whole Bodies array with the rebuilt one.
            Bodies = NewBodies
            Return Removed
        End If
    End Function

#End Region

End Class

' Converts and cleans the program's surface geometry held in shared fields: OBJ facets and
' vertices, the VolMesh element mesh, the STL facet array, and the Bodies, Features, Edges and
' Vertices topology. OBJ data can be split into triangles, stripped of duplicate facets and merged
' on identical vertex positions. Surface elements of VolMesh can be copied out to OBJ or STL, and
' Bodies features can be written back into VolMesh as three-node triangles. Edge orientation is
' tracked by per-feature EdgeFlip flags, where True means an edge is walked from P(0) to P(1); the
' continuity check, last-edge correction and edge reordering all rely on that convention.
' RemoveMultiFacets keys facets on their first three indices only, so it expects triangles such as
' QuadOBJtoTris produces.
Imports System.Collections.ObjectModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Media
Imports System.IO
Imports InStep.eGlobalEnums
Imports System.Windows.Shell
Imports System.Windows.Media.Media3D
Imports InStep.modMeshClasses
Imports Microsoft.Win32


Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Replaces the first OBJ body's facet array with one made of triangles. Facets of three or
    ''' fewer vertices pass through unchanged, quads become (0,1,2) and (0,2,3), and larger polygons
    ''' are fanned from vertex 0.
    ''' </summary>
    Private Sub QuadOBJtoTris()

        ' Capacity starts at twice the input count, which is enough when every facet is a tri or
        ' quad. Longer fans grow it in steps of 1000, and it is trimmed to NewFacetCount at the
        ' end.
        Dim NewFacet(OBJ.Body(0).Facet.Length * 2 - 1) As FacetGroup '"max size" - ReDimed at end

        Dim NewFacetCount As Integer = 0
        Dim QuadConvertCount As Integer = 0
        Dim FanCount As Integer = 0

        For f As Integer = 0 To OBJ.Body(0).Facet.Length - 1
            With OBJ.Body(0).Facet(f)
                If .Vertices.Length > 3 Then
                    If .Vertices.Length = 4 Then
                        ' Two triangles are written in this branch, so the check leaves room for
                        ' both before either is stored.
                        If NewFacetCount + 2 >= NewFacet.Length Then ReDim Preserve NewFacet(NewFacet.Length + 1000)

                        NewFacet(NewFacetCount) = New FacetGroup(2)
                        For v As Integer = 0 To 2
                            NewFacet(NewFacetCount).Vertices(v) = .Vertices(v)
                        Next
                        NewFacetCount = NewFacetCount + 1

                        ' The second half shares the diagonal 0-2 with the first and keeps the
                        ' quad's winding: quad (a,b,c,d) gives (a,b,c) and (a,c,d).
                        NewFacet(NewFacetCount) = New FacetGroup(2)
                        NewFacet(NewFacetCount).Vertices(0) = .Vertices(0)
                        NewFacet(NewFacetCount).Vertices(1) = .Vertices(2)
                        NewFacet(NewFacetCount).Vertices(2) = .Vertices(3)
                        NewFacetCount = NewFacetCount + 1

                        QuadConvertCount = QuadConvertCount + 1

                    Else 'Fan

                        If NewFacetCount + 1 >= NewFacet.Length Then ReDim Preserve NewFacet(NewFacet.Length + 1000)

                        ' A slot is created ahead of each fan triangle. After the last one, the
                        ' spare slot sits beyond NewFacetCount and is either overwritten by the
                        ' next facet or cut off by the final ReDim.
                        NewFacet(NewFacetCount) = New FacetGroup(2)

                        'Save in case of error
                        Dim SavedFacetCount As Integer = NewFacetCount

                        ' If filling the fan throws, NewFacetCount returns to its value before
                        ' this polygon. Any of its triangles already written are then overwritten
                        ' by later facets, and the polygon is left out of the result.
                        Try
                            ' A polygon with n vertices gives n-2 triangles (0,i,i+1), so a
                            ' pentagon gives (0,1,2), (0,2,3) and (0,3,4). Each triangle adds one
                            ' to both QuadConvertCount and FanCount, so the reported counts are
                            ' triangles, not polygons.
                            For i As Integer = 1 To .Vertices.Length - 2

                                NewFacet(NewFacetCount).Vertices(0) = .Vertices(0)
                                NewFacet(NewFacetCount).Vertices(1) = .Vertices(i)
                                NewFacet(NewFacetCount).Vertices(2) = .Vertices(i + 1)

                                NewFacetCount = NewFacetCount + 1

                                If NewFacetCount + 2 >= NewFacet.Length Then ReDim Preserve NewFacet(NewFacet.Length + 1000)

                                NewFacet(NewFacetCount) = New FacetGroup(2)
                                QuadConvertCount = QuadConvertCount + 1
                                FanCount = FanCount + 1
                            Next
                        Catch ex As Exception
                            StatusUpdate(LANG.Translate("Non Standard OBJ Facet encountered. Error loading facet: Data needs to be in triangular/quadrilateral form"), True)
                            'Restore Original Facet Count - Error may have occured multiple times
                            NewFacetCount = SavedFacetCount
                        End Try
                    End If
                Else
                    ' Triangles, and any facet with fewer than three vertices, are stored as they
                    ' are.
                    If NewFacetCount + 1 >= NewFacet.Length Then ReDim Preserve NewFacet(NewFacet.Length + 1000)
                    NewFacet(NewFacetCount) = OBJ.Body(0).Facet(f)
                    NewFacetCount = NewFacetCount + 1
                End If
            End With
        Next

        ' When no facets were stored this gives an empty array, since an upper bound of -1 means
        ' zero elements.
        ReDim Preserve NewFacet(NewFacetCount - 1) 'Drop last increment

        ' FanCount only grows for polygons of five or more vertices; quads never add to it.
        If FanCount > 0 Then
            StatusUpdate(FanCount.ToString & " " & LANG.Translate("Faned Facets Split", ".") & vbCrLf & LANG.Translate("Use triangulated facets if issues are present", "!"), True)
        End If

        OBJ.Body(0).Facet = NewFacet
        NewFacet = Nothing

        If QuadConvertCount > 0 Then
            StatusUpdate(LANG.Translate("Split", " ") & QuadConvertCount.ToString & " " & LANG.Translate("Non-triangular facets"), True)
        End If

    End Sub

    ''' <summary>
    ''' Drops every facet whose set of three vertex indices has already appeared, keeping the first
    ''' occurrence with its own vertex order, Tag and Color. Because the key is the sorted index
    ''' triple, a facet listed again with reversed winding also counts as a duplicate.
    ''' </summary>
    Private Sub RemoveMultiFacets()

        Dim sortedVertices(2) As Integer
        StatusUpdate(LANG.Translate("Checking for duplicate nodes", "..."), False)

        ' Sized for the case of no duplicates and trimmed to the kept count after the loop.
        Dim NewFacetArr(OBJ.Body(0).Facet.Length - 1) As FacetGroup

        'Organize lookup table

        'Stores vertices by index
        Dim FoundFacets As New Dictionary(Of Tuple(Of Integer, Integer, Integer), Integer)
        Dim NewFacetCount As Integer = -1 'start with 0 after increment for arr idx


        Dim facetVertices() As Integer

        'Organize facets 
        For f As Integer = 0 To OBJ.Body(0).Facet.Length - 1
            Dim ThisFacet As FacetGroup = OBJ.Body(0).Facet(f)

            ' Works on a copy so that sorting cannot alter the stored facet. Only indices 0 to 2
            ' are read, so any fourth vertex plays no part in the key.
            facetVertices = DirectCast(ThisFacet.Vertices.Clone(), Integer())

            'Get sorted vertex list
            If facetVertices(0) < facetVertices(1) AndAlso facetVertices(0) < facetVertices(2) Then

                ' The smallest value is facetVertices(0) in this branch, and the other branches
                ' cover the other two positions. For distinct values, (7,2,9) goes to the second
                ' branch and ends as (2,7,9), the same key as (9,7,2) or (2,9,7).
                sortedVertices(0) = facetVertices(0)
                If facetVertices(1) < facetVertices(2) Then
                    sortedVertices(1) = facetVertices(1)
                    sortedVertices(2) = facetVertices(2)
                Else
                    sortedVertices(1) = facetVertices(2)
                    sortedVertices(2) = facetVertices(1)
                End If

            ElseIf facetVertices(1) < facetVertices(0) AndAlso facetVertices(1) < facetVertices(2) Then
                sortedVertices(0) = facetVertices(1)
                If facetVertices(0) < facetVertices(2) Then
                    sortedVertices(1) = facetVertices(0)
                    sortedVertices(2) = facetVertices(2)
                Else
                    sortedVertices(1) = facetVertices(2)
                    sortedVertices(2) = facetVertices(0)
                End If
            Else
                sortedVertices(0) = facetVertices(2)
                If facetVertices(0) < facetVertices(1) Then
                    sortedVertices(1) = facetVertices(0)
                    sortedVertices(2) = facetVertices(1)
                Else
                    sortedVertices(1) = facetVertices(1)
                    sortedVertices(2) = facetVertices(0)
                End If
            End If

            ' sortedVertices is reused for every facet, so facetVertices now refers to it; the
            ' Tuple below copies the three values before the next facet overwrites them.
            facetVertices = sortedVertices
            Dim sort As New TriSort
            Dim key = Tuple.Create(facetVertices(0), facetVertices(1), facetVertices(2))

            ' Only the key's presence matters; the stored value is never read back in this method.
            If Not FoundFacets.ContainsKey(key) Then

                'First time adding vertex
                '[Original arrangement cache] key
                '[primary key (facet number)] value
                FoundFacets.Add(key, NewFacetCount)

                If ThisFacet.Vertices IsNot Nothing Then
                    NewFacetCount = NewFacetCount + 1
                    ' The kept facet is built from the original, unsorted vertices, so its winding
                    ' is preserved.
                    NewFacetArr(NewFacetCount) = New FacetGroup(ThisFacet.Vertices)
                End If

                ' Tag and Color are cloned so the new facet does not share those arrays with the
                ' old one. Color is only copied when Tag is present.
                If ThisFacet.Tag IsNot Nothing Then
                    NewFacetArr(NewFacetCount).Tag = DirectCast(ThisFacet.Tag.Clone(), Integer())
                    NewFacetArr(NewFacetCount).Color = DirectCast(ThisFacet.Color.Clone(), Color())
                End If

            End If

        Next

        ' NewFacetCount is the last used index, so this trims the array to exactly the kept
        ' facets.
        ReDim Preserve NewFacetArr(NewFacetCount)

        Dim RemovedFacets As Integer = OBJ.Body(0).Facet.Length - NewFacetArr.Length
        If RemovedFacets > 0 Then
            StatusUpdate(LANG.Translate("Removed", " ") & RemovedFacets & " " & LANG.Translate("Duplicate facets"), True)
        Else
            StatusUpdate(LANG.Translate("None Found"), True)
        End If

        OBJ.Body(0).Facet = NewFacetArr
        NewFacetArr = Nothing

    End Sub
    ''' <summary>
    ''' Removes the same duplicates by packing each facet into one Decimal and sorting. The facet
    ''' index sits in the lowest six decimal digits and the sorted vertex indices at 10^6, 10^12 and
    ''' 10^18, so every index must stay below 1,000,000 for the fields not to overlap. After
    ''' sorting, facets sharing an index triple are adjacent, and only the first of each run (the
    ''' smallest facet index) is kept.
    ''' </summary>
    Private Sub RemoveMultiFacets_OLD()
        'Fast, but removes backfaces
        Dim PerfTimer As New System.Diagnostics.Stopwatch
        PerfTimer.Start()

        Dim LookupTable(OBJ.Body(0).Facet.Length - 1) As Decimal
        Dim VertIdx(2) As Integer


        For f As Integer = 0 To OBJ.Body(0).Facet.Length - 1
            Array.Copy(OBJ.Body(0).Facet(f).Vertices, VertIdx, 3)
            Array.Sort(VertIdx)
            ' Example: facet 12 with vertices (3,1,2) sorts to (1,2,3) and packs as 3*10^18 +
            ' 2*10^12 + 1*10^6 + 12.
            LookupTable(f) = CDec(f) + Decimal.Multiply(CDec(VertIdx(0)), 1000000D) +
                                       Decimal.Multiply(CDec(VertIdx(1)), 1000000000000D) +
                                       Decimal.Multiply(CDec(VertIdx(2)), 1000000000000000000D)
        Next
        Array.Sort(LookupTable)

        Dim ReturnFacets(OBJ.Body(0).Facet.Length - 1) As FacetGroup
        ' Dividing by 10^6 pushes the facet index into the fraction and leaves the vertex key for
        ' comparison; Remainder recovers the facet index, 12 in the example.
        Dim MultiVertexRemoved As Long = Decimal.Divide(LookupTable(0), 1000000D)
        Dim FacetNumber As Integer = Decimal.Remainder(LookupTable(0), 1000000D)
        ReturnFacets(0) = OBJ.Body(0).Facet(FacetNumber)
        Dim FacetCount As Integer = 1

        For f As Integer = 1 To LookupTable.Length - 1
            Dim ClippedValue As Long = Decimal.Divide(LookupTable(f), 1000000D)
            ' A new key value starts a new run; entries equal to the previous key are skipped.
            If ClippedValue <> MultiVertexRemoved Then
                FacetNumber = Decimal.Remainder(LookupTable(f), 1000000D)
                ReturnFacets(FacetCount) = OBJ.Body(0).Facet(FacetNumber)
                FacetCount = FacetCount + 1
                MultiVertexRemoved = ClippedValue
            End If
        Next

        ReDim Preserve ReturnFacets(FacetCount - 1)

        PerfTimer.Stop()
        ' The elapsed milliseconds are shown in a message box before the result is applied.
        MsgBox(PerfTimer.ElapsedMilliseconds.ToString)

        Dim RemovedFacets As Integer = OBJ.Body(0).Facet.Length - ReturnFacets.Length
        If RemovedFacets > 0 Then
            StatusUpdate(LANG.Translate("Removed", " ") & RemovedFacets & " " & LANG.Translate("Duplicate facets"), True)
        End If

        OBJ.Body(0).Facet = ReturnFacets
        ReturnFacets = Nothing

    End Sub
    ''' <summary>
    ''' Rebuilds OBJ as one body holding every VolMesh element whose Type is below 30, with each
    ''' element's VIndices becoming a facet's vertex list. The result is then passed to
    ''' FindOBJBodies and OBJtoGlobal.
    ''' </summary>
    Private Sub SurfacesToOBJ()
        Dim VertexMax As Integer = 0
        OBJ.Body = New OBJFacet(0) {}
        ' Both arrays start with 100,001 slots. When an index passes the end they grow to that
        ' index plus 10,000.
        OBJ.Body(0).Facet = New FacetGroup(100000) {}
        OBJ.Vertex = New Point3D(100000) {}
        Dim CurrentVertex As Integer
        Dim FacetNumber As Integer
        For m As Integer = 0 To VolMesh.Element.Length - 1
            If VolMesh.Element(m).Type < 30 Then
                If FacetNumber > OBJ.Body(0).Facet.Length - 1 Then ReDim Preserve OBJ.Body(0).Facet(FacetNumber + 10000)
                OBJ.Body(0).Facet(FacetNumber).Vertices = VolMesh.Element(m).VIndices
                For v As Integer = 0 To VolMesh.Element(m).VIndices.Length - 1
                    CurrentVertex = VolMesh.Element(m).VIndices(v)
                    If CurrentVertex > OBJ.Vertex.Length - 1 Then ReDim Preserve OBJ.Vertex(CurrentVertex + 10000)
                    ' VolMesh indices are 1-based, so VolMesh.Vertex is read at index minus one
                    ' while OBJ.Vertex is written at the index itself. Slot 0 of OBJ.Vertex is
                    ' therefore not written by this loop, and shared nodes are simply written
                    ' again with the same point.
                    OBJ.Vertex(CurrentVertex) = Point3Ds.CPt3D(VolMesh.Vertex(VolMesh.Element(m).VIndices(v) - 1).Loc)
                    If CurrentVertex > VertexMax Then VertexMax = CurrentVertex
                Next
                FacetNumber = FacetNumber + 1
            End If
        Next
        ' The vertex array is cut to the highest index used and the facet array to the number
        ' stored; with no qualifying elements the facet array becomes empty.
        ReDim Preserve OBJ.Vertex(VertexMax)
        ReDim Preserve OBJ.Body(0).Facet(FacetNumber - 1)
        FindOBJBodies(Nothing)
        OBJtoGlobal(Nothing)
    End Sub

    ''' <summary>
    ''' Fills STL with triangles from VolMesh elements of type Tri3, Tri6, Quad4 or Quad8, then
    ''' hands STL to STLtoOBJ and FindOBJBodies. Node indices past the first three (triangles) or
    ''' four (quads) are ignored.
    ''' </summary>
    Private Sub SurfacesToSTL()

        ' Starts with 100,001 slots, grows by 10,000 whenever FacetCount passes the end, and is
        ' trimmed to FacetCount after the loop.
        ReDim STL(100000)

        Dim FacetCount As Integer = 0
        For m As Integer = 0 To VolMesh.Element.Length - 1
            If VolMesh.Element(m).Type < 30 Then 'The following only outputs triangular faces. Quads are split into two triangles

                If FacetCount > STL.Length - 1 Then
                    ReDim Preserve STL(STL.Length + 10000)
                End If

                ' Other element types below 30 match no Case and add no facet.
                Select Case VolMesh.Element(m).Type
                    Case modMeshClasses.Elements.eType.Tri3, modMeshClasses.Elements.eType.Tri6
                        ReDim STL(FacetCount).P(2)
                        ReDim STL(FacetCount).Color(2)
                        ReDim STL(FacetCount).Normal(2)

                        STL(FacetCount).P(0) = Point3Ds.CPt3D(VolMesh.Vertex(VolMesh.Element(m).VIndices(0) - 1).Loc)
                        STL(FacetCount).P(1) = Point3Ds.CPt3D(VolMesh.Vertex(VolMesh.Element(m).VIndices(1) - 1).Loc)
                        STL(FacetCount).P(2) = Point3Ds.CPt3D(VolMesh.Vertex(VolMesh.Element(m).VIndices(2) - 1).Loc)

                        ' The normal is the unnormalised cross product (P1-P0)x(P2-P0), so its
                        ' length is twice the triangle's area and its direction follows the vertex
                        ' order. For example, P0=(0,0,0), P1=(1,0,0), P2=(0,1,0) gives (0,0,1),
                        ' and all three vertex normals share this value.
                        STL(FacetCount).Normal(0) = Vector3D.CrossProduct(Point3D.Subtract(STL(FacetCount).P(1), STL(FacetCount).P(0)), Point3D.Subtract(STL(FacetCount).P(2), STL(FacetCount).P(0)))
                        STL(FacetCount).Normal(1) = STL(FacetCount).Normal(0)
                        STL(FacetCount).Normal(2) = STL(FacetCount).Normal(0)
                        FacetCount = FacetCount + 1
                    Case modMeshClasses.Elements.eType.Quad4, modMeshClasses.Elements.eType.Quad8 'Output tris and quads

                        'Facet 1 - Tris
                        ReDim STL(FacetCount).P(2)
                        ReDim STL(FacetCount).Color(2)
                        ReDim STL(FacetCount).Normal(2)

                        STL(FacetCount).P(0) = Point3Ds.CPt3D(VolMesh.Vertex(VolMesh.Element(m).VIndices(0) - 1).Loc)
                        STL(FacetCount).P(1) = Point3Ds.CPt3D(VolMesh.Vertex(VolMesh.Element(m).VIndices(1) - 1).Loc)
                        STL(FacetCount).P(2) = Point3Ds.CPt3D(VolMesh.Vertex(VolMesh.Element(m).VIndices(2) - 1).Loc)

                        STL(FacetCount).Normal(0) = Vector3D.CrossProduct(Point3D.Subtract(STL(FacetCount).P(1), STL(FacetCount).P(0)), Point3D.Subtract(STL(FacetCount).P(2), STL(FacetCount).P(0)))
                        STL(FacetCount).Normal(1) = STL(FacetCount).Normal(0)
                        STL(FacetCount).Normal(2) = STL(FacetCount).Normal(0)
                        FacetCount = FacetCount + 1
                        ' Checked again because a quad writes a second facet in the same
                        ' iteration.
                        If FacetCount > STL.Length - 1 Then ReDim Preserve STL(STL.Length + 10000)
                        'Facet 2 - Second Triangle of a quad
                        ReDim STL(FacetCount).P(2)
                        ReDim STL(FacetCount).Color(2)
                        ReDim STL(FacetCount).Normal(2)

                        ' The second triangle uses nodes 0, 2 and 3, so both halves keep the
                        ' quad's winding around the diagonal 0-2.
                        STL(FacetCount).P(0) = Point3Ds.CPt3D(VolMesh.Vertex(VolMesh.Element(m).VIndices(0) - 1).Loc)
                        STL(FacetCount).P(1) = Point3Ds.CPt3D(VolMesh.Vertex(VolMesh.Element(m).VIndices(2) - 1).Loc)
                        STL(FacetCount).P(2) = Point3Ds.CPt3D(VolMesh.Vertex(VolMesh.Element(m).VIndices(3) - 1).Loc)

                        ' Arrays are reference types, so this triangle takes the same Normal array
                        ' as the first half instead of computing its own.
                        STL(FacetCount).Normal = STL(FacetCount - 1).Normal
                        FacetCount = FacetCount + 1

                End Select

            End If
        Next

        'Transfer to STL
        ReDim Preserve STL(FacetCount - 1)

        ' Any nonzero length counts as True here, so with no triangles the conversion steps are
        ' skipped.
        If STL.Length Then
            Dim FoundBodies As New ArrayList
            FoundBodies = STLtoOBJ(True)
            FindOBJBodies(FoundBodies)

            ' The loaded flag is set only when the first body ends up with more than one feature.
            If Bodies(0).Feature.Length > 1 Then _SurfaceMeshLoaded = True

        End If
    End Sub

    ''' <summary>
    ''' Merges OBJ vertices with exactly equal coordinates, using Point3D equality with no
    ''' tolerance. It renumbers them in order of first appearance and rewrites every facet index in
    ''' every body. Example: vertices A,B,A,C map 0-&gt;0, 1-&gt;1, 2-&gt;0, 3-&gt;2 and shrink to
    ''' A,B,C.
    ''' </summary>
    Private Sub RemoveDuplicateOBJVertices()

        Dim foundVerts As New Dictionary(Of Point3D, Integer)
        Dim originalNewPairs As New Dictionary(Of Integer, Integer)
        Dim tmp As Integer
        Dim newIdx As Integer = 0
        Dim numVertices As Integer = OBJ.Vertex.Length

        For i As Integer = 0 To OBJ.Vertex.Length - 1

            ' A repeated position maps to the index given to its first occurrence.
            If foundVerts.TryGetValue(OBJ.Vertex(i), tmp) Then
                originalNewPairs.Add(i, tmp)
            Else
                foundVerts.Add(OBJ.Vertex(i), newIdx)
                originalNewPairs.Add(i, newIdx)
                newIdx = newIdx + 1
            End If

        Next

        ' ReDim without Preserve discards the old list. Every slot is refilled from foundVerts,
        ' whose values run from 0 to Count-1 with no gaps.
        ReDim OBJ.Vertex(foundVerts.Count - 1)

        For Each FV As KeyValuePair(Of Point3D, Integer) In foundVerts
            OBJ.Vertex(FV.Value) = FV.Key
        Next

        'replace multiple instances with common value
        For body As Integer = 0 To OBJ.Body.Length - 1
            For facet As Integer = 0 To OBJ.Body(body).Facet.Length - 1
                With OBJ.Body(body).Facet(facet)
                    For vert As Integer = 0 To .Vertices.Length - 1
                        ' Each facet index must exist in the old vertex array; otherwise the
                        ' dictionary lookup throws KeyNotFoundException.
                        .Vertices(vert) = originalNewPairs(.Vertices(vert))
                    Next
                End With
            Next
        Next

        ' This holds the new vertex count, so its difference from numVertices is how many vertices
        ' were merged.
        Dim removedVertices As Integer = OBJ.Vertex.Length

        If numVertices - removedVertices > 0 Then
            StatusUpdate(LANG.Translate("Removed", " ") & (numVertices - removedVertices).ToString & " " & LANG.Translate("Duplicate Vertices"), True)
        End If

    End Sub


#Region "Loading Surface Data"
    ''' <summary>
    ''' Rebuilds VolMesh nodes from Vertices and turns every feature's edge triples into Tri3
    ''' elements, using 1-based node and element numbers.
    ''' </summary>
    Private Sub SurfMeshFromFacets()
        Dim CornerCount As Integer = Vertices.Length - 1

        Dim EdgeIdx(2) As Integer

        If VolMesh Is Nothing Then VolMesh = New Mesh
        ' Existing VolMesh nodes are replaced, and node i of Vertices becomes VolMesh node i.
        ReDim VolMesh.Vertex(CornerCount)
        For c1 As Integer = 0 To CornerCount
            VolMesh.Vertex(c1) = New Verts(Vertices(c1).Location)
            VolMesh.Vertex(c1).Tag = c1 + 1 'Tag is used to store node ID
        Next

        Dim ElementCount As Integer = 0

        For b1 As Integer = 0 To Bodies.Length - 1
            For f1 As Integer = 0 To Bodies(b1).Feature.Length - 1
                ' Every three edges of a feature make one element, and integer division drops any
                ' leftover edges. The second pass must walk the same triples in the same order so
                ' that the counts match.
                ElementCount = ElementCount + Bodies(b1).Feature(f1).Edge.Length \ 3
            Next
        Next

        ReDim VolMesh.Element(ElementCount - 1)

        ElementCount = 0
        For b1 As Integer = 0 To Bodies.Length - 1
            For f1 As Integer = 0 To Bodies(b1).Feature.Length - 1
                With Bodies(b1).Feature(f1)
                    For e1 As Integer = 0 To .Edge.Length - 1 Step 3
                        ' EdgeFlip True means the edge is walked from P(0) to P(1), so the first
                        ' two nodes are the first edge's start and end in walking order.
                        If .EdgeFlip(e1) Then
                            EdgeIdx(0) = Edges(.Edge(e1)).P(0)
                            EdgeIdx(1) = Edges(.Edge(e1)).P(1)
                        Else
                            EdgeIdx(0) = Edges(.Edge(e1)).P(1)
                            EdgeIdx(1) = Edges(.Edge(e1)).P(0)
                        End If

                        ' Only the far end of the second edge is needed; the third edge closes the
                        ' loop and is not read. Example: edge P=(4,7) unflipped walks 7->4 and
                        ' edge P=(4,9) flipped walks 4->9, giving nodes (7,4,9), stored as
                        ' (8,5,10).
                        If .EdgeFlip(e1 + 1) Then
                            EdgeIdx(2) = Edges(.Edge(e1 + 1)).P(1)
                        Else
                            EdgeIdx(2) = Edges(.Edge(e1 + 1)).P(0)
                        End If

                        VolMesh.Element(ElementCount) = New Elements(ElementCount + 1, modMeshClasses.Elements.eType.Tri3, {EdgeIdx(0) + 1, EdgeIdx(1) + 1, EdgeIdx(2) + 1})
                        ElementCount = ElementCount + 1

                    Next
                End With
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns True at the first edge shared by more than one feature where the first two features
    ''' walk it in the same direction, meaning their windings disagree. Adjacent triangles with
    ''' consistent normals traverse a shared edge in opposite directions. Only the first two listed
    ''' features are compared, and both are looked up in the edge's own body.
    ''' </summary>
    Private Function SimpleNormalContinuityCheck() As Boolean
        Dim NonContinuousNormalFound As Boolean = False

        For e1 As Integer = 0 To Edges.Length - 1
            Dim b1 = Edges(e1).AssocBody
            If Edges(e1).AssocFeats.Count > 1 Then

                Dim Feats As Integer() = Edges(e1).AssocFeats.ToArray
                If Feats Is Nothing Then Feats = {-1, -1}

                Dim Idx0, Idx1 As Integer
                ' Finds the edge's position among the feature's first three edges so the matching
                ' EdgeFlip flag can be read.
                For Idx0 = 0 To 2
                    If Bodies(b1).Feature(Feats(0)).Edge(Idx0) = e1 Then Exit For
                Next
                For Idx1 = 0 To 2
                    If Bodies(b1).Feature(Feats(1)).Edge(Idx1) = e1 Then Exit For
                Next
                'Simple check to see if edge ordering flip flags are the same. In a correctly flipped tri group, they will not be since again it's on the feature 
                'boundary...

                If Bodies(b1).Feature(Feats(0)).EdgeFlip(Idx0) = Bodies(b1).Feature(Feats(1)).EdgeFlip(Idx1) Then
                    NonContinuousNormalFound = True : Exit For
                End If
            End If
        Next
        Return NonContinuousNormalFound
    End Function
    ''' <summary>
    ''' Toggles the third EdgeFlip of each feature whose third edge does not end where its first
    ''' edge starts; the first two flags are left unchanged.
    ''' </summary>
    Private Sub PerformLastEdgeCorrections()
        For b As Integer = 0 To Bodies.Length - 1
            For f As Integer = 0 To Bodies(b).Feature.Length - 1
                With Bodies(b).Feature(f)
                    If CheckLastEdgeDirIsCorrect(.Edge, .EdgeFlip) = False Then
                        .EdgeFlip(2) = Not (.EdgeFlip(2))
                    End If
                End With
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns True when the end of edge 2, in walking order, equals the start of edge 0; the link
    ''' between edges 0 and 1 is not checked here.
    ''' </summary>
    Private Function CheckLastEdgeDirIsCorrect(ByVal FeatureEdges() As Integer, ByVal EdgeReversal() As Boolean) As Boolean
        'Since triangles are not required to have their normals consistent, all rotation ordering must be verified
        'This is verified by checking if vertices of all connected edges are ordered in a head-to-tail order
        Dim CorrectDir As Boolean
        Dim LastVertex As Integer
        ' With the flag True an edge runs from P(0) to P(1), so its end is P(1).
        If EdgeReversal(2) = True Then
            LastVertex = Edges(FeatureEdges(2)).P(1)
        Else
            LastVertex = Edges(FeatureEdges(2)).P(0)
        End If

        If EdgeReversal(0) = True Then
            'Should start with the last vertex
            If Edges(FeatureEdges(0)).P(0) = LastVertex Then
                CorrectDir = True
            Else
                CorrectDir = False
            End If

        Else
            ' Example: edge 0 with P=(4,7) unflipped starts at 7. Edge 2 with P=(9,7) passes when
            ' flipped, since it ends at 7, and fails when unflipped, since it ends at 9.
            If Edges(FeatureEdges(0)).P(1) = LastVertex Then
                CorrectDir = True
            Else
                CorrectDir = False
            End If

        End If
        Return CorrectDir
    End Function
    ''' <summary>
    ''' Reorders a feature's three edges so that ReferenceIndex comes first with the given reversal.
    ''' It then picks which of the other two follows so the loop stays head to tail, and returns the
    ''' new order with matching flip flags; the input arrays are not changed.
    ''' </summary>
    Private Function DefineEdgeParameters(ByVal SourceEdges() As Integer, ByVal ReferenceIndex As Integer, ByVal ReferenceReversal As Boolean) As Tuple(Of Integer(), Boolean())

        Dim newEdgeIdx() As Integer 'New starting point
        Dim newFlipIdx() As Boolean
        Dim refV0, refV1 As Integer 'Starting Vertices of reference edge
        Dim EdgeMap() As Integer

        newFlipIdx = New Boolean(2) {}

        ' EdgeMap lists the reference edge and then its two cyclic successors. For SourceEdges
        ' {10,11,12} and ReferenceIndex 1, the order is 11, then 12, then 10.
        Select Case ReferenceIndex
            Case 0
                EdgeMap = {0, 1, 2}
            Case 1
                EdgeMap = {1, 2, 0}
            Case 2
                EdgeMap = {2, 0, 1}
            Case Else
                Throw New Exception("Passed Index is not part of the collection")
        End Select

        newFlipIdx(0) = ReferenceReversal

        ' refV0 and refV1 are the reference edge's start and end in walking order, using the
        ' P(0)-to-P(1) meaning of True.
        If ReferenceReversal = True Then
            refV0 = Edges(SourceEdges(ReferenceIndex)).P(0)
            refV1 = Edges(SourceEdges(ReferenceIndex)).P(1)
        Else
            refV0 = Edges(SourceEdges(ReferenceIndex)).P(1)
            refV1 = Edges(SourceEdges(ReferenceIndex)).P(0)
        End If

        ' If the next cyclic edge touches the reference edge's end, it follows directly; otherwise
        ' the other two swap, giving {11,10,12} in the example above.
        If Edges(SourceEdges(EdgeMap(1))).P.Contains(refV1) Then 'If the shared point is the first vertice of the indexing, leave
            newEdgeIdx = {SourceEdges(ReferenceIndex), SourceEdges(EdgeMap(1)), SourceEdges(EdgeMap(2))}

            ' The second edge's flag is True when it leaves from refV1 through P(0), and the third
            ' edge's flag is True when it arrives back at refV0 through P(1).
            If Edges(SourceEdges(EdgeMap(1))).P(0) = refV1 Then
                newFlipIdx(1) = True
            Else
                newFlipIdx(1) = False
            End If

            If Edges(SourceEdges(EdgeMap(2))).P(1) = refV0 Then
                newFlipIdx(2) = True
            Else
                newFlipIdx(2) = False
            End If

        Else 'Flip both components
            newEdgeIdx = {SourceEdges(ReferenceIndex), SourceEdges(EdgeMap(2)), SourceEdges(EdgeMap(1))}
            If Edges(SourceEdges(EdgeMap(2))).P(0) = refV1 Then
                newFlipIdx(1) = True
            Else
                newFlipIdx(1) = False
            End If

            If Edges(SourceEdges(EdgeMap(1))).P(1) = refV0 Then
                newFlipIdx(2) = True
            Else
                newFlipIdx(2) = False
            End If
        End If

        Return Tuple.Create(newEdgeIdx, newFlipIdx)

    End Function
    ''' <summary>
    ''' Delegates to ZipClosestOpenVertices with -1; what that argument selects is decided there.
    ''' </summary>
    Private Sub ZipNonManifoldVertices()
        ZipClosestOpenVertices(-1)
    End Sub
    ''' <summary>
    ''' Builds a histogram of used, positive edge lengths in tenths of a decade and shows it in the
    ''' zipping dialog. Unless the dialog is aborted, edges are then collapsed below the tolerance
    ''' chosen there.
    ''' </summary>
    Private Sub CollapseSmallEdges()
        Dim bins As New Dictionary(Of Single, Integer)
        Dim minBin As Single = Single.MaxValue
        Dim maxBin As Single = Single.MinValue
        Dim numBins As Integer

        For e As Integer = 0 To Edges.Length - 1

            If Edges(e).Length > 0 AndAlso Edges(e).UseEdge Then
                ' Lengths are binned by log10 rounded to one decimal, so 0.5 falls in bin -0.3 and
                ' 2 falls in bin 0.3.
                Dim logValue As Single = CSng(Math.Round(Math.Log10(Edges(e).Length), 1))

                If Not Single.IsInfinity(logValue) Then

                    If logValue > maxBin Then maxBin = logValue
                    If logValue < minBin Then minBin = logValue

                    If bins.ContainsKey(logValue) Then
                        bins(logValue) += 1

                        ' numBins ends up as the tallest bin count, updated only when an existing
                        ' bin is incremented.
                        If bins(logValue) > numBins Then numBins = bins(logValue)

                    Else
                        bins.Add(logValue, 1)
                    End If
                End If
            End If
        Next

        ' Scaling by ten turns the bin keys into whole steps, so every tenth from smallest to
        ' largest can be listed, empty ones included; -0.3 to 0.3 gives seven entries.
        minBin = minBin * 10.0F
        maxBin = maxBin * 10.0F
        Dim binData As New List(Of Tuple(Of Single, Integer))

        For t As Integer = CInt(minBin) To CInt(maxBin)

            ' The key is rebuilt with the same round-then-Single conversion used when filling
            ' bins, so equal tenths match. A missing key leaves value at 0 from TryGetValue.
            Dim key As Single = CSng(Math.Round(t / 10, 1))
            Dim value As Integer
            bins.TryGetValue(key, value)
            binData.Add(New Tuple(Of Single, Integer)(key, value))
        Next

        ' 0.001 is used when the dialog closes without aborting but without applying its own
        ' value.
        Dim filterValue As Double = 0.001
        Dim windowZipping As New windowVertexZipping
        ' The dialog receives the bin list, the largest and smallest bins converted back to
        ' lengths, and the tallest count.
        windowZipping.PopulateHistogram(binData, CSng(10 ^ (maxBin / 10)), CSng(10 ^ (minBin / 10)), numBins)
        windowZipping.ShowDialog()

        If Not windowZipping.AbortOperation Then
            If windowZipping.ApplyData Then filterValue = windowZipping.ToleranceValue
            CollapseTinyEdges(filterValue)
        End If

    End Sub

#End Region


#Region "Character Conversions"

    ''' <summary>
    ''' Little-endian: byte i is worth 256^i, so {1,2} gives 1+512=513. Each term is a Double before
    ''' CInt, so a term above Integer.MaxValue, such as a fourth byte of 128 or more, throws
    ''' OverflowException rather than wrapping.
    ''' </summary>
    Private Function IntFromChars(ByVal Chars() As Byte) As Integer
        Dim RetValue As Integer = 0
        For i As Integer = 0 To Chars.Length - 1
            RetValue = RetValue + CInt(Chars(i) * (256 ^ (i)))
        Next
        Return RetValue
    End Function

    ''' <summary>
    ''' Big-endian: the last byte is least significant, so {1,2} gives 2+256=258. The same Integer
    ''' range limit applies.
    ''' </summary>
    Private Function IntFromCharsBEndian(ByVal Chars() As Byte) As Integer
        Dim RetValue As Integer = 0
        Dim Length As Integer = Chars.Length - 1

        For i As Integer = 0 To Length
            RetValue = RetValue + CInt(Chars(Length - i) * (256 ^ (i)))
        Next
        Return RetValue
    End Function

    ''' <summary>
    ''' Reverses IntFromChars for the values it can produce, so 513 gives {1,2,0,0}. Masking each
    ''' shifted value with 255 keeps CByte in range, so negative inputs also split without error.
    ''' </summary>
    Private Function CharsFromInt(ByVal Int As Integer) As Byte()
        Dim RetValue(3) As Byte
        'Little Endian - Note shifts must be performed à BYTE by BYTE in order to preserve position
        RetValue(3) = CByte((Int >> 24) And 255)
        RetValue(2) = CByte((Int >> 16) And 255)
        RetValue(1) = CByte((Int >> 8) And 255)
        RetValue(0) = CByte(Int And 255)
        Return RetValue
    End Function
    ''' <summary>
    ''' Reads the first four bytes as an IEEE single in the machine's byte order; no text is parsed.
    ''' BitConverter failures, such as a null or too-short array, are rethrown as FormatException
    ''' with the original as the inner exception.
    ''' </summary>
    Private Function ConvertHexToSingle(ByVal byteArray As Byte()) As Single
        ' Convert hex to number
        Try
            Return System.BitConverter.ToSingle(byteArray, 0)

            ' handle exception when converting to single
        Catch ex As Exception
            Throw New FormatException("The supplied hex value is either empty or in an incorrect format. " & _
                "Use the following format: 00000000", ex)
        End Try
    End Function
    ''' <summary>
    ''' Treats each character's Asc code as a raw byte and reads the first four as a Single. A code
    ''' above 255 makes CByte throw, and fewer than four characters make BitConverter throw.
    ''' </summary>
    Private Function ConvertCharToSingle(ByVal charArray() As Char) As Single
        Dim bytess(charArray.Length - 1) As Byte
        For i As Integer = 0 To bytess.Length - 1
            bytess(i) = CByte(Asc(charArray(i)))
        Next
        Return BitConverter.ToSingle(bytess, 0)
    End Function
    ''' <summary>
    ''' Same byte-per-character rule as ConvertCharToSingle, but at least eight characters are
    ''' needed to read a Double.
    ''' </summary>
    Private Function ConvertCharToDouble(ByVal charArray() As Char) As Double
        Dim bytess(charArray.Length - 1) As Byte
        For i As Integer = 0 To bytess.Length - 1
            bytess(i) = CByte(Asc(charArray(i)))
        Next
        Return BitConverter.ToDouble(bytess, 0)
    End Function
    ''' <summary>
    ''' Gives four bytes in the machine's byte order, the layout ConvertHexToSingle reads back.
    ''' </summary>
    Private Function ConvertSingleToChars(ByVal Sng As Single) As Byte()
        Return BitConverter.GetBytes(Sng)
    End Function
#End Region


End Class

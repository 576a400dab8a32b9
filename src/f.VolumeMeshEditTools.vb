' Tools for editing, repairing and checking the finite element mesh held in VolMesh; every routine
' here reads or rewrites its Vertex and Element arrays in place. Elements refer to vertices
' through VIndices, which most routines treat as one-based by subtracting 1 before indexing
' Vertex. ReorderVertexIDs and CheckVolumeMeshQuality instead call OffsetVertexIndicesToZero
' before code that indexes Vertex directly, and call OffsetVertexIndicesToOne afterwards, so those
' calls must stay paired. Removal happens in two stages: RemoveElementsByDatumPlane only blanks an
' element's VIndices, and ReorderVertexIDs later drops those elements and any vertex left
' unreferenced, then renumbers what remains. The vertex IsUsed flag is shared scratch state that
' both routines clear before setting, and Option Compare Text makes string comparisons such as the
' plane-name Select Case case-insensitive.
Option Compare Text

#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports Microsoft.Win32
Imports System.Linq
Imports System.Windows.Media.Media3D

Imports InSTEP.DataImportExport
Imports InSTEP.objects
Imports InSTEP.ObjectInteraction
Imports InSTEP.VisualTools

Imports HelixToolkit.Wpf
Imports UI_Library

#End Region


Partial Public Class f
    Inherits System.Windows.Window

#Region "Variables"


#End Region

#Region "Menu Bar"
#Region "MeshDataTools"

#Region "Reorder Vertex IDs"

    ''' <summary>
    ''' Reorders vertex IDs so they are continuous
    ''' </summary>
    ''' <remarks>
    ''' Deletes any unused vertices, reorders vertex IDs so that they are one continuous sequence,
    ''' and then updates element definitions as required
    ''' </remarks>
    Private Sub ReorderVertexIDs(sender As System.Object, e As System.Windows.RoutedEventArgs, Optional ByVal ShowStat As Boolean = True) Handles mnu_reorderVolMesh.Click
        ' When the licence flag is false the whole tool does nothing and gives no message.
        If _FELicenseOK Then
            Try
                If _VolMeshLoaded = False Then
                    MsgBox(LANG.Translate("This function requires a finite element mesh to be loaded"))
                    Exit Sub
                End If

                Dim VertInd As Integer

                ' The marking loop below indexes Vertex with VIndices directly and does not
                ' subtract 1, so the indices must be zero-based before it runs.
                If Not CheckVertexIndexZeroBased() Then
                    OffsetVertexIndicesToZero()
                End If

                ' Maps each surviving vertex's old array position to its new compacted position,
                ' and is used in the final remapping pass.
                Dim VertexDict As New Dictionary(Of Integer, Integer)
                Dim mNewV() As modMeshClasses.Verts
                Dim mNewEMs() As modMeshClasses.Elements

                Dim evi As Integer
                Dim i As Integer
                Dim DelCount As Integer
                Dim EDelCount As Integer

                ' IsUsed is also set by RemoveElementsByDatumPlane, so it is cleared here first;
                ' otherwise marks left over from an earlier tool would keep unused vertices alive.
                For i = 0 To VolMesh.Vertex.Length - 1
                    VolMesh.Vertex(i).IsUsed = False
                Next

                ' So, first we find the un used nodes
                For i = 0 To VolMesh.Element.Length - 1
                    With VolMesh.Element(i)
                        ' Elements whose VIndices were blanked, for example by the datum-plane
                        ' removal, mark nothing, so vertices used only by them are dropped.
                        If .VIndices IsNot Nothing Then
                            For evi = 0 To .VIndices.Length - 1
                                VolMesh.Vertex(.VIndices(evi)).IsUsed = True
                            Next
                        End If
                    End With

                Next

                ' And now we make the new mesh
                ReDim mNewV(VolMesh.Vertex.Length - 1)

                VertInd = 0

                ' Compaction keeps the original order. For example, with five vertices where 1 and
                ' 3 are unused, the map becomes 0→0, 2→1, 4→2, and VertInd ends at 3.
                For i = 0 To VolMesh.Vertex.Length - 1
                    If Not VolMesh.Vertex(i).IsUsed Then
                    Else
                        ' The rebuilt vertex keeps its location and Tag and is created with IsUsed
                        ' set to True.
                        mNewV(VertInd) = New modMeshClasses.Verts(New modMeshClasses.Point3Ds(VolMesh.Vertex(i).Loc), True, VolMesh.Vertex(i).Tag)
                        VertexDict.Add(i, VertInd)

                        VertInd = VertInd + 1
                    End If
                Next
                ' Trims the spare slots left at the end. If no vertex was used, VertInd is 0 and
                ' the array becomes empty.
                ReDim Preserve mNewV(VertInd - 1)
                ' DelCount is the number of vertices dropped, and it is reported in the final
                ' message.
                DelCount = VolMesh.Vertex.Length - mNewV.Length

                VolMesh.Vertex = mNewV.Clone


                mNewV = Nothing

                ' Second compaction: elements with blanked VIndices are left out, and the others
                ' are copied in their original order.
                ReDim mNewEMs(VolMesh.Element.Length - 1)

                VertInd = 0

                For i = 0 To VolMesh.Element.Length - 1
                    If Not VolMesh.Element(i).VIndices Is Nothing Then
                        mNewEMs(VertInd) = New modMeshClasses.Elements(VolMesh.Element(i))
                        VertInd = VertInd + 1
                    End If
                Next

                ' EDelCount counts the blanked elements that were dropped, mirroring DelCount for
                ' vertices.
                ReDim Preserve mNewEMs(VertInd - 1)
                EDelCount = VolMesh.Element.Length - mNewEMs.Length

                VolMesh.Element = mNewEMs.Clone


                mNewEMs = Nothing

                ' Every index in a surviving element was marked used above, so each one has a key
                ' in VertexDict and the lookup cannot miss.
                For i = 0 To VolMesh.Element.Length - 1
                    With VolMesh.Element(i)
                        For evi = 0 To .VIndices.Length - 1
                            .VIndices(evi) = VertexDict(.VIndices(evi))
                        Next
                    End With
                Next

                GC.Collect()

                ' Puts the indices back into the one-based form that the other tools here expect
                ' when they subtract 1.
                OffsetVertexIndicesToOne()

                ' Passing ShowStat as False lets a caller run the compaction without the summary
                ' box.
                If ShowStat Then
                    MsgBox(LANG.Translate("Done") & vbCrLf & "Elements: -" & EDelCount & vbCrLf & "Vertices: -" & DelCount)
                End If

            Catch ex As Exception
                ' Any exception goes to ErrorHandling under this tag. Steps that already finished,
                ' such as replacing the vertex array, are not rolled back.
                ErrorHandling(ex.Message, "ToolReorderVolIDs", ex)
            End Try
        End If
    End Sub

#End Region

#End Region

#Region "Element Building Tools"

    ''' <summary>
    ''' Turns a surface mesh into stacked volume layers by copying every vertex along its averaged
    ''' normal, then building a wedge on each triangle and a brick on each quad for every layer.
    ''' </summary>
    Private Sub InflateSurfaceBodyToVolumeMesh() Handles mnu_InflateVolMesh.Click
        If _FELicenseOK Then
            Try
                If _VolMeshLoaded = False Then
                    MsgBox(LANG.Translate("This function requires a finite element mesh to be loaded"))
                    Exit Sub
                End If

                Dim prismLayers As Integer
                ' Reads the layer count, with 3 as the default. If the text does not parse, the
                ' tool stops before the mesh is changed.
                If Not Integer.TryParse(InputBox(LANG.Translate("Number of prism layers", " :"), "Prism Layer generation", "3"), prismLayers) Then
                    MsgBox(LANG.Translate("Input not understood", "."), MsgBoxStyle.Critical, LANG.Translate("Unable to parse data"))
                    Exit Sub
                End If

                Dim tThickness As Double
                If Not Double.TryParse(InputBox(LANG.Translate("Total Thickness", " :"), LANG.Translate("Prism Layer thickness"), "1.0"), tThickness) Then
                    MsgBox(LANG.Translate("Input not understood", "."), MsgBoxStyle.Critical, LANG.Translate("Unable to parse data"))
                    Exit Sub
                End If

                ' This single-slot array is only a placeholder, because GetVolMeshVertexNormals
                ' re-dimensions it ByRef to one normal per vertex.
                Dim normals(0) As Media3D.Vector3D

                Dim numMidYPnts As Integer
                ' numMidYPnts receives the number of vertices that got a normal, and that count is
                ' shown in the closing message.
                GetVolMeshVertexNormals(normals, numMidYPnts)

                Dim iLay, iEle, n0, n1 As Integer
                ' Spacing per layer. For example, a thickness of 1.0 with 3 layers gives dr =
                ' 0.333, so the layer-2 copy sits 0.667 along the normal.
                Dim dr As Double = tThickness / prismLayers

                Dim numVerts As Integer = VolMesh.Vertex.Length
                ' The vertex array grows to numVerts × (layers + 1) entries. The copy of vertex v
                ' on layer k is stored at v + k × numVerts; with 100 vertices, vertex 5 has copies
                ' at 105, 205 and 305.
                ReDim Preserve VolMesh.Vertex(numVerts * (prismLayers + 1) - 1)
                For iEle = 0 To numVerts - 1
                    For iLay = 1 To prismLayers
                        Dim tVProp As modMeshClasses.Verts
                        ' The new location is the original location plus iLay × dr times the unit
                        ' normal. A vertex whose normal stayed zero is copied onto its own
                        ' position.
                        Dim tLoc As New modMeshClasses.Point3Ds(VolMesh.Vertex(iEle).Loc.X + (iLay * dr * normals(iEle).X), VolMesh.Vertex(iEle).Loc.Y + (iLay * dr * normals(iEle).Y), VolMesh.Vertex(iEle).Loc.Z + (iLay * dr * normals(iEle).Z))
                        tVProp = VolMesh.Vertex(iEle + (iLay * numVerts))
                        ' The copied vertex is built from its location alone, so the Tag of the
                        ' original vertex is not carried over.
                        VolMesh.Vertex(iEle + (iLay * numVerts)) = New modMeshClasses.Verts(tLoc)
                    Next iLay
                Next iEle

                Dim numEles As Integer = VolMesh.Element.Length
                ' The element array grows in the same layered way: the original surface elements
                ' stay at 0 to numEles − 1, and the layer-k element built from element e goes to e
                ' + k × numEles.
                ReDim Preserve VolMesh.Element(numEles * (prismLayers + 1) - 1)

                For iEle = 0 To numEles - 1
                    Dim tInd() As Integer
                    ' Only linTri and linQuad elements are extruded. The layer slots of any other
                    ' element type stay Nothing.
                    If VolMesh.Element(iEle).Type = modMeshClasses.ElementTypes.linTri Then   'we have linear triangles and need to change to wedges
                        tInd = VolMesh.Element(iEle).VIndices
                        For iLay = 1 To prismLayers
                            ' n0 is the target slot for this layer. n1 is the index distance
                            ' between a vertex and its copy one layer up.
                            n0 = iEle + (iLay * numEles)
                            n1 = numVerts
                            Dim tProp As modMeshClasses.Elements
                            VolMesh.Element(n0) = New modMeshClasses.Elements(5)
                            tProp = VolMesh.Element(n0)
                            ' The element ID is set to its zero-based position in the array.
                            tProp.ID = n0
                            tProp.Type = modMeshClasses.ElementTypes.linWedg
                            ReDim tProp.VIndices(5)
                            tProp.VIndices(0) = tInd(0)
                            tProp.VIndices(1) = tInd(1)
                            tProp.VIndices(2) = tInd(2)
                            tProp.VIndices(3) = tInd(0) + n1
                            tProp.VIndices(4) = tInd(1) + n1
                            tProp.VIndices(5) = tInd(2) + n1
                            ' Adding numVerts moves an index onto its copy one layer up. This holds
                            ' for one-based and zero-based numbering alike, since both sides shift
                            ' by the same amount. VIndices 0-2 form the face of layer L - 1 and 3-5
                            ' the same corners on layer L, where the next layer starts.
                            tInd = New Integer() {tProp.VIndices(3), tProp.VIndices(4), tProp.VIndices(5)}
                            tProp = Nothing
                        Next iLay

                    ElseIf VolMesh.Element(iEle).Type = modMeshClasses.ElementTypes.linQuad Then 'we have linear quads and need to change to bricks
                        ' Same stacking as for triangles, but with four base corners. Indices 0 to
                        ' 3 are the lower face and 4 to 7 the same corners one layer up.
                        tInd = VolMesh.Element(iEle).VIndices
                        For iLay = 1 To prismLayers
                            n0 = iEle + (iLay * numEles)
                            n1 = numVerts
                            Dim tProp As modMeshClasses.Elements
                            VolMesh.Element(n0) = New modMeshClasses.Elements(7)
                            tProp = VolMesh.Element(n0)
                            tProp.ID = n0
                            tProp.Type = modMeshClasses.ElementTypes.linBric
                            ReDim tProp.VIndices(7)
                            tProp.VIndices(0) = tInd(0)
                            tProp.VIndices(1) = tInd(1)
                            tProp.VIndices(2) = tInd(2)
                            tProp.VIndices(3) = tInd(3)
                            tProp.VIndices(4) = tInd(0) + n1
                            tProp.VIndices(5) = tInd(1) + n1
                            tProp.VIndices(6) = tInd(2) + n1
                            tProp.VIndices(7) = tInd(3) + n1
                            ' The top face of this brick becomes the base face of the next layer's
                            ' brick, so the bricks share faces through the full thickness.
                            tInd = New Integer() {tProp.VIndices(4), tProp.VIndices(5), tProp.VIndices(6), tProp.VIndices(7)}
                            tProp = Nothing
                        Next iLay
                    End If
                Next iEle

                ' Reports the number of vertices that received a normal, which may be lower than
                ' the vertex count when some vertices touch no surface element.
                MsgBox(LANG.Translate("Done", "(" & numMidYPnts.ToString & ")"))

            Catch ex As Exception
                ErrorHandling(ex.Message, "ToolInflateShellElements", ex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Builds one unit normal per vertex by summing the unit face normals of every surface element
    ''' that uses the vertex, then normalising the sum. numItems is added to, not reset, and ends up
    ''' counting the vertices that got a normal.
    ''' </summary>
    Private Sub GetVolMeshVertexNormals(ByRef Normals() As Media3D.Vector3D, Optional ByRef numItems As Integer = 0)

        ' Re-dimensioning resets every normal to the zero vector, which the summation below
        ' depends on.
        ReDim Normals(VolMesh.Vertex.Length - 1)
        Dim tNumVert(VolMesh.Vertex.Length - 1) As Integer

        Dim iEle, iInd As Integer
        For iEle = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(iEle)
                ' Only elements whose Type value is 29 or less contribute normals. All other
                ' elements are ignored.
                If .Type <= 29 Then   'We are getting the vertex normals for a surface mesh
                    ' The face normal comes from the first three corners only (one-based indices,
                    ' hence the − 1). A quad's fourth corner does not change the direction but
                    ' still receives the normal below.
                    Dim tPts(2) As modMeshClasses.Point3Ds
                    For iInd = 0 To 2
                        tPts(iInd) = VolMesh.Vertex(.VIndices(iInd) - 1).Loc
                    Next
                    Dim uVec As New Vector3D(tPts(1).X - tPts(0).X, tPts(1).Y - tPts(0).Y, tPts(1).Z - tPts(0).Z)
                    Dim vVec As New Vector3D(tPts(2).X - tPts(0).X, tPts(2).Y - tPts(0).Y, tPts(2).Z - tPts(0).Z)
                    ' The cross product (p1 − p0) × (p2 − p0) follows the corner winding. For p0 =
                    ' (0,0,0), p1 = (1,0,0) and p2 = (0,1,0) it gives (0,0,1).
                    Dim nVec As Vector3D = Media3D.Vector3D.CrossProduct(uVec, vVec)
                    nVec.Normalize()
                    For iInd = 0 To .VIndices.Length - 1
                        Dim dex As Integer = .VIndices(iInd) - 1
                        ' When an index goes past the arrays, both grow together with 10000 spare
                        ' slots, so Normals can end up longer than the vertex array.
                        If dex > tNumVert.Length - 1 Then
                            ReDim Preserve tNumVert(dex + 10000)
                            ReDim Preserve Normals(tNumVert.Length - 1)
                        End If
                        ' Unit face normals are added, so each adjacent face counts equally
                        ' whatever its area.
                        Normals(dex) = Media3D.Vector3D.Add(Normals(dex), nVec)
                        tNumVert(dex) += 1
                    Next iInd
                End If
            End With
        Next iEle
        ' Only vertices touched by at least one surface face are normalised and counted. Every
        ' other vertex keeps a zero normal.
        For iEle = 0 To Normals.Length - 1
            If tNumVert(iEle) > 0 Then
                Normals(iEle).Normalize()
                numItems += 1
            End If
        Next iEle

    End Sub

#End Region

#Region "Mesh Removal Tools"
#Region "RemoveEmptyVolMeshEntries"
    ''' <summary>
    ''' Cuts each array at its first Nothing entry. Everything after that entry is discarded, even
    ''' entries that are not Nothing; for example, [a, b, Nothing, d] becomes [a, b].
    ''' </summary>
    Private Sub RemoveEmptyVolMeshEntries()
        If VolMesh IsNot Nothing Then

            Dim tMin As Integer = -1

            If VolMesh.Element IsNot Nothing Then
                For ecount = 0 To VolMesh.Element.Length - 1
                    If VolMesh.Element(ecount) Is Nothing Then
                        tMin = ecount
                        Exit For
                    End If
                Next ecount

                If tMin > -1 Then
                    ' When the very first entry is Nothing, tMin is 0 and the array becomes empty.
                    ReDim Preserve VolMesh.Element(tMin - 1)
                End If
            End If

            ' The marker is reset so the vertex scan does not reuse the position found for
            ' elements.
            tMin = -1

            If VolMesh.Vertex IsNot Nothing Then
                For ecount = 0 To VolMesh.Vertex.Length - 1
                    If VolMesh.Vertex(ecount) Is Nothing Then
                        tMin = ecount
                        Exit For
                    End If
                Next ecount

                If tMin > -1 Then
                    ReDim Preserve VolMesh.Vertex(tMin - 1)
                End If
            End If


        End If

    End Sub
#End Region
#End Region

#End Region

#Region "Routines"

    ''' <summary>
    ''' Checks for and consolidates duplicate Mesh Nodes
    ''' </summary>
    ''' <param name="ShowStatusUpdates">Optional. Default True</param>
    ''' <returns>Number of removed vertices
    ''' </returns>
    Private Function DuplicateMeshVertexCheck(Optional ByVal ShowStatusUpdates As Boolean = True) As Integer
        If ShowStatusUpdates Then
            StatusUpdate(LANG.Translate("Checking for duplicate nodes", " "), False)
        End If

        Dim VOrig As Integer = VolMesh.Vertex.Length
        ' Vertices are merged only when their Point3Ds locations are equal as dictionary keys, so
        ' the merge depends on that type's equality and hashing.
        Dim VertexDict As New Dictionary(Of modMeshClasses.Point3Ds, Integer)
        If ShowStatusUpdates Then
            StatusUpdate(".", False)
        Else
            StatusUpdate("", False)
        End If

        ' VC starts at 1, so the new vertex numbers are one-based and follow the order in which
        ' locations first appear while walking the elements.
        Dim J As Integer, K As Integer, VC As Integer = 1, N1 As Integer

        Try
            For J = 0 To VolMesh.Element.Length - 1
                With VolMesh.Element(J)
                    For K = 0 To .VIndices.Length - 1
                        ' Reads the current one-based index. The element is overwritten with the
                        ' new number on the same step, so each position is read once.
                        N1 = .VIndices(K) - 1
                        Dim t1 As modMeshClasses.Point3Ds = VolMesh.Vertex(N1).Loc
                        If VertexDict.ContainsKey(t1) Then
                            ' For example, if vertex 7 is met first and gets number 1, a later
                            ' vertex 9 at the same location also becomes 1. Vertices used by no
                            ' element get no number at all.
                            .VIndices(K) = VertexDict(t1)
                        Else
                            VertexDict.Add(t1, VC)
                            .VIndices(K) = VC
                            VC = VC + 1
                        End If
                    Next
                End With
            Next
        Catch ex As System.Exception
            ' The message records the element, corner and vertex index that failed, together with
            ' the vertex count, to help locate the bad reference.
            StatusUpdate("Issue getting Volume-Mesh Data:" & J.ToString & ";" & K.ToString & "|" & N1.ToString & "," & VolMesh.Vertex.Length.ToString, True)
            ' Part of the elements are renumbered already, so the vertex array must not be
            ' replaced. The caller reports the error and ends the load.
            Throw
        End Try
        StatusUpdate(".", False)
        Dim mNewV(VC - 1) As modMeshClasses.Verts

        Dim val As KeyValuePair(Of modMeshClasses.Point3Ds, Integer)
        ' Rebuilds the vertex array from the dictionary, placing each location at its new number −
        ' 1.
        For Each val In VertexDict
            J = val.Value - 1
            If J > mNewV.Length - 1 Then
                ReDim Preserve mNewV(J + 1000)
            End If
            ' Each rebuilt vertex holds only its location. Tags and other per-vertex data from the
            ' old array are not kept.
            mNewV(J) = New modMeshClasses.Verts(val.Key)
        Next
        VolMesh.Vertex = mNewV

        ' The returned count includes both merged duplicates and vertices dropped because no
        ' element used them.
        VOrig = VOrig - VolMesh.Vertex.Length 'number of removed vertices

        If ShowStatusUpdates Then
            StatusUpdate(".", False)
        Else
            StatusUpdate("", False)
        End If

        Return VOrig
    End Function

#Region "VolMesh Visualization"
    ''' <summary>
    ''' Groups vertex array positions by snapping each location to a cubic grid. Vertices that snap
    ''' to the same grid point share a list.
    ''' </summary>
    Private Function ApproximateVolVerts(Optional GridSpacing As Double = 0.1) As Dictionary(Of Media3D.Point3D, List(Of Integer))
        Dim outDict As New Dictionary(Of Media3D.Point3D, List(Of Integer))

        Dim i As Integer
        Dim ix, iy, iz As Long
        Dim tPnt As Media3D.Point3D
        Dim tList As New List(Of Integer)
        With VolMesh
            For i = 0 To .Vertex.Length - 1
                With .Vertex(i).Loc
                    ' Assigning the quotient to a Long rounds to the nearest whole number, with
                    ' halves going to even. With spacing 0.1, X = 0.26 gives 2.6, which rounds to
                    ' 3 and snaps to 0.3.
                    ix = .X / GridSpacing
                    iy = .Y / GridSpacing
                    iz = .Z / GridSpacing
                End With
                ' The key is rebuilt from the whole-number cell, so every vertex in a cell
                ' produces the same Point3D key.
                tPnt = New Media3D.Point3D(ix * GridSpacing, iy * GridSpacing, iz * GridSpacing)
                ' TryGetValue hands back the stored list itself, so the Add already updates the
                ' entry. The following remove and re-add put that same list back under the same
                ' key.
                If outDict.TryGetValue(tPnt, tList) Then
                    tList.Add(i)
                    outDict.Remove(tPnt)
                    outDict.Add(tPnt, tList)
                Else
                    tList = New List(Of Integer)
                    tList.Add(i)
                    outDict.Add(tPnt, tList)
                End If
            Next i
        End With

        Return outDict
    End Function

    ''' <summary>
    ''' Returns the zero-based positions of the vertices near CenterLocation, or Nothing when there
    ''' is no mesh. YRange and ZRange both set to −1 with a nonzero XRange selects a sphere of
    ''' radius XRange; any other combination selects an axis-aligned box.
    ''' </summary>
    Private Function VertsWithinRange(ByVal CenterLocation As Media3D.Point3D, ByVal XRange As Double, ByVal YRange As Double, ByVal ZRange As Double) As List(Of Integer)
        If VolMesh Is Nothing OrElse VolMesh.Vertex Is Nothing Then Return Nothing

        Dim i As Integer
        Dim retList As New List(Of Integer)
        If YRange = -1 AndAlso ZRange = -1 AndAlso XRange <> 0 Then
            For i = 0 To VolMesh.Vertex.Length - 1
                ' In sphere mode the test is Euclidean distance. For example, with centre (0,0,0)
                ' and XRange 2, vertex (1,1,1) at distance 1.732 is included.
                If Media3D.Point3D.Subtract(modMeshClasses.Point3Ds.CPt3D(VolMesh.Vertex(i).Loc), CenterLocation).Length <= XRange Then retList.Add(i)
            Next
        Else
            For i = 0 To VolMesh.Vertex.Length - 1
                ' In box mode a negative range matches nothing. For example, XRange 0 with both
                ' other ranges at −1 falls through to this branch and returns an empty list.
                If Math.Abs(VolMesh.Vertex(i).Loc.X - CenterLocation.X) <= XRange Then
                    If Math.Abs(VolMesh.Vertex(i).Loc.Y - CenterLocation.Y) <= YRange Then
                        If Math.Abs(VolMesh.Vertex(i).Loc.Z - CenterLocation.Z) <= ZRange Then retList.Add(i)
                    End If
                End If
            Next
        End If
        Return retList
    End Function

    ''' <summary>
    ''' Finds the grid cell of a point in Vertices and returns the position, within that cell's
    ''' list, of the nearest entry. It returns −1 when the cell is missing or empty. Only that one
    ''' cell is searched, so a closer point just across a cell boundary is not found.
    ''' </summary>
    Private Function VertsWithinRadius(ByVal VertsIndex As Integer, ByVal GridSpacing As Double, ByVal ApproxGrid As Dictionary(Of Media3D.Point3D, List(Of Integer))) As Integer
        Dim ind As Integer
        Dim ix, iy, iz As Long
        Dim tPnt As Media3D.Point3D
        ' Uses the same rounding snap as ApproximateVolVerts, so the grid must have been built
        ' with the same GridSpacing or the keys will not match.
        ix = Vertices(VertsIndex).Location.X / GridSpacing
        iy = Vertices(VertsIndex).Location.Y / GridSpacing
        iz = Vertices(VertsIndex).Location.Z / GridSpacing

        tPnt = New Media3D.Point3D(ix * GridSpacing, iy * GridSpacing, iz * GridSpacing)
        Dim tList As New List(Of Integer)

        If Not ApproxGrid.TryGetValue(tPnt, tList) OrElse tList.Count = 0 Then Return -1

        Dim mDist As Double = Double.MaxValue
        Dim nInd As Integer = -1
        Dim ttl As Double
        For ind = 0 To tList.Count - 1
            ttl = Media3D.Point3D.Subtract(Vertices(VertsIndex).Location, Vertices(tList(ind)).Location).Length
            If ttl < mDist Then
                mDist = ttl
                nInd = ind
            End If
        Next ind
        Return nInd
    End Function
#End Region

    ''' <summary>
    ''' Removes elements based on a Datum Plane where X>X0, Y>Y0, or Z>Z0
    ''' </summary>
    ''' <param name="PlaneName">X,-X,Y,-Y,Z,-Z,+X,+Y,+Z</param>
    Private Sub RemoveElementsByDatumPlane(ByVal PlaneName As String, ByVal PlaneValue As Double)
        ' Marks the vertices on the kept side of the plane, then blanks the VIndices of every
        ' element that has any unmarked vertex. Blanked elements stay in the array until
        ' ReorderVertexIDs drops them.
        Dim i, j As Integer

        If VolMesh IsNot Nothing AndAlso VolMesh.Element IsNot Nothing AndAlso VolMesh.Vertex IsNot Nothing Then
            'First, mark the nodes that lie on the kept side of the plane
            For i = 0 To VolMesh.Vertex.Length - 1
                VolMesh.Vertex(i).IsUsed = False
            Next i

            ' "X" or "+X" keeps vertices with X below PlaneValue, and "-X" keeps vertices above
            ' it; Y and Z work the same way. A vertex lying exactly on the plane is never marked,
            ' so elements touching the plane are removed.
            Select Case PlaneName.ToUpper
                ' A plane name that matches no case leaves every vertex unmarked, so the loop
                ' below blanks every element.
                Case "X", "+X"
                    For i = 0 To VolMesh.Element.Length - 1
                        If VolMesh.Element(i).VIndices IsNot Nothing Then
                            For j = 0 To VolMesh.Element(i).VIndices.Length - 1
                                ' VIndices are one-based here, hence the − 1 before indexing
                                ' Vertex.
                                If VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).Loc.X < PlaneValue Then
                                    VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).IsUsed = True
                                End If
                            Next j
                        End If
                    Next i
                Case "-X"
                    For i = 0 To VolMesh.Element.Length - 1
                        If VolMesh.Element(i).VIndices IsNot Nothing Then
                            For j = 0 To VolMesh.Element(i).VIndices.Length - 1
                                If VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).Loc.X > PlaneValue Then
                                    VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).IsUsed = True
                                End If
                            Next j
                        End If
                    Next i

                Case "Y", "+Y"
                    For i = 0 To VolMesh.Element.Length - 1
                        If VolMesh.Element(i).VIndices IsNot Nothing Then
                            For j = 0 To VolMesh.Element(i).VIndices.Length - 1
                                If VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).Loc.Y < PlaneValue Then
                                    VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).IsUsed = True
                                End If
                            Next j
                        End If
                    Next i
                Case "-Y"
                    For i = 0 To VolMesh.Element.Length - 1
                        If VolMesh.Element(i).VIndices IsNot Nothing Then
                            For j = 0 To VolMesh.Element(i).VIndices.Length - 1
                                If VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).Loc.Y > PlaneValue Then
                                    VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).IsUsed = True
                                End If
                            Next j
                        End If
                    Next i

                Case "Z", "+Z"
                    For i = 0 To VolMesh.Element.Length - 1
                        If VolMesh.Element(i).VIndices IsNot Nothing Then
                            For j = 0 To VolMesh.Element(i).VIndices.Length - 1
                                If VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).Loc.Z < PlaneValue Then
                                    VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).IsUsed = True
                                End If
                            Next j
                        End If
                    Next i
                Case "-Z"
                    For i = 0 To VolMesh.Element.Length - 1
                        If VolMesh.Element(i).VIndices IsNot Nothing Then
                            For j = 0 To VolMesh.Element(i).VIndices.Length - 1
                                If VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).Loc.Z > PlaneValue Then
                                    VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).IsUsed = True
                                End If
                            Next j
                        End If
                    Next i
            End Select

            ' DelCount counts blanked elements, not vertices.
            Dim DelCount As Integer = 0

            For i = 0 To VolMesh.Element.Length - 1
                If VolMesh.Element(i).VIndices IsNot Nothing Then
                    For j = 0 To VolMesh.Element(i).VIndices.Length - 1
                        If VolMesh.Vertex(VolMesh.Element(i).VIndices(j) - 1).IsUsed = False Then
                            ' One unmarked corner is enough to blank the element. Exit For stops
                            ' the scan, because VIndices is now Nothing.
                            VolMesh.Element(i).VIndices = Nothing
                            DelCount += 1
                            Exit For
                        End If
                    Next j
                End If
            Next i

            StatusUpdate(LANG.Translate("Removed", " ") & DelCount.ToString, True)
        End If
    End Sub

#End Region

#Region "VolMesh QC"
    ''' <summary>
    ''' Returns Nothing when there are no elements. Otherwise it returns the positions of the
    ''' elements CheckElement rejects, paired with their centroids in the same order.
    ''' </summary>
    Private Function CheckVolumeMeshQuality(ByVal CheckCentroids As Boolean, ByVal CheckFullFaces As Boolean) As Tuple(Of List(Of Integer), List(Of modMeshClasses.Point3Ds))
        If VolMesh Is Nothing OrElse VolMesh.Element Is Nothing Then Return Nothing
        Dim t As DateTime = Now
        Dim outList As New List(Of Integer)
        Dim outLocList As New List(Of modMeshClasses.Point3Ds)

        ' GenerateVolumeMeshCentroids indexes Vertex with VIndices and does not subtract 1, so the
        ' indices are offset first. CheckElement also runs on the offset indices.
        OffsetVertexIndicesToZero()
        GenerateVolumeMeshCentroids(-1)

        Dim ElementInd As Integer
        StatusUpdate("Checking Faces", True)
        For ElementInd = 0 To VolMesh.Element.Length - 1
            If CheckElement(VolMesh.Element(ElementInd), CheckCentroids, CheckFullFaces) = False Then outList.Add(ElementInd)
        Next
        Dim i As Integer
        For i = 0 To outList.Count - 1
            ' Centroids are copied out here because RemoveVolumeMeshCentroids clears them on the
            ' next line.
            outLocList.Add(VolMesh.Element(outList(i)).Centroid)
        Next
        RemoveVolumeMeshCentroids()
        ' Puts the indices back into the one-based form that the rest of the tools expect.
        OffsetVertexIndicesToOne()
        Dim ts As TimeSpan = Now - t
        ' The elapsed time is shown in seconds with one decimal place.
        StatusUpdate(LANG.Translate("Done", ", ") & LANG.Translate("found", " ") & outList.Count.ToString & " " & LANG.Translate("issues in", " ") & Format(ts.TotalSeconds, "###,###,###,##0.0") & "s", True)
        Return New Tuple(Of List(Of Integer), List(Of modMeshClasses.Point3Ds))(outList, outLocList)
    End Function

    ''' <summary>
    ''' An ElementIndex of −1 means every element; any other value limits the work to that one
    ''' element. Elements with blanked VIndices are skipped.
    ''' </summary>
    Private Sub GenerateVolumeMeshCentroids(Optional ByVal ElementIndex As Integer = -1)
        Dim i, j As Integer
        Dim IndAvg As Media3D.Point3D
        Dim ElementRange As Tuple(Of Integer, Integer)
        If ElementIndex = -1 Then
            ElementRange = New Tuple(Of Integer, Integer)(0, VolMesh.Element.Length - 1)
        Else
            ElementRange = New Tuple(Of Integer, Integer)(ElementIndex, ElementIndex)
        End If
        For i = ElementRange.Item1 To ElementRange.Item2
            If VolMesh.Element(i).VIndices IsNot Nothing Then
                IndAvg = New Media3D.Point3D(0, 0, 0)
                For j = 0 To VolMesh.Element(i).VIndices.Length - 1
                    ' The index is used without − 1, so the caller must already have switched the
                    ' indices to zero-based.
                    With VolMesh.Vertex(VolMesh.Element(i).VIndices(j)).Loc
                        IndAvg.X += .X
                        IndAvg.Y += .Y
                        IndAvg.Z += .Z
                    End With
                Next j
                ' The centroid is the plain average of the corners. For the eight corners of a
                ' unit cube it is (0.5, 0.5, 0.5).
                IndAvg.X /= VolMesh.Element(i).VIndices.Length
                IndAvg.Y /= VolMesh.Element(i).VIndices.Length
                IndAvg.Z /= VolMesh.Element(i).VIndices.Length
                VolMesh.Element(i).Centroid = New modMeshClasses.Point3Ds(IndAvg)
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Clears the Centroid of every element, including any set by GenerateVolumeMeshCentroids, so
    ''' no centroid is left on the mesh after the quality check.
    ''' </summary>
    Private Sub RemoveVolumeMeshCentroids()
        Dim i As Integer
        For i = 0 To VolMesh.Element.Length - 1
            VolMesh.Element(i).Centroid = Nothing
        Next i
    End Sub

#End Region

End Class

Imports System.Data.SqlClient
Imports UT = InStep.UtilityModule
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports Microsoft.Win32
Imports System.Xml.XPath
Imports System.Text.RegularExpressions
Imports System.Security.Permissions
Imports System.ComponentModel.BackgroundWorker
Imports System.Threading.Thread
Imports System.IO.Packaging
Imports LogicNP.CryptoLicensing
Imports System.Deployment.Application

Partial Public Class f
    Inherits System.Windows.Window

#Region "Other Module variables"
    ' Mesh primitives
#End Region

#Region "Functions for Separating edge loops of parallel features retained from earlier versions.  No longer used"
    ''' <summary>
    ''' An earlier loop splitter. It uses the same key layout and the same removal of the longest
    ''' loop, but it tracks end vertices in iHold and edge numbers in jHold, both fixed arrays of
    ''' jMax entries.
    ''' </summary>
    Private Function SeparateEdgeLoops_OLD(ByRef EdgeSet() As modMeshClasses.ParallelFeatures, ByVal BodyIndex As Integer) As modMeshClasses.ParallelFeatures()
        ' The current Parallel Feature edge collections often include multiple loops that are not connected together
        ' however, features such as a Pocket should not contain multiple loops.  This function adds loop identifiers to the
        ' parallel feature collections so that they can be further separated into separate features later

        Dim i As Integer, j As Integer, jMax As Integer = 0, k As Integer, m As Integer
        Dim NewEdgeSet() As modMeshClasses.ParallelFeatures
        Dim EndPts(1) As Integer
        Dim SortedEndPoints() As String
        Dim ii As Integer
        Dim FeatureLoopCount As Integer
        Dim indx As Integer
        Dim iHold() As Integer, jHold() As Integer
        Dim IndexCnt As Integer
        Dim Separated As Boolean = False
        Dim TempEdgeSet() As modMeshClasses.ParallelFeatures
        Dim n As Integer
        Dim SortOrder As Integer, FeatIndex As Integer
        Dim Len As Double
        Dim FeatToExclude As Integer
        Dim TempDbl() As Double
        Dim Temp() As Integer
        Dim indxTemp As Integer
        Dim GroupEnd As Integer

        For i = 0 To EdgeSet.Length - 1
            If EdgeSet(i).FeatureIndex.Length > jMax Then jMax = EdgeSet(i).FeatureIndex.Length + 0
            m += EdgeSet(i).FeatureIndex.Length + 0
        Next
        jMax += 100
        ReDim iHold(jMax - 1)
        ReDim jHold(jMax - 1)
        ReDim SortedEndPoints(jMax - 1)
        ReDim NewEdgeSet(m - 1)

        For i = 0 To EdgeSet.Length - 1
            ReDim SortedEndPoints(jMax - 1)
            IndexCnt = 0
            ReDim jHold(jMax - 1)
            FeatureLoopCount = 0
            ReDim iHold(jMax - 1)
            indx = 0
            For j = 0 To EdgeSet(i).FeatureIndex.Length - 1
                EndPts(0) = Edges(EdgeSet(i).FeatureIndex(j)).P(0)
                EndPts(1) = Edges(EdgeSet(i).FeatureIndex(j)).P(1)
                If EndPts(0) < EndPts(1) Then
                    SortedEndPoints(IndexCnt) = Format(EndPts(0), "0000000") & Format(EndPts(1), "0000000") & Format(EdgeSet(i).FeatureIndex(j), "0000000")
                Else
                    SortedEndPoints(IndexCnt) = Format(EndPts(1), "0000000") & Format(EndPts(0), "0000000") & Format(EdgeSet(i).FeatureIndex(j), "0000000")
                End If
                IndexCnt += 1
            Next
            ReDim Preserve SortedEndPoints(IndexCnt - 1)
            Dim dd As New modCompare.StringComparer()
            dd.SearchGroupSize = {7, 7}
            System.Array.Sort(SortedEndPoints, dd)

            ii = 1
            Dim FeatList As New ArrayList
            Dim SortedUsedList As New ArrayList
            Dim nUnique As Integer = 0
            Dim DirSetForward As Boolean = False

            indx = 0
            iHold(indx) = CInt(Mid(SortedEndPoints(0), 1, 7))
            indx += 1
            iHold(indx) = CInt(Mid(SortedEndPoints(0), 8, 7))
            indx += 1
            jHold(FeatureLoopCount) = CInt(Mid(SortedEndPoints(0), 15, 7))
            FeatureLoopCount += 1
            Do
                DirSetForward = False
                For j = ii To SortedEndPoints.Length - 1
                    IndexCnt = CInt(Mid(SortedEndPoints(j), 15, 7))
                    ' The unused slots of jHold and iHold are 0 after ReDim, so Contains alone
                    ' cannot tell whether edge or vertex 0 is really present.
                    If IndexCnt = 0 Then
                        'We need to check this because the face may contain more than one voids and the Void edges may indicate adjacent identically indexed edges as connect edges and part of the same parallel set.
                        'We only want to consider it part of the same parallel set if this edge is shared by a void edge. So we don't want to clear the flag if it is already set.
                        ReDim Temp(FeatureLoopCount - 1)
                        Array.Copy(iHold, Temp, FeatureLoopCount)
                        If Temp.Contains(IndexCnt) Then
                            Separated = True
                        Else
                            Separated = False
                        End If
                    End If
                    'Search for a feature index next higher than the last used one
                    If Not (jHold.Contains(IndexCnt)) OrElse (IndexCnt = 0 AndAlso Separated) Then
                        'Identify next lowest previously unused feature index that could be associated with this feature and add it
                        If FeatureLoopCount = 50 Then
                            FeatureLoopCount = FeatureLoopCount
                        End If
                        EndPts(0) = CInt(Mid(SortedEndPoints(j), 1, 7))
                        EndPts(1) = CInt(Mid(SortedEndPoints(j), 8, 7))
                        'If EndPts(0) Is already in the Iholder list, then check if this index has already been used, and if not, get the next lowest unused feature edge
                        If iHold.Contains(EndPts(0)) Then
                            'Check if the edge has not been used but shares a node with an edge(s) that hasn't been used
                            Separated = True
                            nUnique += 1
                            DirSetForward = True
                            If EndPts(0) = 0 Then
                                ' Only the filled prefix is copied, because the zero-filled tail
                                ' would make Contains(0) true every time.
                                ReDim Temp(indx - 1)
                                Array.Copy(iHold, Temp, indx)
                                If Temp.Contains(EndPts(0)) Then
                                    'This is the second time we've encountered a zero, so check if it has already been used, in which case, don't use it again
                                    If Not (jHold.Contains(IndexCnt)) Then
                                        Separated = True
                                    Else
                                        Separated = False
                                    End If
                                Else
                                    Separated = False
                                End If
                            End If
                            If Separated = True Then
                                If Not (iHold.Contains(EndPts(1))) Then
                                    iHold(indx) = EndPts(1)
                                    indx += 1
                                End If
                                jHold(FeatureLoopCount) = IndexCnt
                                FeatureLoopCount += 1
                                SortedUsedList.Add(j)
                            End If
                        ElseIf iHold.Contains(EndPts(1)) Then
                            'Check if the face has not been used but shares a node with an edge(s) that hasn't been used
                            Separated = True
                            nUnique += 1
                            DirSetForward = True
                            If EndPts(1) = 0 Then
                                ReDim Temp(indx - 1)
                                Array.Copy(iHold, Temp, indx)
                                If Temp.Contains(EndPts(0)) Then
                                    'This is the second time we've encountered a zero, so check if it has already been used, in which case, don't use it again
                                    If Not (jHold.Contains(IndexCnt)) Then
                                        Separated = True
                                    Else
                                        Separated = False
                                    End If
                                Else
                                    Separated = False
                                End If
                            End If
                            If Separated = True Then
                                If Not (iHold.Contains(EndPts(0))) Then
                                    iHold(indx) = EndPts(0)
                                    indx += 1
                                End If
                                jHold(FeatureLoopCount) = IndexCnt
                                FeatureLoopCount += 1
                                SortedUsedList.Add(j)
                            End If
                        Else
                            FeatList.Add(j)
                        End If
                    End If
                Next
                ' No edge joined during this pass, so the current loop is stored and a new one is
                ' seeded from the lowest unused candidate.
                If DirSetForward = False Then
                    ReDim Preserve jHold(FeatureLoopCount - 1)
                    ReDim NewEdgeSet(FeatIndex).FeatureIndex(jHold.Length - 1)
                    NewEdgeSet(FeatIndex).FeatureIndex = jHold
                    ReDim NewEdgeSet(FeatIndex).Tag(1)
                    NewEdgeSet(FeatIndex).Tag(0) = i
                    If FeatIndex > 0 Then
                        If NewEdgeSet(FeatIndex).Tag(0) = NewEdgeSet(FeatIndex - 1).Tag(0) Then
                            NewEdgeSet(FeatIndex - 1).Tag(1) = 1
                            NewEdgeSet(FeatIndex).Tag(1) = 1
                        End If
                    End If
                    FeatIndex += 1

                    If nUnique >= SortedEndPoints.Length - 1 Then Exit Do
                    ' If Not all edges have been used, they are presumed to be part of another loop, so all connected edges need to be found on the next loop.
                    'To do this, we sort the numbers associated with the list of features identified that share points with the current feature.
                    'For each sorted number (feature number) we find a feature that wasn't used to search at the next loop level
                    ' The array was sorted which symbolically corresponds to sorting in order of the loop in which they first appear
                    FeatList.Sort()

                    For n = 0 To FeatList.Count - 1
                        If Not (SortedUsedList.Contains(FeatList(n))) Then
                            ii = FeatList(n)
                            Exit For
                        End If
                    Next
                    FeatList.Clear()
                    SortedUsedList.Clear()
                    ReDim iHold(jMax - 1)
                    indx = 0
                    ReDim jHold(jMax - 1)
                    FeatureLoopCount = 0
                    iHold(indx) = CInt(Mid(SortedEndPoints(ii), 1, 7))
                    indx += 1
                    iHold(indx) = CInt(Mid(SortedEndPoints(ii), 8, 7))
                    indx += 1
                    jHold(FeatureLoopCount) = CInt(Mid(SortedEndPoints(ii), 15, 7))
                    FeatureLoopCount += 1
                    nUnique += 1
                    ii += 1
                    If nUnique >= SortedEndPoints.Length - 1 Then Exit Do
                End If
            Loop

        Next

        ReDim Preserve NewEdgeSet(FeatIndex - 1)
        ReDim TempEdgeSet(NewEdgeSet.Length - 1)
        For n = 0 To NewEdgeSet.Length - 1
            If NewEdgeSet(n).Tag(1) <> 0 Then
                ReDim TempDbl(200)
                SortOrder = NewEdgeSet(n).Tag(0)
                indxTemp = 0
                FeatToExclude = 0
                GroupEnd = NewEdgeSet.Length - 1
                For i = n + 0 To NewEdgeSet.Length - 1
                    If NewEdgeSet(i).Tag(0) <> SortOrder Then
                        GroupEnd = i - 1
                        Exit For
                    Else
                        For j = 0 To NewEdgeSet(i).FeatureIndex.Length - 1
                            With Edges(NewEdgeSet(i).FeatureIndex(j))
                                TempDbl(indxTemp) += Point3D.Subtract(Vertices(.P(0)).Location, Vertices(.P(1)).Location).Length
                            End With
                        Next
                        indxTemp += 1
                        If indxTemp >= TempDbl.Length - 1 Then
                            ReDim Preserve TempDbl(TempDbl.Length + 1000)
                        End If
                    End If
                Next
                ReDim Preserve TempDbl(indxTemp - 1)
                Len = TempDbl(0)
                For i = 1 To TempDbl.Length - 1
                    If TempDbl(i) > Len Then
                        FeatToExclude = i
                        Len = TempDbl(i)
                    End If
                Next
                For i = n + 0 To GroupEnd
                    If i - n <> FeatToExclude Then
                        TempEdgeSet(k) = NewEdgeSet(i)
                        k += 1
                    End If
                Next
                n = GroupEnd
            End If
        Next
        ReDim Preserve TempEdgeSet(k - 1)
        NewEdgeSet = TempEdgeSet
        Return (NewEdgeSet)
    End Function
#End Region

#Region "Function clean up edge loops of parallel features"
    Private Function SeparateEdgeLoops(ByRef EdgeSet() As modMeshClasses.ParallelFeatures, ByVal BodyIndex As Integer) As modMeshClasses.ParallelFeatures()
        ' The current Parallel Feature edge collections often include multiple loops that are not connected together
        ' however, features such as a Pocket should not contain multiple loops.  This function adds loop identifiers to the
        ' parallel feature collections so that they can be further separated into separate features later

        Dim i As Integer, j As Integer, jMax As Integer = 0, k As Integer, m As Integer, n As Integer
        Dim Indxr As ArrayList
        Dim NewEdgeSet() As modMeshClasses.ParallelFeatures
        Dim EndPts(1) As Integer
        Dim SortedEndPoints() As String
        Dim Separated As Boolean
        Dim TempEdgeSet() As modMeshClasses.ParallelFeatures
        Dim SortOrder As Integer, FeatIndex As Integer
        Dim Len As Double
        Dim FeatToExclude As Integer
        Dim TempDbl() As Double
        Dim indxTemp As Integer
        Dim Feats As ArrayList
        Dim FeatVals As ArrayList
        Dim v As Integer
        Dim w As String
        Dim GroupEnd As Integer

        For i = 0 To EdgeSet.Length - 1
            If EdgeSet(i).FeatureIndex.Length > jMax Then jMax = EdgeSet(i).FeatureIndex.Length
            m += EdgeSet(i).FeatureIndex.Length
        Next
        ' The 100 extra slots are only headroom, because SortedEndPoints is trimmed to the set's
        ' real size for each set.
        jMax += 100
        ReDim SortedEndPoints(jMax - 1)
        ' There is at most one loop per edge, so the total edge count m is enough room for every
        ' loop that can be created.
        ReDim NewEdgeSet(m - 1)

        For i = 0 To EdgeSet.Length - 1 ' Loop through edge sets that have previously been identified as candidate parallel features
            ReDim SortedEndPoints(jMax - 1)
            m = 0
            For j = 0 To EdgeSet(i).FeatureIndex.Length - 1 ' Loop through edges in a set
                EndPts(0) = Edges(EdgeSet(i).FeatureIndex(j)).P(0)
                EndPts(1) = Edges(EdgeSet(i).FeatureIndex(j)).P(1)
                If EndPts(0) < EndPts(1) Then
                    ' Each edge becomes one 21-character key: lower end vertex, higher end vertex,
                    ' then the edge number, each padded to 7 digits. For example, edge 42 joining
                    ' vertices 130 and 17 gives "0000017" & "0000130" & "0000042". The Mid(…,
                    ' 1/8/15, 7) reads below depend on this fixed width, so vertex and edge
                    ' numbers must stay below 10,000,000.
                    SortedEndPoints(m) = Format(EndPts(0), "0000000") & Format(EndPts(1), "0000000") & Format(EdgeSet(i).FeatureIndex(j), "0000000")
                Else
                    SortedEndPoints(m) = Format(EndPts(1), "0000000") & Format(EndPts(0), "0000000") & Format(EdgeSet(i).FeatureIndex(j), "0000000")
                End If
                m += 1
            Next
            ' Each incoming set must hold at least one edge, because Indxr(0) is read below
            ' without a check.
            ReDim Preserve SortedEndPoints(m - 1)
            Dim dd As New modCompare.StringComparer()
            dd.SearchGroupSize = {7, 7}
            ' The first entry after this sort seeds the first loop, so the comparer decides which
            ' loop of a set is built first.
            System.Array.Sort(SortedEndPoints, dd)
            'Indxr tracks edges that have not yet been used
            Indxr = New ArrayList
            For j = 0 To SortedEndPoints.Length - 1
                Indxr.Add(SortedEndPoints(j))
            Next

            Separated = False
            'FeatVals tracks edges that have been used
            FeatVals = New ArrayList
            'Feats keeps track of end points of edges that have already been added
            Feats = New ArrayList
            ' Seed a loop with the first unused edge: both of its end vertices go into Feats and
            ' its edge number goes into FeatVals.
            Feats.Add(CInt(Mid(Indxr(0), 1, 7)))
            Feats.Add(CInt(Mid(Indxr(0), 8, 7)))
            FeatVals.Add(CInt(Mid(Indxr(0), 15, 7)))
            Indxr.RemoveAt(0)
            Do
                Separated = False
                For j = 0 To Indxr.Count - 1
                    ' The For bound was fixed when the pass began, and entries are removed inside
                    ' it, so this guard stops reads past the shrunken list.
                    If Indxr.Count = 0 OrElse j > Indxr.Count - 1 Then Exit For
                    w = Indxr(j)
                    v = CInt(Mid(w, 15, 7))
                    ' An entry whose edge number is already in this loop is skipped but left in
                    ' Indxr, so it can seed a later loop of the same set.
                    If Not FeatVals.Contains(v) Then
                        EndPts(0) = CInt(Mid(w, 1, 7))
                        EndPts(1) = CInt(Mid(w, 8, 7))
                        'If we find that a feature has already been added, just add the edge endpoints
                        If Feats.Contains(EndPts(0)) Then
                            If Not Feats.Contains(EndPts(1)) Then
                                Feats.Add(EndPts(1))
                            End If
                            'Also track the index, which may be identical to other indices since more
                            'than one face can use an edge, but we will dig through this later since we need
                            'to sort edges between faces, not separate faces because of identically numbered edges
                            FeatVals.Add(v)
                            Separated = True
                            Indxr.RemoveAt(j)
                            ' After a removal, the scan restarts at entry 0, because an edge
                            ' passed over earlier may now touch a newly added vertex.
                            j = -1
                        ElseIf Feats.Contains(EndPts(1)) Then
                            If Not Feats.Contains(EndPts(0)) Then
                                Feats.Add(EndPts(0))
                            End If
                            'Also track the index, which may be identical to other indices since more
                            'than one face can use an edge, but we will dig through this later since we need
                            'to sort edges between faces, not separate faces because of identically numbered edges
                            FeatVals.Add(v)
                            Separated = True
                            Indxr.RemoveAt(j)
                            j = -1
                        End If
                    End If
                Next
                ' A full pass that added nothing means no unused edge touches this loop's
                ' vertices, so the connected loop is complete.
                If Not Separated Then
                    'This creates the connected edge set
                    NewEdgeSet(FeatIndex) = New modMeshClasses.ParallelFeatures(FeatVals.Count - 1, 1)
                    For j = 0 To FeatVals.Count - 1
                        NewEdgeSet(FeatIndex).FeatureIndex(j) = FeatVals(j)
                    Next
                    ' Tag(0) holds the source set index i. Loops from one set are stored next to
                    ' each other, so a match with the previous loop means the set split, and both
                    ' loops get Tag(1) = 1.
                    NewEdgeSet(FeatIndex).Tag(0) = i
                    If FeatIndex > 0 Then
                        If NewEdgeSet(FeatIndex).Tag(0) = NewEdgeSet(FeatIndex - 1).Tag(0) Then
                            NewEdgeSet(FeatIndex - 1).Tag(1) = 1
                            NewEdgeSet(FeatIndex).Tag(1) = 1
                        End If
                    End If
                    FeatIndex += 1
                    If Indxr.Count = 0 Then
                        'All edges used, so we are done here
                        Exit Do
                    Else
                        ' Start the next loop of the same set from whatever entry is now first
                        ' among the unused ones.
                        FeatVals.Clear()
                        Feats.Clear()
                        Feats.Add(CInt(Mid(Indxr(0), 1, 7)))
                        Feats.Add(CInt(Mid(Indxr(0), 8, 7)))
                        FeatVals.Add(CInt(Mid(Indxr(0), 15, 7)))
                        Indxr.RemoveAt(0)
                        If Indxr.Count = 0 Then
                            Continue Do
                        End If
                    End If
                End If
            Loop
            FeatVals.Clear()
            Feats.Clear()
        Next

        ' Trim to the loops actually built. If nothing was built, FeatIndex is 0 and the array
        ' becomes empty.
        ReDim Preserve NewEdgeSet(FeatIndex - 1)
        ReDim TempEdgeSet(NewEdgeSet.Length - 1)
        For n = 0 To NewEdgeSet.Length - 1
            ' Only groups marked as split are copied into TempEdgeSet. Sets that stayed a single
            ' loop never reach k, so the result holds only the shorter loops of split sets.
            If NewEdgeSet(n).Tag(1) <> 0 Then
                ReDim TempDbl(200)
                SortOrder = NewEdgeSet(n).Tag(0)
                indxTemp = 0
                FeatToExclude = 0
                ' If no later loop has a different Tag(0), the group runs to the end of the array.
                GroupEnd = NewEdgeSet.Length - 1
                For i = n + 0 To NewEdgeSet.Length - 1
                    If NewEdgeSet(i).Tag(0) <> SortOrder Then
                        GroupEnd = i - 1
                        Exit For
                    Else
                        For j = 0 To NewEdgeSet(i).FeatureIndex.Length - 1
                            With Edges(NewEdgeSet(i).FeatureIndex(j))
                                ' Loop length is summed from vertex positions, so it does not
                                ' depend on Edges().Length having been refreshed by
                                ' AssociateEdges.
                                TempDbl(indxTemp) += Point3D.Subtract(Vertices(.P(0)).Location, Vertices(.P(1)).Location).Length
                            End With
                        Next
                        indxTemp += 1
                        ' The buffer grows before the next slot is used, so indxTemp never goes
                        ' past the end. The unused tail is cut off after the group.
                        If indxTemp >= TempDbl.Length - 1 Then
                            ReDim Preserve TempDbl(TempDbl.Length + 1000)
                        End If
                    End If
                Next
                ReDim Preserve TempDbl(indxTemp - 1)
                Len = TempDbl(0)
                ' The comparison is strict, so on equal lengths the earliest loop is the one
                ' excluded.
                For i = 1 To TempDbl.Length - 1
                    If TempDbl(i) > Len Then
                        FeatToExclude = i
                        Len = TempDbl(i)
                    End If
                Next
                ' For example, loop lengths 12.0, 30.5 and 8.0 give FeatToExclude = 1. The 30.5
                ' loop is dropped and the other two are kept in their original order.
                For i = n + 0 To GroupEnd
                    If i - n <> FeatToExclude Then
                        TempEdgeSet(k) = New modMeshClasses.ParallelFeatures(NewEdgeSet(i))
                        k += 1
                    End If
                Next
                ' Jump to the group's last loop. The Next then moves on to the first loop of the
                ' following group.
                n = GroupEnd
            End If
        Next
        ReDim Preserve TempEdgeSet(k - 1)
        NewEdgeSet = TempEdgeSet
        Return (NewEdgeSet)
    End Function
#End Region

#Region "Functions for redefining facet type after clean up"
    ''' <summary>
    ''' Each face's Type becomes its edge count, except that six-edge faces are set to 4. For
    ''' example, a three-edge face gets Type 3 and a six-edge face gets Type 4.
    ''' </summary>
    Private Sub RedefineFacetTypes()
        For i As Integer = 0 To Bodies.Length - 1
            For k As Integer = 0 To Bodies(i).Feature.Length - 1
                With Bodies(i).Feature(k)
                    .Type = .Edge.Length
                    If .Type = 6 Then
                        .Type = FeatureGeom.FeatureType.Quadrilateral
                    End If
                End With
            Next
        Next
    End Sub
#End Region

#Region "Functions for Updating Hole Edge Directions"
    Private Sub UpdateHoleEdgeDirections(ByVal BodyIndex As Integer)
        ' This rebuilds UseBody, AssocFeats, AssocBody and Length for every edge of every body,
        ' not only for BodyIndex.
        AssociateEdges()
        Dim i As Integer, j As Integer, k As Integer, m As Integer, n As Integer
        Dim tempIndex() As Integer
        For i = 0 To Bodies(BodyIndex).Feature.Length - 1
            If Bodies(BodyIndex).Feature(i).FeatureHasVoids Then
                For j = 0 To Bodies(BodyIndex).Feature(i).Holes.Length - 1
                    With Bodies(BodyIndex).Feature(i)
                        ReDim .Holes(j).EdgeFlip(.Holes(j).Edge.Length - 1)
                        ' tempIndex maps a global edge number to its position in .Edge. For
                        ' example, .Edge = {57, 12, 903} gives tempIndex(903) = 2. It grows when
                        ' an edge number exceeds its size, and if an edge is listed twice, the
                        ' last position wins.
                        ReDim tempIndex(.Edge.Length + 1000)
                        For k = 0 To .Edge.Length - 1
                            m = .Edge(k)
                            If m > tempIndex.Length - 1 Then ReDim Preserve tempIndex(m + 1000)
                            tempIndex(m) = k + 0
                        Next
                        For n = 0 To .Holes(j).Edge.Length - 1
                            ' Every hole edge must also appear in .Edge, and .EdgeFlip must line
                            ' up with .Edge. Any slot not set above holds 0.
                            m = tempIndex(.Holes(j).Edge(n))
                            .Holes(j).EdgeFlip(n) = .EdgeFlip(m)
                        Next
                    End With
                Next
            End If
        Next
        tempIndex = Nothing
    End Sub
#End Region

#Region "Functions for Marking Hole Edge Bodies"
    Private Sub MarkHoleEdges()
        Dim i As Integer, j As Integer, k As Integer, m As Integer, n As Integer, p As Integer, EdgeCnt As Integer
        Dim HoleEdgeSet() As Integer
        For i = 0 To Bodies.Length - 1
            For j = 0 To Bodies(i).Feature.Length - 1
                With Bodies(i).Feature(j)
                    ' The ReDim runs for every face, so faces without voids end with every entry
                    ' False, and earlier marks are always cleared.
                    ReDim .IsHoleEdge(.Edge.Length - 1)
                    If .FeatureHasVoids Then
                        EdgeCnt = 0
                        For k = 0 To .Holes.Length - 1
                            EdgeCnt += .Holes(k).Edge.Length
                        Next
                        ' When the holes hold no edges, EdgeCnt - 1 = -1 gives an empty array, and
                        ' no edge is marked.
                        ReDim HoleEdgeSet(EdgeCnt - 1)
                        n = 0
                        For k = 0 To .Holes.Length - 1
                            p = .Holes(k).Edge.Length - 1
                            For m = 0 To p
                                HoleEdgeSet(n) = .Holes(k).Edge(m)
                                n += 1
                            Next
                        Next
                        p = .Edge.Length - 1
                        For k = 0 To p
                            ' This is a linear search, so the cost grows with the face's edge
                            ' count times its hole edge count.
                            If HoleEdgeSet.Contains(.Edge(k)) Then
                                .IsHoleEdge(k) = True
                            End If
                        Next
                    End If
                End With
            Next
        Next
    End Sub
#End Region

#Region "Function for Associating Edges with Bodies"
    ''' <summary>
    ''' Links each edge to the bodies and faces that use it, then stores each edge's length. Edges
    ''' must be allocated and Vertices filled before this runs.
    ''' </summary>
    Private Sub AssociateEdges()
        If Bodies Is Nothing Then Exit Sub
        Dim i As Integer, j As Integer, k As Integer, e As Integer
        For e = 0 To Edges.Length - 1
            If Edges(e) Is Nothing Then
                Edges(e) = New modMeshClasses.EdgeGeom
            End If
            With Edges(e)
                ' The lists are rebuilt on every call, so repeated calls do not pile up duplicate
                ' entries.
                .UseBody = New List(Of Tuple(Of Integer, Integer))
                .AssocFeats = New List(Of Integer)
            End With
        Next

        For i = 0 To Bodies.Length - 1   ' Loop through bodies
            With Bodies(i)
                For j = 0 To .Feature.Length - 1 ' Loop through faces associated with body i
                    For k = 0 To .Feature(j).Edge.Length - 1
                        e = .Feature(j).Edge(k) 'Capture the edge number associated with the Body i, Feature j in the body's feature collection
                        ' Edge numbers outside Edges, such as -1, are skipped.
                        If e >= 0 AndAlso e <= Edges.Length - 1 Then
                            ' An edge shared by two faces gets one (body, face) pair for each
                            ' face.
                            Edges(e).UseBody.Add(New Tuple(Of Integer, Integer)(i, j))
                            With Edges(Bodies(i).Feature(j).Edge(k))
                                ' AssocFeats stores face indices without their body, and AssocBody
                                ' keeps only the last body that uses the edge. UseBody is the list
                                ' that keeps the full pairs.
                                .AssocFeats.Add(j)
                                .AssocBody = i
                            End With
                        End If
                    Next
                Next
            End With
        Next
        For i = 0 To Edges.Length - 1
            With Edges(i)
                .Length = Point3D.Subtract(Vertices(.P(0)).Location, Vertices(.P(1)).Location).Length
            End With
        Next
    End Sub
    Private Sub AssociateEdges_OLD()
        Dim RunTime As New Stopwatch
        RunTime.Start()

        If Bodies Is Nothing Then Exit Sub
        Dim i As Integer, j As Integer, k As Integer, e As Integer
        For e = 0 To Edges.Length - 1
            If Edges(e) Is Nothing Then Edges(e) = New modMeshClasses.EdgeGeom
            With Edges(e)
                .UseBody = New List(Of Tuple(Of Integer, Integer))
                If .AssocFeats Is Nothing OrElse .AssocFeats.Count <> 2 Then
                    ' The two -1 entries stay at positions 0 and 1, and face indices are appended
                    ' after them, so the first real face sits at index 2.
                    .AssocFeats = New List(Of Integer)({-1, -1})
                Else
                    .AssocFeats = New List(Of Integer)({-1, -1})
                End If
            End With
        Next

        For i = 0 To Bodies.Length - 1   ' Loop through bodies
            With Bodies(i)
                For j = 0 To .Feature.Length - 1 ' Loop through faces associated with body i
                    For k = 0 To .Feature(j).Edge.Length - 1
                        e = .Feature(j).Edge(k) 'Capture the edge number associated with the Body i, Feature j in the body's feature collection
                        If e >= 0 AndAlso e <= Edges.Length - 1 Then
                            Edges(e).UseBody.Add(New Tuple(Of Integer, Integer)(i, j))
                            With Edges(Bodies(i).Feature(j).Edge(k))
                                .AssocFeats.Add(j)
                                .AssocBody = i
                            End With
                        End If
                    Next
                Next
            End With
        Next
        For i = 0 To Edges.Length - 1
            With Edges(i)
                .Length = Point3D.Subtract(Vertices(.P(0)).Location, Vertices(.P(1)).Location).Length
            End With
        Next
        RunTime.Stop()
        Dim t As Double = RunTime.Elapsed.TotalMilliseconds
    End Sub
#End Region
End Class

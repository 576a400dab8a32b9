' Groups a body's features into sets that share the same rounded normal, then splits each set into
' pieces joined by shared edges. Each piece is merged into one FeatureGeom, and the edges on each
' merged piece's outline are pulled out. The signatures chain through ParallelFeatures arrays:
' FindParallelFeatures_ORIG yields the normal groups, and FindConnectedFeatures or its _ORIG form
' flood-fills each group through Edges(...).AssocFeats. ConnectedFeaturesToFeatures concatenates
' each piece's edge lists, and FindInnerVoids or its _ORIG form keeps the edges used once. The
' outline step also writes to the shared Edges array, switching off edges that members of a piece
' share, and string comparisons here follow Option Compare Text.
Option Compare Text

Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Windows.Media.Media3D


Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Builds one ParallelFeatures entry per distinct rounded normal of body BodyNumber, each
    ''' listing feature numbers. The body needs at least one feature, since IndexArray(0) is read
    ''' without a check.
    ''' </summary>
    Private Function FindParallelFeatures_ORIG(ByVal BodyNumber As Integer) As ParallelFeatures()
        Dim i As Integer
        Dim ParallelFeatureSet() As ParallelFeatures
        ' One sort key per feature: 18 characters of normal followed by the feature number.
        Dim IndexArray() As String = New String(Bodies(BodyNumber).Feature.Length - 1) {}
        ' Every formatted component is exactly six characters: "0.0000" covers 0..1 and "0.000"
        ' plus the minus sign covers -1..0, so the three components sit in fixed columns 1-18.
        Dim ChunkSize As Integer = 6
        Dim cmpStr As modCompare.StringComparer

        ' In the worst case every feature has its own normal, so both the group list and each
        ' group's member list start at the feature count and are trimmed at the end.
        ReDim ParallelFeatureSet(Bodies(BodyNumber).Feature.Length - 1)
        ' ParallelCount(g) counts the members written into group g and is used for the final trim.
        Dim ParallelCount(ParallelFeatureSet.Length - 1) As Integer

        For i = 0 To ParallelFeatureSet.Length - 1
            ReDim ParallelFeatureSet(i).FeatureIndex(Bodies(BodyNumber).Feature.Length - 1)
        Next i

        With Bodies(BodyNumber)
            Dim X As Double
            Dim Y As Double
            Dim Z As Double
            Dim r As String
            Dim u As String
            Dim v As String

            ' Assign an ordered chart to featues based on their normal vector
            For i = 0 To .Feature.Length - 1
                .Feature(i).Normal.Normalize()
                ' Rounding to four places before formatting gives normals that differ only past
                ' the fourth decimal the same key, e.g. 0.70710 and 0.70712 both give "0.7071".
                X = Math.Round(.Feature(i).Normal.X, 4)
                Y = Math.Round(.Feature(i).Normal.Y, 4)
                Z = Math.Round(.Feature(i).Normal.Z, 4)
                If X >= 0 Then
                    r = Format(X, "0.0000")
                Else
                    r = Format(X, "0.000")
                End If
                If Y >= 0 Then
                    u = Format(Y, "0.0000")
                Else
                    u = Format(Y, "0.000")
                End If
                If Z >= 0 Then
                    v = Format(Z, "0.0000")
                Else
                    v = Format(Z, "0.000")
                End If


                ' A unit Z lies in -1..1, so this test only fails for values such as NaN, where
                ' every comparison is False; those features get the sentinel key instead of their
                ' normal.
                If Z > -2 And Z < 2 Then
                    ' Example: normal (0, -1, 0) for feature 5 gives "0.0000" & "-1.000" &
                    ' "0.0000" & "0000005", i.e. "0.0000-1.0000.00000000005".
                    IndexArray(i) = r & u & v & Format(i, "0000000")
                Else
                    ' The sentinel is also 18 characters, so its key splits at the same column as
                    ' a real normal.
                    IndexArray(i) = "-9.999-9.999-9.999" & Format(i, "0000000")
                End If
            Next i

        End With

        ' order is based on the normal
        cmpStr = New modCompare.StringComparer
        ' The comparer is given three six-character fields; the grouping loop below needs equal
        ' 18-character prefixes to end up adjacent after sorting.
        cmpStr.SearchGroupSize = New Integer() {ChunkSize, ChunkSize, ChunkSize}

        Array.Sort(IndexArray, cmpStr)
        ' The order of groups in the result follows this reversed order, and the first key after
        ' reversal seeds group 0.
        Array.Reverse(IndexArray)

        ' Mid$ is 1-based: characters 1-18 are the normal, and from 19 on is the feature number,
        ' which CInt still reads if it runs past seven digits.
        Dim NormalChunkCurrent As String = Mid$(IndexArray(0), 1, 3 * ChunkSize)
        Dim FeatureNumber As Integer = CInt(Mid$(IndexArray(0), (3 * ChunkSize) + 1))

        Dim BodyIndex As Integer = 0
        Dim FeatureIndex As Integer = 0

        ' The first key always opens group 0, even when it is the sentinel.
        ParallelFeatureSet(BodyIndex).FeatureIndex(FeatureIndex) = FeatureNumber
        ParallelCount(BodyIndex) += 1
        ' Each later key either joins the current group (same 18-character prefix), opens a new
        ' group, or is skipped uncounted when it is the sentinel and differs from the current
        ' prefix.
        For i = 1 To IndexArray.Length - 1
            ' if normal equal add the feature to the current set
            If Mid$(IndexArray(i), 1, 3 * ChunkSize) = NormalChunkCurrent Then
                FeatureIndex += 1
                FeatureNumber = CInt(Mid$(IndexArray(i), (3 * ChunkSize) + 1))
                ParallelFeatureSet(BodyIndex).FeatureIndex(FeatureIndex) = FeatureNumber
                ParallelCount(BodyIndex) += 1
            ElseIf Mid$(IndexArray(i), 1, 3 * ChunkSize) <> "-9.999-9.999-9.999" Then
                ' if normal differs get next buffer
                BodyIndex += 1
                ' BodyIndex counts groups here, not bodies; FeatureIndex restarts at 0 for the new
                ' group.
                FeatureIndex = 0
                NormalChunkCurrent = Mid$(IndexArray(i), 1, 3 * ChunkSize)
                FeatureNumber = CInt(Mid$(IndexArray(i), (3 * ChunkSize) + 1))
                ParallelFeatureSet(BodyIndex).FeatureIndex(FeatureIndex) = FeatureNumber
                ParallelCount(BodyIndex) += 1
            End If
        Next i

        ' Keeps BodyIndex + 1 groups; e.g. keys with two distinct prefixes leave BodyIndex = 1 and
        ' two groups.
        ReDim Preserve ParallelFeatureSet(BodyIndex)

        For i = 0 To ParallelFeatureSet.Length - 1
            ' A group is only opened when a key is written into it, so ParallelCount(i) - 1 is at
            ' least 0.
            ReDim Preserve ParallelFeatureSet(i).FeatureIndex(ParallelCount(i) - 1)
        Next i

        IndexArray = Nothing
        ParallelCount = Nothing

        Return ParallelFeatureSet

    End Function

    ''' <summary>
    ''' Splits each normal group into pieces whose features are linked by shared edges, returning
    ''' one ParallelFeatures per piece in group order. It runs a flood fill over a queue of edge
    ''' numbers, using Edges(...).AssocFeats to find the feature on the other side of each edge.
    ''' Each input group's Tag array is rebuilt as visited flags, so the caller's groups are
    ''' changed.
    ''' </summary>
    Private Function FindConnectedFeatures_ORIG(ByRef ParallelFeatureSet() As ParallelFeatures, ByVal BodyIndex As Integer) As ParallelFeatures()

        Dim EdgeToCheck() As Integer
        Dim SourceFeature() As Integer
        Dim SourceFeaturePFIndex() As Integer
        Dim AlreadyChecked() As Integer
        Dim NeighborFeature As Integer
        Dim EdgeIndex As Integer
        Dim FeatureIndex As Integer
        Dim SourceIndex As Integer
        Dim TempSource As Integer
        Dim SourceDone As Boolean
        Dim NewEdge As Boolean
        Dim i, j, k, n, Temp As Integer
        Dim TempIndex() As Integer

        Dim NumberOfEdges As Integer = 0

        AssociateEdges()

        For i = 0 To ParallelFeatureSet.Length - 1
            ' Tag(j) = 1 marks group member j as already placed in a piece; the fresh ReDim sets
            ' every flag to 0.
            ReDim ParallelFeatureSet(i).Tag(ParallelFeatureSet(i).FeatureIndex.Length - 1)
            ' NumberOfEdges ends as the total member count of all groups, which bounds the number
            ' of pieces because each piece holds at least one feature.
            NumberOfEdges += ParallelFeatureSet(i).FeatureIndex.Length
        Next i
        ReDim EdgeToCheck(NumberOfEdges)
        ' One spare slot beyond that bound, each piece padded to the same size; unfilled slots
        ' stay 0, which matters for the Contains(0) test further down.
        Dim FinalParallelFeatureSet(NumberOfEdges) As ParallelFeatures
        For i = 0 To FinalParallelFeatureSet.Length - 1
            ReDim FinalParallelFeatureSet(i).FeatureIndex(NumberOfEdges)
        Next i

        For i = 0 To ParallelFeatureSet.Length - 1
            EdgeIndex = 0
            ' TempIndex maps a feature number back to its position in this group. Example: group
            ' {3, 250} starts with 103 slots; 250 is past the end, so the array grows to 1251
            ' slots, then TempIndex(3) = 0 and TempIndex(250) = 1.
            ReDim TempIndex(ParallelFeatureSet(i).FeatureIndex.Length + 100)
            For j = 0 To ParallelFeatureSet(i).FeatureIndex.Length - 1
                Temp = ParallelFeatureSet(i).FeatureIndex(j)
                If Temp > TempIndex.Length - 1 Then ReDim Preserve TempIndex(Temp + 1000)
                TempIndex(Temp) = j
            Next j

            ' Reset once per group; it lets feature 0 be added once despite the zero padding of
            ' the piece arrays.
            SourceDone = False
            ' Each pass of this loop builds one piece, seeded from group position EdgeIndex.
            Do
                ' EdgeToCheck holds queued edge numbers, SourceFeature holds the feature that
                ' queued each edge, SourceFeaturePFIndex holds that feature's group position, and
                ' AlreadyChecked records whether the edge already led to a neighbor. Capacity is
                ' four slots per group member, and all slots start at 0.
                ReDim EdgeToCheck((ParallelFeatureSet(i).FeatureIndex.Length * 4) - 1)
                ReDim SourceFeature(EdgeToCheck.Length - 1)
                ReDim AlreadyChecked(EdgeToCheck.Length - 1)
                ReDim SourceFeaturePFIndex(EdgeToCheck.Length - 1)
                SourceIndex = 0

                With ParallelFeatureSet(i)
                    ' Seeds the queue with every edge of the starting feature.
                    For j = 0 To Bodies(BodyIndex).Feature(.FeatureIndex(EdgeIndex)).Edge.Length - 1
                        EdgeToCheck(SourceIndex) = Bodies(BodyIndex).Feature(.FeatureIndex(EdgeIndex)).Edge(j)
                        SourceFeature(SourceIndex) = .FeatureIndex(EdgeIndex)
                        SourceFeaturePFIndex(SourceIndex) = EdgeIndex
                        SourceIndex += 1
                    Next j

                    ' this the source featuere is now the feature current in the Final hash

                    FinalParallelFeatureSet(FeatureIndex).FeatureIndex(k) = .FeatureIndex(EdgeIndex)
                    ' k is the fill position inside the current piece; it starts at the default 0
                    ' and is reset whenever a new piece or group begins.
                    k += 1
                    .Tag(EdgeIndex) = 1

                    ' Rescans the queue while the previous scan found a neighbor; edges that
                    ' already led to a neighbor are skipped through AlreadyChecked.
                    Do
                        NewEdge = False
                        ' Unused slots hold 0, so two zeros in a row mark the end of the queued
                        ' edges; reaching them leaves this Do loop at once and ends the piece.
                        For j = 0 To EdgeToCheck.Length - 1
                            'See if any of the edges in the first parallel surface share the edge in question.if so add the other feature to the current parallel features
                            If EdgeToCheck(j) = 0 And j < EdgeToCheck.Length - 1 AndAlso EdgeToCheck(j + 1) = 0 Then
                                ' new feautures done 
                                NewEdge = False
                                Exit Do
                            End If
                            If AlreadyChecked(j) <> 1 Then
                                With Edges(EdgeToCheck(j))
                                    ' Only the first two associated features are read, and the
                                    ' neighbor is whichever of them did not queue the edge. With
                                    ' one associated feature equal to the source, or with none,
                                    ' the neighbor becomes -1, which no group contains, so the
                                    ' edge is ignored.
                                    If .AssocFeats.Count > 1 Then
                                        TempSource = .AssocFeats(0)
                                        Temp = .AssocFeats(1)
                                    ElseIf .AssocFeats.Count = 1 Then
                                        TempSource = .AssocFeats(0)
                                        Temp = -1
                                    Else
                                        TempSource = -1
                                        Temp = -1
                                    End If
                                End With

                                If TempSource = SourceFeature(j) Then
                                    NeighborFeature = Temp
                                Else
                                    NeighborFeature = TempSource
                                End If

                                ' Only neighbors in group i, which share the rounded normal,
                                ' extend the piece; Contains is a linear search over the group.
                                If ParallelFeatureSet(i).FeatureIndex.Contains(NeighborFeature) Then

                                    'Adding other featureI   ndex's to the list.
                                    NewEdge = True
                                    AlreadyChecked(j) += 1
                                    With ParallelFeatureSet(i)
                                        ' The neighbor's edges not yet queued are appended with
                                        ' the neighbor as their source, so later checks look past
                                        ' them to further neighbors. Example: triangles 3 and 7
                                        ' share edge 12, with 3 having {10, 11, 12} and 7 having
                                        ' {12, 13, 14}; checking edge 12 from 3 finds 7 and
                                        ' appends 13 and 14.
                                        For Index = 0 To Bodies(BodyIndex).Feature(NeighborFeature).Edge.Length - 1
                                            Temp = Bodies(BodyIndex).Feature(NeighborFeature).Edge(Index)
                                            If Not EdgeToCheck.Contains(Temp) Then
                                                EdgeToCheck(SourceIndex) = Temp
                                                n = TempIndex(NeighborFeature)
                                                ' .FeatureIndex(TempIndex(x)) gives back x itself,
                                                ' because TempIndex inverts FeatureIndex for this
                                                ' group.
                                                SourceFeature(SourceIndex) = .FeatureIndex(n)
                                                SourceFeaturePFIndex(SourceIndex) = n
                                                SourceIndex += 1
                                            End If
                                        Next
                                        If NeighborFeature = 0 Then
                                            NeighborFeature = NeighborFeature
                                        End If
                                        ' The padded piece array holds 0 in every unfilled slot,
                                        ' so Contains(0) is always True and feature 0 could never
                                        ' be added; the SourceDone test makes an exception once
                                        ' per group.
                                        If Not FinalParallelFeatureSet(FeatureIndex).FeatureIndex.Contains(NeighborFeature) OrElse (NeighborFeature = 0 AndAlso SourceDone = False) Then
                                            FinalParallelFeatureSet(FeatureIndex).FeatureIndex(k) = NeighborFeature
                                            k += 1
                                            If NeighborFeature = 0 Then SourceDone = True
                                        End If
                                        ' Sets a visited flag, using the group position recorded
                                        ' for the most recently queued edge.
                                        .Tag(SourceFeaturePFIndex(SourceIndex - 1)) = 1
                                    End With
                                End If
                            End If
                        Next j
                    Loop Until NewEdge = False
                    ' Redimpresserving finalparallelfeatureset at this index to k
                    ReDim Preserve FinalParallelFeatureSet(FeatureIndex).FeatureIndex(k - 1)

                    ' Finding the next open edge to start a connected feature
                    For j = 0 To ParallelFeatureSet(i).FeatureIndex.Length - 1
                        ' Finds the first member not yet placed in a piece, which seeds the next
                        ' piece. If none is found, j ends at the group length and the Do loop
                        ' finishes the group.
                        If ParallelFeatureSet(i).Tag(j) = 0 Then
                            EdgeIndex = j
                            FeatureIndex += 1
                            k = 0
                            Exit For
                        End If
                    Next j
                End With
            Loop Until j > ParallelFeatureSet(i).FeatureIndex.Length - 1
            ' After a group, FeatureIndex still points at its last piece, so it moves to the next
            ' free slot. Example: group {3, 7, 9}, where only 3 and 7 share an edge, gives pieces
            ' {3, 7} and {9} and leaves FeatureIndex = 2.
            FeatureIndex += 1
            k = 0

        Next i

        ' FeatureIndex now equals the number of pieces written, so the result keeps exactly those.
        ReDim Preserve FinalParallelFeatureSet(FeatureIndex - 1)

        EdgeToCheck = Nothing
        SourceFeature = Nothing
        SourceFeaturePFIndex = Nothing
        AlreadyChecked = Nothing
        TempIndex = Nothing

        Return FinalParallelFeatureSet
    End Function

    ''' <summary>
    ''' Same flood fill and result layout as FindConnectedFeatures_ORIG. Here each piece starts
    ''' small and grows by 100 slots on demand, and a neighbor flags its own group position as
    ''' visited.
    ''' </summary>
    Private Function FindConnectedFeatures(ByRef ParallelFeatureSet() As ParallelFeatures, ByVal BodyIndex As Integer) As ParallelFeatures()

        Dim EdgeToCheck() As Integer
        Dim SourceFeature() As Integer
        Dim SourceFeaturePFIndex() As Integer
        Dim AlreadyChecked() As Integer
        Dim NeighborFeature As Integer
        Dim EdgeIndex As Integer
        Dim FeatureIndex As Integer
        Dim SourceIndex As Integer
        Dim TempSource As Integer
        Dim SourceDone As Boolean
        Dim NewEdge As Boolean
        Dim i, j, k, n, Temp As Integer
        Dim TempIndex() As Integer

        Dim NumberOfEdges As Integer = 0

        AssociateEdges()

        For i = 0 To ParallelFeatureSet.Length - 1
            ReDim ParallelFeatureSet(i).Tag(ParallelFeatureSet(i).FeatureIndex.Length - 1)
            NumberOfEdges += ParallelFeatureSet(i).FeatureIndex.Length
        Next i
        ReDim EdgeToCheck(NumberOfEdges)
        Dim FinalParallelFeatureSet(NumberOfEdges) As ParallelFeatures
        ' The initial piece capacity grows slowly with the member total: 25,000 members give 25000
        ' \ 10000 + 10 = 12 slots.
        Dim ChuckSize As Integer = NumberOfEdges \ 10000 + 10
        For i = 0 To FinalParallelFeatureSet.Length - 1
            FinalParallelFeatureSet(i) = New ParallelFeatures(ChuckSize)
        Next i

        For i = 0 To ParallelFeatureSet.Length - 1
            EdgeIndex = 0
            ReDim TempIndex(ParallelFeatureSet(i).FeatureIndex.Length + 100)
            For j = 0 To ParallelFeatureSet(i).FeatureIndex.Length - 1
                Temp = ParallelFeatureSet(i).FeatureIndex(j)
                If Temp > TempIndex.Length - 1 Then ReDim Preserve TempIndex(Temp + 1000)
                TempIndex(Temp) = j
            Next j

            SourceDone = False

            Do
                ' The queue buffers are rebuilt for every piece, so AlreadyChecked and the zero
                ' end markers start fresh.
                ReDim EdgeToCheck((ParallelFeatureSet(i).FeatureIndex.Length * 4) - 1)
                ReDim SourceFeature(EdgeToCheck.Length - 1)
                ReDim AlreadyChecked(EdgeToCheck.Length - 1)
                ReDim SourceFeaturePFIndex(EdgeToCheck.Length - 1)
                SourceIndex = 0

                With ParallelFeatureSet(i)
                    For j = 0 To Bodies(BodyIndex).Feature(.FeatureIndex(EdgeIndex)).Edge.Length - 1
                        EdgeToCheck(SourceIndex) = Bodies(BodyIndex).Feature(.FeatureIndex(EdgeIndex)).Edge(j)
                        SourceFeature(SourceIndex) = .FeatureIndex(EdgeIndex)
                        SourceFeaturePFIndex(SourceIndex) = EdgeIndex
                        SourceIndex += 1
                    Next j

                    ' this the source featuere is now the feature current in the Final hash

                    If k > FinalParallelFeatureSet(FeatureIndex).FeatureIndex.Length - 1 Then
                        ' Grows the current piece to 100 slots past k once k reaches its end; the
                        ' new slots are 0, so the feature-0 exception below still applies.
                        ReDim Preserve FinalParallelFeatureSet(FeatureIndex).FeatureIndex(k + 100)
                    End If
                    If FinalParallelFeatureSet(FeatureIndex) Is Nothing Then FinalParallelFeatureSet(FeatureIndex) = New ParallelFeatures
                    FinalParallelFeatureSet(FeatureIndex).FeatureIndex(k) = .FeatureIndex(EdgeIndex)
                    k += 1
                    .Tag(EdgeIndex) = 1

                    Do
                        NewEdge = False
                        For j = 0 To EdgeToCheck.Length - 1
                            'See if any of the edges in the first parallel surface share the edge in question.if so add the other feature to the current parallel features
                            If EdgeToCheck(j) = 0 And j < EdgeToCheck.Length - 1 AndAlso EdgeToCheck(j + 1) = 0 Then
                                ' new feautures done 
                                NewEdge = False
                                Exit Do
                            End If
                            If AlreadyChecked(j) <> 1 Then

                                With Edges(EdgeToCheck(j))
                                    If .AssocFeats.Count > 1 Then
                                        TempSource = .AssocFeats(0)
                                        Temp = .AssocFeats(1)
                                    ElseIf .AssocFeats.Count = 1 Then
                                        TempSource = .AssocFeats(0)
                                        Temp = -1
                                    Else
                                        TempSource = -1
                                        Temp = -1
                                    End If
                                End With

                                If TempSource = SourceFeature(j) Then
                                    NeighborFeature = Temp
                                Else
                                    NeighborFeature = TempSource
                                End If

                                If ParallelFeatureSet(i).FeatureIndex.Contains(NeighborFeature) Then

                                    'Adding other featureI   ndex's to the list.
                                    NewEdge = True
                                    AlreadyChecked(j) += 1
                                    With ParallelFeatureSet(i)
                                        For Index = 0 To Bodies(BodyIndex).Feature(NeighborFeature).Edge.Length - 1
                                            Temp = Bodies(BodyIndex).Feature(NeighborFeature).Edge(Index)
                                            If Not EdgeToCheck.Contains(Temp) Then
                                                EdgeToCheck(SourceIndex) = Temp

                                                n = TempIndex(NeighborFeature)
                                                SourceFeature(SourceIndex) = .FeatureIndex(n)
                                                SourceFeaturePFIndex(SourceIndex) = n
                                                SourceIndex += 1
                                            End If
                                        Next
                                        If NeighborFeature = 0 Then
                                            NeighborFeature = NeighborFeature
                                        End If
                                        If Not FinalParallelFeatureSet(FeatureIndex).FeatureIndex.Contains(NeighborFeature) OrElse (NeighborFeature = 0 AndAlso SourceDone = False) Then
                                            If k > FinalParallelFeatureSet(FeatureIndex).FeatureIndex.Length - 1 Then ReDim Preserve FinalParallelFeatureSet(FeatureIndex).FeatureIndex(k + 100)
                                            If FinalParallelFeatureSet(FeatureIndex) Is Nothing Then FinalParallelFeatureSet(FeatureIndex) = New ParallelFeatures
                                            FinalParallelFeatureSet(FeatureIndex).FeatureIndex(k) = NeighborFeature
                                            k += 1
                                            If NeighborFeature = 0 Then SourceDone = True
                                        End If
                                        ' TempIndex turns the neighbor's feature number into its
                                        ' group position, so exactly that neighbor is flagged and
                                        ' will not seed another piece.
                                        .Tag(TempIndex(NeighborFeature)) = 1
                                    End With
                                End If
                            End If
                        Next j
                    Loop Until NewEdge = False
                    ' Redimpresserving finalparallelfeatureset at this index to k
                    ReDim Preserve FinalParallelFeatureSet(FeatureIndex).FeatureIndex(k - 1)

                    ' Finding the next open edge to start a connected feature
                    For j = 0 To ParallelFeatureSet(i).FeatureIndex.Length - 1
                        If ParallelFeatureSet(i).Tag(j) = 0 Then
                            EdgeIndex = j
                            FeatureIndex += 1
                            k = 0
                            Exit For
                        End If
                    Next j
                End With
            Loop Until j > ParallelFeatureSet(i).FeatureIndex.Length - 1
            FeatureIndex += 1
            k = 0

        Next i

        ReDim Preserve FinalParallelFeatureSet(FeatureIndex - 1)

        EdgeToCheck = Nothing
        SourceFeature = Nothing
        SourceFeaturePFIndex = Nothing
        AlreadyChecked = Nothing
        TempIndex = Nothing

        Return FinalParallelFeatureSet
    End Function

    ''' <summary>
    ''' Merges each piece into one FeatureGeom. Its edges, edge flips and edge-use flags are the
    ''' members' lists concatenated in member order, and Area is the sum of member areas. Color,
    ''' Name, Normal, Tag and Type are overwritten by each member in turn, so the last member's
    ''' values remain.
    ''' </summary>
    Private Function ConnectedFeaturesToFeatures(ByRef FeatureSet() As ParallelFeatures, ByVal BodyIndex As Integer) As FeatureGeom()

        Dim Index As Integer
        Dim TempInt As Integer
        Dim i As Integer
        Dim ConnectedFeature(FeatureSet.Length - 1) As FeatureGeom

        For i = 0 To ConnectedFeature.Length - 1
            ConnectedFeature(i) = New FeatureGeom
            ' Sized for three edges per member; slots not filled by members with fewer edges
            ' remain 0 and False. Example: a piece of two triangles gets six slots.
            ConnectedFeature(i).Edge = New Integer(FeatureSet(i).FeatureIndex.Length * 3 - 1) {}
            ConnectedFeature(i).EdgeFlip = New Boolean(FeatureSet(i).FeatureIndex.Length * 3 - 1) {}
            ConnectedFeature(i).EdgeUse = New Boolean(FeatureSet(i).FeatureIndex.Length * 3 - 1) {}
        Next i

        For i = 0 To FeatureSet.Length - 1
            Index = 0
            For j = 0 To FeatureSet(i).FeatureIndex.Length - 1
                With Bodies(BodyIndex).Feature(FeatureSet(i).FeatureIndex(j))
                    For k = 0 To .Edge.Length - 1
                        ConnectedFeature(i).Edge(Index) = .Edge(k)
                        ConnectedFeature(i).EdgeFlip(Index) = .EdgeFlip(k)
                        ConnectedFeature(i).EdgeUse(Index) = .EdgeUse(k)
                        ' Index runs across all members of the piece, so each member's edges
                        ' follow directly after the previous member's.
                        Index = Index + 1
                    Next k
                    ConnectedFeature(i).Area += .Area
                    ConnectedFeature(i).Color = .Color
                    ConnectedFeature(i).Name = .Name
                    ConnectedFeature(i).Normal = .Normal
                    ConnectedFeature(i).Tag = .Tag
                    ConnectedFeature(i).Type = .Type

                End With
            Next j
        Next i

        Return ConnectedFeature
    End Function

    ''' <summary>
    ''' For each merged feature, separates edges that occur once in its edge list, which are kept as
    ''' its outline, from repeated edges, which are switched off in the shared Edges array. Returns
    ''' one ParallelFeatures per merged feature with more than one outline edge. In each result,
    ''' FeatureIndex holds edge numbers and Tag holds the merged feature's position in FeatureSet.
    ''' </summary>
    Private Function FindInnerVoids(ByRef FeatureSet() As FeatureGeom, ByVal BodyIndex As Integer) As ParallelFeatures()
        Dim EdgeToCheck() As String
        Dim Temp As Integer
        Dim j As Integer
        Dim k As Integer
        Dim RemoveEdge As String
        Dim InnerVoids() As ParallelFeatures = New ParallelFeatures(FeatureSet.Length - 1) {}

        For j = 0 To InnerVoids.Length - 1
            InnerVoids(j) = New ParallelFeatures
        Next j

        For i = 0 To FeatureSet.Length - 1
            Dim flipWrk As Dictionary(Of Integer, Boolean) = New Dictionary(Of Integer, Boolean)
            Dim InnerFeatureStack As List(Of Integer) = New List(Of Integer)
            With FeatureSet(i)
                For j = 0 To .Edge.Length - 1
                    Temp = .Edge(j)
                    ' A first sighting stores True, and any repeat sets False for good, so only
                    ' edges seen exactly once stay True. Example: edges {10, 11, 12, 12, 13, 14}
                    ' leave 12 False and 10, 11, 13 and 14 True.
                    If flipWrk.ContainsKey(Temp) = False Then
                        flipWrk.Add(Temp, True)
                    Else
                        flipWrk.Item(Temp) = False
                    End If
                Next j
            End With

            ' Outline edge order follows the dictionary's enumeration, not the numeric order of
            ' the edges.
            For Each Edge As KeyValuePair(Of Integer, Boolean) In flipWrk
                If Edge.Value = True Then
                    InnerFeatureStack.Add(Edge.Key)
                Else
                    ' These flags are written to the shared Edges entries, so any later code
                    ' reading UseEdge or isInternalEdge sees the change.
                    Edges(Edge.Key).UseEdge = False
                    Edges(Edge.Key).isInternalEdge = True
                End If
            Next

            If Edges.Length > 8215 Then
                'When Debugging Change to non zero
                If Edges(8215).UseEdge = True Then
                End If
            End If

            InnerVoids(i).FeatureIndex = InnerFeatureStack.ToArray()
            ' Tag records which FeatureSet entry the outline came from, because entries are
            ' dropped below and positions shift.
            InnerVoids(i).Tag = New Integer() {i}

        Next i

        Dim numInnerFeauture As Integer = 0
        ' find the number of little inner features
        For i = 0 To InnerVoids.Length - 1
            ' Entries with zero or one outline edge are left out.
            If InnerVoids(i).FeatureIndex.Length > 1 Then
                numInnerFeauture = numInnerFeauture + 1
            End If
        Next

        ' When no entry qualifies, the bound is -1, which in VB makes an empty array rather than
        ' an error.
        Dim realInnerVoids(numInnerFeauture - 1) As ParallelFeatures

        numInnerFeauture = 0
        ' find the number of little inner features
        For i = 0 To InnerVoids.Length - 1
            If InnerVoids(i).FeatureIndex.Length > 1 Then
                ' Kept entries stay in their original relative order.
                realInnerVoids(numInnerFeauture) = New ParallelFeatures(InnerVoids(i))
                numInnerFeauture = numInnerFeauture + 1
            End If
        Next

        InnerVoids = realInnerVoids

        Return InnerVoids
    End Function

    ''' <summary>
    ''' Does the same outline split by sorting: edge numbers become seven-digit strings, sorted so
    ''' repeats sit together, and a pairwise scan separates doubled edges from single ones. Each
    ''' merged feature needs at least two edges, since the last-element check reads index Length -
    ''' 2.
    ''' </summary>
    Private Function FindInnerVoids_ORIG(ByRef FeatureSet() As FeatureGeom, ByVal BodyIndex As Integer) As ParallelFeatures()
        Dim EdgeToCheck() As String
        Dim Temp As Integer
        Dim j As Integer
        Dim k As Integer
        Dim RemoveEdge As String
        Dim InnerVoids() As ParallelFeatures = New ParallelFeatures(FeatureSet.Length - 1) {}

        For j = 0 To InnerVoids.Length - 1
            ' Pre-sized to the feature's edge count, the most outline edges it can have, and
            ' trimmed to Temp after the scan.
            InnerVoids(j) = New ParallelFeatures((FeatureSet(j).Edge.Length - 1), 0)
        Next j

        For i = 0 To FeatureSet.Length - 1
            With FeatureSet(i)
                ReDim EdgeToCheck(.Edge.Length - 1)
                j = 0
                For k = 0 To .Edge.Length - 1
                    ' &= onto the new Nothing element yields just the formatted number, e.g. edge
                    ' 123 becomes "0000123"; the fixed width makes equal edge numbers give equal
                    ' strings.
                    EdgeToCheck(j) &= Format(.Edge(k), "0000000")
                    j += 1
                Next k
            End With
            Dim cmpStr As modCompare.StringComparer = New modCompare.StringComparer
            cmpStr.SearchGroupSize = New Integer() {7}
            Array.Sort(EdgeToCheck, cmpStr)

            Temp = 0
            ' Walks adjacent pairs; on a match j is bumped so the For step passes both copies, and
            ' the edge is switched off in Edges. Example: sorted {10, 11, 12, 12, 13} keeps 10 and
            ' 11, consumes both 12s, and leaves 13 for the check after the loop.
            For j = 0 To EdgeToCheck.Length - 2
                RemoveEdge = EdgeToCheck(j)
                If EdgeToCheck(j + 1) = RemoveEdge Then
                    j += 1
                    Edges(CInt(RemoveEdge)).UseEdge = False
                    Edges(CInt(RemoveEdge)).isInternalEdge = True
                Else
                    InnerVoids(i).FeatureIndex(Temp) = CInt(RemoveEdge)
                    Temp = Temp + 1
                End If
            Next j
            ' The loop never records the last element on its own, so it is decided here by
            ' comparing it with the one before. If that pair was already consumed inside the loop,
            ' the edge is just switched off again.
            If EdgeToCheck(EdgeToCheck.Length - 1) = EdgeToCheck(EdgeToCheck.Length - 2) Then
                Edges(CInt(EdgeToCheck(EdgeToCheck.Length - 1))).UseEdge = False
            Else
                InnerVoids(i).FeatureIndex(Temp) = CInt(EdgeToCheck(EdgeToCheck.Length - 1))
                Temp = Temp + 1
            End If
            ' Trims the list to the Temp outline edges found; with none, the bound -1 gives an
            ' empty list, which the filter below drops.
            ReDim Preserve InnerVoids(i).FeatureIndex(Temp - 1)
            InnerVoids(i).Tag(0) = i

        Next i

        Dim numInnerFeauture As Integer = 0
        ' find the number of little inner features
        For i = 0 To InnerVoids.Length - 1
            If InnerVoids(i).FeatureIndex.Length > 1 Then
                numInnerFeauture = numInnerFeauture + 1
            End If
        Next

        Dim realInnerVoids(numInnerFeauture - 1) As ParallelFeatures

        numInnerFeauture = 0
        ' find the number of little inner features
        For i = 0 To InnerVoids.Length - 1
            If InnerVoids(i).FeatureIndex.Length > 1 Then
                realInnerVoids(numInnerFeauture) = New ParallelFeatures(InnerVoids(i))
                numInnerFeauture = numInnerFeauture + 1
            End If
        Next

        InnerVoids = realInnerVoids

        EdgeToCheck = Nothing
        Return InnerVoids
    End Function
End Class

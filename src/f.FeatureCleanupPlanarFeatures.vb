Option Compare Text

#Region "Imports"

Imports System
Imports System.Drawing.Color
Imports System.Math
Imports System.Globalization.CultureInfo
Imports System.Globalization.NumberFormatInfo
Imports System.Windows.Media.Media3D
Imports InStep.eventArguments3D

Imports InStep.eventArgs
Imports InStep.Triangulation
Imports HelixToolkit
Imports HelixToolkit.Wpf
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Controls

Imports InStep.View3DPanel

Imports InStep.GraphicObjects
Imports InStep.Primitives3D
Imports System.Windows.Media

#End Region

Partial Public Class f
    Inherits System.Windows.Window


#Region "local Handling for Command line options"

    Private _CLcmd As commandLine


#End Region
#Region "Legacy Feature Finder Code"
    ' Legacy feature finder OK ... but different from new code
    '    this does not flip edge direction when changing from face
    '    to face in a feature.


    Private Function SortConnectedEdges_CUR(ByVal StringArray() As String, Optional ByVal RemoveDuplicates As Boolean = True) As String()
        'CUR = Compteur à Rebours = Countdown 
        'idea: append faces at the beginning and at the end alternatively from the components of the face to be searched for:
        'EG 10,01,33 , 23,33,44, 54,44,66 + front 23,54 -> 00,54,23 , 23,54,00 
        Dim FinalEdgeList As New ArrayList
        Dim EL(StringArray.Length - 1) As String
        Dim i, FirstEdge As Int32
        Dim j, k, j2 As Int32
        Dim NoFailure As Boolean = False
        Dim Failure As Boolean = False

        Dim BeginSearch As Int32 'first search value
        Dim NewEdge As Int32 'new edge to be searched for
        Dim index As Int32 'remembers edge position
        Dim UtilityEdgeList As ArrayList
        Dim UtilityEdgeList2 As ArrayList
        Dim Terminator As Int32


        i = 0

        ' StringArray must not be empty. Each entry holds four 7-character integer fields at
        ' positions 1, 8, 15 and 22. The first two are the link values used for chaining, and only
        ' the last two are output. Example: characters "0000012" at 15 and "0000034" at 22 yield
        ' "12,34".
        FinalEdgeList.Add(CInt(Mid(StringArray(0), 15, 7)).ToString + "," + CInt(Mid(StringArray(0), 22, 7)).ToString)

        UtilityEdgeList = New ArrayList

        'copy remaining list items into the UtilityEdgeList
        For j2 = 0 To StringArray.Length - 1
            UtilityEdgeList.Add(StringArray(j2))
        Next

        'count restart attempts
        For Terminator = 0 To 1

            'search value
            FinalEdgeList.Clear()
            FinalEdgeList.Add(CInt(Mid(UtilityEdgeList(0).ToString, 15, 7)).ToString + "," + CInt(Mid(UtilityEdgeList(0).ToString, 22, 7)).ToString)
            BeginSearch = Mid(UtilityEdgeList(0).ToString, 8, 7)

            'search loop
            Do
                i = i + 1
                '1. back
                NoFailure = False

                For k = 0 To UtilityEdgeList.Count - 1
                    ' An entry follows when its field at 1 equals the field at 8 of the last entry
                    ' added. Found entries stay in the list, so each scan takes the first match in
                    ' list order.
                    If CInt(Mid(UtilityEdgeList(k).ToString, 1, 7)) = BeginSearch Then
                        'found!!!
                        FinalEdgeList.Add(CInt(Mid(UtilityEdgeList(k).ToString, 15, 7)).ToString + "," + CInt(Mid(UtilityEdgeList(k).ToString, 22, 7)).ToString)

                        BeginSearch = Mid(UtilityEdgeList(k).ToString, 8, 7)
                        NewEdge = k
                        NoFailure = True

                        Exit For
                    End If
                Next
            Loop Until FinalEdgeList.Count = StringArray.Length OrElse NoFailure = False

            Failure = False
            'forward
            If FinalEdgeList.Count = StringArray.Length Then
                ' Failure is set True when the chain is complete. Its only effect is to end the
                ' restart loop.
                Failure = True
                Exit For
            End If

            If Failure = False Then

                'reverse
                'search again but this time in the reverse:
                i = 0
                FinalEdgeList.Clear()
                FinalEdgeList.Add(CInt(Mid(StringArray(0), 15, 7)).ToString + "," + CInt(Mid(StringArray(0), 22, 7)).ToString)

                FirstEdge = Mid(StringArray(0), 1, 7)

                'search loop
                Do
                    i = i + 1
                    '1. back
                    NoFailure = False

                    For k = 0 To UtilityEdgeList.Count - 1

                        ' The reverse search restarts from StringArray(0) and chains the other
                        ' way. It matches the field at 8 against the field at 1 of the last entry
                        ' added.
                        If CInt(Mid(UtilityEdgeList(k).ToString, 8, 7)) = FirstEdge Then
                            'found!!!
                            FinalEdgeList.Add(CInt(Mid(UtilityEdgeList(k).ToString, 15, 7)).ToString + "," + CInt(Mid(UtilityEdgeList(k).ToString, 22, 7)).ToString)
                            FirstEdge = Mid(UtilityEdgeList(k).ToString, 1, 7)
                            index = k
                            NoFailure = True

                            Exit For
                        End If
                    Next
                Loop Until FinalEdgeList.Count = StringArray.Length OrElse NoFailure = False

            End If

            If FinalEdgeList.Count = StringArray.Length Then
                Failure = True
                Exit For 'nothing left to do...
            End If

            If Failure Then Exit For

            'if we've reached this point, then we have not been able to organise the the strings properly...
            'so...
            UtilityEdgeList2 = New ArrayList

            ' The reverse search's last match goes first and the back search's last match goes
            ' last. Because each scan takes the first match, the second pass can follow different
            ' entries. Terminator allows only two passes.
            UtilityEdgeList2.Add(UtilityEdgeList(index))

            For j2 = 0 To UtilityEdgeList.Count - 1
                If j2 <> index AndAlso j2 <> NewEdge Then
                    UtilityEdgeList2.Add(UtilityEdgeList(j2))
                End If
            Next

            UtilityEdgeList2.Add(UtilityEdgeList(NewEdge))

            'output to utility edgelist for next search cycle
            UtilityEdgeList.Clear()

            UtilityEdgeList = UtilityEdgeList2
            UtilityEdgeList2 = Nothing

        Next

        ' FinalEdgeList always holds at least the first entry, so EL is never empty.
        ReDim EL(FinalEdgeList.Count - 1)

        For j = 0 To FinalEdgeList.Count - 1

            EL(j) = CStr(FinalEdgeList(j))

        Next

        ' This is reported only after both passes, and EL still holds the partial chain.
        If FinalEdgeList.Count <> StringArray.Length Then
            StatusUpdate(LANG.Translate("Missmatch in Edge Connectivity Detected. Please report issue together with geometry to", " support@vendor.example"), True)
        End If

        'Remove Duplicates
        'Method 1: create a new array list ArrayList ..

        If RemoveDuplicates Then
            Dim arrListChar() As Char = {","c}
            Dim utilarr() As String
            Dim arrListData As New ArrayList
            FinalEdgeList.Clear()
            Dim uBound = EL.Length - 1
            For j = 0 To uBound
                utilarr = EL(j).Split(arrListChar)
                ' The first entry for each first value is kept; later ones are dropped even if
                ' their second value differs. Example: "5,7" followed by "5,9" keeps only "5,7".
                If Not FinalEdgeList.Contains(utilarr(0)) Then
                    FinalEdgeList.Add(utilarr(0))
                    arrListData.Add(utilarr(1))
                End If
            Next

            ReDim EL(FinalEdgeList.Count - 1)

            uBound = FinalEdgeList.Count - 1
            For j = 0 To uBound
                EL(j) = CStr(FinalEdgeList(j)) + "," + CStr(arrListData(j))
            Next

        End If
        SortConnectedEdges_CUR = EL

    End Function
#End Region

#Region "Edge Use Settings"

    'this method will reset the use of each edge to use only edges from
    'the body to be displayed and skip suppressed bodies...
    Private Sub UpdateEdgeUse()

        Dim i, j, k As Int32

        ' An edge shared by a suppressed body and a shown body keeps the value set by whichever
        ' body comes later in Bodies.
        For i = 0 To Bodies.Length - 1
            If BodiesDisplay(i).Representation = "SUPPRESSED" Then
                For j = 0 To Bodies(i).Feature.Length - 1
                    For k = 0 To Bodies(i).Feature(j).Edge.Length - 1
                        Edges(Bodies(i).Feature(j).Edge(k)).UseEdge = False
                    Next
                Next
            Else
                For j = 0 To Bodies(i).Feature.Length - 1
                    For k = 0 To Bodies(i).Feature(j).Edge.Length - 1
                        'false only if it's an internal edge
                        If Not Edges(Bodies(i).Feature(j).Edge(k)).isInternalEdge Then
                            Edges(Bodies(i).Feature(j).Edge(k)).UseEdge = True
                        Else
                            Edges(Bodies(i).Feature(j).Edge(k)).UseEdge = False
                        End If
                    Next
                Next
            End If
        Next

    End Sub
#End Region

#Region "RemoveDuplicates"

    Private Sub RemoveDuplicates(ByRef Array() As Int32)

        Dim SortedArray(Array.Length - 1) As Int32
        ' SortedArray now refers to the caller's array, not a copy. The sort therefore reorders
        ' Array itself, and the allocation above is discarded. Compacting in place works because j
        ' never passes i. Example: {3,1,3,2} becomes {1,2,3}.
        SortedArray = Array
        Dim i As Int32
        Dim current As Int32
        Dim j As Int32
        System.Array.Sort(SortedArray)

        ' An empty Array fails here, so at least one element is required.
        current = SortedArray(0)
        Array(0) = SortedArray(0)
        For i = 1 To SortedArray.Length - 1
            If SortedArray(i) <> current Then
                j = j + 1
                Array(j) = SortedArray(i)
                current = SortedArray(i)
            End If
        Next

        SortedArray = Nothing
        ReDim Preserve Array(j)
    End Sub
    Private Sub RemoveDuplicates(ByRef Array() As Int32, ByRef LinkedArray() As Boolean, ByRef LinkedArray2() As Boolean)

        Dim SortedArray(Array.Length - 1) As Int32
        Dim SortedLinkedArray(LinkedArray.Length - 1) As Boolean
        Dim SortedLinkedArray2(LinkedArray2.Length - 1) As Boolean
        ' These three assignments refer to the caller's arrays; nothing is copied.
        SortedArray = Array
        SortedLinkedArray = LinkedArray
        SortedLinkedArray2 = LinkedArray2

        Dim i As Int32
        Dim current As Int32
        Dim j As Int32
        Dim KeyCopy() As Int32 = CType(SortedArray.Clone(), Int32())
        System.Array.Sort(KeyCopy, SortedLinkedArray)
        System.Array.Sort(SortedArray, SortedLinkedArray2)


        current = SortedArray(0)
        Array(0) = SortedArray(0)
        For i = 1 To SortedArray.Length - 1
            If SortedArray(i) <> current Then
                j = j + 1
                Array(j) = SortedArray(i)
                LinkedArray(j) = SortedLinkedArray(i)
                LinkedArray2(j) = SortedLinkedArray2(i)
                current = SortedArray(i)
            End If
        Next

        SortedArray = Nothing
        ' All three arrays are cut to j + 1 entries, which is the number of distinct values in
        ' Array.
        ReDim Preserve Array(j)
        ReDim Preserve LinkedArray(j)
        ReDim Preserve LinkedArray2(j)
    End Sub
    Private Sub RemoveDuplicates(ByRef Array() As String, ByVal FStart As Int32, ByVal FEnd As Int32)

        Dim SortedArray(Array.Length - 1) As String
        SortedArray = Array

        Dim sc As New StringFieldComparer
        sc.FieldStart = FStart
        sc.FieldEnd = FEnd
        System.Array.Sort(SortedArray, sc)

        Dim i As Int32
        Dim current As String
        Dim j As Int32

        ' The key is the FEnd - FStart characters starting at FStart, so the character at FEnd is
        ' not part of it.
        current = Mid(SortedArray(0), FStart, FEnd - FStart)
        Array(0) = SortedArray(0)
        For i = 1 To SortedArray.Length - 1
            ' Under Option Compare Text this = ignores case, so keys that differ only in letter
            ' case count as duplicates.
            If Not (Mid(SortedArray(i), FStart, FEnd - FStart) = current) Then
                j = j + 1
                Array(j) = SortedArray(i)
                current = Mid(SortedArray(i), FStart, FEnd - FStart)
            End If
        Next

        ReDim Preserve Array(j)
        SortedArray = Nothing
    End Sub

#End Region

#Region "Solid Settings"

    'Update Solid Classifications
    Private Function VertexUseCheck() As Int32
        Dim i, C As Int32

        For i = 0 To Vertices.Length - 1
            Vertices(i).VertUsed = False
        Next

        ' The count reflects UseEdge as last set, for example by UpdateEdgeUse. Vertices outside
        ' every used edge stay in the array but are not counted.
        For i = 0 To Edges.Length - 1
            If Edges(i).UseEdge = True Then
                Vertices(Edges(i).P(0)).VertUsed = True
                Vertices(Edges(i).P(1)).VertUsed = True
            End If
        Next

        C = 0
        For i = 0 To Vertices.Length - 1
            If Vertices(i).VertUsed = True Then C = C + 1
        Next

        Return C

    End Function

    'Function to find potentially degenerated features
    '   degenerates are those which will not calculate a proper normal. Normally due to
    '   geometric points being assigned the same location.
    '   Input:      Degenerates handles the actual string output
    '               RemoveDegenerates = flags if points deemed unnormalizable need to be removed
    '   Output:     array list with string: Bodynumber;FeatureNumber
    '               Int: Number of Degenerates found
    Private Function RemoveDegenerateFeatures(Optional ByRef Degenerates() As String = Nothing, Optional ByVal RemoveDegenerates As Boolean = True) As Int32

        Dim RxNewNumber As Int32 = 0
        Dim Verts(2) As Point3D
        Dim UL As New ArrayList ' UL = degenerate list
        Dim ul2 As String ' entry for a feature whose normal is NaN
        Dim i, j, k, l, n As Int32 'Counters

        ' This early return leaves Degenerates untouched.
        If Bodies Is Nothing Then Return 0
        For i = 0 To Bodies.Length - 1
            ' Under Option Compare Text this match ignores letter case.
            If BodiesDisplay(i).Representation <> "SUPPRESSED" Then
                'create temporary index array
                Dim indexlist(Bodies(i).Feature.Length - 1) As Int32

                'check for NaN normals:
                n = 0

                ' Object.Equals is used because Double.Equals treats NaN as equal to NaN, whereas
                ' a plain = comparison with Double.NaN is always False.
                For j = 0 To Bodies(i).Feature.Length - 1
                    'this test is very selective--normals are very rarely NaN, but they do occur
                    'a better test would have been comparing to the positive or negative of max
                    'value.  Doesn't seem to ever occur, anyway.  And, this works well.
                    If Object.Equals(Bodies(i).Feature(j).Normal.X, Double.NaN) OrElse _
                        Object.Equals(Bodies(i).Feature(j).Normal.Y, Double.NaN) OrElse _
                        Object.Equals(Bodies(i).Feature(j).Normal.Z, Double.NaN) Then
                        ul2 = CStr(i) + ";" + CStr(j)
                        UL.Add(ul2)

                        'add
                        indexlist(n) = j
                        n = n + 1
                    End If
                Next
                If n > 0 Then
                    ' Only the first degenerate feature of the body is located. Its points come
                    ' from its first edges, skipping any point equal to one already taken, so
                    ' Edge(1) and Edge(2) may be read.
                    ReDim Preserve indexlist(n - 1)

                    'if normals are NaN, try finding vertex indexes that might be problematic.
                    Verts(0) = Vertices(Edges(Bodies(i).Feature(indexlist(0)).Edge(0)).P(0)).Location
                    Verts(1) = Vertices(Edges(Bodies(i).Feature(indexlist(0)).Edge(0)).P(1)).Location
                    Verts(2) = Vertices(Edges(Bodies(i).Feature(indexlist(0)).Edge(1)).P(0)).Location
                    If Verts(2) = Verts(1) OrElse Verts(2) = Verts(0) Then
                        Verts(2) = Vertices(Edges(Bodies(i).Feature(indexlist(0)).Edge(1)).P(1)).Location
                        If Verts(2) = Verts(1) OrElse Verts(2) = Verts(0) Then
                            Verts(2) = Vertices(Edges(Bodies(i).Feature(indexlist(0)).Edge(2)).P(0)).Location
                            If Verts(2) = Verts(1) OrElse Verts(2) = Verts(0) Then
                                Verts(2) = Vertices(Edges(Bodies(i).Feature(indexlist(0)).Edge(2)).P(1)).Location
                            End If
                            ' Example: with (0,0,0), (2,0,0) and a coincident third point, the
                            ' third becomes (1,0,0), and the centroid reported below is (1,0,0).
                            If Verts(2) = Verts(1) OrElse Verts(2) = Verts(0) Then
                                Verts(2).X = (Verts(0).X + Verts(1).X) / 2
                                Verts(2).Y = (Verts(0).Y + Verts(1).Y) / 2
                                Verts(2).Z = (Verts(0).Z + Verts(1).Z) / 2
                            End If
                        End If
                    End If
                End If


                ' With RemoveDegenerates False, no feature is removed and l stays 0. The return
                ' value is then 0, and only Degenerates reports what was found.
                If RemoveDegenerates Then
                    Dim NewF(Bodies(i).Feature.Length - 1) As FeatureGeom
                    RxNewNumber = 0  'Current counter for new features

                    If n > 0 Then

                        For k = 0 To Bodies(i).Feature.Length - 1
                            If Not indexlist.Contains(k) Then
                                NewF(RxNewNumber) = Bodies(i).Feature(k)
                                RxNewNumber = RxNewNumber + 1
                            Else
                                ' l is not reset per body. It counts removed features across all
                                ' bodies and becomes the return value.
                                l = l + 1
                            End If

                        Next

                        ' If every feature was degenerate, RxNewNumber is 0 and the body is left
                        ' with a zero-length Feature array.
                        ReDim Preserve NewF(RxNewNumber - 1)
                        Bodies(i).Feature = NewF
                    End If

                    'set output to screen
                    If n > 0 Then
                        StatusUpdate(LANG.Translate("First degeneracy of Body", " ") + (i + 1).ToString + " " + LANG.Translate("near", " (") + CStr(Round((Verts(0).X + Verts(1).X + Verts(2).X) / 3, 3)) + "/" + CStr(Round((Verts(0).Y + Verts(1).Y + Verts(2).Y) / 3, 3)) + "/" + CStr(Round((Verts(0).Z + Verts(1).Z + Verts(2).Z) / 3, 3)) + ")", True)
                    End If

                End If

            End If
        Next

        'finally update the degenerates() list, if that was submitted as an argument
        'set the output of the function:
        ReDim Degenerates(UL.Count - 1)
        ' With no degenerates, the ReDim above yields a zero-length array rather than Nothing.
        ' Entries are "body;feature", both zero-based.
        For i = 0 To UL.Count - 1
            Degenerates(i) = CStr(UL(i))
        Next
        RemoveDegenerateFeatures = l

    End Function

    'Function will return false if the body is not considered valid
    'bodies that have unused edges are invalid, degenerates are considered invalid
    Private Function BodyContainsValidDataOnly() As Boolean()
        'first initialize with preset values:
        Dim Valid(Bodies.Length - 1) As Boolean
        Dim i, j, k, l As Int32
        For i = 0 To Valid.Length - 1
            Valid(i) = True
        Next

        'second associate the edges with the body
        AssociateEdges()

        'third find the degenerates if any:
        Dim Degens() As String = {}
        Dim sep() As Char = {";"c}
        Dim Deg() As String
        ' Passing False keeps this check read-only, so degenerate features are reported but not
        ' removed.
        RemoveDegenerateFeatures(Degens, False)

        If Degens IsNot Nothing Then
            If Degens.Length > 0 Then
                For i = 0 To Degens.Length - 1
                    Deg = Degens(i).Split(sep)
                    Valid(CInt(Deg(0))) = False
                Next
            End If
        End If

        'forth find missing edges

        Dim BodyEdgeUse(Edges.Length - 1) As Int32
        ' Unlike the degenerate search, this count includes suppressed bodies.
        For i = 0 To Bodies.Length - 1
            For j = 0 To Bodies(i).Feature.Length - 1
                For k = 0 To Bodies(i).Feature(j).Edge.Length - 1
                    l = Bodies(i).Feature(j).Edge(k)
                    If l > BodyEdgeUse.Length - 1 Then
                        ReDim Preserve BodyEdgeUse(l)
                    End If
                    ' In a closed body every edge is shared by exactly two features, so 2 is the
                    ' only valid count. An edge on an open boundary counts 1, and an edge that is
                    ' never referenced stays 0; either marks its body invalid.
                    BodyEdgeUse(l) += 1
                    If Edges(l).UseEdge = False Then
                        ' Edges with UseEdge False are set to 2 so that they do not invalidate the
                        ' body.
                        BodyEdgeUse(l) = 2 ' null edges are ok for validity
                    End If

                    If BodyEdgeUse(l) > 2 Then
                        l = l
                    End If
                Next
            Next
        Next

        Dim InEdgeList(Edges.Length - 1) As Boolean
        'now we search for edge use of 1 and then
        For i = 0 To InEdgeList.Length - 1
            InEdgeList(i) = True
        Next

        For i = 0 To BodyEdgeUse.Length - 1
            If BodyEdgeUse(i) <> 2 Then
                InEdgeList(i) = False
            End If
        Next

        'set body to invalid if edges are missing
        j = 0 'Used as the body index.
        For i = 0 To InEdgeList.Length - 1
            If InEdgeList(i) = False Then 'body true and edge false?

                ' AssocBody is set by the AssociateEdges call above, which must run before this
                ' loop.
                j = Edges(i).AssocBody
                ' AssocBody values outside the body range are ignored.
                If j < Valid.Length Then
                    Valid(j) = False
                End If

            End If
        Next


        'and return the array
        Return Valid

    End Function
#End Region

#Region "Find Parallel Features"

    'Determine features mathematically from the facets' normals
    Private Sub CreatePlanarFeatures(ByVal BodyNumber As Int32)
        If Bodies Is Nothing Then Exit Sub
        Dim m As Int32 = 0


        Dim BodyStart, BodyStop As Int32
        Dim PF(), ConnectedFeatures(), ivc(), stc() As ParallelFeatures
        Dim NewFeatures() As FeatureGeom
        Dim i, j As Int32
        'this sub works for a specific body or for all of the bodies.

        If BodyNumber = -1 Then
            'calculate for all bodies...
            BodyStart = 0
            ' BodyNumber -1 processes every body; any other value must be a valid body index.
            BodyStop = Bodies.Length - 1
        Else
            'calculate for only the specific body...
            BodyStart = BodyNumber
            BodyStop = BodyNumber
        End If
        'If there are multiple bodies, this will search for parallel features
        For i = BodyStart To BodyStop

            'tell the user what is happening
            If _CLcmd Is Nothing Then
                ' m holds a length derived from this message and is passed to the next
                ' StatusUpdate call, including the final call with an empty string.
                StatusUpdate(LANG.Translate("Body", " ") + (i + 1).ToString + "/" + CStr(Bodies.Length), False, m)
                m = Len((i + 1).ToString) + Len(Bodies.Length.ToString) + Len(LANG.Translate("Body", " /"))
            ElseIf _CLverbosity >= 1 Then
                _CLcmd.WriteLine(LANG.Translate("Body", " ") + (i + 1).ToString)
            End If

            'do not... search the bodies if they are tagged as suppressed
            If BodiesDisplay(i).Representation.ToUpper = "SUPPRESSED" Then
            Else
                'find the features in the body which have parallel features:
                PF = FindParallelFeatures(i)
                'and find all of the connected features:
                ConnectedFeatures = FindConnectedFeatures(PF, i)
                ' The feature array is replaced here, so FindInnerVoids must run afterwards. The
                ' Tag(0) values in stc index this new array.
                NewFeatures = ConnectedFeaturesToFeatures(ConnectedFeatures, i)
                Bodies(i).Feature = NewFeatures

                'locate internal loops and change the structure
                ivc = FindInnerVoids(Bodies(i).Feature, i)
                stc = SeparateEdgeLoops(ivc, i)

                For j = 0 To stc.Length - 1
                    Dim ft As Int32 = stc(j).Tag(0)
                    With Bodies(i).Feature(ft)
                        .FeatureHasVoids = True
                        Try
                            If .Holes Is Nothing Then
                                ReDim .Holes(0)
                                .Holes(0) = New HoleGeom
                            Else
                                ' Each separated loop adds one HoleGeom to its feature, and the
                                ' loop's FeatureIndex becomes that hole's edge list.
                                ReDim Preserve .Holes(.Holes.Length)
                                .Holes(.Holes.Length - 1) = New HoleGeom
                            End If
                        Catch ex As Exception
                            ReDim .Holes(0)
                        End Try

                        .Holes(.Holes.Length - 1).Edge = stc(j).FeatureIndex
                    End With
                Next

                ' Hole edge directions and marks are updated per body, once all of that body's
                ' holes are attached.
                UpdateHoleEdgeDirections(i)
                MarkHoleEdges()

            End If
        Next
        i = 0 : j = 0
        PF = Nothing
        ConnectedFeatures = Nothing
        ivc = Nothing
        NewFeatures = Nothing
        stc = Nothing
        If _CLcmd Is Nothing Then
            StatusUpdate("", False, m)
        End If

        ' Facet types are redefined once, after every requested body has been processed.
        RedefineFacetTypes()
    End Sub

    'first version finds the features that have parallel facets. 
    'this assumes that the feature must have at least 2 facets connected to be valid.
    Private Function FindParallelFeatures(ByVal BodyNumber As Int32) As ParallelFeatures()

        Dim Normals(Bodies(BodyNumber).Feature.Length - 1) As String

        Dim j As Int32
        Dim m As Int32

        'we need precision to start with, but in the end probably will be able to be less
        'strict with the 
        Dim nx, ny, nz As Double
        Dim nxs, nys, nzs As String
        Dim PrevNorm As String
        Dim Count As Int32
        Dim Currface As Int32
        Dim SearchGroup As Int32 = 15
        Dim UsedFacets() As IntegerArrayList
        ' There is at most one group per feature, so this size always suffices. The ReDim below
        ' trims it to Count + 1.
        ReDim UsedFacets(Bodies(BodyNumber).Feature.Length - 1)

        Dim cc As StringComparer
        Dim templist() As Int32
        'prepare a feature search by normals, don't even bother sorting flat features... they will be sorted by dimension with D1
        '
        'parallel features are really the core for feature detection.  This will be a significant portion of the work.

        '
        With Bodies(BodyNumber)
            For j = 0 To .Feature.Length - 1
                .Feature(j).Normal.Normalize()
                'normrounding is used to somewhat relax the stringency of the test
                '.... so a number like .707106 is rounded to .70710 to seek angles of 45 degrees.
                nx = Round(.Feature(j).Normal.X, 12)
                ny = Round(.Feature(j).Normal.Y, 12)
                nz = Round(.Feature(j).Normal.Z, 12)
                ' Every component string is exactly 15 characters, which is SearchGroup. Positives
                ' get 13 decimals, as in "0.7071067811870", whose last digit is always 0 after
                ' rounding to 12. Negatives get 12 decimals, as in "-1.000000000000", to make room
                ' for the sign. The grouping below depends on this 45-character key followed by
                ' the feature index.
                If nx >= 0 Then
                    nxs = Format(nx, "0.0000000000000")
                Else
                    nxs = Format(nx, "0.000000000000")
                End If
                If ny >= 0 Then
                    nys = Format(ny, "0.0000000000000")
                Else
                    nys = Format(ny, "0.000000000000")
                End If
                If nz >= 0 Then
                    nzs = Format(nz, "0.0000000000000")
                Else
                    nzs = Format(nz, "0.000000000000")
                End If
                'Fix
                If nz > -2 AndAlso nz < 2 Then
                    Normals(j) = nxs + nys + nzs + Format(j, "0000000")
                Else
                    Normals(j) = "-9.999999999999" + "-9.999999999999" + "-9.999999999999" + Format(j, "0000000")
                End If

            Next
        End With

        cc = New StringComparer
        cc.SearchGroupSize = {SearchGroup, SearchGroup, SearchGroup}
        Array.Sort(Normals, cc)
        Array.Reverse(Normals)

        ' The sentinel test below only applies from j = 1, so Normals(0) always opens group 0.
        ' Feature must not be empty.
        PrevNorm = Mid(Normals(0), 1, 3 * SearchGroup)
        ' Mid without a length reads to the end, so feature indices longer than seven digits still
        ' parse.
        Currface = Mid(Normals(0), (3 * SearchGroup) + 1)
        Count = 0 'reset!
        UsedFacets(Count) = New IntegerArrayList
        UsedFacets(Count).AL.Add(Currface)
        For j = 1 To Normals.Length - 1

            ' Only keys that are identical and adjacent after sorting join a group. Opposite
            ' normals differ in sign, so they land in separate groups.
            If Mid(Normals(j), 1, 3 * SearchGroup) = PrevNorm Then
                'That is to say that this facet is facing the same direction as the previous set of facets...
                Currface = Mid(Normals(j), (3 * SearchGroup) + 1)
                UsedFacets(Count).AL.Add(Currface)

                'facets without a valid normal are skipped
            ElseIf Mid(Normals(j), 1, 3 * SearchGroup) = "-9.999999999999-9.999999999999-9.999999999999" Then

            Else

                Count = Count + 1
                PrevNorm = Mid(Normals(j), 1, 3 * SearchGroup)
                Currface = Mid(Normals(j), (3 * SearchGroup) + 1)

                UsedFacets(Count) = New IntegerArrayList
                UsedFacets(Count).AL.Add(Currface)
            End If
        Next

        'we've used the first facet to determine the direction for this... there may be unused facets, and this extra code takes care of that.
        ReDim Preserve UsedFacets(Count)

        Dim pf(UsedFacets.Length - 1) As ParallelFeatures
        For j = 0 To UsedFacets.Length - 1
            With UsedFacets(j).AL

                pf(j) = New ParallelFeatures(.Count - 1)
                ReDim templist(.Count - 1)
                For m = 0 To .Count - 1
                    templist(m) = CInt(.Item(m))
                Next

                ' These are indices into the feature array as it stands before
                ' CreatePlanarFeatures replaces it.
                pf(j).FeatureIndex = templist

            End With
        Next

        Normals = Nothing
        UsedFacets = Nothing
        Return pf

    End Function
#End Region

End Class

' Turns the triangle list held in STL into the indexed mesh held in OBJ, merging corners that
' share a position into one vertex. STLtoOBJ first applies the degeneracy mode from CFG, which
' either drops zero-area facets and splits features or removes degenerate facets. It then snaps
' every corner to a grid, numbers each distinct snapped point once through a dictionary and points
' each facet at those numbers. Finally it clears STL and passes OBJ to QuadOBJtoTris and, unless
' disabled, RemoveMultiFacets. STLtoOBJ_OLD merges vertices instead by sorting fixed-width text
' keys of the coordinates and grouping equal neighbours, and Option Compare Text makes every
' string comparison here, the CFG mode checks included, ignore letter case.
Option Compare Text
Imports System
Imports System.IO
Imports System.IO.Compression
Imports System.Collections.Generic
Imports System.Collections
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D


Partial Public Class f
    Inherits Window

#Region "Variables"

#End Region

#Region "Form Events"
#End Region


    'in case specified, these names will be used throughout other output files
    'dictated by the file currently loaded 

    Private Sub GetFileIDNames(ByVal FileName As String)
        ' The name keeps its extension and the directory is stored separately; only the last
        ' dot-separated piece is later cut off for the base name.
        UseFileName = My.Computer.FileSystem.GetFileInfo(FileName).Name
        UsePath = My.Computer.FileSystem.GetFileInfo(FileName).DirectoryName
        If UseFileName IsNot Nothing Then
            ' Example: "part.v2.stl" splits into {"part","v2","stl"}, and the loop below rejoins
            ' all but the last piece, giving "part.v2"; a name with no dot keeps its single piece.
            Dim Temp() As String = UseFileName.Split(".")
            Dim f As Integer

            If Temp.Length = 1 Then
                UseFileBaseName = Temp(0)
            ElseIf Temp.Length = 0 Then
                UseFileBaseName = UseFileName
            Else
                UseFileBaseName = Temp(0)
                For f = 1 To Temp.Length - 2
                    UseFileBaseName &= "." & Temp(f)
                Next
            End If
        Else
            ' Fallback names used when no file name could be taken from the path.
            UseFileName = "Body"
            UseFileBaseName = "Body"
        End If
    End Sub

    ''' <summary>
    ''' Returns the removed degenerate point triples only in "nudge" mode; in every other mode the
    ''' result is Nothing, because RemovedSTLs is cleared before the nudge step.
    ''' </summary>
    Private Function STLtoOBJ(Optional ByVal UseRounding As Boolean = True) As ArrayList
        Dim RemovedSTLs As New ArrayList

        Dim DegenerateFacets As List(Of Point3D()) = New List(Of Point3D())
        Dim DegenerateFeatures As List(Of Point3D())

        Dim NumSplit As Integer = 0
        ' "auto" and "zeros" first drop zero-area facets from STL and split features at the
        ' returned collinear triples; "auto" then also splits at touching triangles.
        If CFG.CheckDegeneracy <> "no" Then
            If CFG.SplitTouchingFacets = "auto" OrElse
               CFG.SplitTouchingFacets = "zeros" Then
                DegenerateFacets = MarkColinearSTLs()
                NumSplit = SplitFeatures(DegenerateFacets)
            End If

            If CFG.SplitTouchingFacets = "auto" Then
                DegenerateFeatures = FindTouchingTriangles()
                ' FindTouchingTriangles may return Nothing, in which case no extra split is
                ' counted.
                If DegenerateFeatures IsNot Nothing Then
                    NumSplit += SplitFeatures(DegenerateFeatures)
                End If
            End If
        End If
        ' Clearing here means the earlier value is discarded and only the nudge branch below can
        ' supply a returned list.
        RemovedSTLs = Nothing
        If NumSplit > 0 Then StatusUpdate(LANG.Translate("Split", " ") + NumSplit.ToString + " " + LANG.Translate("Features"), True)

        If CFG.CheckDegeneracy <> "no" Then
            If CFG.SplitTouchingFacets = "nudge" Then
                ' Nudge mode removes degenerate facets from STL and returns their point triples to
                ' the caller instead of splitting anything.
                RemovedSTLs = RemoveDegenerateSTLs()
            End If
        End If


        'now create our structure
        Dim RoundConstant As Integer = CFG.RoundInputDecimals
        ' Grid spacing for merging vertices, 10 to the power of minus RoundInputDecimals, so 3
        ' gives 0.001; a set _CLtolerance replaces it just below.
        Dim VertexGrouping As Double = 1 / Math.Pow(10, RoundConstant)
        StatusUpdate(LANG.Translate("Importing Facets", "... "), False)

        Dim VertexLookup As Dictionary(Of Point3D, Integer) = New Dictionary(Of Point3D, Integer)
        ' Sized for three corners per facet, the most distinct vertices possible; it is trimmed to
        ' VertexCount after the scan.
        Dim TempVertex(STL.Length * 3 - 1) As Point3D
        Dim VertexCount As Integer = 0

        Dim P As Point3D 'declare one for use in our loop below.
        If _CLtolerance IsNot Nothing Then
            VertexGrouping = CDbl(_CLtolerance)
        End If
        'if we are rounding our input file - continue doing this
        If UseRounding = True Then

            For FacetCount = 0 To STL.Length - 1
                For FaceVertex = 0 To STL(FacetCount).P.Length - 1
                    With STL(FacetCount)
                        ' Each coordinate is snapped to the nearest grid step: with spacing 0.001,
                        ' X = 1.23456 becomes Math.Round(1234.56) * 0.001 = 1.235. Math.Round
                        ' rounds exact halves to the even neighbour.
                        P = New Point3D(Math.Round(.P(FaceVertex).X / VertexGrouping, 0) * VertexGrouping, Math.Round(.P(FaceVertex).Y / VertexGrouping, 0) * VertexGrouping, Math.Round(.P(FaceVertex).Z / VertexGrouping, 0) * VertexGrouping)
                        ' Only the snapped point is the key; the stored vertex is the original
                        ' unrounded corner of the first facet that reached that grid point, so
                        ' later corners merged into it lose their own coordinates.
                        If Not (VertexLookup.ContainsKey(P)) Then
                            VertexLookup(P) = VertexCount
                            TempVertex(VertexCount) = .P(FaceVertex)
                            VertexCount += 1
                        End If
                    End With
                Next
            Next

            'we're not rounding, just compare the unrounded values
        Else

            For FacetCount = 0 To STL.Length - 1
                For FaceVertex = 0 To STL(FacetCount).P.Length - 1
                    With STL(FacetCount)
                        ' Without rounding, corners merge only when all three coordinates are
                        ' exactly equal.
                        P = New Point3D(.P(FaceVertex).X, .P(FaceVertex).Y, .P(FaceVertex).Z)
                        If Not (VertexLookup.ContainsKey(P)) Then
                            VertexLookup(P) = VertexCount
                            TempVertex(VertexCount) = .P(FaceVertex)
                            VertexCount += 1
                        End If
                    End With
                Next
            Next
        End If

        'redmine 3189 - Reduce memory on compiling
        ReDim Preserve TempVertex(VertexCount - 1)

        'create the new OBJ file w our structure
        OBJ = New OBJBody

        ' Body(0) receives one facet per STL facet, in the same order, so FacetCount indexes both
        ' arrays alike.
        OBJ.Body(0) = New OBJFacet(STL.Length - 1, True, 2)


        'now add the facets.
        If UseRounding = True Then

            For FacetCount = 0 To STL.Length - 1
                For FaceVertex = 0 To STL(FacetCount).P.Length - 1
                    With OBJ.Body(0).Facet(FacetCount)

                        ' This must repeat the first pass's snapping exactly; any difference in
                        ' the formula would produce a key missing from VertexLookup and the lookup
                        ' would throw.
                        P = New Point3D(Math.Round(STL(FacetCount).P(FaceVertex).X / VertexGrouping, 0) * VertexGrouping, Math.Round(STL(FacetCount).P(FaceVertex).Y / VertexGrouping, 0) * VertexGrouping, Math.Round(STL(FacetCount).P(FaceVertex).Z / VertexGrouping, 0) * VertexGrouping)

                        .Vertices(FaceVertex) = VertexLookup(P)
                    End With
                Next
            Next

        Else

            For FacetCount = 0 To STL.Length - 1
                For FaceVertex = 0 To STL(FacetCount).P.Length - 1
                    With OBJ.Body(0).Facet(FacetCount)

                        P = New Point3D(STL(FacetCount).P(FaceVertex).X, STL(FacetCount).P(FaceVertex).Y, STL(FacetCount).P(FaceVertex).Z)

                        .Vertices(FaceVertex) = VertexLookup(P)
                    End With
                Next
            Next
        End If
        ' Hands the deduplicated vertex array, indexed by the numbers stored in the facets, to
        ' OBJ.
        OBJ.CloneVertices(TempVertex)


        ' One colour per vertex, every one light grey, sized from the vertex array just set.
        ReDim OBJ.Color(OBJ.Vertex.Length - 1)
        For f As Integer = 0 To OBJ.Color.Length - 1
            OBJ.Color(f) = Colors.LightGray
        Next
        ' STL is released here, so it must be loaded again before this conversion can run a second
        ' time.
        STL = Nothing

        'Now.. change our quads into triangles..
        StatusUpdate(LANG.Translate("Done"), True)

        ' Runs only after vertices, facets and colours are complete, as it works on the finished
        ' OBJ.
        QuadOBJtoTris()

        'Redmine 5828 
        If CFG.CheckOverlaps <> "no" Then
            ' Overlapping facets are removed unless CheckOverlaps is "no".
            RemoveMultiFacets()

        End If

        Return RemovedSTLs
    End Function

    ''' <summary>
    ''' Merges vertices by text sorting; when degeneracy checks are on it removes degenerate facets
    ''' first and returns their triples, otherwise it returns an empty list.
    ''' </summary>
    Private Function STLtoOBJ_OLD() As ArrayList

        'remove duplicates
        Dim RemovedSTLs As New ArrayList
        If CFG.CheckDegeneracy <> "no" Then
            RemovedSTLs = RemoveDegenerateSTLs()
        End If

        Dim RoundConstant As Integer = CFG.RoundInputDecimals


        'create our STL-analysies string format
        'note if the header is created with more or less decimal places than the list 
        'the list will not sort correctly, and we will have duplicate points
        ''NOTE - this is where we think we are having the duplicate point problem
        Dim PointTXT As String = "0."
        ' Patterns for fixed-width scientific text: with RoundInputDecimals = 2, 1.5 becomes
        ' "15.00E-01" under HeaderTXT and -1.5 becomes "-1.50E+00" under PointTXT, both 9
        ' characters, so the extra leading digit for non-negative values takes the place of the
        ' minus sign.
        Dim HeaderTXT As String = "00."
        Dim f As Integer
        ' With zero decimals the patterns drop the decimal point, giving "0E+00" and "00E+00".
        If RoundConstant = 0 Then
            PointTXT = "0"
            HeaderTXT = "00"
        End If
        For f = 0 To RoundConstant - 1
            PointTXT &= "0"
            HeaderTXT &= "0"
        Next
        PointTXT &= "E+00"
        HeaderTXT &= "E+00"

        Dim HeaderLength As Integer = HeaderTXT.Length


        'first create a list of our STL Facets-point values and a number
        Dim PointList(STL.Length * 3 - 1) As Point3D
        Dim ConsolidatedPoints(PointList.Length - 1) As Point3D
        Dim FacetGroups(STL.Length - 1) As FacetGroup
        Dim FacetCnt As Integer
        Dim Cnt As Integer
        Dim PntCnt As Integer
        StatusUpdate(LANG.Translate("Importing Facets", "... "), False)
        Dim timeToSort As System.Diagnostics.Stopwatch = New Stopwatch
        timeToSort.Start()
        For FacetCnt = 0 To FacetGroups.Length - 1
            ' Every facet is given exactly three corners and three colours.
            ReDim FacetGroups(FacetCnt).Vertices(2)
            ReDim FacetGroups(FacetCnt).Color(2)
        Next
        For FacetCnt = 0 To STL.Length - 1
            For Cnt = 0 To 2
                PointList(PntCnt) = STL(FacetCnt).P(Cnt)
                FacetGroups(FacetCnt).Vertices(Cnt) = PntCnt
                FacetGroups(FacetCnt).Color(Cnt) = STL(FacetCnt).Color(Cnt)
                PntCnt += 1
            Next
        Next

        ' STL is cut to a single element once all corners and colours are copied out.
        ReDim STL(0)

        'create our tag array for the points so we can match to facets at end
        For FacetCnt = 0 To FacetGroups.Length - 1
            ' Tag has one slot per corner; zero means the corner has not yet been remapped to a
            ' merged vertex.
            ReDim FacetGroups(FacetCnt).Tag(FacetGroups(FacetCnt).Vertices.Length - 1)
        Next

        'Create our string sort list with value first, then pointer to points
        Dim StrSort(PointList.Length - 1) As String
        Dim x As Double
        Dim y As Double
        Dim z As Double

        For Cnt = 0 To PointList.Length - 1
            x = PointList(Cnt).X
            y = PointList(Cnt).Y
            z = PointList(Cnt).Z

            'if we have a truncated value for x, y or z - we need to imobille them to correct for string sorting
            Dim xTxt, yTxt, zTxt As String

            ' Non-negative values use the wider pattern and negative ones the narrower, so each
            ' field is HeaderLength characters and the joined keys line up column for column.
            If x >= 0 Then
                xTxt = Format(x, HeaderTXT)
            Else
                xTxt = Format(x, PointTXT)
            End If
            If y >= 0 Then
                yTxt = Format(y, HeaderTXT)
            Else
                yTxt = Format(y, PointTXT)
            End If
            If z >= 0 Then
                zTxt = Format(z, HeaderTXT)
            Else
                zTxt = Format(z, PointTXT)
            End If

            ' A field that reads back as zero is formatted again with the wider pattern, so every
            ' zero field gets the same text as other non-negative values.
            If Double.Parse(xTxt) = 0 Then
                xTxt = Format(x, HeaderTXT)
            End If
            If Double.Parse(yTxt) = 0 Then
                yTxt = Format(y, HeaderTXT)
            End If
            If Double.Parse(zTxt) = 0 Then
                zTxt = Format(z, HeaderTXT)
            End If

            ' Key is x, y and z text followed by the corner index padded to seven digits, e.g.
            ' "15.00E-01" & "-1.50E+00" & "00.00E+00" & "0000004"; the index is read back later
            ' from everything after the coordinate text.
            StrSort(Cnt) = xTxt & yTxt & zTxt & Format(Cnt, "0000000")
        Next

        'Add exception handling in case we can not sort the list
        Dim comparer As modCompare.StringComparer = New modCompare.StringComparer
        ' The comparer is given three groups of HeaderLength characters, one per coordinate; if it
        ' throws, the default string sort is used instead.
        comparer.SearchGroupSize = New Integer() {HeaderLength, HeaderLength, HeaderLength}
        Try
            Array.Sort(StrSort, comparer)
        Catch ex As Exception
            StatusUpdate(LANG.Translate("Error in String-Compare Module. Please report... continuing with regular compare option. Reason", ":") + Chr(13) + Chr(10) + ex.Message.ToString, True)
            Array.Sort(StrSort)
        End Try


        Dim ConsolidatedCnt As Integer = 0

        ' Only the coordinate text is compared when grouping, so the index suffix never splits a
        ' group.
        Dim CompareLen As Integer = HeaderLength * 3
        Dim ReplacementList(StrSort.Length - 1) As ReplacementArray
        Dim OldVal As Integer
        ' The first sorted key starts the first group, so at least one facet corner must exist.
        Dim TmpText As String = Mid(StrSort(0), 1, CompareLen)
        OldVal = CInt(Mid(StrSort(0), CompareLen + 1))
        Dim ReplaceCnt As Integer = 0
        Dim SortCnt As Integer = 0

        For Cnt = 0 To ReplacementList.Length - 1
            ' Each group starts with room for nine corner indices and grows when more share a
            ' position.
            ReDim ReplacementList(Cnt).OldVal(8) 'We guess at 9 to save reallocating
        Next
        'initialise the first value 
        ReplacementList(0).NewVal = ConsolidatedCnt
        ReplacementList(0).OldVal(0) = OldVal
        ConsolidatedPoints(0) = PointList(OldVal)
        'now run through the remainder of file and any others will differe until they are the same
        For Cnt = 1 To StrSort.Length - 1
            If Mid(StrSort(Cnt), 1, CompareLen) = TmpText Then
                ReplacementList(ReplaceCnt).NewVal = ConsolidatedCnt
                SortCnt += 1
                If SortCnt > ReplacementList(ReplaceCnt).OldVal.Length - 1 Then
                    ' Length + 10 as the new upper bound grows the list by eleven slots.
                    ReDim Preserve ReplacementList(ReplaceCnt).OldVal(ReplacementList(ReplaceCnt).OldVal.Length + 10)
                End If
                ReplacementList(ReplaceCnt).OldVal(SortCnt) = CInt(Mid(StrSort(Cnt), CompareLen + 1))
            Else
                ' A new run begins, so the finished group is trimmed to the indices it actually
                ' holds.
                ReDim Preserve ReplacementList(ReplaceCnt).OldVal(SortCnt)
                ReplaceCnt += 1
                ConsolidatedCnt += 1
                SortCnt = 0
                TmpText = Mid(StrSort(Cnt), 1, CompareLen)
                OldVal = CInt(Mid(StrSort(Cnt), CompareLen + 1))
                ReplacementList(ReplaceCnt).NewVal = ConsolidatedCnt
                ReplacementList(ReplaceCnt).OldVal(SortCnt) = OldVal
                ConsolidatedPoints(ConsolidatedCnt) = PointList(OldVal)
            End If
        Next
        ' The last run never reaches the Else branch, so it and the group list are trimmed here.
        ReDim Preserve ReplacementList(ReplaceCnt).OldVal(SortCnt)
        ReDim Preserve ReplacementList(ReplaceCnt)

        'now run through our FacetGroups and see if all the points are as follows
        ReDim OBJ.Color(ReplacementList.Length - 1)


        ' Maps each original corner index to "facet,corner" strings; since every index was given
        ' to exactly one corner, each list holds one entry. The extra 10000 slots leave room
        ' before any regrowth.
        Dim LookupList(ReplacementList.Length + 10000) As IntegerArrayList
        Dim SplitChar() As Char = {","}
        For FacetCnt = 0 To FacetGroups.Length - 1
            For Cnt = 0 To FacetGroups(FacetCnt).Vertices.Length - 1
                Dim Cur As Integer = FacetGroups(FacetCnt).Vertices(Cnt)
                If Cur > LookupList.Length - 1 Then ReDim Preserve LookupList(Cur + 10000)
                If LookupList(Cur).AL Is Nothing OrElse
                   LookupList(Cur).AL.Count = 0 Then
                    LookupList(Cur).AL = New ArrayList
                End If

                LookupList(Cur).AL.Add(FacetCnt & "," & Cnt)
            Next
        Next

        ' Every original corner of a group is rewritten to the group's new index and marked with
        ' Tag -1 so it is not rewritten again.
        For ReplaceCnt = 0 To ReplacementList.Length - 1
            Dim NewVal As Integer = ReplacementList(ReplaceCnt).NewVal
            For OldValcnt = 0 To ReplacementList(ReplaceCnt).OldVal.Length - 1
                Dim VertexVal As Integer = ReplacementList(ReplaceCnt).OldVal(OldValcnt)
                For FindCnt = 0 To LookupList(VertexVal).AL.Count - 1
                    Dim LookVal() As String = CStr(LookupList(VertexVal).AL(FindCnt)).Split(SplitChar)
                    Dim LookFacet As Integer = CInt(LookVal(0))
                    Dim LookPntr As Integer = CInt(LookVal(1))
                    If FacetGroups(LookFacet).Vertices(LookPntr) = VertexVal AndAlso
                       FacetGroups(LookFacet).Tag(LookPntr) = 0 Then
                        FacetGroups(LookFacet).Vertices(LookPntr) = NewVal
                        ' The merged vertex takes the colour of this corner, so when corners in a
                        ' group differ in colour, the last one processed wins.
                        OBJ.Color(FacetGroups(LookFacet).Vertices(LookPntr)) = FacetGroups(LookFacet).Color(LookPntr)
                        FacetGroups(LookFacet).Tag(LookPntr) = -1
                        Exit For
                    End If
                Next
            Next

        Next

        'get our point value from the consolidate array
        ReDim Preserve ConsolidatedPoints(ConsolidatedCnt)
        ' ConsolidatedCnt is the last used index, so the trimmed array holds ConsolidatedCnt + 1
        ' merged points.
        PointList = ConsolidatedPoints

        'now reset our OBJ file fully for our finding multi facets...
        ReDim OBJ.Body(0)
        ' Body(0) is reset and then given FacetGroups directly, with vertex numbers already
        ' pointing into PointList.
        ReDim OBJ.Body(0).Facet(0)
        ReDim OBJ.Body(0).Facet(0).Vertices(0)
        OBJ.Vertex = PointList
        OBJ.Body(0).Facet = FacetGroups

        timeToSort.Stop()
        ' Shows the elapsed milliseconds since corner copying began in a message box, which waits
        ' until it is closed.
        MsgBox(timeToSort.ElapsedMilliseconds.ToString)

        StatusUpdate(LANG.Translate("Done"), True)

        ' Same finishing steps as STLtoOBJ: split quads, then remove overlapping facets unless
        ' disabled.
        QuadOBJtoTris()

        'Redmine 5828 
        If CFG.CheckOverlaps <> "no" Then
            RemoveMultiFacets()

        End If

        Return RemovedSTLs
    End Function

    ''' <summary>
    ''' Rebuilds STL without facets of zero or NaN area and returns each zero-area facet as a point
    ''' triple ordered so the longest side's endpoints come first and last.
    ''' </summary>
    Private Function RemoveDegenerateSTLs() As ArrayList
        Dim ReturnArray() As STLData = New STLData(STL.Length - 1) {}
        Dim TempVal As Double
        Dim RemovedSTLs As New ArrayList
        Dim CheckCnt As Integer
        Dim OutCnt As Integer = 0
        Dim IgnoreCnt As Integer = 0

        Try
            For CheckCnt = 0 To STL.Length - 1
                With STL(CheckCnt)
                    ' A facet without points ends the scan, and it and every facet after it are
                    ' left out of the rebuilt STL.
                    If .P Is Nothing Then Exit For

                    'TempVal - Redmine 1736
                    TempVal = Vector3D.CrossProduct(Point3D.Subtract(.P(0), .P(1)), Point3D.Subtract(.P(0), .P(2))).Length

                End With

                'This will look wrong - equalling NaN is UnNumber... which seems  off. 
                'However, this checks if it equals not... "NaN"...  Notice the NOT... 
                If Not TempVal.Equals(Double.NaN) AndAlso TempVal <> 0 Then
                    If ReturnArray(OutCnt) Is Nothing Then ReturnArray(OutCnt) = New STLData
                    ' The kept entry is the same STLData object taken from STL, placed at the next
                    ' free output slot.
                    ReturnArray(OutCnt) = STL(CheckCnt)
                    OutCnt += 1
                Else
                    IgnoreCnt += 1
                    ' Only zero-area facets are recorded; NaN facets are counted as ignored but
                    ' not returned. Example: P0 (0,0,0), P1 (1,0,0), P2 (2,0,0) gives Side1 = 2,
                    ' Side2 = 1, Side3 = 1, so Side1 wins and {P0,P1,P2} is added with P1 in the
                    ' middle.
                    If TempVal = 0 Then
                        With STL(CheckCnt)
                            Dim Side1 As Double = Point3D.Subtract(.P(0), .P(2)).Length
                            Dim Side2 As Double = Point3D.Subtract(.P(0), .P(1)).Length
                            Dim Side3 As Double = Point3D.Subtract(.P(1), .P(2)).Length

                            ' Each branch needs one side strictly longer than both others, so
                            ' ties, such as three identical points with all sides zero, add no
                            ' triple.
                            If Side3 > Side2 AndAlso Side3 > Side1 Then
                                RemovedSTLs.Add(New Point3D() {.P(1), .P(0), .P(2)})
                            ElseIf Side1 > Side2 AndAlso Side1 > Side3 Then
                                RemovedSTLs.Add(New Point3D() {.P(0), .P(1), .P(2)})
                            ElseIf Side2 > Side1 AndAlso Side2 > Side3 Then
                                RemovedSTLs.Add(New Point3D() {.P(0), .P(2), .P(1)})
                            End If
                        End With
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any failure during the scan is passed on to the caller, leaving STL unchanged.
            Throw ex
        End Try

        ' With no facet kept, OutCnt is 0 and the array becomes empty.
        ReDim Preserve ReturnArray(OutCnt - 1)
        STL = ReturnArray
        ReturnArray = Nothing
        ' The status line reports zero-area and NaN facets together.
        If IgnoreCnt > 0 Then StatusUpdate(IgnoreCnt.ToString + " " + LANG.Translate("Degenerate Facets Ignored"), True)
        Return RemovedSTLs
    End Function
    ''' <summary>
    ''' Applies the same area test as RemoveDegenerateSTLs and also rebuilds STL, but returns the
    ''' collinear triples as a typed list for SplitFeatures; each triple has the longest side's
    ''' endpoints first and last and the middle corner between them.
    ''' </summary>
    Private Function MarkColinearSTLs() As List(Of Point3D())
        Dim ReturnArray() As STLData = New STLData(STL.Length - 1) {}
        Dim TempVal As Double
        Dim RemovedSTLs As List(Of Point3D()) = New List(Of Point3D())
        Dim CheckCnt As Integer
        Dim OutCnt As Integer = 0
        Dim IgnoreCnt As Integer = 0

        Try
            For CheckCnt = 0 To STL.Length - 1
                With STL(CheckCnt)
                    If .P Is Nothing Then Exit For

                    'TempVal - Redmine 1736
                    TempVal = Vector3D.CrossProduct(Point3D.Subtract(.P(0), .P(1)), Point3D.Subtract(.P(0), .P(2))).Length

                End With

                'This will look wrong - equalling NaN is UnNumber... which seems  off. 
                'However, this checks if it equals not... "NaN"...  Notice the NOT... 
                If Not TempVal.Equals(Double.NaN) AndAlso TempVal <> 0 Then
                    If ReturnArray(OutCnt) Is Nothing Then ReturnArray(OutCnt) = New STLData
                    ReturnArray(OutCnt) = STL(CheckCnt)
                    OutCnt += 1
                Else
                    IgnoreCnt += 1
                    If TempVal = 0 Then

                        With STL(CheckCnt)
                            Dim Side1 As Double = Point3D.Subtract(.P(0), .P(2)).Length
                            Dim Side2 As Double = Point3D.Subtract(.P(0), .P(1)).Length
                            Dim Side3 As Double = Point3D.Subtract(.P(1), .P(2)).Length

                            ' The order of each returned triple matches RemoveDegenerateSTLs, so
                            ' callers can rely on the same layout from both methods.
                            If Side3 > Side2 AndAlso Side3 > Side1 Then
                                RemovedSTLs.Add(New Point3D() {.P(1), .P(0), .P(2)})
                            ElseIf Side1 > Side2 AndAlso Side1 > Side3 Then
                                RemovedSTLs.Add(New Point3D() {.P(0), .P(1), .P(2)})
                            ElseIf Side2 > Side1 AndAlso Side2 > Side3 Then
                                RemovedSTLs.Add(New Point3D() {.P(0), .P(2), .P(1)})
                            End If
                        End With
                    End If
                End If
            Next

        Catch ex As Exception
            Throw ex
        End Try

        ' With no facet kept the array becomes empty, and STL is replaced with the surviving
        ' facets only.
        ReDim Preserve ReturnArray(OutCnt - 1)
        STL = ReturnArray
        ReturnArray = Nothing
        If IgnoreCnt > 0 Then StatusUpdate(IgnoreCnt.ToString + " " + LANG.Translate("Degenerate Facets Ignored"), True)
        ' The list is empty, not Nothing, when no zero-area facet was found.
        Return RemovedSTLs
    End Function
End Class

Option Compare Text

Imports System.IO
Imports System.Math
Imports System.Reflection
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Web.Script.Serialization
Imports System.Windows.Interop
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Keyed by vertex location. Key 0 holds the material name, and key 2 holds RGB as Single() in
    ''' the range 0 to 1.
    ''' </summary>
    Private objMTLDict As Dictionary(Of Point3D, Dictionary(Of Byte, Object))

    'This function splits identified NON-conformal facets into two or three separate STL structures, used in loading later 
    Private Function SplitFeatures(ByRef SplitEdgeTriplet As List(Of Point3D())) As Integer
        Dim j, i, x As Integer
        Dim tmpP1() As Point3D
        Dim SearchTriplet1(), SearchTriplet2(), SearchTriplet3() As Point3D
        Dim AssociatedSTLDict As Dictionary(Of Tuple(Of Point3D, Point3D), Tuple(Of List(Of Integer), List(Of Integer)))
        'This at this time creates an list of facet numbers that share an edge (edges equal, but possibly in a different order)
        'To search for matches, sort both lists so that the order of the individual vertices don't matter anymore
        'First, preload the Associated Feature Dictionary with the "facets - edges" as found in the STL(j).P data structure

        If SplitEdgeTriplet Is Nothing OrElse SplitEdgeTriplet.Count = 0 Then
            Return 0
        End If

        AssociatedSTLDict = New Dictionary(Of Tuple(Of Point3D, Point3D), Tuple(Of List(Of Integer), List(Of Integer)))
        Dim tmp1 As New List(Of Integer)
        Dim tmp2 As New List(Of Integer)
        Dim tmp3 As New List(Of Integer)
        tmp1.Add(1)
        tmp2.Add(2)
        tmp3.Add(3)
        Dim sw1 As New Stopwatch
        sw1.Start()

        'Create Dictionary
        For j = 0 To STL.Length - 1
            tmpP1 = DirectCast(STL(j).P.Clone, Point3D())
            SearchTriplet1 = {tmpP1(0), tmpP1(1)}
            SearchTriplet2 = {tmpP1(0), tmpP1(2)}
            SearchTriplet3 = {tmpP1(1), tmpP1(2)}
            ' Both ends are sorted so the same edge gives the same key whichever facet and corner
            ' order it comes from. Keys match only on exactly equal coordinates.
            Array.Sort(SearchTriplet1, New Point3DComparer)
            Array.Sort(SearchTriplet2, New Point3DComparer)
            Array.Sort(SearchTriplet3, New Point3DComparer)

            Dim FeatureList As New List(Of Integer)  'Should only have one value in it
            FeatureList.Add(j)
            Dim Tuple1 As New Tuple(Of Point3D, Point3D)(SearchTriplet1(0), SearchTriplet1(1))
            ' Each entry gets its own list copies, because matching edges later call Add on them.
            ' Sharing FeatureList or tmp1..tmp3 would make one Add show up under every key.
            Dim Tuple2 As New Tuple(Of List(Of Integer), List(Of Integer))(New List(Of Integer)(FeatureList), New List(Of Integer)(tmp1))
            Dim Tuple3 As New Tuple(Of Point3D, Point3D)(SearchTriplet2(0), SearchTriplet2(1))
            Dim Tuple4 As New Tuple(Of List(Of Integer), List(Of Integer))(New List(Of Integer)(FeatureList), New List(Of Integer)(tmp2))
            Dim Tuple5 As New Tuple(Of Point3D, Point3D)(SearchTriplet3(0), SearchTriplet3(1))
            Dim Tuple6 As New Tuple(Of List(Of Integer), List(Of Integer))(New List(Of Integer)(FeatureList), New List(Of Integer)(tmp3))

            If Not AssociatedSTLDict.ContainsKey(Tuple1) Then
                AssociatedSTLDict.Add(Tuple1, Tuple2)
            Else
                Dim tmpTuple = AssociatedSTLDict(Tuple1)
                tmpTuple.Item1.Add(j)
                tmpTuple.Item2.Add(1) 'This is to mark which of the three edges the feature is associated with
            End If

            If Not AssociatedSTLDict.ContainsKey(Tuple3) Then
                AssociatedSTLDict.Add(Tuple3, Tuple4)
            Else
                Dim tmpTuple = AssociatedSTLDict(Tuple3)
                tmpTuple.Item1.Add(j)
                tmpTuple.Item2.Add(2) 'This is to mark which of the three edges the feature is associated with
            End If

            If Not AssociatedSTLDict.ContainsKey(Tuple5) Then
                AssociatedSTLDict.Add(Tuple5, Tuple6)
            Else
                Dim tmpTuple = AssociatedSTLDict(Tuple5)
                tmpTuple.Item1.Add(j)
                tmpTuple.Item2.Add(3) 'This is to mark which of the three edges the feature is associated with
            End If
        Next
        sw1.Stop()
        Dim ellapsed1 = sw1.ElapsedMilliseconds
        'This is the block searching for STL facets to split
        x = 0
        'Translate the list of edges to add into a set of facets
        For j = 0 To SplitEdgeTriplet.Count - 1
            Dim tmpP As Point3D()
            Dim tmpP_ODD As Point3D
            Dim Triplet As Point3D() = SplitEdgeTriplet(j)

            tmpP = {Triplet(0), Triplet(2)}
            tmpP_ODD = Triplet(1)

            Array.Sort(tmpP, New Point3DComparer)
            Dim Tuple1 As New Tuple(Of Point3D, Point3D)(tmpP(0), tmpP(1))
            Dim Tuple2 As New Tuple(Of List(Of Integer), List(Of Integer))(New List(Of Integer)(0), New List(Of Integer)(0))

            ' The dictionary is built once, before any splitting, and is never updated here.
            ' Lookups only find edges as they were before this call, and facets appended in this
            ' loop are never matched.
            If AssociatedSTLDict.TryGetValue(Tuple1, Tuple2) Then
                'Process each of the facets sharing this edge one by one
                For i = 0 To Tuple2.Item1.Count - 1
                    Dim NewL As Integer = STL.Length
                    Dim CurL As Integer = Tuple2.Item1(i)
                    'Each time this is called, the Array is getting bigger, so copying it is necessary
                    ReDim Preserve STL(0 To STL.Length)
                    x += 1
                    Dim tmpSTL As STLData = STL(CurL)
                    STL(NewL) = New STLData(STL(CurL)) 'The new STL facet gets duplicated

                    ' Item2 records which edge matched: 1 is P(0)-P(1), 2 is P(0)-P(2) and 3 is
                    ' P(1)-P(2). The odd point replaces one end of that edge in the original facet
                    ' and the other end in the copy. The two halves then cover the old facet and
                    ' keep its vertex order. Example for edge 1 with corners A, B, C and odd point
                    ' M: the original becomes A, M, C and the copy becomes M, B, C.
                    Select Case Tuple2.Item2(i)
                        Case 1 'This edge is missing split
                            tmpSTL.P(1) = tmpP_ODD
                            STL(NewL).P(0) = tmpP_ODD
                        Case 2 'This edge is missing split
                            tmpSTL.P(2) = tmpP_ODD
                            STL(NewL).P(0) = tmpP_ODD
                        Case 3 'This edge is missing split
                            tmpSTL.P(2) = tmpP_ODD
                            STL(NewL).P(1) = tmpP_ODD
                    End Select
                    tmpSTL = Nothing
                Next
            End If
        Next
        ' Returns the number of facets added, and 0 when there is nothing to split.
        Return x
    End Function

#Region "Global Loading Functions"

    Private Function ConvertBytesToColor(ByVal Character1 As Byte, ByVal Character2 As Byte, ByVal Character3 As Byte, ByVal IfFail As Byte) As Byte
        Dim tmp, y1 As Integer
        Dim Ret As Byte

        tmp = 0
        If Integer.TryParse(Chr(Character1), y1) = True Then tmp += 1
        If Integer.TryParse(Chr(Character2), y1) = True Then tmp += 1
        If Integer.TryParse(Chr(Character3), y1) = True Then tmp += 1
        ' Counts the digit characters and reads that many from the front. Example: "2", "5", "5"
        ' gives 255. With no digits the result is IfFail. Because Ret is a Byte, three digits must
        ' not exceed 255.
        Select Case tmp
            Case 1
                Ret = Integer.Parse(Chr(Character1)) * 1
            Case 2
                Ret = Integer.Parse(Chr(Character1)) * 10
                Ret += Integer.Parse(Chr(Character2)) * 1
            Case 3
                Ret = Integer.Parse(Chr(Character1)) * 100
                Ret += Integer.Parse(Chr(Character2)) * 10
                Ret += Integer.Parse(Chr(Character3)) * 1
            Case Else
                Ret = IfFail
        End Select
        Return Ret
    End Function

    'Note, the oldBodye, oldEdges and oldVertices structures, because they are current, may come from language translation, and this may have caused problems;
    'Instead of looking for names, it might be simpler and more effective to replace all names, colors etc. from the STL/OBJ files
    Private Sub AppendGlobalData(ByRef oldBodies() As BodyGeom, ByRef oldEdges() As EdgeGeom, ByRef oldVertices() As Vertex, Optional retainNames As Boolean = False)

        ' If any incoming array is Nothing, the current model is left unchanged.
        If oldBodies Is Nothing OrElse oldEdges Is Nothing OrElse oldVertices Is Nothing Then Return

        Dim j, i, y1, y, tmp As Integer
        Dim tmpVertices() As Vertex
        Dim tmpEdges() As EdgeGeom
        Dim tmpBodies() As BodyGeom
        'Save off the current data
        tmpVertices = DirectCast(Vertices.Clone, Vertex())
        tmpEdges = DirectCast(Edges.Clone, EdgeGeom())
        tmpBodies = DirectCast(Bodies.Clone, BodyGeom())
        'Now expand the Display Data 
        'Allocate Additional Structures
        Bodies = DirectCast(oldBodies.Clone, BodyGeom())
        Edges = DirectCast(oldEdges.Clone, EdgeGeom())
        Vertices = oldVertices
        y = Bodies.Length
        tmp = Edges.Length
        y1 = Vertices.Length
        ReDim Preserve Bodies(0 To y + (tmpBodies.Length - 1))
        ReDim Preserve Edges(0 To tmp + (tmpEdges.Length - 1))
        ReDim Preserve Vertices(0 To y1 + (tmpVertices.Length - 1))
        'Redim and copy the File Globals

        For j = y To y + (tmpBodies.Length - 1)
            Bodies(j) = New BodyGeom(tmpBodies(j - y))
            If retainNames = False Then
                ' Names use the absolute index. Example: with 3 existing bodies and 2 loaded, they
                ' become the base name at index 3 and base_4 at index 4.
                If j > y Then
                    Bodies(j).Name = UseFileBaseName & "_" & j.ToString
                Else
                    Bodies(j).Name = UseFileBaseName.ToString
                End If
            End If
            AutoNameBodies(j)
        Next

        InitDisplayProperties(y, y + (tmpBodies.Length - 1))
        For j = tmp To tmp + (tmpEdges.Length - 1)
            Edges(j) = New EdgeGeom(tmpEdges(j - tmp))
            Edges(j).Name = "Edge" & j.ToString
        Next
        For j = y1 To y1 + (tmpVertices.Length - 1)
            Vertices(j) = New Vertex(tmpVertices(j - y1))
            Vertices(j).Name = "Vertex" & j.ToString
        Next
        Dim EdgeAdd As Integer = tmp
        ' VerticeAdd is captured here because y1 is reused as the feature loop counter below.
        Dim VerticeAdd As Integer = y1
        'Correct edge, associated Edge numbers and associated body numbers
        For j = y To Bodies.Length - 1
            For y1 = 0 To Bodies(j).Feature.Length - 1
                Dim TmpFeature As FeatureGeom = Bodies(j).Feature(y1)
                For i = 0 To TmpFeature.Edge.Length - 1
                    ' Feature edge numbers in the appended bodies are shifted by the old edge
                    ' count so they point past the existing edges.
                    TmpFeature.Edge(i) += EdgeAdd
                Next
                TmpFeature = Nothing
            Next
        Next

        Dim tmpPtAdded(0 To Edges.Length - 1) As Boolean
        For j = tmp To Edges.Length - 1
            With Edges(j)
                ' Edge endpoints are shifted by the old vertex count in the same way. This must
                ' happen before the association and display rebuilds below.
                .P(0) += VerticeAdd
                .P(1) += VerticeAdd
            End With
        Next
        tmpVertices = Nothing
        tmpEdges = Nothing
        tmpBodies = Nothing
        AssociateEdges()
        AssociateVertices()
        CreateTreeFromArrays()
        TagVertices()
        VertexNormalsCalc(-1, True)
        CalculateCentroids(-1)
        SaveGSTL()
        CreateDisplayFromArrays(0.01)

    End Sub

    'Borrowed by Load OBJ
    Private Sub InitLoadedData()
        Dim i, j, oldNumBodies As Integer
        ' The body count is taken before TruncateSize, which may drop bodies, so the messages
        ' below can compare before and after.
        oldNumBodies = Bodies.Length
        Dim tmpTruncated As Tuple(Of Boolean, Integer) = TruncateSize(_BasicLicenseOK)
        Dim BasicLicense As Boolean = tmpTruncated.Item1
        Dim NumFacets As Integer = tmpTruncated.Item2

        AutoNameBodies(-1)
        UpdateBodyData()

        If BasicLicense = False Then
            For i = 0 To Edges.Length - 1
                Edges(i).UseEdge = True
            Next
        End If

        CreateTreeFromArrays()
        TagVertices()
        InitDisplayProperties()
        VertexNormalsCalc(-1, True)
        AssociateVertices() 'Not needed for STL and STEP, but needed for OBJ
        CalculateCentroids(-1)
        SaveGSTL()
        CreateDisplayFromArrays(0.01)
        ' Existing lights are removed first so that lights from CFG do not pile up over repeated
        ' loads.
        RemoveAllAmbientLights()
        RemoveAllDirectionalLights()

        Dim tLights() As String = CFG.Lights
        Dim LH3DViewColor As System.Windows.Media.Color = CFG.LH3DViewColor
        Dim RH3DViewColor As System.Windows.Media.Color = CFG.RH3DViewColor

        For i = 0 To tLights.Length - 1
            SetLights(LightType.Custom, LH3DViewColor, RH3DViewColor, tLights(i))
        Next
        BodySelected(0)
        StatusUpdate(LANG.Translate("Done"), True)
        j = 0
        For i = 0 To Bodies.Length - 1
            j += Bodies(i).Feature.Length
        Next
        StatusUpdate(j.ToString & " " & LANG.Translate("Features in", " ") & Bodies.Length.ToString & " " & LANG.Translate("Bodies"), True)
        If tmpTruncated.Item1 = True Then
            ' The messages treat 3000 as the free-edition facet limit. Example: 4200 facets
            ' reports 1200 removed.
            If tmpTruncated.Item2 > 3000 Then
                MsgBox(LANG.Translate("Due to license restrictions of the Free Edition", ", ") & CStr(tmpTruncated.Item2 - 3000) & " " & LANG.Translate("facets were removed from the original data set", ".") & vbCrLf & LANG.Translate("Only the Largest or Largest Body that fit in this size was retained (if there were multiple", ")"), MsgBoxStyle.Information, LANG.Translate("Free License Limitation reached"))
            Else
                If oldNumBodies <> Bodies.Length Then
                    ' Reports oldNumBodies - 1 bodies removed. Example: 5 loaded reports 4.
                    If oldNumBodies > 2 Then
                        MsgBox(LANG.Translate("Due to license restrictions of the Free Edition, the smallest", " ") & (oldNumBodies - 1).ToString & " " & LANG.Translate("Bodies were removed", "."), MsgBoxStyle.Information, LANG.Translate("Free License Limitation reached"))
                    Else
                        MsgBox(LANG.Translate("Due to license restrictions of the Free Edition, the smaller Body was removed", "."), MsgBoxStyle.Information, LANG.Translate("Free License Limitation reached"))
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub UpdateBodyData()
        '------------------ Recalculate Areas, Edges and Vertices --------------------
        Dim i As Integer
        CalculateNormalsAndAreas(-1)
        For i = 0 To Bodies.Length - 1  'Set the SurfaceArea for each component solid part
            Bodies(i).SurfaceArea = BodySurfaceArea(i)
        Next
        For i = 0 To Bodies.Length - 1  'Set the Number of Edges that are parts of this solid
            Bodies(i).NumEdges = NumberOfEdgesInBody(i)
        Next
        For i = 0 To Bodies.Length - 1  'Set the Number of Vertices that are parts of this solid
            Bodies(i).NumVertices = NumberOfVerticesInBody(i)
        Next
    End Sub

    Private Function IsUnCommented(ByRef LineIn As String, ByVal SearchStr As String, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal CommentStr As String = "#") As Boolean
        Dim p, q As Integer
        ' Binary is passed explicitly because Option Compare Text would otherwise make InStr
        ' ignore case.
        If CaseSensitive = True Then
            p = InStr(1, LineIn, SearchStr, CompareMethod.Binary)
            q = InStr(1, LineIn, CommentStr, CompareMethod.Binary)
        Else
            p = InStr(LineIn.ToUpper, SearchStr.ToUpper)
            q = InStr(LineIn.ToUpper, CommentStr.ToUpper)
        End If

        ' True only when SearchStr appears before the first comment marker. Example: "usemtl a #
        ' b" gives True, and "# usemtl a" gives False.
        If p > 0 Then
            If q = 0 OrElse q > p Then
                Return True
            End If
        End If
        Return False
    End Function

    'Borrowed by Load OBJ
    Private Sub RenameBodies(ByRef BodyNameVertex As List(Of Tuple(Of String, Point3D, Point3D)))
        Dim j, i As Integer
        Dim srchV1, srchV2 As Point3D
        Dim srchName As String
        Try
            AssociateEdges()    'This refresh the edges to body associations
        Catch ex As Exception
            Return
        End Try

        Try
            For j = 0 To BodyNameVertex.Count - 1
                srchV1 = BodyNameVertex(j).Item2
                srchV2 = BodyNameVertex(j).Item3
                srchName = BodyNameVertex(j).Item1

                ' A body is renamed when any of its edges has exactly these two end locations, in
                ' either order. A later entry overrides an earlier one for the same body.
                For i = 0 To Edges.Length - 1
                    If Vertices(Edges(i).P(0)).Location = srchV1 OrElse Vertices(Edges(i).P(1)).Location = srchV1 Then
                        If Vertices(Edges(i).P(0)).Location = srchV2 OrElse Vertices(Edges(i).P(1)).Location = srchV2 Then
                            Bodies(Edges(i).AssocBody).Name = srchName 'Save off the OBJ Name
                        End If
                    End If
                Next
            Next

        Catch ex As Exception

        End Try
    End Sub

    'Borrowed by Load OBJ
    Private Sub ReapplyColors(ByRef BodyColorIndex As List(Of Tuple(Of Point3D, Point3D, Color)))
        Dim j, i As Integer
        Dim srchV1, srchV2 As Point3D
        Dim c As Color
        Try

            For j = 0 To BodyColorIndex.Count - 1
                srchV1 = BodyColorIndex(j).Item1
                srchV2 = BodyColorIndex(j).Item2
                c = BodyColorIndex(j).Item3   'Save off the OBJ colorindex 

                ' This uses AssocBody as it stands and does not refresh the edge-to-body
                ' association first.
                For i = 0 To Edges.Length - 1
                    If Vertices(Edges(i).P(0)).Location = srchV1 OrElse Vertices(Edges(i).P(1)).Location = srchV1 Then
                        If Vertices(Edges(i).P(0)).Location = srchV2 OrElse Vertices(Edges(i).P(1)).Location = srchV2 Then
                            Bodies(Edges(i).AssocBody).Color = c 'Apply the OBJ color to the body
                        End If
                    End If
                Next
            Next

        Catch ex As Exception

        End Try
    End Sub

    'Borrowed by Load OBJ
    Private Sub CreateMTLColorDictionary(ByVal dict As Dictionary(Of Integer, Dictionary(Of Byte, Object)), ByVal mtlLib As String)
        ' If the material file is missing, objMTLDict is left as it was and is not cleared.
        If My.Computer.FileSystem.FileExists(mtlLib) Then 'MTL File Exists
            Dim matLookup As New Dictionary(Of String, List(Of Point3D))
            Dim sr As StreamReader
            Dim LineIn As String
            Dim vrtx As Point3D
            Dim MTL_Dict As New Dictionary(Of Point3D, Dictionary(Of Byte, Object))
            Try

                For Each kvp As KeyValuePair(Of Integer, Dictionary(Of Byte, Object)) In dict
                    vrtx = OBJ.Vertex(kvp.Key)
                    ' When several indices share a location, the first one's material wins. The
                    ' stored values are the caller's own dictionaries, so adding key 2 later also
                    ' changes the entries in dict.
                    If Not MTL_Dict.ContainsKey(vrtx) Then MTL_Dict.Add(vrtx, kvp.Value)

                    Dim matName As String
                    Dim tmpMatV As New Object
                    If kvp.Value.TryGetValue(0, tmpMatV) Then  'The vertex was associated with a Diffuse Color surface

                        matName = tmpMatV.ToString
                        If Not matLookup.ContainsKey(matName) Then
                            Dim tmp1 As New List(Of Point3D)
                            tmp1.Add(vrtx)
                            matLookup.Add(matName, tmp1)
                        Else
                            matLookup(matName).Add(vrtx)
                        End If
                    End If
                Next

                sr = New StreamReader(mtlLib)
                LineIn = sr.ReadToEnd
                sr.Close()
                ' Splitting on both CR and LF handles any line ending. Dropping empty entries
                ' means the 8-line lookahead counts only non-blank lines.
                Dim tmpLines() As String = LineIn.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim MTL_Colors As New Dictionary(Of String, Single())
                Dim i, j, k, CandC As Integer
                Dim ParseError As Boolean
                For i = 0 To tmpLines.Length - 1

                    If Mid(tmpLines(i).ToLower, 1, 6) = "newmtl" Then
                        Dim tmpTag As String = Mid(tmpLines(i), 8)
                        For j = 1 To 8   'Search the next 8 lines for this newmtl name in case all the Kd tags didnt come out together
                            If i + j > tmpLines.Length - 1 Then Exit For
                            If Mid(tmpLines(i + j).ToLower, 1, 2) = "kd" Then
                                Dim tmpColor() As String = Mid(tmpLines(i + j), 4).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)

                                If tmpColor.Length > 2 Then   'Then the Kd tags are on the same line
                                    Dim k1(0 To 2) As Single
                                    ParseError = False
                                    For k = 0 To 2
                                        If Single.TryParse(tmpColor(k), k1(k)) = False Then ParseError = True
                                    Next
                                    If ParseError = False Then
                                        ' A repeated newmtl name replaces the earlier colour, so
                                        ' the last definition of a material is used.
                                        MTL_Colors(tmpTag) = k1
                                        ' This advances by j - 1 rather than j because the loop's
                                        ' Next adds one more. Scanning then resumes on line i + j,
                                        ' so a newmtl line found there is still processed as a new
                                        ' material.
                                        i += (j - 1)
                                        Exit For
                                    End If
                                End If
                            ElseIf InStr(tmpLines(i + j).ToLower, "newmtl") > 0 Then
                                i += (j - 1)
                                Exit For
                            End If
                        Next
                    End If
                Next

                Dim verts As New List(Of Point3D)
                For Each kvp As KeyValuePair(Of String, Single()) In MTL_Colors
                    If matLookup.TryGetValue(kvp.Key, verts) Then
                        For Each v As Point3D In verts
                            If MTL_Dict.ContainsKey(v) Then
                                Dim tmpMat As Dictionary(Of Byte, Object) = MTL_Dict(v)
                                ' Under Option Compare Text this string comparison ignores case.
                                ' The matLookup and MTL_Colors dictionary lookups still match case
                                ' exactly.
                                If tmpMat(0).ToString = kvp.Key Then  'Then Add the Material Properties for each of these vertices
                                    If Not tmpMat.ContainsKey(2) Then
                                        ' An existing key 2 is never overwritten, so a colour
                                        ' already present in dict is kept.
                                        tmpMat.Add(2, kvp.Value)
                                        MTL_Dict(v) = tmpMat
                                    End If
                                End If
                            End If
                        Next
                    End If

                Next
            Catch ex As Exception

            End Try

            ' Vertices added before a parsing failure still get the default colour here.
            If MTL_Dict.Count > 0 Then
                Dim tmpDefCol As Windows.Media.Color = Windows.Media.Colors.LightGray
                ' LightGray is 211,211,211, which scales to about 0.827 per channel. One array
                ' instance is shared by every defaulted vertex, so changing it changes them all.
                Dim tmpColArray() As Single = {tmpDefCol.R / 255, tmpDefCol.G / 255, tmpDefCol.B / 255}
                For Each mtl As KeyValuePair(Of Point3D, Dictionary(Of Byte, Object)) In MTL_Dict
                    Dim mtlD As Dictionary(Of Byte, Object) = mtl.Value
                    If Not mtlD.ContainsKey(2) Then
                        mtlD.Add(2, tmpColArray)
                    End If
                Next
                objMTLDict = MTL_Dict
            Else
                objMTLDict = Nothing
            End If

        End If
    End Sub

#End Region


End Class

' Reads finite-element meshes from three file formats into the shared VolMesh, replacing what it
' held, then names the single body, reports element and node counts through StatusUpdate and calls
' Surface2DRepresentation, which so always works on the newly loaded mesh. LoadPOLY and LoadOUT
' parse a fixed-column record layout: they skip to a header line starting with "26", then take
' coordinate records (" 1") and element records (" 2") until a "99" line. LoadGMSH handles Gmsh
' MSH files, first reading the $MeshFormat block to choose between an ASCII and a binary body.
' Option Compare Text makes the string equality tests and InStr searches case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Math

Partial Public Class f
    Inherits Window

    ''' <summary>
    ''' Fills vertices and elements strictly in file order: the Nth coordinate record becomes
    ''' Vertex(N-1) and the Nth element record Element(N-1). Nothing here grows the arrays, so the
    ''' sizes created from the header must hold every record. There is no Catch, so a parse error
    ''' reaches the caller after Finally closes the file.
    ''' </summary>
    Private Sub LoadPOLY(ByRef FileName As String)
        Dim rfile As New IO.StreamReader(FileName)
        Dim i, j, k As Integer

        Dim TempStr, TempStr2 As String
        Dim SepText() As String
        Dim ElementCount, VertexCount, IndCount As Integer
        Dim ID As Integer
        Dim SepChar() As Char = {" "c}
        Dim ReplaceCommas As Boolean

        Select Case CFG.SurfaceMeshLoading.ToUpper
            Case "SURFACESONLY", "TOSURFACE"

            Case "FROM3D"

            Case Else

        End Select

        TempStr = ""
        TempStr2 = ""
        Try
        ' Skips to the header record whose first two characters are "26"; if none exists, the loop
        ' stops at end of file and the last line read is parsed as the header.
        Do
            TempStr = rfile.ReadLine
        Loop Until Mid(TempStr, 1, 2) = "26" OrElse rfile.EndOfStream

        ' The header holds two 8-character fields at columns 27 and 35; each is reduced by one
        ' before being passed to the Mesh constructor, the column-35 value first.
        VolMesh = New modMeshClasses.Mesh(CInt(Mid(TempStr, 35, 8)) - 1, CInt(Mid(TempStr, 27, 8)) - 1)

        ReplaceCommas = False
        ' Detects a culture whose decimal separator is a comma; CSng parses with the current
        ' culture, so the file's points are turned into commas before each coordinate is
        ' converted.
        If Format(0.1F, "0.0") = "0,1" Then ReplaceCommas = True

        TempStr = rfile.ReadLine
        Do Until rfile.EndOfStream
            TempStr = rfile.ReadLine
            ' The record type is the first two characters of a line; lines matching none of the
            ' tested types are skipped.
            If Mid(TempStr, 1, 2) = " 1" Then           '*COORDINATE
                ' The line after a coordinate header holds X, Y and Z as three 16-character fields
                ' at columns 1, 17 and 33.
                TempStr2 = rfile.ReadLine
                If ReplaceCommas Then TempStr2 = TempStr2.Replace(".", ",")
                VolMesh.Vertex(VertexCount) = New modMeshClasses.Verts
                VolMesh.Vertex(VertexCount).Loc = New modMeshClasses.Point3Ds(CSng(Mid(TempStr2, 1, 16)), CSng(Mid(TempStr2, 17, 16)), CSng(Mid(TempStr2, 33, 16)))
                VertexCount += 1
                ' A coordinate record spans three lines; the third is read and discarded so the
                ' next pass starts on a record header.
                TempStr = rfile.ReadLine
            ElseIf Mid(TempStr, 1, 2) = " 2" Then        '*ELEMENT
                ' The shape code is the single character at column 18 of the element header;
                ' together with the node count it selects the Type below.
                ID = CInt(Mid(TempStr, 18, 1))
                TempStr2 = rfile.ReadLine
                ' The first 8-character field of the next line is the node count, stored as the
                ' highest index: a count of 10 gives IndCount 9.
                IndCount = CInt(Mid(TempStr2, 1, 8)) - 1
                VolMesh.Element(ElementCount) = New modMeshClasses.Elements
                VolMesh.Element(ElementCount).SizeVertices(IndCount)
                TempStr = rfile.ReadLine
                ' All indices come from one line, as consecutive 8-character fields from column 1,
                ' up to the length SizeVertices set.
                For j = 0 To VolMesh.Element(ElementCount).VIndices.Length - 1
                    VolMesh.Element(ElementCount).VIndices(j) = CInt(Mid(TempStr, 1 + j * 8, 8))
                Next

                ' Shape code plus node count picks the type: code 5 with IndCount 3 (four nodes)
                ' gives Tetra4, any other count Tetra10; code 8 with IndCount 7 gives Hex8,
                ' otherwise Hex20. Codes other than 3, 4, 5, 7 and 8 keep the raw code as Type.
                Select Case ID
                    Case 3
                        If IndCount = 2 Then ID = modMeshClasses.Elements.eType.Tri3 Else ID = modMeshClasses.Elements.eType.Tri6
                    Case 4
                        If IndCount = 3 Then ID = modMeshClasses.Elements.eType.Quad4 Else ID = modMeshClasses.Elements.eType.Quad8
                    Case 5
                        If IndCount = 3 Then ID = modMeshClasses.Elements.eType.Tetra4 Else ID = modMeshClasses.Elements.eType.Tetra10
                    Case 7
                        If IndCount = 5 Then ID = modMeshClasses.Elements.eType.Wedge6 Else ID = modMeshClasses.Elements.eType.Wedge15
                    Case 8
                        If IndCount = 7 Then ID = modMeshClasses.Elements.eType.Hex8 Else ID = modMeshClasses.Elements.eType.Hex20
                End Select

                VolMesh.Element(ElementCount).Type = ID

                ElementCount += 1
            ElseIf Mid(TempStr, 1, 2) = "99" Then  '*EOF
                Exit Do
            ElseIf Mid(TempStr, 1, 2) = " 5" Then
            End If

        Loop
        Finally
            rfile.Close()
        End Try

        ReDim VolMeshNames(0)
        VolMeshNames(0) = "Body0"

        ' The reported counts are the array lengths, not the number of records read.
        StatusUpdate(LANG.Translate("Read", " ") & Format(VolMesh.Element.Length, "###,###,###,###,###,###") & " " & LANG.Translate("Elements and", " ") & Format(VolMesh.Vertex.Length, "###,###,###,###,###,###") & " " & LANG.Translate("Nodes"), True)

        Surface2DRepresentation()
    End Sub

    ''' <summary>
    ''' Unlike LoadPOLY, vertices are placed by the node number in each record, and both arrays grow
    ''' on demand and are trimmed to the highest index used after the loop. Errors go to
    ''' ErrorHandling instead of propagating.
    ''' </summary>
    Private Sub LoadOUT(ByRef FileName As String)
        Dim rfile As IO.StreamReader
        Dim i, j, v, e, p, numP, numV As Integer
        Dim TempStr As String
        Dim SepText() As String
        Dim ElementCount, VertexCount, IndCount As Integer
        Dim MaxVertexInt, MaxLineInt, MaxElementInt, MaxNNInd As Integer
        Dim SepChar() As Char = {" "c}
        Dim ReplaceCommas As Boolean

        Try
            rfile = New IO.StreamReader(FileName)

            Select Case CFG.SurfaceMeshLoading.ToUpper
                Case "SURFACESONLY", "TOSURFACE"

                Case "FROM3D"

                Case Else

            End Select

            TempStr = ""
            Do
                TempStr = rfile.ReadLine
            Loop Until Mid(TempStr, 1, 2) = "26" OrElse rfile.EndOfStream

            ' Same header fields as LoadPOLY, but passed without subtracting one.
            VolMesh = New modMeshClasses.Mesh(CInt(Mid(TempStr, 35, 8)), CInt(Mid(TempStr, 27, 8)))

            ReplaceCommas = False
            If Format(0.1F, "0.0") = "0,1" Then ReplaceCommas = True

            TempStr = rfile.ReadLine
            Do Until rfile.EndOfStream
                TempStr = rfile.ReadLine
                If Mid(TempStr, 1, 2) = " 1" Then           '*COORDINATE
                    ' The node number is the 8-character field at column 3, made 0-based, so node
                    ' 1 goes to Vertex(0).
                    numV = CInt(Mid(TempStr, 3, 8)) - 1
                    ' Grows by 100000 spare slots past the needed index so rising node numbers do
                    ' not force a resize on every record; the slack is removed after the loop.
                    If numV >= VolMesh.Vertex.Length Then ReDim Preserve VolMesh.Vertex(numV + 100000)

                    ' Coordinates here are free-format: split on spaces with empty entries
                    ' dropped, and only the first three tokens used.
                    SepText = rfile.ReadLine.Split(SepChar, StringSplitOptions.RemoveEmptyEntries)

                    If ReplaceCommas Then
                        For i = 0 To 2
                            SepText(i) = SepText(i).Replace(".", ",")
                        Next
                    End If

                    VolMesh.Vertex(numV) = New modMeshClasses.Verts
                    VolMesh.Vertex(numV).Loc = New modMeshClasses.Point3Ds(CSng(SepText(0)), CSng(SepText(1)), CSng(SepText(2)))

                    ' Tracks the highest vertex index written, which sets the final size; it
                    ' starts at 0, so the trimmed array keeps at least one slot.
                    If numV > MaxVertexInt Then MaxVertexInt = numV
                    TempStr = rfile.ReadLine
                ElseIf Mid(TempStr, 1, 2) = " 2" Then        '*ELEMENT
                    ' The node count is the first field of the line after the element header,
                    ' stored as the highest index: numP = count - 1.
                    numP = CInt(Mid(rfile.ReadLine, 1, 8)) - 1
                    ' v is the shape code in the two characters at column 17, used below to
                    ' separate types that share a node count.
                    v = CInt(Mid(TempStr, 17, 2))
                    p = CInt(Mid(TempStr, 25, 2))

                    ' Elements, unlike vertices, are stored sequentially in file order, with the
                    ' same 100000-slot growth.
                    If ElementCount >= VolMesh.Element.Length Then ReDim Preserve VolMesh.Element(ElementCount + 100000)
                    If ElementCount > MaxElementInt Then MaxElementInt = ElementCount
                    VolMesh.Element(ElementCount) = New modMeshClasses.Elements(numP)
                    TempStr = rfile.ReadLine
                    ' Indices are 8-character fields starting at column 2. Elements with up to 11
                    ' nodes are read from one line; larger ones take ten here and the rest from
                    ' the next line, so a 20-node element (numP 19) fills 0-9 here and 10-19 from
                    ' the following line.
                    If numP < 11 Then
                        For i = 0 To numP
                            VolMesh.Element(ElementCount).VIndices(i) = CInt(Mid(TempStr, 2 + i * 8, 8))
                        Next
                    Else
                        For i = 0 To 9
                            VolMesh.Element(ElementCount).VIndices(i) = CInt(Mid(TempStr, 2 + i * 8, 8))
                        Next
                        TempStr = rfile.ReadLine
                        For i = 0 To numP - 10
                            VolMesh.Element(ElementCount).VIndices(i + 10) = CInt(Mid(TempStr, 2 + i * 8, 8))
                        Next
                    End If

                    ' Type follows the node count, with v breaking ties: four nodes are Tetra4
                    ' when v is 5, else Quad4; six are Wedge6 when v is 7, else Tri6; eight are
                    ' Hex8 when v is 8, else Quad8.
                    Select Case numP + 1
                        Case 3
                            VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Tri3
                        Case 4
                            If v = 5 Then
                                VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Tetra4
                            Else
                                VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Quad4
                            End If
                        Case 5
                            VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Pyramid5
                        Case 6
                            If v = 7 Then
                                VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Wedge6
                            Else
                                VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Tri6
                            End If
                        Case 8
                            If v = 8 Then
                                VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Hex8
                            Else
                                VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Quad8
                            End If
                        Case 10
                            VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Tetra10
                        ' Counts 7, 9, 11, 12 and 14 have empty branches and assign no Type; VB
                        ' cases do not fall through, so only 13 reaches Pyramid13.
                        Case 7
                        Case 9
                        Case 11
                        Case 12
                        Case 13
                            VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Pyramid13
                        Case 14
                        Case 15
                            VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Wedge15
                        Case 20
                            VolMesh.Element(ElementCount).Type = modMeshClasses.Elements.eType.Hex20
                    End Select

                    ElementCount += 1
                ElseIf Mid(TempStr, 1, 2) = "99" Then  '*EOF
                    Exit Do
                End If

            Loop

            ' Trims both arrays to the highest index filled, dropping the growth slack; the counts
            ' reported below come from these lengths.
            ReDim Preserve VolMesh.Vertex(MaxVertexInt)
            ReDim Preserve VolMesh.Element(MaxElementInt)

            ReDim VolMeshNames(0)
            VolMeshNames(0) = "Body0"

            StatusUpdate(LANG.Translate("Read", " ") & Format(VolMesh.Element.Length, "###,###,###,###,###,###") & " " & LANG.Translate("Elements and", " ") & Format(VolMesh.Vertex.Length, "###,###,###,###,###,###") & " " & LANG.Translate("Nodes"), True)

            Surface2DRepresentation()
        Catch ex As Exception
            ErrorHandling(ex.Message, "ToolLoadOUT", ex)
        Finally
            ' rfile stays Nothing if the StreamReader constructor throws, hence the check before
            ' closing.
            If rfile IsNot Nothing Then rfile.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The $MeshFormat block selects the body format; the binary branch decodes raw records from
    ''' characters read through a text reader, the ASCII branch splits lines on spaces. Vertices and
    ''' elements go to their file ID minus one, so IDs are expected to be 1-based and within the
    ''' declared counts.
    ''' </summary>
    Private Sub LoadGMSH(ByRef FileName As String)
        Dim rfile As New IO.StreamReader(FileName, AppInfo.SysEncoding)
        Dim TempStr, TempStr2 As String
        Dim BinaryFormat As Boolean = False
        Dim SwapHeader As Boolean = False
        Dim MeshFormatID As Integer = 0
        Dim i, j, k, m As Integer

        Dim SepText() As String
        Dim ElementCount, VertexCount, IndCount As Integer

        Dim ElementVertices As Integer
        Dim MaxElementVertices As Integer
        ' Three tables indexed by the Gmsh element type number: NumVertJungle is how many node
        ' indices a binary record stores, NumToV how many are kept, and NumToInCFP the value
        ' written to Type. For type 10 a record stores 9 indices, 4 are kept and Type becomes 24.
        Dim NumVertJungle() As Integer = {0, 2, 3, 4, 4, 8, 6, 5, 3, 6, 9, 10, 27, 18, 14, 1, 8, 20, 15, 13, 9, 10, 12, 15, 15, 21, 4, 5, 6, 20, 35, 56, 64, 125}
        Dim NumToInCFP() As Integer = {0, 0, 23, 24, 34, 38, 36, 35, 0, 26, 24, 310, 320, 315, 35, 0, 28, 320, 315, 313, 26, 26, 26, 26, 26, 26, 0, 0, 0, 310, 310, 310, 320, 320}
        Dim NumToV As Integer() = {0, 0, 3, 4, 4, 8, 6, 5, 0, 6, 4, 10, 20, 15, 5, 0, 8, 20, 15, 13, 6, 6, 6, 6, 6, 6, 0, 0, 0, 10, 10, 10, 20, 20}
        VolMesh = New modMeshClasses.Mesh
        Dim inchar(3) As Char
        Dim incoord(7) As Char
        Dim ingeom() As Char
        Dim inbyte(3) As Byte

        Try
            ' The header loop ends at $EndMeshFormat, either straight after the version line for
            ' ASCII files or on a later pass, after the binary marker line.
            Do
                TempStr = rfile.ReadLine
                If InStr(TempStr.ToUpper, "$MeshFormat".ToUpper) > 0 Then
                    TempStr = rfile.ReadLine
                    SepText = TempStr.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    ' The version line holds version, file type and data size; a file type of "0"
                    ' means ASCII, anything else binary.
                    If SepText(1) = "0" Then
                        BinaryFormat = False
                    Else
                        BinaryFormat = True
                    End If
                    MeshFormatID += 1
                    TempStr = rfile.ReadLine
                    If InStr(TempStr.ToUpper, "$EndMeshFormat".ToUpper) > 0 Then
                        Exit Do
                    Else
                        For i = 0 To 3
                            ' Asc turns each character back into a byte, so the binary paths rely
                            ' on the reader's encoding mapping each file byte to one character
                            ' whose Asc value is that byte.
                            inbyte(i) = Asc(Mid(TempStr, i + 1, 1))
                        Next
                        ' A binary header line holds the integer 1 in the writer's byte order. If
                        ' it does not read back as 1, node IDs, coordinates, element header
                        ' integers, element IDs and node indices are byte-reversed before decoding.
                        SwapHeader = Not (IntFromChars(inbyte) = 1)
                    End If
                Else
                    If InStr(TempStr.ToUpper, "$EndMeshFormat".ToUpper) > 0 Then Exit Do
                End If
            Loop Until rfile.EndOfStream

            ' In the binary body, counts and section markers are still text lines, while node and
            ' element records are raw bytes read with ReadBlock.
            If BinaryFormat Then
                Do
                    TempStr = rfile.ReadLine
                    If InStr(TempStr.ToUpper, "$Nodes".ToUpper) > 0 Then
                        TempStr = rfile.ReadLine
                        ' The count on the line after $Nodes sizes the vertex array; binary node
                        ' records begin right after that line.
                        Dim numn As Integer = CInt(TempStr)
                        VolMesh.SizeVertexArray(numn - 1)
                        i = 0
                        Do
                            ' Each node record is a 4-byte integer ID followed by three 8-byte
                            ' doubles; a short read anywhere ends node parsing.
                            If rfile.ReadBlock(inchar, 0, 4) < 4 Then Exit Do
                            For j = 0 To 3
                                inbyte(j) = Asc(inchar(j))
                            Next
                            If SwapHeader Then Array.Reverse(inbyte)
                            VolMesh.Vertex(IntFromChars(inbyte) - 1) = New modMeshClasses.Verts
                            With VolMesh.Vertex(IntFromChars(inbyte) - 1)
                                Dim tarr(2) As Single
                                For k = 0 To 2
                                    ' Exit Do here leaves the whole node loop, so a node cut short
                                    ' keeps its Verts without a Loc.
                                    If rfile.ReadBlock(incoord, 0, 8) < 8 Then Exit Do
                                    If SwapHeader Then Array.Reverse(incoord)
                                    tarr(k) = ConvertCharToDouble(incoord)
                                Next
                                .Loc = New modMeshClasses.Point3Ds(tarr(0), tarr(1), tarr(2))
                            End With
                            i += 1
                        Loop While i < numn
                    End If
                    ' Each element block opens with three integers (element type, records
                    ' following, tags per record) and is then followed by that many fixed-size
                    ' records of that type.
                    If InStr(TempStr.ToUpper, "$Elements".ToUpper) > 0 Then
                        TempStr = rfile.ReadLine
                        Dim nume As Integer = CInt(TempStr)
                        VolMesh.SizeElementArray(nume - 1)
                        i = 0
                        Do
                            If rfile.ReadBlock(inchar, 0, 4) < 4 Then Exit Do
                            For j = 0 To 3
                                inbyte(j) = Asc(inchar(j))
                            Next
                            If SwapHeader Then Array.Reverse(inbyte)
                            ' geomtype indexes the three lookup tables, so it must lie within
                            ' their 34 entries.
                            Dim geomtype As Integer = IntFromChars(inbyte)
                            If rfile.ReadBlock(inchar, 0, 4) < 4 Then Exit Do
                            For j = 0 To 3
                                inbyte(j) = Asc(inchar(j))
                            Next
                            If SwapHeader Then Array.Reverse(inbyte)
                            ' The second header integer gives the number of element records that
                            ' follow this header.
                            Dim numfollow As Integer = IntFromChars(inbyte)
                            If rfile.ReadBlock(inchar, 0, 4) < 4 Then Exit Do
                            For j = 0 To 3
                                inbyte(j) = Asc(inchar(j))
                            Next
                            If SwapHeader Then Array.Reverse(inbyte)
                            Dim numtags As Integer = IntFromChars(inbyte)
                            Dim BCount As Integer
                            For ef As Integer = 1 To numfollow
                            ' Record size is four bytes per integer: the element ID, numtags tags
                            ' and the stored node indices. Type 4 with two tags gives 4 * (1 + 2 +
                            ' 4) = 28 bytes.
                            BCount = 4 * (1 + numtags + NumVertJungle(geomtype))
                            ReDim ingeom(BCount - 1)
                            If rfile.ReadBlock(ingeom, 0, BCount) < BCount Then Exit Do
                            For j = 0 To 3
                                inbyte(j) = Asc(ingeom(j))
                            Next
                            If SwapHeader Then Array.Reverse(inbyte)
                            ' Only NumToV(geomtype) indices are kept, which can be fewer than the
                            ' record holds: a type 10 record has 9 but only the first 4 are
                            ' copied.
                            Dim indices(NumToV(geomtype) - 1) As Integer
                            Dim vnum As Integer = IntFromChars(inbyte)
                            Try
                                VolMesh.Element(vnum - 1) = New modMeshClasses.Elements
                                With VolMesh.Element(vnum - 1)
                                    k = 0
                                    ' Node indices start after the 4-byte ID and the tags; with
                                    ' two tags the first is at byte 12 and each later one 4 bytes
                                    ' further.
                                    For j = (4 + numtags * 4) To ((4 + numtags * 4) + 4 * indices.Length - 1) Step 4
                                        For m = 0 To 3
                                            inbyte(m) = Asc(ingeom(j + m))
                                        Next
                                        If SwapHeader Then Array.Reverse(inbyte)
                                        indices(k) = IntFromChars(inbyte)
                                        k += 1
                                    Next
                                    .CloneVertexIndices(indices)
                                    .Type = NumToInCFP(geomtype)
                                    .ID = vnum
                                End With
                                ' i counts elements stored across all blocks and ends the section
                                ' at the declared count; a record that throws is caught below and
                                ' reading goes on with the next record.
                                i += 1
                            Catch ex As Exception
                                j = j
                            End Try
                            Next
                        Loop While i < nume
                        ' The binary branch stops after the element section, so nothing later in
                        ' the file is read.
                        Exit Do
                    End If
                Loop Until rfile.EndOfStream

            Else
                Do
                    TempStr = rfile.ReadLine
                    If InStr(TempStr.ToUpper, "$Nodes".ToUpper) > 0 Then
                        TempStr = rfile.ReadLine
                        ' ASCII nodes are "id x y z" lines up to a line containing $END, such as
                        ' $EndNodes; the ID minus one is the vertex index.
                        VolMesh.SizeVertexArray(CInt(TempStr) - 1)
                        Do
                            TempStr = rfile.ReadLine
                            If InStr(TempStr.ToUpper, "$END") > 0 Then Exit Do
                            SepText = TempStr.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                            j = CInt(SepText(0)) - 1
                            VolMesh.Vertex(j) = New modMeshClasses.Verts
                            Dim xsp As Single
                            With VolMesh.Vertex(j)
                                ' X is tried with the current culture, then with points turned
                                ' into commas, then with commas turned into points; Y and Z are
                                ' parsed in the same form that made X succeed.
                                If Single.TryParse(SepText(1), xsp) Then
                                    .Loc = New modMeshClasses.Point3Ds(xsp, Single.Parse(SepText(2)), Single.Parse(SepText(3)))
                                ElseIf Single.TryParse(SepText(1).Replace(".", ","), xsp) Then
                                    .Loc = New modMeshClasses.Point3Ds(xsp, Single.Parse(SepText(2).Replace(".", ",")), Single.Parse(SepText(3).Replace(".", ",")))
                                Else
                                    .Loc = New modMeshClasses.Point3Ds(Single.Parse(SepText(1).Replace(",", ".")), Single.Parse(SepText(2).Replace(",", ".")), Single.Parse(SepText(3).Replace(",", ".")))
                                End If
                            End With
                        Loop Until InStr(TempStr.ToUpper, "$END") > 0
                    End If
                    If InStr(TempStr.ToUpper, "$Elements".ToUpper) > 0 Then
                        TempStr = rfile.ReadLine
                        ReDim VolMesh.Element(CInt(TempStr) - 1)
                        Do
                            TempStr = rfile.ReadLine
                            If InStr(TempStr.ToUpper, "$END") > 0 Then Exit Do
                            SepText = TempStr.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                            ' Element lines read "number type numtags tags... nodes", so the first
                            ' node field is at numtags + 3. For "5 2 2 0 1 3 4 7", j is 5, type 2
                            ' keeps NumToV(2) = 3 indices (3, 4, 7), and the element goes to
                            ' Element(4) with ID 5 and Type 23.
                            j = CInt(SepText(2)) + 3
                            ' ElementVertices holds the element type field, not a node count; it
                            ' indexes NumToV and NumToInCFP.
                            ElementVertices = CInt(SepText(1))
                            Dim indices(NumToV(ElementVertices) - 1) As Integer

                            k = CInt(SepText(0)) - 1
                            VolMesh.Element(k) = New modMeshClasses.Elements
                            With VolMesh.Element(k)
                                .ID = CInt(SepText(0))
                                .Type = NumToInCFP(ElementVertices)
                                For i = j To j + indices.Length - 1
                                    indices(i - j) = CInt(SepText(i))
                                Next
                                .VIndices = indices
                            End With
                        Loop Until InStr(TempStr.ToUpper, "$END") > 0
                    End If
                Loop Until rfile.EndOfStream
            End If
            rfile.Close()

            ReDim VolMeshNames(0)
            ' Here the single body takes the name in UseFileBaseName instead of Body0.
            VolMeshNames(0) = UseFileBaseName

            StatusUpdate(LANG.Translate("Loaded", " ") & VolMesh.Element.Length.ToString + " " & LANG.Translate("Elements", ", ") & VolMesh.Vertex.Length.ToString + " " & LANG.Translate("Nodes"), True)
            ' _VolMeshLoaded is set only when both elements and vertices were found; it is not
            ' cleared here.
            If VolMesh.Element.Length > 0 AndAlso VolMesh.Vertex.Length > 0 Then _VolMeshLoaded = True
            Surface2DRepresentation()
        Catch ex As Exception
            ErrorHandling(ex.Message, "ToolLoadGMSH", ex)
        Finally
            ' Closing here also covers the error path, where the Close above is skipped.
            rfile.Close()
        End Try
    End Sub

End Class

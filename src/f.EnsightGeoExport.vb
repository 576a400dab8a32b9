' Writes the current volume mesh as a binary geometry file and, beside it, a small text case file
' that names that geometry file. The geometry file is made of 80-character text records with raw
' 4-byte integer and single-precision fields between them. Each name in VolMeshNames becomes one
' part. For each part, the elements whose ID equals the body index are gathered, their vertices
' are renumbered compactly from zero, and the part is written as a coordinates block followed by
' one section per element type. SaveGEO stores each element as an ArrayList row, while SaveGEO_TMP
' copies elements and vertices into Elements and Verts objects, can first remove midside nodes,
' and keeps 2D elements when both the surface and volume meshes are loaded. Both methods read the
' shared VolMesh, VolMeshNames and UseFileName state and report the written byte count through
' StatusUpdate.
Option Compare Text

Imports System.IO

Imports System.Windows.Threading

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' FileName must end in a three-character extension, because the case file name is built by
    ''' replacing its last three characters.
    ''' </summary>
    Private Sub SaveGEO_TMP(ByRef FileName As String)
        ' Records end with a bare line feed rather than CR+LF, and the padded strings below rely
        ' on that single character to make 80-byte records.
        Dim CRLF As Char = Microsoft.VisualBasic.vbLf
        Dim MakeCaseFile As Integer = 1
        Dim VolMeshPresent As Boolean = False
        ' When both meshes are loaded, 2D elements stay in the export; otherwise the filter
        ' further down drops them.
        If _SurfaceMeshLoaded And _VolMeshLoaded Then VolMeshPresent = True

        If MakeCaseFile Then
            ' For example, C:\data\pump.geo gives C:\data\pump.case, and the model line names only
            ' pump.geo (the last segment after a backslash), so the two files have to sit in the
            ' same folder.
            Dim CaseFileName As String = Mid(FileName, 1, Len(FileName) - 3) & "case"
            Dim CaseSW As StreamWriter = New StreamWriter(CaseFileName)
            Dim SBar As Char = Char.Parse("\")
            Dim DirList() As String = FileName.Split(SBar)
            CaseSW.Write("FORMAT" & CRLF)
            CaseSW.Write("type: ensight gold" & CRLF)
            CaseSW.Write("GEOMETRY" & CRLF)
            CaseSW.Write("model: " & DirList(DirList.Length - 1) & CRLF)
            CaseSW.Write("VARIABLE" & CRLF)
            CaseSW.Write("TIME" & CRLF)
            ' A single time step with time value 0 is declared, since only static geometry is
            ' written.
            CaseSW.Write("time set:" & Space(15) & "1" & CRLF)
            CaseSW.Write("number of steps:" & Space(8) & "1" & CRLF)
            CaseSW.Write("filename start number:" & Space(2) & "0" & CRLF)
            CaseSW.Write("filename increment:" & Space(5) & "1" & CRLF)
            CaseSW.Write("time values:" & Space(12) & "0" & CRLF)
            CaseSW.Write("#SCRIPTS" & CRLF)
            CaseSW.WriteLine()
            CaseSW.Close()
        End If

        ' Binary fields below are written as Chr characters through AppInfo.SysEncoding, so they
        ' reach the disk unchanged only if that encoding maps each code from 0 to 255 to one byte.
        Dim sw As StreamWriter = New StreamWriter(FileName, False, AppInfo.SysEncoding)
        ' Midside node removal runs before any vertex is gathered, so the renumbering below sees
        ' whatever connectivity RemoveMidNodes leaves.
        If CFG.VolumeMeshMidsideNodes.ToLower = "remove" Then RemoveMidNodes()

        ' Each header line here is 79 characters plus the line feed, which gives one 80-byte
        ' record.
        sw.Write("C Binary                                                                       " & CRLF)
        ' The prefix is 33 characters and the name is padded or cut to 46, making 79 in all: a
        ' 10-character name gets 36 spaces, and a 60-character name keeps only its first 46
        ' characters.
        If Len(UseFileName) < 47 Then
            sw.Write("Exported from InStep V 2.3 (From " & UseFileName & Space(46 - Len(UseFileName)) & CRLF)
        Else
            sw.Write("Exported from InStep V 2.3 (From " & Mid(UseFileName, 1, 46) & CRLF)
        End If
        sw.Write("                                                                               " & CRLF)
        ' With node and element IDs off, no ID arrays are written, and connectivity refers to each
        ' node by its 1-based position in the part's coordinates block.
        sw.Write("node id off                                                                    " & CRLF)
        sw.Write("element id off                                                                 " & CRLF)

        ' Maps each mesh vertex index to its compact index within the current part, with -1
        ' meaning not yet used; it is reset to -1 at the start of every body.
        Dim NewNodeIDs(VolMesh.Vertex.Length) As Integer
        ' With no names set, the whole mesh is exported as a single part, and the default name
        ' stays in VolMeshNames afterwards.
        If VolMeshNames Is Nothing Then
            ReDim VolMeshNames(0)
            VolMeshNames(0) = "Body0"
        End If
        Dim ElementsProcessed As Integer
        ' Per-part counts indexed by position in GeoTypes; the array is reallocated for each part
        ' so that counts do not carry over between parts.
        Dim ElementTypes(11) As Integer
        Dim GeoValid As Boolean = True
        Dim k As Integer
        ' The body index i is matched against each element's ID field, so element IDs serve as
        ' body numbers, and the part number written is i + 1.
        For i = 0 To VolMeshNames.Length - 1

            ' Sized for the worst case where every vertex and element belongs to this body, then
            ' trimmed after gathering.
            Dim GeoVerts(VolMesh.Vertex.Length - 1) As Verts
            Dim GeoElements(VolMesh.Element.Length - 1) As Elements
            ElementsProcessed = 0
            Dim NewNodeIDsFilled As Integer = 0
            For j = 0 To NewNodeIDs.Length - 1
                NewNodeIDs(j) = -1
            Next
            For j = 0 To VolMesh.Element.Length - 1
                If VolMesh.Element(j) Is Nothing Then Continue For
                If VolMesh.Element(j).ID = i Then
                    If VolMesh.Element(j).VIndices Is Nothing Then Continue For
                    For k = 0 To VolMesh.Element(j).VIndices.Length - 1
                        ' VIndices are 1-based. For example, if the body's first element
                        ' references 7, 3, 7, then vertex index 6 maps to 0 and index 2 maps to 1,
                        ' the repeated 7 reuses 0, and GeoVerts receives the two vertices in order
                        ' of first use.
                        Dim iVert As Integer = VolMesh.Element(j).VIndices(k) - 1
                        If NewNodeIDs(iVert) = -1 Then
                            NewNodeIDs(iVert) = NewNodeIDsFilled
                            GeoVerts(NewNodeIDsFilled) = New Verts(VolMesh.Vertex(iVert))
                            NewNodeIDsFilled += 1
                        End If
                    Next
                    ' The copy still holds the original 1-based vertex indices, which are
                    ' translated only after the 2D filter.
                    GeoElements(ElementsProcessed) = New Elements(VolMesh.Element(j))
                    ElementsProcessed += 1
                End If
            Next

            ' If the body has no vertices or elements, these become empty arrays.
            ReDim Preserve GeoVerts(NewNodeIDsFilled - 1)
            ReDim Preserve GeoElements(ElementsProcessed - 1)


            ' Keeps only elements whose type ranks above shell3; if none remain, GeoValid is False
            ' and this body produces no part at all.
            If VolMeshPresent = False Then
                Dim tGeoElements(GeoElements.Length - 1) As Elements
                ElementsProcessed = 0
                For j = 0 To GeoElements.Length - 1
                    If GeoElements(j).Type > ElementType.shell3 Then 'Not a 2D element
                        tGeoElements(ElementsProcessed) = New Elements(GeoElements(j))
                        ElementsProcessed += 1
                    End If
                Next
                ' Vertices that were gathered only for dropped 2D elements stay in GeoVerts, so
                ' the coordinates block can list them, and the compact indices of the kept
                ' elements remain valid.
                If ElementsProcessed > 0 Then
                    GeoValid = True
                    ReDim Preserve tGeoElements(ElementsProcessed - 1)
                    ReDim GeoElements(tGeoElements.Length - 1)
                    Array.Copy(tGeoElements, GeoElements, tGeoElements.Length)
                Else
                    GeoValid = False
                End If
            End If

            ' Original indices are translated through NewNodeIDs into tGeoElements, while
            ' GeoElements keeps its type codes for the section tests below; the writer later adds
            ' 1 to each index.
            If GeoValid Then
                Dim tGeoElements(GeoElements.Length - 1) As Elements
                For j = 0 To GeoElements.Length - 1
                    tGeoElements(j) = New Elements(GeoElements(j).VIndices.Length - 1)
                    For k = 0 To GeoElements(j).VIndices.Length - 1
                        Dim OldIndex As Integer = GeoElements(j).VIndices(k) - 1
                        tGeoElements(j).VIndices(k) = NewNodeIDs(OldIndex)
                    Next
                Next

                sw.Write("part" & Space(75) & CRLF)
                ' The four characters are the part number i + 1 as a 32-bit integer. The body name
                ' follows, padded to an 80-byte record. A name longer than
                ' 79 characters makes Space throw.
                Dim PartBytes As Byte() = CharsFromInt(i + 1)
                sw.Write(Chr(PartBytes(0)) & Chr(PartBytes(1)) & Chr(PartBytes(2)) & Chr(PartBytes(3)) & VolMeshNames(i) & Space(79 - Len(VolMeshNames(i))) & CRLF)
                sw.Write("coordinates" & Space(68) & CRLF)
                ' The node count is written as 4 bytes, followed by all X values, then all Y
                ' values, then all Z values, each as the 4 bytes that ConvertSingleToChars
                ' returns.
                Dim TmpBytes As Byte() = CharsFromInt(GeoVerts.Length)
                For j = 0 To 3
                    sw.Write(Chr(TmpBytes(j)))
                Next
                For j = 0 To GeoVerts.Length - 1
                    TmpBytes = ConvertSingleToChars(GeoVerts(j).Loc.X)
                    For k = 0 To 3
                        sw.Write(Chr(TmpBytes(k)))
                    Next
                Next
                For j = 0 To GeoVerts.Length - 1
                    TmpBytes = ConvertSingleToChars(GeoVerts(j).Loc.Y)
                    For k = 0 To 3
                        sw.Write(Chr(TmpBytes(k)))
                    Next
                Next
                For j = 0 To GeoVerts.Length - 1
                    TmpBytes = ConvertSingleToChars(GeoVerts(j).Loc.Z)
                    For k = 0 To 3
                        sw.Write(Chr(TmpBytes(k)))
                    Next
                Next

                ' Each code in GeoTypes pairs with the keyword at the same index in GeoNames;
                ' keywords are padded to 9 characters so that, with 70 spaces, each section header
                ' is 79 characters.
                Dim GeoTypes() As Integer = {23, 24, 26, 28, 34, 35, 36, 38, 310, 313, 315, 320}
                ' ElemTypeID is a reverse lookup from type code to GeoTypes index; codes not
                ' listed keep 0 and so resolve to the first keyword.
                Dim ElemTypeID(320) As Integer
                Dim GeoNames() As String = {"tria3    ", "quad4    ", "tria6    ", "quad8    ",
                                    "tetra4   ", "pyramid5 ", "penta6   ", "hexa8    ", "tetra10  ",
                                    "pyramid13", "penta15  ", "hexa20   "}
                ReDim ElementTypes(11)

                For j = 0 To 320
                    If GeoTypes.Contains(j) Then
                        For k = 0 To GeoTypes.Length - 1
                            If GeoTypes(k) = j Then
                                ElemTypeID(j) = k
                            End If
                        Next
                    End If
                Next
                ' TypeResults and NameResults hold each type and its keyword in the order first
                ' met among the elements, and sections are written in that order.
                Dim TypeResults As Collections.ArrayList = New Collections.ArrayList
                Dim NameResults As Collections.ArrayList = New Collections.ArrayList
                Dim NumTypeResults As Collections.ArrayList = New Collections.ArrayList
                Dim ThisType As Integer

                For j = 0 To GeoElements.Length - 1
                    ThisType = GeoElements(j).Type
                    If TypeResults.Contains(ThisType) = False Then
                        TypeResults.Add(ThisType)
                        NameResults.Add(GeoNames(ElemTypeID(ThisType)))
                    End If
                    ElementTypes(ElemTypeID(ThisType)) += 1
                Next
                'Put sections into proper order
                k = 0
                ' Each pass scans GeoTypes for TypeResults(k) and advances k on a match, so
                ' NumTypeResults(j) ends up as the count for TypeResults(j). For example, if types
                ' are met as 38 and then 34, the first pass matches 38 at index 7 but finds no 34
                ' after it, and the second pass matches 34 at index 4.
                For j = 0 To TypeResults.Count - 1
                    For n = 0 To ElementTypes.Length - 1
                        If GeoTypes(n) = CInt(TypeResults(k)) Then
                            NumTypeResults.Add(ElementTypes(n))
                            k += 1
                            If k >= TypeResults.Count Then Exit For
                        End If
                    Next
                    If k >= TypeResults.Count Then Exit For
                Next

                ' This check runs after the part's coordinates have been written; on expiry the
                ' export stops before this part's element sections and skips the status update.
                If AppSettings.isTimeExpired Then
                    TrialProcessExpired()
                    Exit Sub
                End If

                ' Each section holds a keyword record, the element count as 4 bytes, and then the
                ' node numbers of every element of that type as 4-byte integers.
                For j = 0 To TypeResults.Count - 1
                    sw.Write(NameResults(j) & Space(70) & CRLF)
                    TmpBytes = CharsFromInt(CInt(NumTypeResults(j)))
                    For k = 0 To 3
                        sw.Write(Chr(TmpBytes(k)))
                    Next

                    ' All elements are rescanned for each section, and the index k addresses both
                    ' GeoElements and tGeoElements because the two arrays hold the same elements
                    ' at the same positions.
                    For k = 0 To GeoElements.Length - 1
                        If GeoElements(k).Type = CInt(TypeResults(j)) Then
                            For n = 0 To GeoElements(k).VIndices.Length - 1
                                ' Compact indices are 0-based, so adding 1 gives each node's
                                ' 1-based position in this part's coordinates block.
                                TmpBytes = CharsFromInt(tGeoElements(k).VIndices(n) + 1)
                                For m = 0 To 3
                                    sw.Write(Chr(TmpBytes(m)))
                                Next
                            Next
                        End If
                    Next
                Next

            End If
        Next
        ' Flushing before reading BaseStream.Length makes the reported size include buffered
        ' output.
        sw.Flush()
        StatusUpdate(LANG.Translate("Wrote", " ") & Format(sw.BaseStream.Length, "###,###,###,###,###,###,###") & " " & LANG.Translate("bytes"), True)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Each element is held as an ArrayList row: item 0 is the element ID (the body number), item 1
    ''' is the type code, and items 2 onward are the vertex indices.
    ''' </summary>
    Private Sub SaveGEO(ByRef FileName As String)
        Dim CRLF As Char = Microsoft.VisualBasic.vbLf
        Dim MakeCaseFile As Integer = 1
        ' This flag is never set True here, so 2D elements are always filtered out of this export.
        Dim VolMeshPresent As Boolean = False

        If MakeCaseFile Then
            Dim CaseFileName As String = Mid(FileName, 1, Len(FileName) - 3) & "case"
            Dim CaseSW As StreamWriter = New StreamWriter(CaseFileName)
            Dim SBar As Char = Char.Parse("\")
            Dim DirList() As String = FileName.Split(SBar)
            CaseSW.Write("FORMAT" & CRLF)
            CaseSW.Write("type: ensight gold" & CRLF)
            CaseSW.Write("GEOMETRY" & CRLF)
            CaseSW.Write("model: " & DirList(DirList.Length - 1) & CRLF)
            CaseSW.Write("VARIABLE" & CRLF)
            CaseSW.Write("TIME" & CRLF)
            CaseSW.Write("time set:" & Space(15) & "1" & CRLF)
            CaseSW.Write("number of steps:" & Space(8) & "1" & CRLF)
            CaseSW.Write("filename start number:" & Space(2) & "0" & CRLF)
            CaseSW.Write("filename increment:" & Space(5) & "1" & CRLF)
            CaseSW.Write("time values:" & Space(12) & "0" & CRLF)
            CaseSW.Write("#SCRIPTS" & CRLF)
            CaseSW.WriteLine()
            CaseSW.Close()
        End If

        Dim sw As StreamWriter = New StreamWriter(FileName, False, AppInfo.SysEncoding)
        sw.Write("C Binary                                                                       " & CRLF)
        If Len(UseFileName) < 47 Then
            sw.Write("Exported from InStep V 2.0 (From " & UseFileName & Space(46 - Len(UseFileName)) & CRLF)
        Else
            sw.Write("Exported from InStep V 2.0 (From " & Mid(UseFileName, 1, 46) & CRLF)
        End If
        sw.Write("                                                                               " & CRLF)
        sw.Write("node id off                                                                    " & CRLF)
        sw.Write("element id off                                                                 " & CRLF)

        Dim NewNodeIDs(VolMesh.Vertex.Length) As Integer
        If VolMeshNames Is Nothing Then
            ReDim VolMeshNames(0)
            VolMeshNames(0) = "Body0"
        End If
        Dim ElementsProcessed As Integer
        Dim ElementTypes(11) As Integer
        Dim GeoValid As Boolean = True
        Dim k As Integer
        For i = 0 To VolMeshNames.Length - 1

            Dim GeoVerts(VolMesh.Vertex.Length - 1) As Point3Ds
            Dim GeoVertTags(GeoVerts.Length - 1) As Integer
            Dim GeoElements(VolMesh.Element.Length - 1) As IntegerArrayList
            ElementsProcessed = 0
            Dim NewNodeIDsFilled As Integer = 0
            For j = 0 To NewNodeIDs.Length - 1
                NewNodeIDs(j) = -1
            Next
            For j = 0 To VolMesh.Element.Length - 1
                ' Vertices are renumbered by first use as in SaveGEO_TMP, and each matching
                ' element is then appended as one row of ID, type and raw 1-based vertex indices.
                If VolMesh.Element(j).ID = i Then
                    For k = 0 To VolMesh.Element(j).VIndices.Length - 1
                        Dim iVert As Integer = VolMesh.Element(j).VIndices(k) - 1
                        If NewNodeIDs(iVert) = -1 Then
                            NewNodeIDs(iVert) = NewNodeIDsFilled
                            GeoVerts(NewNodeIDsFilled) = VolMesh.Vertex(iVert).Loc
                            GeoVertTags(NewNodeIDsFilled) = VolMesh.Vertex(iVert).Tag
                            NewNodeIDsFilled += 1
                        End If
                    Next
                    ' An allocated slot is reused, but AL is always replaced, so no values from an
                    ' earlier element remain.
                    If GeoElements(ElementsProcessed) Is Nothing Then
                        GeoElements(ElementsProcessed) = New IntegerArrayList
                    End If
                    GeoElements(ElementsProcessed).AL = New ArrayList
                    GeoElements(ElementsProcessed).AL.Add(VolMesh.Element(j).ID)
                    GeoElements(ElementsProcessed).AL.Add(VolMesh.Element(j).Type)
                    For k = 0 To VolMesh.Element(j).VIndices.Length - 1
                        GeoElements(ElementsProcessed).AL.Add(VolMesh.Element(j).VIndices(k))
                    Next
                    ElementsProcessed += 1
                End If
            Next

            ReDim Preserve GeoVerts(NewNodeIDsFilled - 1)
            ReDim Preserve GeoElements(ElementsProcessed - 1)


            If VolMeshPresent = False Then
                Dim tGeoElements(GeoElements.Length - 1) As Elements
                ElementsProcessed = 0
                For j = 0 To GeoElements.Length - 1
                    ' Rows of types above shell3 are unpacked into Elements objects and later
                    ' repacked into fresh rows with the same layout; VIndices gets upper bound
                    ' Count - 3 because the first two items are not vertices.
                    If CInt(GeoElements(j).AL(1)) > ElementType.shell3 Then 'Not a 2D element
                        If tGeoElements(ElementsProcessed) Is Nothing Then tGeoElements(ElementsProcessed) = New Elements
                        ReDim tGeoElements(ElementsProcessed).VIndices(GeoElements(j).AL.Count - 3)
                        tGeoElements(ElementsProcessed).ID = CInt(GeoElements(j).AL(0))
                        tGeoElements(ElementsProcessed).Type = CInt(GeoElements(j).AL(1))
                        For k = 2 To GeoElements(j).AL.Count - 1
                            tGeoElements(ElementsProcessed).VIndices(k - 2) = CInt(GeoElements(j).AL(k))
                        Next
                        ElementsProcessed += 1
                    End If
                Next
                If ElementsProcessed > 0 Then
                    GeoValid = True
                    ReDim Preserve tGeoElements(ElementsProcessed - 1)
                    ReDim GeoElements(tGeoElements.Length - 1)
                    For j = 0 To tGeoElements.Length - 1
                        If GeoElements(j) Is Nothing Then GeoElements(j) = New IntegerArrayList
                        GeoElements(j).AL = New ArrayList
                        GeoElements(j).AL.Add(tGeoElements(j).ID)
                        GeoElements(j).AL.Add(tGeoElements(j).Type)

                        For k = 0 To tGeoElements(j).VIndices.Length - 1
                            GeoElements(j).AL.Add(tGeoElements(j).VIndices(k))
                        Next
                    Next
                Else
                    GeoValid = False
                End If
            End If

            If GeoValid Then
                'Remap the volume elements to use the new vertex numbering
                For j = 0 To GeoElements.Length - 1
                    ' Starting at item 2 skips the ID and type; afterwards the rows hold 0-based
                    ' compact indices, which the writer shifts back by 1.
                    For k = 2 To GeoElements(j).AL.Count - 1
                        Dim OldIndex As Integer = CInt(GeoElements(j).AL(k)) - 1
                        GeoElements(j).AL(k) = NewNodeIDs(OldIndex)
                    Next
                Next


                sw.Write("part" & Space(75) & CRLF)
                Dim PartBytes As Byte() = CharsFromInt(i + 1)
                ' Same record layout as in SaveGEO_TMP: 4 part-number bytes, then the body name,
                ' then padding whose length depends on the name.
                sw.Write(Chr(PartBytes(0)) & Chr(PartBytes(1)) & Chr(PartBytes(2)) & Chr(PartBytes(3)) & VolMeshNames(i) & Space(79 - Len(VolMeshNames(i))) & CRLF)
                sw.Write("coordinates" & Space(68) & CRLF)
                Dim TmpBytes As Byte() = CharsFromInt(GeoVerts.Length)
                For j = 0 To 3
                    sw.Write(Chr(TmpBytes(j)))
                Next
                For j = 0 To GeoVerts.Length - 1
                    TmpBytes = ConvertSingleToChars(GeoVerts(j).X)
                    For k = 0 To 3
                        sw.Write(Chr(TmpBytes(k)))
                    Next
                Next
                For j = 0 To GeoVerts.Length - 1
                    TmpBytes = ConvertSingleToChars(GeoVerts(j).Y)
                    For k = 0 To 3
                        sw.Write(Chr(TmpBytes(k)))
                    Next
                Next
                For j = 0 To GeoVerts.Length - 1
                    TmpBytes = ConvertSingleToChars(GeoVerts(j).Z)
                    For k = 0 To 3
                        sw.Write(Chr(TmpBytes(k)))
                    Next
                Next

                ' The code-to-keyword pairs are the same as in SaveGEO_TMP but in a different
                ' order, so ElemTypeID indices differ while each code still selects the same
                ' keyword.
                Dim GeoTypes() As Integer = {23, 26, 24, 28, 34, 310, 35, 313, 36, 315, 38, 320}
                Dim ElemTypeID(320) As Integer
                Dim GeoNames() As String = {"tria3    ", "tria6    ", "quad4    ", "quad8    ",
                                    "tetra4   ", "tetra10  ", "pyramid5 ", "pyramid13", "penta6   ", "penta15  ", "hexa8    ", "hexa20   "}
                ReDim ElementTypes(11)

                For j = 0 To 320
                    If GeoTypes.Contains(j) Then
                        For k = 0 To GeoTypes.Length - 1
                            If GeoTypes(k) = j Then
                                ElemTypeID(j) = k
                            End If
                        Next
                    End If
                Next
                Dim TypeResults As Collections.ArrayList = New Collections.ArrayList
                Dim NameResults As Collections.ArrayList = New Collections.ArrayList
                Dim NumTypeResults As Collections.ArrayList = New Collections.ArrayList
                Dim ThisType As Integer

                For j = 0 To GeoElements.Length - 1
                    ThisType = CInt(GeoElements(j).AL(1))
                    If TypeResults.Contains(ThisType) = False Then
                        TypeResults.Add(ThisType)
                        NameResults.Add(GeoNames(ElemTypeID(ThisType)))
                    End If
                    ElementTypes(ElemTypeID(ThisType)) += 1
                Next
                'Put sections into proper order
                k = 0
                ' With this GeoTypes order, types met as 38 and then 34 match 38 at index 10 on
                ' the first pass and 34 at index 4 on the second pass.
                For n = 0 To TypeResults.Count - 1
                    For j = 0 To ElementTypes.Length - 1
                        If GeoTypes(j) = CInt(TypeResults(k)) Then
                            NumTypeResults.Add(ElementTypes(j))
                            k += 1
                            If k >= TypeResults.Count Then Exit For
                        End If
                    Next
                    If k >= TypeResults.Count Then Exit For
                Next

                ' On expiry, the element sections of the current part and the status update are
                ' skipped.
                If AppSettings.isTimeExpired Then
                    TrialProcessExpired()
                    Exit Sub
                End If

                For j = 0 To TypeResults.Count - 1
                    sw.Write(NameResults(j) & Space(70) & CRLF)
                    TmpBytes = CharsFromInt(CInt(NumTypeResults(j)))
                    For k = 0 To 3
                        sw.Write(Chr(TmpBytes(k)))
                    Next
                    For n = 0 To GeoElements.Length - 1
                        If CInt(GeoElements(n).AL(1)) = CInt(TypeResults(j)) Then
                            For k = 2 To GeoElements(n).AL.Count - 1
                                ' The rows already hold 0-based compact indices, so adding 1 gives
                                ' 1-based node numbers within the part.
                                TmpBytes = CharsFromInt(CInt(GeoElements(n).AL(k)) + 1)
                                For m = 0 To 3
                                    sw.Write(Chr(TmpBytes(m)))
                                Next
                            Next
                        End If
                    Next
                Next

            End If
        Next
        sw.Flush()
        ' The byte count comes from the underlying stream after the flush and is shown with group
        ' separators.
        StatusUpdate(LANG.Translate("Wrote", " ") & Format(sw.BaseStream.Length, "###,###,###,###,###,###,###") & " " & LANG.Translate("bytes"), True)
        sw.Close()
    End Sub

End Class

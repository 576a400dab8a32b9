Option Compare Text

#Region " Imports "

Imports System.IO
Imports System.Math
Imports System.Array
Imports System.Windows.Window
Imports System.Runtime.InteropServices

#End Region

Partial Public Class f
    Inherits System.Windows.Window

#Region " Mesh file support "

    ''' <summary>
    ''' Builds the whole deck in memory, then either writes it to FileName or hands it back through
    ''' Output. Vertices are numbered from 1 in array order, and element i is written with id i + 1.
    ''' </summary>
    Private Sub SaveNAS(ByRef FileName As String, Optional ByRef Output As Object = Nothing)
        ' Every card is appended to this one in-memory stream, and nothing reaches disk or the
        ' caller until all of them are built. An exception partway through, such as a short
        ' VIndices array, therefore leaves any existing file at FileName untouched.
        Dim ms As New MemoryStream
        ' i walks vertices and then elements and becomes the written id as i + 1; ii walks the
        ' three coordinates or an element's node slots.
        Dim i, ii As Integer

        ' id selects which branch of the Select Case below builds the deck: 0 is free field, 1
        ' short field, 2 large field and 3 large precise.
        Dim id As Integer = 2
        ' Any value other than free or short, including an empty one, selects large field.
        Select Case CFG.NastranFormat.ToLower()
            Case "free" : id = 0
            Case "short" : id = 1
            Case Else : id = 2                         ' Large
        End Select

        ' This runs before any card is written, so whatever it changes in the mesh is what gets
        ' exported, in every layout.
        If CFG.VolumeMeshMidsideNodes.ToLower() = "remove" Then RemoveMidNodes()

        ' nr and nrStr are reused for every vertex. All three slots are overwritten before each
        ' GRID card is written, so nothing carries over from the previous vertex.
        Dim nr(2) As Double
        ' nrStr(0) to nrStr(2) hold the formatted x, y and z. Each layout sets its own width here,
        ' and the card strings below rely on that width to keep columns aligned.
        Dim nrStr(2) As String

        ' A line starting with "$" is a comment card in a bulk data deck, so readers skip this
        ' header. Writing it first also means the stream is never empty.
        AddToMemoryStreamLine(ms, "$ Exported from InStep : (" & AppInfo.SiteLocation & ")")

        ' Each layout writes all GRID cards first and then all element cards, both in array order.
        ' The node ids an element refers to are therefore defined earlier in the deck. Empty
        ' Vertex or Element arrays simply skip their loops and leave only the header.
        Select Case id
            Case 0                                      ' Free_Field
                ' The vertex at array index i becomes grid i + 1, so Vertex(0) is GRID 1, whatever
                ' ids other parts of the program give vertices.
                For i = 0 To VolMesh.Vertex.Length - 1
                    nr(0) = VolMesh.Vertex(i).Loc.X
                    nr(1) = VolMesh.Vertex(i).Loc.Y
                    nr(2) = VolMesh.Vertex(i).Loc.Z
                    For ii = 0 To 2
                        ' Positive numbers get one more mantissa digit than negatives so both come
                        ' out the same width: 1.5 gives "1.5000000E+0" and -1.5 gives
                        ' "-1.500000E+0", 12 characters each. Format follows the current culture,
                        ' so a comma decimal separator is turned into a point. Left as a comma, it
                        ' would also split the field in this comma-separated layout.
                        If nr(ii) >= 0 Then nrStr(ii) = Format(nr(ii), "0.0000000E+0").Replace(",", ".") Else nrStr(ii) = Format(nr(ii), "0.000000E+0").Replace(",", ".")
                    Next
                    ' Worked example: the first vertex at (1.5, -1.5, 0) gives
                    ' "GRID,1,0,1.5000000E+0,-1.500000E+0,0.0000000E+0". The 0 after the id fills
                    ' the coordinate-system field.
                    AddToMemoryStreamLine(ms, "GRID," & (i + 1) & ",0," & nrStr(0) & "," & nrStr(1) & "," & nrStr(2))
                Next

                ' Element ids follow the same i + 1 rule as grids but are counted separately.
                ' Element 1 and grid 1 can both exist because they sit on different card types.
                For i = 0 To VolMesh.Element.Length - 1
                    ' Elements with no index array, and types not listed below, produce no card
                    ' but still use up their number, so element ids can have gaps.
                    If VolMesh.Element(i).VIndices IsNot Nothing Then
                        ' Each branch reads a fixed number of VIndices entries, from 3 for tri up
                        ' to 20 for hex20. A shorter array raises IndexOutOfRangeException here
                        ' while the deck is still only in memory. Types are tested in this order,
                        ' and only the first match writes a card.
                        If VolMesh.Element(i).Type = ElementType.tri Then               ' CTRIA3
                            ' The 0 after the element id fills the property field.
                            AddToMemoryStream(ms, "CTRIA3," & (i + 1) & ",0")
                            For ii = 0 To 2
                                ' Node references are written as stored, so VIndices must already
                                ' hold the 1-based grid ids assigned above as i + 1.
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            ' The card is assembled from several AddToMemoryStream calls, and this
                            ' empty AddToMemoryStreamLine closes its line so the next card starts
                            ' fresh.
                            AddToMemoryStreamLine(ms, "")
                        ElseIf VolMesh.Element(i).Type = ElementType.tri6 Then          ' CTRIA6
                            ' The id, the property and six nodes make eight data fields, which is
                            ' as many as one line holds. A 6-node triangle therefore needs no
                            ' continuation.
                            AddToMemoryStream(ms, "CTRIA6," & (i + 1) & ",0")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, "")
                        ElseIf VolMesh.Element(i).Type = ElementType.quad Then          ' CQUAD4
                            ' A CQUAD4 carries four corner nodes, read from VIndices(0) to
                            ' VIndices(3) in stored order.
                            AddToMemoryStream(ms, "CQUAD4," & (i + 1) & ",0")
                            For ii = 0 To 3
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, "")
                        ElseIf VolMesh.Element(i).Type = ElementType.quad8 Then         ' CQUAD8
                            ' Eight nodes do not fit beside the id and property, so the card
                            ' splits 6 + 2. For example, the element at index 9 writes
                            ' "CQUAD8,10,0," and six nodes ending in ",+E10". Its next line is
                            ' ",+E10," followed by nodes 7 and 8.
                            AddToMemoryStream(ms, "CQUAD8," & (i + 1) & ",0")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            ' The free-field line ends with a continuation label built from the
                            ' element number, and the next line starts with the same label. Using
                            ' the element number keeps each label unique across the deck.
                            AddToMemoryStreamLine(ms, ",+E" & (i + 1))
                            ' The label is rebuilt from i + 1 rather than kept in a variable, so
                            ' this line and the one above always carry the same text.
                            AddToMemoryStream(ms, ",+E" & (i + 1))
                            For ii = 6 To 7
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, "")
                        ElseIf VolMesh.Element(i).Type = ElementType.tet Then           ' CTETRA
                            ' A 4-node CTETRA fits on one line: id, property and VIndices(0) to
                            ' VIndices(3).
                            AddToMemoryStream(ms, "CTETRA," & (i + 1) & ",0")
                            For ii = 0 To 3
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, "")
                        ElseIf VolMesh.Element(i).Type = ElementType.tet10 Then         ' CTETRA
                            ' A 10-node CTETRA splits as 6 nodes, then the remaining 4 on a
                            ' continuation line.
                            AddToMemoryStream(ms, "CTETRA," & (i + 1) & ",0")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            ' For the element at index 4, both the end of the first line and the
                            ' start of the second read "+E5", which pairs the two lines.
                            AddToMemoryStreamLine(ms, ",+E" & (i + 1))
                            AddToMemoryStream(ms, ",+E" & (i + 1))
                            For ii = 6 To 9
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, "")
                        ElseIf VolMesh.Element(i).Type = ElementType.pyr Then           ' CPYRAM
                            ' A pyramid reads five entries, VIndices(0) to VIndices(4), so one
                            ' line is enough.
                            AddToMemoryStream(ms, "CPYRAM  ," & (i + 1) & ",0")
                            For ii = 0 To 4
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, "")
                        ElseIf VolMesh.Element(i).Type = ElementType.pri Then           ' CPENTA
                            ' The six prism nodes exactly fill the node slots of the first line,
                            ' so the plain CPENTA needs no continuation while the 15-node form
                            ' below does.
                            AddToMemoryStream(ms, "CPENTA," & (i + 1) & ",0")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, "")
                        ElseIf VolMesh.Element(i).Type = ElementType.pri15 Then         ' CPENTA
                            ' A 15-node CPENTA splits as 6, 6 and 3 nodes over three lines.
                            AddToMemoryStream(ms, "CPENTA," & (i + 1) & ",0")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            ' The first continuation carries nodes 7 to 12 and the second carries
                            ' 13 to 15. Both reuse the same "+E" label because each pair of lines
                            ' matches on its own.
                            AddToMemoryStreamLine(ms, ",+E" & (i + 1))
                            AddToMemoryStream(ms, ",+E" & (i + 1))
                            For ii = 6 To 11
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, ",+E" & (i + 1))
                            AddToMemoryStream(ms, ",+E" & (i + 1))
                            For ii = 12 To 14
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, "")
                        ElseIf VolMesh.Element(i).Type = ElementType.hex Then           ' CHEXA
                            ' A plain 8-node CHEXA splits 6 + 2 in the same way as CQUAD8.
                            AddToMemoryStream(ms, "CHEXA," & (i + 1) & ",0")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, ",+E" & (i + 1))
                            AddToMemoryStream(ms, ",+E" & (i + 1))
                            For ii = 6 To 7
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, "")
                        ElseIf VolMesh.Element(i).Type = ElementType.hex20 Then         ' CHEXA
                            ' A 20-node CHEXA needs four lines: 6 nodes on the first, 6 on each of
                            ' the next two, and the last 2.
                            AddToMemoryStream(ms, "CHEXA," & (i + 1) & ",0")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            ' Each of the three continuations uses the same label text. The ending
                            ' of one line and the start of the next are what join them, so
                            ' repeating the label within a card is harmless.
                            AddToMemoryStreamLine(ms, ",+E" & (i + 1))
                            AddToMemoryStream(ms, ",+E" & (i + 1))
                            For ii = 6 To 11
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, ",+E" & (i + 1))
                            AddToMemoryStream(ms, ",+E" & (i + 1))
                            For ii = 12 To 17
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, ",+E" & (i + 1))
                            AddToMemoryStream(ms, ",+E" & (i + 1))
                            For ii = 18 To 19
                                AddToMemoryStream(ms, "," & VolMesh.Element(i).VIndices(ii))
                            Next
                            AddToMemoryStreamLine(ms, "")
                        End If
                    End If
                Next

            ' Short field has no separators; every field is exactly 8 columns. A value of any
            ' other width shifts every later field on the line, so the formatting below aims at
            ' exactly 8 characters.
            Case 1                                      ' Small Field
                ' The vertex loop mirrors the free-field one: index i becomes grid i + 1 and x, y,
                ' z are read from Loc.
                For i = 0 To VolMesh.Vertex.Length - 1
                    nr(0) = VolMesh.Vertex(i).Loc.X
                    nr(1) = VolMesh.Vertex(i).Loc.Y
                    nr(2) = VolMesh.Vertex(i).Loc.Z
                    For ii = 0 To 2
                        ' Rounding first turns a value such as 9.9999999 into 10, so it takes the
                        ' exponent branch instead of printing as "10.000000", which is one column
                        ' too wide.
                        nr(ii) = Math.Round(nr(ii), 6)
                        ' Every branch yields exactly 8 characters to fill one short field:
                        ' 123.456 gives "1.23E+02", 3.1415926 gives "3.141593", -123.4 gives
                        ' "-1.23E+2" and -3.14159 gives "-3.14159".
                        If nr(ii) >= 10 Then
                            ' From 10 upward only three significant digits survive. For example,
                            ' 1234.5 is written as "1.23E+03", so large coordinates lose precision
                            ' in this layout.
                            nrStr(ii) = Format(nr(ii), "0.00E+00").Replace(",", ".")
                        ElseIf nr(ii) >= 0 Then
                            ' Values from 0 up to just under 10 keep six decimals. For example, 0
                            ' gives "0.000000" and 2.5 gives "2.500000", both 8 characters.
                            nrStr(ii) = Format(nr(ii), "0.000000").Replace(",", ".")
                        ElseIf Math.Round(nr(ii), 5) <= -10 Then
                            ' The test uses a second rounding to five places because the negative
                            ' fixed branch shows only five decimals. For example, -9.999996 rounds
                            ' to -10 here and gives "-1.00E+1" instead of "-10.00000", which would
                            ' be nine characters.
                            nrStr(ii) = Format(nr(ii), "0.00E+0").Replace(",", ".")
                        Else
                            ' Negatives between -10 and 0 lose one decimal to the minus sign, so
                            ' -0.5 gives "-0.50000", still 8 characters.
                            nrStr(ii) = Format(nr(ii), "0.00000").Replace(",", ".")
                        End If
                    Next
                    ' Each field is 8 columns: the card name, the grid id left-aligned and padded,
                    ' 0 in the coordinate-system field, then the three coordinates. An id longer
                    ' than 8 digits gives Space a negative count, which raises an error.
                    AddToMemoryStreamLine(ms, "GRID    " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       " & nrStr(0) & nrStr(1) & nrStr(2))
                Next
                ' Element cards here follow the same type order and node counts as the free-field
                ' branch, but with padded 8-column fields in place of commas.
                For i = 0 To VolMesh.Element.Length - 1
                    If VolMesh.Element(i).VIndices IsNot Nothing Then
                        If VolMesh.Element(i).Type = ElementType.tri Then               ' CTRIA3
                            ' The element at index 41 begins "CTRIA3  42      0       ". That is
                            ' the name, then the id left-aligned in 8 columns, then property 0 in
                            ' the third field.
                            AddToMemoryStream(ms, "CTRIA3  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                            For ii = 0 To 2
                                ' Node ids are left-aligned and padded to 8 columns. A node id of
                                ' nine or more digits makes the Space count negative and raises an
                                ' error partway through the card.
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            ' The line ends right after the last padded node field, so short-field
                            ' element lines carry trailing spaces. vbCrLf is written directly in
                            ' place of an AddToMemoryStreamLine call.
                            AddToMemoryStream(ms, vbCrLf)
                        ElseIf VolMesh.Element(i).Type = ElementType.tri6 Then          ' CTRIA6
                            AddToMemoryStream(ms, "CTRIA6  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStream(ms, vbCrLf)
                        ElseIf VolMesh.Element(i).Type = ElementType.quad Then          ' CQUAD4
                            AddToMemoryStream(ms, "CQUAD4  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                            For ii = 0 To 3
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStream(ms, vbCrLf)
                        ElseIf VolMesh.Element(i).Type = ElementType.quad8 Then         ' CQUAD8
                            AddToMemoryStream(ms, "CQUAD8  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            ' The name, id, property and six node fields fill 72 columns, so this
                            ' "+" lands in column 73 as the continuation marker. The next line
                            ' opens with a matching "+" in its first 8-column field and carries
                            ' the remaining nodes.
                            AddToMemoryStreamLine(ms, "+")
                            ' The continuation's first field is "+" padded to 8 columns, so the
                            ' node fields that follow line up under the node fields of the line
                            ' above.
                            AddToMemoryStream(ms, "+       ")
                            For ii = 6 To 7
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStream(ms, vbCrLf)
                        ElseIf VolMesh.Element(i).Type = ElementType.tet Then           ' CTETRA
                            AddToMemoryStream(ms, "CTETRA  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                            For ii = 0 To 3
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStream(ms, vbCrLf)
                        ElseIf VolMesh.Element(i).Type = ElementType.tet10 Then         ' CTETRA
                            AddToMemoryStream(ms, "CTETRA  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            ' A 10-node CTETRA splits 6 + 4, with nodes 7 to 10 on the
                            ' continuation.
                            AddToMemoryStreamLine(ms, "+")
                            AddToMemoryStream(ms, "+       ")
                            For ii = 6 To 9
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStream(ms, vbCrLf)
                        ElseIf VolMesh.Element(i).Type = ElementType.pyr Then           ' CPYRAM
                            AddToMemoryStream(ms, "CPYRAM  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                            For ii = 0 To 4
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStream(ms, vbCrLf)
                        ElseIf VolMesh.Element(i).Type = ElementType.pri Then           ' CPENTA
                            AddToMemoryStream(ms, "CPENTA  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStream(ms, vbCrLf)
                        ElseIf VolMesh.Element(i).Type = ElementType.pri15 Then         ' CPENTA
                            AddToMemoryStream(ms, "CPENTA  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            ' Each "+" ends one line and each "+       " opens the next, so the
                            ' 15-node CPENTA spans three lines with 6, 6 and 3 nodes.
                            AddToMemoryStreamLine(ms, "+")
                            AddToMemoryStream(ms, "+       ")
                            For ii = 6 To 11
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStreamLine(ms, "+")
                            AddToMemoryStream(ms, "+       ")
                            For ii = 12 To 14
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStream(ms, vbCrLf)
                        ElseIf VolMesh.Element(i).Type = ElementType.hex Then           ' CHEXA
                            ' "CHEXA" has one letter fewer than the other names, so it takes three
                            ' spaces to reach 8 columns.
                            AddToMemoryStream(ms, "CHEXA   " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStreamLine(ms, "+")
                            AddToMemoryStream(ms, "+       ")
                            For ii = 6 To 7
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStream(ms, vbCrLf)
                        ElseIf VolMesh.Element(i).Type = ElementType.hex20 Then         ' CHEXA
                            AddToMemoryStream(ms, "CHEXA   " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                            For ii = 0 To 5
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            ' The 20-node CHEXA takes four lines of 6, 6, 6 and 2 nodes, joined by
                            ' three "+" pairs.
                            AddToMemoryStreamLine(ms, "+")
                            AddToMemoryStream(ms, "+       ")
                            For ii = 6 To 11
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStreamLine(ms, "+")
                            AddToMemoryStream(ms, "+       ")
                            For ii = 12 To 17
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStreamLine(ms, "+")
                            AddToMemoryStream(ms, "+       ")
                            For ii = 18 To 19
                                AddToMemoryStream(ms, VolMesh.Element(i).VIndices(ii) & Space(8 - Len(VolMesh.Element(i).VIndices(ii).ToString)))
                            Next
                            AddToMemoryStream(ms, vbCrLf)
                        End If
                    End If
                Next

            ' Only the GRID cards change width in this layout. Coordinates get 16 columns, which
            ' holds more digits than the 8 of short field.
            Case 2                                      ' Large Field
                For i = 0 To VolMesh.Vertex.Length - 1
                    nr(0) = VolMesh.Vertex(i).Loc.X
                    nr(1) = VolMesh.Vertex(i).Loc.Y
                    nr(2) = VolMesh.Vertex(i).Loc.Z
                    For ii = 0 To 2
                        ' Rounding to ten places before formatting to nine or eight decimals
                        ' limits the digits that reach the string.
                        nr(ii) = Math.Round(nr(ii), 10)
                        ' Leading spaces right-align the number in a 16-character field. For
                        ' example, 12.25 gives "12.250000000", 12 characters, plus 4 spaces, 16
                        ' characters. A number longer than 16 characters makes the space
                        ' count negative and raises an error.
                        If nr(ii) >= 0 Then nrStr(ii) = Format(nr(ii), "0.000000000").Replace(",", ".") Else nrStr(ii) = Format(nr(ii), "0.00000000").Replace(",", ".")
                        ' Values of one million or more in magnitude give 17 characters. For
                        ' example, 1000000 gives "1000000.000000000", so the space count becomes
                        ' -1 and an error is raised.
                        nrStr(ii) = Space(16 - Len(nrStr(ii))) & nrStr(ii)
                    Next
                    ' The large-field grid card spans two lines. The first holds the id
                    ' right-aligned in 16 columns after "GRID*", a blank coordinate-system field,
                    ' then x and y, and ends with "*" to mark the continuation.
                    AddToMemoryStreamLine(ms, "GRID*" & Space(19 - Len((i + 1).ToString)) & (i + 1) & "                " & nrStr(0) & nrStr(1) & "      *")
                    ' The continuation starts with "*" and the grid id in the first 8 columns,
                    ' then z. An id longer than 7 digits is written there as its low 7 digits.
                    AddToMemoryStreamLine(ms, "*" & Space(7 - Len(((i + 1) Mod 10000000).ToString)) & ((i + 1) Mod 10000000).ToString & nrStr(2) & " ")
                Next
                ' Element cards here use the same 8-column fields as short field; only the grid
                ' cards use the large layout.
                For i = 0 To VolMesh.Element.Length - 1
                    ' Inside the With block, .VIndices refers to VolMesh.Element(i). The Type
                    ' tests still spell out the full expression but read the same element.
                    With VolMesh.Element(i)
                        If .VIndices IsNot Nothing Then
                            ' This branch writes exactly the same 8-column element cards as the
                            ' short-field layout, so a change to one must be repeated in the
                            ' other.
                            If VolMesh.Element(i).Type = ElementType.tri Then               ' CTRIA3
                                AddToMemoryStream(ms, "CTRIA3  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 2
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.tri6 Then          ' CTRIA6
                                AddToMemoryStream(ms, "CTRIA6  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.quad Then          ' CQUAD4
                                AddToMemoryStream(ms, "CQUAD4  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 3
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.quad8 Then         ' CQUAD8
                                AddToMemoryStream(ms, "CQUAD8  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 6 To 7
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.tet Then           ' CTETRA
                                AddToMemoryStream(ms, "CTETRA  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 3
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.tet10 Then         ' CTETRA
                                AddToMemoryStream(ms, "CTETRA  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 6 To 9
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.pyr Then           ' CPYRAM
                                AddToMemoryStream(ms, "CPYRAM  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 4
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.pri Then           ' CPENTA
                                AddToMemoryStream(ms, "CPENTA  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.pri15 Then         ' CPENTA
                                AddToMemoryStream(ms, "CPENTA  " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 6 To 11
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 12 To 14
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.hex Then           ' CHEXA
                                AddToMemoryStream(ms, "CHEXA   " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 6 To 7
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.hex20 Then         ' CHEXA
                                AddToMemoryStream(ms, "CHEXA   " & (i + 1) & Space(8 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 6 To 11
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 12 To 17
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 18 To 19
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(8 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            End If
                        End If
                    End With
                Next

            ' Large precise uses exponent notation with nine or eight mantissa decimals. This
            ' keeps about ten significant digits at any magnitude and avoids the fixed-decimal
            ' width limit of large field.
            Case 3                                      ' Large Precise
                For i = 0 To VolMesh.Vertex.Length - 1
                    nr(0) = VolMesh.Vertex(i).Loc.X
                    nr(1) = VolMesh.Vertex(i).Loc.Y
                    nr(2) = VolMesh.Vertex(i).Loc.Z
                    For ii = 0 To 2
                        ' Rounding to ten places happens before the exponent format, so the ten
                        ' significant digits of the mantissa come from the rounded value.
                        nr(ii) = Math.Round(nr(ii), 10)
                        ' Positives carry one extra digit so both signs give 15 characters, e.g.
                        ' "1.234567890E+00" and "-1.23456789E+00". The separators written below
                        ' pad each to 16.
                        If nr(ii) >= 0 Then nrStr(ii) = Format(nr(ii), "0.000000000E+00").Replace(",", ".") Else nrStr(ii) = Format(nr(ii), "0.00000000E+00").Replace(",", ".")
                    Next
                    ' Field 1 is "GRID*" padded to 8 columns, then the id and a 0 coordinate
                    ' system in 16-column fields, then x and y. The trailing "*" flags the
                    ' continuation line that carries z.
                    AddToMemoryStreamLine(ms, "GRID*   " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0               " & nrStr(0) & " " & nrStr(1) & " *")
                    ' Unlike the large-field continuation, this one carries no grid id. It is just
                    ' "*" padded to 8 columns, followed by z and one space.
                    AddToMemoryStreamLine(ms, "*       " & nrStr(2) & " ")
                Next
                For i = 0 To VolMesh.Element.Length - 1
                    With VolMesh.Element(i)
                        If .VIndices IsNot Nothing Then
                            If VolMesh.Element(i).Type = ElementType.tri Then               ' CTRIA3
                                ' Element ids and node ids are padded to 16 columns in this
                                ' layout; a value longer than 16 digits raises an error from
                                ' Space.
                                AddToMemoryStream(ms, "CTRIA3  " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 2
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.tri6 Then          ' CTRIA6
                                ' The same layout applies to every element type in this branch:
                                ' name in 8 columns, id in 16, property 0 in 8, then nodes in 16
                                ' columns each.
                                AddToMemoryStream(ms, "CTRIA6  " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.quad Then          ' CQUAD4
                                AddToMemoryStream(ms, "CQUAD4  " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 3
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.quad8 Then         ' CQUAD8
                                AddToMemoryStream(ms, "CQUAD8  " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                ' The name, id, property and six nodes take 8 + 16 + 8 + 96 = 128
                                ' columns, so this "+" lands in column 129.
                                AddToMemoryStreamLine(ms, "+")
                                ' The continuation opens with the same 8-column "+" field as short
                                ' field, while its node fields stay 16 columns wide.
                                AddToMemoryStream(ms, "+       ")
                                For ii = 6 To 7
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.tet Then           ' CTETRA
                                AddToMemoryStream(ms, "CTETRA  " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 3
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.tet10 Then         ' CTETRA
                                AddToMemoryStream(ms, "CTETRA  " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 6 To 9
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.pyr Then           ' CPYRAM
                                AddToMemoryStream(ms, "CPYRAM  " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 4
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.pri Then           ' CPENTA
                                AddToMemoryStream(ms, "CPENTA  " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.pri15 Then         ' CPENTA
                                AddToMemoryStream(ms, "CPENTA  " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 6 To 11
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 12 To 14
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.hex Then           ' CHEXA
                                AddToMemoryStream(ms, "CHEXA   " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 6 To 7
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            ElseIf VolMesh.Element(i).Type = ElementType.hex20 Then         ' CHEXA
                                AddToMemoryStream(ms, "CHEXA   " & (i + 1) & Space(16 - Len((i + 1).ToString)) & "0       ")
                                For ii = 0 To 5
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 6 To 11
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 12 To 17
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStreamLine(ms, "+")
                                AddToMemoryStream(ms, "+       ")
                                For ii = 18 To 19
                                    AddToMemoryStream(ms, .VIndices(ii) & Space(16 - Len(.VIndices(ii).ToString)))
                                Next
                                AddToMemoryStream(ms, vbCrLf)
                            End If
                        End If
                    End With
                Next

        End Select

        ' This check runs after the deck is built but before anything leaves the method. An
        ' expired session therefore writes no file and leaves Output unchanged.
        If AppSettings.isTimeExpired Then : TrialProcessExpired() : Exit Sub : End If

        ' Output is an Object passed ByRef, so the test is on whether the caller supplied anything
        ' at all, not on its type.
        If Output Is Nothing Then                       ' write to file
            ' FileMode.Create replaces any existing file. The buffer is sized to the whole deck,
            ' and WriteThrough asks the system to bypass its write cache. The buffer size must be
            ' positive, which holds because the header line is always written. CInt overflows for
            ' a deck over 2 GB.
            Dim bf As New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.None, CInt(ms.Length), FileOptions.WriteThrough)
            ' WriteTo copies the whole buffer whatever ms.Position is, so the read position, now
            ' at the end after all the appends, has no effect.
            ms.WriteTo(bf)
            ' The grouped format inserts thousands separators from the current culture; the
            ' byte-array path below reports the plain number instead.
            StatusUpdate(LANG.Translate("Wrote", " ") & Format(ms.Length, "###,###,###,###,###,###,###") & " " & LANG.Translate("bytes"), True)
            ' Close flushes the FileStream's buffer, which is sized to the whole deck, so the
            ' bytes may not reach the file before this call.
            bf.Close()
            bf.Dispose()
        Else
            ' Output is ByRef. Any non-Nothing value passed in selects this branch and is replaced
            ' by the deck's bytes, and FileName is not used.
            Output = ms.ToArray
            ' The plain ToString gives the count without separators, e.g. "12345", unlike the
            ' grouped figure shown after a file write.
            StatusUpdate(LANG.Translate("Wrote", " ") & ms.Length.ToString & " " & LANG.Translate("bytes"), True)
        End If

    End Sub

#End Region

End Class

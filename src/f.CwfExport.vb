' Builds a compressed Wavefront-style export of the model as a byte array. The output starts with
' a text header listing the fully displayed bodies, units, vertex byte width, scale and header
' length. Packed vertex coordinates follow. Then, for each fully displayed body, there is a block
' of colour and transform lines followed by packed triangle indices. Widths 1 to 3 scale
' coordinates by the largest absolute coordinate and merge vertices that pack identically, while
' width 4 writes raw singles. Everything is gathered in one string and then encoded.
Option Compare Text

Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.IO
Imports System.IO.Ports
Imports Microsoft.Win32
Imports System.Windows.Media.Media3D
Imports System.Text

Partial Public Class f
    Inherits System.Windows.Window

#Region "Setup"


    Private Function SaveCompressedOBJ() As Byte()
        Dim strTXT As String = ""
        Dim i, j, k, l As Integer
        Dim helpweb As String = "http://www.cwf-format.example/instep/cwf.htm"

        Dim VerticeFormat As Integer = 2

        Dim HeadStr As String = ""

        Dim GridSize As Double = Double.MinValue
        ' Only the first character of CWFBytesFormat is read. "3,0" gives width 3; a digit outside
        ' 1 to 4, such as "7,0", falls back to 2 without touching the setting; a non-digit falls
        ' back to 2 and rewrites the stored setting as "2,0".
        If Integer.TryParse(Mid(CFG.CWFBytesFormat, 1, 1), VerticeFormat) Then
            If VerticeFormat <= 0 OrElse VerticeFormat >= 5 Then VerticeFormat = 2
        Else
            VerticeFormat = 2
            CFG.CWFBytesFormat = "2,0"
            CFG.SaveToFile()
        End If

        UpdateFeatureVertices()

        HeadStr = "#InStep Compressed Wavefront File#" & vbNewLine
        HeadStr += "#Format Description available at :#" & vbNewLine
        HeadStr &= "# " & helpweb & " #" & vbNewLine

        ' j counts only bodies shown as FULL, so names are numbered 0, 1, 2 in that order, not by
        ' their position in Bodies.
        j = 0
        For i = 0 To BodiesDisplay.Length - 1
            If BodiesDisplay(i).Representation.ToUpper = "FULL" Then
                HeadStr &= ("Name," & j & "=""" & Bodies(i).Name & """" & vbNewLine)
                j += 1
            End If
        Next
        ' B and C both take the FULL-body count, since each body block later carries exactly one
        ' colour.
        HeadStr &= ("B=" & j.ToString)

        'Number of Colors
        HeadStr &= (",C=" & j.ToString)

        'Units
        HeadStr &= (",U=" & CFG.WorkUnits)

        'Material
        HeadStr &= (",M=0")

        'Texture
        HeadStr &= (",T=0")

        ' For widths 1 to 3, S is the largest absolute coordinate over every vertex, including
        ' vertices of bodies that are not exported. For vertices (2,-5,1) and (3,0,4), S=5, so
        ' every scaled coordinate lands in -1..1. Starting at Double.MinValue lets the first
        ' vertex always win.
        If VerticeFormat < 4 Then
            HeadStr &= (",P=" & VerticeFormat)
            For i = 0 To Vertices.Length - 1
                With Vertices(i).Location
                    If Math.Abs(.X) > GridSize Then GridSize = Math.Abs(.X)
                    If Math.Abs(.Y) > GridSize Then GridSize = Math.Abs(.Y)
                    If Math.Abs(.Z) > GridSize Then GridSize = Math.Abs(.Z)
                End With
            Next
        ElseIf VerticeFormat = 4 Then
            HeadStr &= (",P=4")
            ' Width 4 stores coordinates unscaled, so S is written as 1.
            GridSize = 1.0
        Else
            MsgBox("Byte Length not valid")
            Return Nothing
        End If
        ' The invariant culture keeps '.' as the decimal separator on any locale, and the format
        ' forces at least one decimal, so 5 is written as "5.0".
        HeadStr &= (",S=" & GridSize.ToString("0.0###########", System.Globalization.CultureInfo.InvariantCulture))


        ' Vertex1 collects the packed characters of each distinct vertex. VertexIndex maps a
        ' packed key to its new index. NewVertIndex maps each original vertex index to that new
        ' index, and the face loops below depend on it.
        Dim Vertex1 As New List(Of Char)
        Dim VertexIndex As New Dictionary(Of String, Integer)
        Dim NewVertIndex As New Dictionary(Of Integer, Integer)
        Dim VertIndex As Integer = 0
        Dim tmpInt As Integer = 0

        Dim Xtxt, Ytxt, Ztxt As Byte()

        If VerticeFormat = 2 Then
            For i = 0 To Vertices.Length - 1
                ' Each coordinate is divided by S, packed by TwoByteFloat, and written with
                ' element 1 before element 0, giving six characters per vertex.
                Dim tmpTxt(5) As Char
                With Vertices(i).Location
                    Xtxt = TwoByteFloat(.X / GridSize)
                    tmpTxt(0) = Chr(Xtxt(1))
                    tmpTxt(1) = Chr(Xtxt(0))

                    Ytxt = TwoByteFloat(.Y / GridSize)
                    tmpTxt(2) = Chr(Ytxt(1))
                    tmpTxt(3) = Chr(Ytxt(0))

                    Ztxt = TwoByteFloat(.Z / GridSize)
                    tmpTxt(4) = Chr(Ztxt(1))
                    tmpTxt(5) = Chr(Ztxt(0))

                End With
                ' The char array becomes a string key, so two vertices whose six packed characters
                ' match share one index. Example: vertices 0 and 1 are new and get 0 and 1; vertex
                ' 2 packs like vertex 0, so it maps to 0, VertIndex stays 2, and no bytes are
                ' added for it.
                If VertexIndex.TryGetValue(tmpTxt, tmpInt) Then
                    NewVertIndex.Add(i, tmpInt)
                Else
                    VertexIndex.Add(tmpTxt, VertIndex)
                    NewVertIndex.Add(i, VertIndex)
                    VertIndex += 1
                    For l = 0 To 5
                        Vertex1.Add(tmpTxt(l))
                    Next
                End If
            Next
            ' V counts merged vertices, not Vertices.Length.
            HeadStr &= (",V=" & VertIndex.ToString)
            HeadStr &= (",H=")
            ' The added 7 covers the four digits, the ';' and the two newline characters, so H is
            ' the character offset where vertex data starts. Example: a 120-character header gives
            ' "0127;" plus a newline, for 127 in total.
            HeadStr &= (Format(HeadStr.Length + 7, "0000") & ";")

            strTXT &= (HeadStr & vbNewLine)

            For i = 0 To Vertex1.Count - 1
                strTXT &= (Vertex1(i))
            Next
        ElseIf VerticeFormat = 1 Then
            For i = 0 To Vertices.Length - 1
                Dim tmpTxt(2) As Char
                With Vertices(i).Location
                    ' OneByteFloat yields one value per axis, so each vertex takes three
                    ' characters; merging works as in the two-byte case.
                    Dim tmpX = OneByteFloat(.X / GridSize)
                    tmpTxt(0) = Chr(tmpX)
                    Dim tmpY = OneByteFloat(.Y / GridSize)
                    tmpTxt(1) = Chr(tmpY)
                    Dim tmpZ = OneByteFloat(.Z / GridSize)
                    tmpTxt(2) = Chr(tmpZ)


                End With
                If VertexIndex.TryGetValue(tmpTxt, tmpInt) Then
                    NewVertIndex.Add(i, tmpInt)
                Else
                    VertexIndex.Add(tmpTxt, VertIndex)
                    NewVertIndex.Add(i, VertIndex)
                    VertIndex += 1
                    For l = 0 To 2
                        Vertex1.Add(tmpTxt(l))
                    Next
                End If
            Next

            HeadStr &= (",V=" & VertIndex.ToString)
            HeadStr &= (",H=")
            HeadStr &= (Format(HeadStr.Length + 7, "0000") & ";")

            strTXT &= (HeadStr & vbNewLine)

            For i = 0 To Vertex1.Count - 1
                strTXT &= (Vertex1(i))
            Next
        ElseIf VerticeFormat = 3 Then
            For i = 0 To Vertices.Length - 1
                Dim tmpTxt(8) As Char
                With Vertices(i).Location
                    ' ThreeByteFloat elements are written 2, 1, 0, giving nine characters per
                    ' vertex.
                    Xtxt = ThreeByteFloat(.X / GridSize)
                    tmpTxt(0) = Chr(Xtxt(2))
                    tmpTxt(1) = Chr(Xtxt(1))
                    tmpTxt(2) = Chr(Xtxt(0))

                    Ytxt = ThreeByteFloat(.Y / GridSize)
                    tmpTxt(3) = Chr(Ytxt(2))
                    tmpTxt(4) = Chr(Ytxt(1))
                    tmpTxt(5) = Chr(Ytxt(0))

                    Ztxt = ThreeByteFloat(.Z / GridSize)
                    tmpTxt(6) = Chr(Ztxt(2))
                    tmpTxt(7) = Chr(Ztxt(1))
                    tmpTxt(8) = Chr(Ztxt(0))
                End With
                If VertexIndex.TryGetValue(tmpTxt, tmpInt) Then
                    NewVertIndex.Add(i, tmpInt)
                Else
                    VertexIndex.Add(tmpTxt, VertIndex)
                    NewVertIndex.Add(i, VertIndex)
                    VertIndex += 1
                    For l = 0 To 8
                        Vertex1.Add(tmpTxt(l))
                    Next
                End If
            Next

            HeadStr &= (",V=" & VertIndex.ToString)
            HeadStr &= (",H=")
            HeadStr &= (Format(HeadStr.Length + 7, "0000") & ";")

            strTXT &= (HeadStr & vbNewLine)

            For i = 0 To Vertex1.Count - 1
                strTXT &= (Vertex1(i))
            Next
        ElseIf VerticeFormat = 4 Then
            ' Width 4 skips merging, so V is the full vertex count and NewVertIndex stays empty.
            ' Each coordinate is cast to Single, and its four bytes are written in array order 0
            ' to 3.
            HeadStr &= (",V=" & Vertices.Length.ToString)
            HeadStr &= (",H=")
            HeadStr &= (Format(HeadStr.Length + 7, "0000") & ";")

            strTXT &= (HeadStr & vbNewLine)
            For i = 0 To Vertices.Length - 1
                With Vertices(i).Location
                    Xtxt = ConvertSingleToChars(CSng(.X))
                    For j = 0 To 3
                        strTXT &= Chr(Xtxt(j))
                    Next
                    Ytxt = ConvertSingleToChars(CSng(.Y))
                    For j = 0 To 3
                        strTXT &= Chr(Ytxt(j))
                    Next
                    Ztxt = ConvertSingleToChars(CSng(.Z))
                    For j = 0 To 3
                        strTXT &= Chr(Ztxt(j))
                    Next
                End With
            Next
        End If

        ' j is reused here as a body index, and BodiesDisplay is read with the same index as
        ' Bodies.
        For j = 0 To Bodies.Length - 1
            If BodiesDisplay(j).Representation.ToUpper = "FULL" Then
                ' Item1 holds the triangles as index triples, and Item2 is the only value used to
                ' pick the index width.
                Dim tmpims As Tuple(Of List(Of Integer()), Integer) = ToOBJ(j)

                ' The !L line records bytes per face index, chosen by threshold. Item2=300 gives
                ' !L2, so each index takes two bytes.
                If tmpims.Item2 <= 255 Then
                    strTXT &= "!L1" & vbNewLine
                ElseIf tmpims.Item2 <= 65535 Then
                    strTXT &= "!L2" & vbNewLine
                ElseIf tmpims.Item2 <= 16777215 Then
                    strTXT &= "!L3" & vbNewLine
                Else
                    strTXT &= "!L4" & vbNewLine
                End If
                strTXT &= "!T0" & vbNewLine  'Texture is Zero
                ' Each colour channel is padded to three digits, so 7 is written as "007".
                strTXT &= ("!CA=" & Format(BodiesDisplay(j).Color.A, "000") & vbNewLine)
                strTXT &= ("!CR=" & Format(BodiesDisplay(j).Color.R, "000") & vbNewLine)
                strTXT &= ("!CG=" & Format(BodiesDisplay(j).Color.G, "000") & vbNewLine)
                strTXT &= ("!CB=" & Format(BodiesDisplay(j).Color.B, "000") & vbNewLine)
                ' Rotation, translation, scale and the BT entry are written as fixed values;
                ' nothing from the body feeds them.
                strTXT &= ("!RX=0;") & vbNewLine
                strTXT &= ("!RY=0;") & vbNewLine
                strTXT &= ("!RZ=0;") & vbNewLine
                strTXT &= ("!RW=0;") & vbNewLine
                strTXT &= ("!TX=0;") & vbNewLine
                strTXT &= ("!TY=0;") & vbNewLine
                strTXT &= ("!TZ=0;") & vbNewLine
                strTXT &= ("!SC=1;") & vbNewLine
                strTXT &= ("!BT=<>;") & vbNewLine

                Dim Faces As New List(Of Char)
                Dim CntFaces As Integer = 0
                ' The same width test as above is used again, so the index bytes written match the
                ' declared !L value.
                If tmpims.Item2 <= 255 Then
                    If VerticeFormat < 4 Then
                        For i = 0 To tmpims.Item1.Count - 1
                            Dim face As Integer() = tmpims.Item1(i)
                            For k = 0 To 2
                                ' This overwrites the entries of the arrays returned by ToOBJ with
                                ' merged indices. A merged index is never larger than its original
                                ' index, because new numbers are handed out in first-seen order.
                                face(k) = NewVertIndex(face(k))
                            Next
                            ' A triangle that collapses after merging is dropped. Example:
                            ' (4,9,12) with 9 and 12 both merged to 3 becomes (x,3,3) and is
                            ' skipped.
                            If face(0) <> face(1) AndAlso face(0) <> face(2) AndAlso face(1) <> face(2) Then
                                For k = 0 To 2
                                    ' At width 1, only element 0 of ToByteInt's result is written.
                                    Dim b As Byte() = ToByteInt(face(k))
                                    Faces.Add(Chr(b(0)))
                                Next
                                CntFaces += 1
                            Else
                                k = k
                            End If
                        Next
                    ElseIf VerticeFormat = 4 Then
                        For i = 0 To tmpims.Item1.Count - 1
                            ' At width 4, indices stay as ToOBJ returned them, because vertices
                            ' were not renumbered; degenerate triangles are still skipped.
                            Dim face As Integer() = tmpims.Item1(i)
                            If face(0) <> face(1) AndAlso face(0) <> face(2) AndAlso face(1) <> face(2) Then
                                For k = 0 To 2
                                    Dim b As Byte() = ToByteInt(face(k))
                                    Faces.Add(Chr(b(0)))
                                Next
                            End If
                        Next
                    End If

                ElseIf tmpims.Item2 <= 65535 Then
                    If VerticeFormat < 4 Then
                        For i = 0 To tmpims.Item1.Count - 1
                            Dim face As Integer() = tmpims.Item1(i)
                            For k = 0 To 2
                                face(k) = NewVertIndex(face(k))
                            Next
                            If face(0) <> face(1) AndAlso face(0) <> face(2) AndAlso face(1) <> face(2) Then
                                For k = 0 To 2
                                    Dim b As Byte() = ToByteInt(face(k))
                                    ' Two-byte indices are written element 1 then element 0, the
                                    ' same order as the two-byte coordinates.
                                    Faces.Add(Chr(b(1)))
                                    Faces.Add(Chr(b(0)))
                                Next
                            End If
                        Next
                    ElseIf VerticeFormat = 4 Then
                        For i = 0 To tmpims.Item1.Count - 1
                            Dim face As Integer() = tmpims.Item1(i)
                            If face(0) <> face(1) AndAlso face(0) <> face(2) AndAlso face(1) <> face(2) Then
                                For k = 0 To 2
                                    Dim b As Byte() = ToByteInt(face(k))
                                    Faces.Add(Chr(b(1)))
                                    Faces.Add(Chr(b(0)))
                                Next
                            End If
                        Next
                    End If

                ElseIf tmpims.Item2 <= 16777215 Then
                    If VerticeFormat < 4 Then
                        For i = 0 To tmpims.Item1.Count - 1
                            Dim face As Integer() = tmpims.Item1(i)
                            For k = 0 To 2
                                face(k) = NewVertIndex(face(k))
                            Next
                            If face(0) <> face(1) AndAlso face(0) <> face(2) AndAlso face(1) <> face(2) Then
                                For k = 0 To 2
                                    Dim b As Byte() = ToByteInt(face(k))
                                    ' Three-byte indices are written elements 2, 1, 0.
                                    Faces.Add(Chr(b(2)))
                                    Faces.Add(Chr(b(1)))
                                    Faces.Add(Chr(b(0)))
                                Next
                            End If
                        Next
                    ElseIf VerticeFormat = 4 Then
                        For i = 0 To tmpims.Item1.Count - 1
                            Dim face As Integer() = tmpims.Item1(i)
                            If face(0) <> face(1) AndAlso face(0) <> face(2) AndAlso face(1) <> face(2) Then
                                For k = 0 To 2
                                    Dim b As Byte() = ToByteInt(face(k))
                                    Faces.Add(Chr(b(2)))
                                    Faces.Add(Chr(b(1)))
                                    Faces.Add(Chr(b(0)))
                                Next
                            End If
                        Next
                    End If

                Else  '4 Bytes for Integer
                    If VerticeFormat < 4 Then
                        For i = 0 To tmpims.Item1.Count - 1
                            Dim face As Integer() = tmpims.Item1(i)
                            For k = 0 To 2
                                face(k) = NewVertIndex(face(k))
                            Next
                            If face(0) <> face(1) AndAlso face(0) <> face(2) AndAlso face(1) <> face(2) Then
                                For k = 0 To 2
                                    Dim b As Byte() = ToByteInt(face(k))
                                    ' Four-byte indices are written elements 3 down to 0.
                                    Faces.Add(Chr(b(3)))
                                    Faces.Add(Chr(b(2)))
                                    Faces.Add(Chr(b(1)))
                                    Faces.Add(Chr(b(0)))
                                Next
                            End If
                        Next
                    ElseIf VerticeFormat = 4 Then
                        For i = 0 To tmpims.Item1.Count - 1
                            Dim face As Integer() = tmpims.Item1(i)
                            If face(0) <> face(1) AndAlso face(0) <> face(2) AndAlso face(1) <> face(2) Then
                                For k = 0 To 2
                                    Dim b As Byte() = ToByteInt(face(k))
                                    Faces.Add(Chr(b(3)))
                                    Faces.Add(Chr(b(2)))
                                    Faces.Add(Chr(b(1)))
                                    Faces.Add(Chr(b(0)))
                                Next
                            End If
                        Next
                    End If

                End If
                If tmpims.Item2 <= 255 Then
                    ' NF is derived from the character count divided by three indices times the
                    ' index width, so it counts only triangles that were kept. Example: ten kept
                    ' triangles at !L2 give 60 characters, so NF=10.
                    strTXT &= ("!NF=" & (Faces.Count \ 3).ToString & ";" & vbNewLine)
                ElseIf tmpims.Item2 <= 65535 Then
                    strTXT &= ("!NF=" & (Faces.Count \ 6).ToString & ";" & vbNewLine)
                ElseIf tmpims.Item2 <= 16777215 Then
                    strTXT &= ("!NF=" & (Faces.Count \ 9).ToString & ";" & vbNewLine)
                Else
                    strTXT &= ("!NF=" & (Faces.Count \ 12).ToString & ";" & vbNewLine)
                End If
                ' The face bytes follow the NF line with no newline, and the next body's !L line
                ' starts right after them.
                For k = 0 To Faces.Count - 1
                    strTXT &= (Faces.Item(k))
                Next

            End If
        Next

        NewVertIndex = Nothing

        ' The packed binary fields come out as the intended bytes only if SysEncoding turns each
        ' character back into the byte Chr made it from.
        Dim bytOut() As Byte = AppInfo.SysEncoding.GetBytes(strTXT)
        ' The size is shown in units of 1000 bytes with one decimal, so 12345 bytes appear as
        ' "12.3 kB".
        StatusUpdate(LANG.Translate("Wrote", " ") & Format(bytOut.Length / 1000, "###,###,###,###,##0.0") & " kB", True)
        GC.Collect()
        Return bytOut
    End Function

#End Region

End Class

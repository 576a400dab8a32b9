' Imports a mesh from a CWF file into the shared OBJ body and then into the scene, and reads a few
' header integers from a 3DS file. LoadCWF works in two passes: a StreamReader reads text header
' lines for counts, units, precision and body names, then the whole file is read again as bytes,
' vertices are decoded at the H offset, and per-body records are parsed for colour, transform and
' triangle indices. The mesh is then checked, its vertices are renumbered and each body's
' transform is applied. The result goes through ModifyUnits, OBJtoGlobal, RenameBodies and
' ReapplyColors, in that order. Option Compare Text makes the string equality and Select Case
' comparisons below case-insensitive.
Option Compare Text

Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports InStep.eaFormats.DXF
Imports System.IO
Imports InStep.eaDXFWrite
Imports WPG = System.Windows.Media
Imports WF = System.Windows.Forms
Imports SD = System.Drawing
Imports Forms = System.Windows.Forms
Imports InStep.eaValueFormats
Imports InStep.moduleLANG
Imports InStep.modExtSettings
Imports InStep.eaConstants
Imports InStep.modMeshClasses
Imports System.Runtime.InteropServices.Marshal

Partial Public Class f
    Inherits System.Windows.Window

#Region "Structures and Declarations"

'Database and Configuration Variables

#End Region

    ''' <summary>
    ''' Header errors return before OBJ is replaced. Errors found later leave OBJ replaced but
    ''' partly filled, and _SurfaceMeshLoaded is set only once every check has passed.
    ''' </summary>
    Private Sub LoadCWF(ByVal FileName As String)
        Dim CWFFile As New IO.StreamReader(FileName, AppInfo.SysEncoding), FileLine As String = ""
        'Can have Colors defined in file

        Dim ColorLine() As String
        Dim ItmLine() As String
        Dim i As Integer, j As Integer, c As Integer, f As Integer, nVertices As Integer

        Dim BodyCount As Integer, VertexCount As Integer, f_brng As Integer, CWFVersion As Integer

        Dim Units As String = "MM", Scale As Double
        Dim f_vrtxo As Integer, Precision As Integer
        ' Pairs of body index and display name taken from NAME lines. Later code tolerates indices
        ' past the body count and repeated indices.
        Dim BodyNameCollection As List(Of Tuple(Of Integer, String)) = New List(Of Tuple(Of Integer, String))

        ' Header lines are read until one holds a ';' that is not inside a trailing '#' comment.
        ' That line is still parsed, so the closing ';' may share a line with keys. Running out of
        ' lines before then rejects the file.
        Do
            FileLine = CWFFile.ReadLine
            If FileLine Is Nothing Then
                CWFFile.Close()
                StatusUpdate(LANG.Translate("CWF File is not valid. Terminating Import", "."), True)
                Return
            End If
            ' Text after the first '#' is a comment. A blank line, or one that starts with '#',
            ' leaves an empty first part and is skipped.
            ColorLine = FileLine.Split("#")

            If ColorLine(0) = "" Then Continue Do
            Dim NameFound As Boolean = False

            ' Consecutive NAME lines are consumed here. For example, NAME_3="Pump" splits on
            ' quotes and '=' into NAME_3 and Pump, and Mid from the sixth character gives 3, so
            ' (3, Pump) is stored. After each NAME line the next line is read: a blank or comment
            ' line ends this loop and is then skipped as empty, and any other line falls through
            ' to key parsing.
            Do
                If Mid(FileLine.ToUpper, 1, 4) = "NAME" Then
                    NameFound = True
                    Dim ls() As String = FileLine.Split(New Char() {""""c, "="c}, StringSplitOptions.RemoveEmptyEntries)
                    ' The index text must convert to Integer and a value must follow the '=', or
                    ' this line throws.
                    BodyNameCollection.Add(New Tuple(Of Integer, String)(Mid(ls(0), 6), ls(1)))

                    FileLine = If(CWFFile.ReadLine(), "")
                    ColorLine = FileLine.Split("#")

                    If ColorLine(0) = "" Then
                        NameFound = False
                        Continue Do
                    End If
                    Continue Do
                End If
                Exit Do
            Loop While NameFound

            ' Keys are separated by ',' or ';'. For example, "B=2,V=8;" yields B and V, and pieces
            ' without '=' are skipped below.
            ColorLine = ColorLine(0).Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)

            If ColorLine.Length = 0 Then Continue Do
            For c = 0 To ColorLine.Length - 1
                ItmLine = ColorLine(c).Split("="c)
                If ItmLine.Length < 2 Then Continue For

                ' Values convert implicitly, S with the invariant culture, so a non-numeric value
                ' for a numeric key throws. Unknown keys are ignored.
                Select Case ItmLine(0).ToUpper
                    Case "B"
                        BodyCount = ItmLine(1)
                    Case "V"
                        VertexCount = ItmLine(1)
                    Case "C"
                        nVertices = ItmLine(1)
                    Case "U"
                        Units = ItmLine(1)
                    Case "M"
                        f_brng = ItmLine(1)
                    Case "T"
                        CWFVersion = ItmLine(1)
                    Case "H"
                        f_vrtxo = ItmLine(1)
                    Case "P"
                        Precision = ItmLine(1)
                    Case "S"
                        Scale = Double.Parse(ItmLine(1), System.Globalization.CultureInfo.InvariantCulture)
                End Select
            Next
        Loop Until FileLine.Contains(";") AndAlso (InStr(FileLine, "#", vbTextCompare) = 0 OrElse InStr(FileLine, ";", vbTextCompare) < InStr(FileLine, "#", vbTextCompare))

        ' Only version 0 is accepted, which is also the value when no T key appears.
        If CWFVersion <> 0 Then
            Try
                CWFFile.Close()
            Catch Ex As Exception
            End Try
            StatusUpdate(LANG.Translate("CWF File Version", " ") & CWFVersion & " " & LANG.Translate("is not supported by this application", "."), True)
            Return
        End If

        ' B and V are bounded by the file size in bytes before any array is sized from them, so a
        ' negative or huge count is rejected without allocating.
        Dim FileLength As Long = CWFFile.BaseStream.Length
        If BodyCount < 0 OrElse VertexCount < 0 OrElse BodyCount > FileLength OrElse VertexCount > FileLength Then
            Try
                CWFFile.Close()
            Catch Ex As Exception
            End Try
            StatusUpdate(LANG.Translate("CWF File is not valid. Terminating Import", "."), True)
            Return
        End If

        CWFFile.Close()

        OBJ = New OBJBody
        ' The arrays are sized from the header. A B of 0 gives an empty body array, which the
        ' vertex-data check near the end rejects. A V of 0 makes every triangle index out of
        ' range, so the mesh check rejects it.
        ReDim OBJ.Body(BodyCount - 1)
        ReDim OBJ.Vertex(VertexCount - 1)
        ReDim OBJ.Color(VertexCount - 1)

        ' One transform per body, stored as each record is parsed. f_boix is the current body and
        ' starts at -1 so that the first record becomes body 0.
        Dim Tform(BodyCount - 1) As Transform3D, chrVal() As Byte, f_boix As Integer, vtxCount As Integer


        ' The file is read again in full, so H and every later offset count from byte 0 of the
        ' file, header text included.
        chrVal = My.Computer.FileSystem.ReadAllBytes(FileName)
        f_boix = -1 : vtxCount = 0
        Dim X As Double, y As Double, z As Double
        ' Each vertex is three coordinates of P bytes each, packed without gaps from byte H, and
        ' every coordinate is multiplied by S. With no S key Scale stays 0 and every vertex
        ' becomes (0,0,0). If the file ends inside the block, the exception is swallowed and the
        ' vertices not reached stay at (0,0,0).
        If Precision = 1 Then
            'Precision 1, 1 byte = 1 value, all positive
            Try
                For i = f_vrtxo To (VertexCount - 1) * 3 + f_vrtxo Step 3
                    X = FloatFromOneByte(CByte(chrVal(i)))
                    y = FloatFromOneByte(CByte(chrVal(i + 1)))
                    z = FloatFromOneByte(CByte(chrVal(i + 2)))
                    OBJ.Vertex(vtxCount) = New Point3D(X * Scale, y * Scale, z * Scale)
                    vtxCount += 1
                Next i

            Catch ex As Exception
            End Try


        ElseIf Precision = 2 Then
            'Precision 2 - 2 Bytes = 1 value, all positive
            Try
                ' With P = 2, H = 100 and V = 3, the vertices start at bytes 100, 106 and 112.
                For i = f_vrtxo To (VertexCount - 1) * 6 + f_vrtxo Step 6
                    X = FloatFromTwoByte({chrVal(i), chrVal(i + 1)})
                    y = FloatFromTwoByte({chrVal(i + 2), CByte(chrVal(i + 3))})
                    z = FloatFromTwoByte({chrVal(i + 4), CByte(chrVal(i + 5))})
                    OBJ.Vertex(vtxCount) = New Point3D(X * Scale, y * Scale, z * Scale)
                    vtxCount += 1
                Next i

            Catch ex As Exception
            End Try

        ElseIf Precision = 3 Then
            'Precision 3, 3 bytes = 1 value, all positive
            Try
                For i = f_vrtxo To (VertexCount - 1) * 9 + f_vrtxo Step 9
                    X = FloatFromThreeBytes({CByte(chrVal(i)), CByte(chrVal(i + 1)), CByte(chrVal(i + 2))})
                    y = FloatFromThreeBytes({CByte(chrVal(i + 3)), CByte(chrVal(i + 4)), CByte(chrVal(i + 5))})
                    z = FloatFromThreeBytes({CByte(chrVal(i + 6)), CByte(chrVal(i + 7)), CByte(chrVal(i + 8))})
                    OBJ.Vertex(vtxCount) = New Point3D(X * Scale, y * Scale, z * Scale)
                    vtxCount += 1
                Next i

            Catch ex As Exception
            End Try

        ElseIf Precision = 4 Then
            'Precision 4, 4 bytes = 1 value
            Try
                For i = f_vrtxo To (VertexCount - 1) * 12 + f_vrtxo Step 12
                    X = ConvertHexToSingle({chrVal(i), chrVal(i + 1), chrVal(i + 2), chrVal(i + 3)})
                    y = ConvertHexToSingle({chrVal(i + 4), chrVal(i + 5), chrVal(i + 6), chrVal(i + 7)})
                    z = ConvertHexToSingle({chrVal(i + 8), chrVal(i + 9), chrVal(i + 10), chrVal(i + 11)})
                    OBJ.Vertex(vtxCount) = New Point3D(X * Scale, y * Scale, z * Scale)
                    vtxCount += 1
                Next i

            Catch ex As Exception
            End Try

        Else
            ' Any other P, including 0 when the key is absent, stops the load here, after OBJ has
            ' already been replaced by the new empty body.
            MsgBox("Precision type not supported. Exiting Load")
            Exit Sub
        End If

        ' Body records begin two bytes after the vertex block. In the P = 2, H = 100, V = 3
        ' example the block ends at byte 117 and i becomes 3 * 6 + 100 + 2 = 120.
        If Precision = 2 Then
            i = VertexCount * 6 + f_vrtxo + 2
        ElseIf Precision = 1 Then
            i = VertexCount * 3 + f_vrtxo + 2
        ElseIf Precision = 3 Then
            i = VertexCount * 9 + f_vrtxo + 2
        ElseIf Precision = 4 Then
            i = VertexCount * 12 + f_vrtxo + 2
        End If

        Dim bA As Byte, bR As Byte, bG As Byte, bB As Byte, id As String = "", r As Integer
        Dim rw As Double, rx As Double, ry As Double, rz As Double, tx As Double, ty As Double, tz As Double, scl As Double, nPointsInFace As Integer

        ' One pass per body record. The loop runs only while at least 115 bytes remain from i, it
        ' ends once B records have been read, and each field below moves i by fixed steps.
        Do While i <= chrVal.Length - 1 - 114
            '********** FACET **********
            'Size of each vertex index in bytes (1 to 4)
            r = Int32.Parse(Chr(chrVal(i)))
            f_boix += 1
            If f_boix > OBJ.Body.Length - 1 Then Exit Do
            i = i + 5

            Int32.Parse(Chr(chrVal(i)))
            i = i + 7

            'Alpha Level
            bA = ConvertBytesToColor(chrVal(i), chrVal(i + 1), chrVal(i + 2), 255)
            i = i + 9
            'R Component of Color
            bR = ConvertBytesToColor(chrVal(i), chrVal(i + 1), chrVal(i + 2), 0)
            i = i + 9
            'G Component of Color
            bG = ConvertBytesToColor(chrVal(i), chrVal(i + 1), chrVal(i + 2), 0)
            i = i + 9
            'B Component of Color
            bB = ConvertBytesToColor(chrVal(i), chrVal(i + 1), chrVal(i + 2), 0)
            i = i + 9


            '********** VIEW **********
            'Quaternion X
            id = ""
            ' Each numeric field is the bytes from i up to the first of the three delimiter bytes
            ' tested here. j stops on that delimiter, or at the array length when none is found,
            ' and i = j + 7 steps past the delimiter and the fixed bytes before the next field.
            For j = i To chrVal.Length - 1
                If chrVal(j) = &H10 OrElse chrVal(j) = &H13 OrElse chrVal(j) = &H3B Then Exit For
                id &= Chr(chrVal(j))
            Next
            ' Double.Parse uses the invariant culture, so the file's decimal separator is '.'.
            ' An empty field throws FormatException.
            rx = Double.Parse(id, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            'Quaternion Y
            id = ""
            For j = i To chrVal.Length - 1
                If chrVal(j) = &H10 OrElse chrVal(j) = &H13 OrElse chrVal(j) = &H3B Then Exit For
                id &= Chr(chrVal(j))
            Next
            ry = Double.Parse(id, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            'Quaternion Z
            id = ""
            For j = i To chrVal.Length - 1
                If chrVal(j) = &H10 OrElse chrVal(j) = &H13 OrElse chrVal(j) = &H3B Then Exit For
                id &= Chr(chrVal(j))
            Next
            rz = Double.Parse(id, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            'Quaternion W
            id = ""
            For j = i To chrVal.Length - 1
                If chrVal(j) = &H10 OrElse chrVal(j) = &H13 OrElse chrVal(j) = &H3B Then Exit For
                id &= Chr(chrVal(j))
            Next
            rw = Double.Parse(id, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7

            'Translation X
            id = ""
            For j = i To chrVal.Length - 1
                If chrVal(j) = &H10 OrElse chrVal(j) = &H13 OrElse chrVal(j) = &H3B Then Exit For
                id &= Chr(chrVal(j))
            Next
            tx = Double.Parse(id, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            'Translation Y
            id = ""
            For j = i To chrVal.Length - 1
                If chrVal(j) = &H10 OrElse chrVal(j) = &H13 OrElse chrVal(j) = &H3B Then Exit For
                id &= Chr(chrVal(j))
            Next
            ty = Double.Parse(id, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            'Translation Z
            id = ""
            For j = i To chrVal.Length - 1
                If chrVal(j) = &H10 OrElse chrVal(j) = &H13 OrElse chrVal(j) = &H3B Then Exit For
                id &= Chr(chrVal(j))
            Next
            tz = Double.Parse(id, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7
            'Scale
            id = ""
            For j = i To chrVal.Length - 1
                If chrVal(j) = &H10 OrElse chrVal(j) = &H13 OrElse chrVal(j) = &H3B Then Exit For
                id &= Chr(chrVal(j))
            Next
            scl = Double.Parse(id, System.Globalization.CultureInfo.InvariantCulture)
            i = j + 7

            ' One more text field follows, and it can also end at a fourth delimiter byte. Its
            ' text is passed over, and the cursor moves 8 bytes past its delimiter.
            i = i + 1
            id = ""
            For j = i To chrVal.Length - 1
                If chrVal(j) = &H10 OrElse chrVal(j) = &H13 OrElse chrVal(j) = &H3B OrElse chrVal(j) = &H3E Then Exit For
                id &= Chr(chrVal(j))
            Next
            i = j + 7 + 1
            'Data
            id = ""
            For j = i To chrVal.Length - 1
                If chrVal(j) = &H10 OrElse chrVal(j) = &H13 OrElse chrVal(j) = &H3B Then Exit For
                id &= Chr(chrVal(j))
            Next
            ' This count is the number of triangles read into the body. Ending the record loop on
            ' an out-of-range value leaves this body unset, so the mesh check after the loop
            ' rejects the file.
            nPointsInFace = Int32.Parse(id)
            If nPointsInFace < 0 OrElse nPointsInFace > chrVal.Length Then Exit Do
            ' Connectivity starts 3 bytes after the delimiter of the count.
            i = j + 3

            OBJ.Body(f_boix) = New OBJFacet(nPointsInFace - 1, True, 2)

            ' The group applies its children in order: scale, then the quaternion rotation, then
            ' the translation. For example, scl = 2, quaternion (0, 0, 0, 1) and t = (1, 0, 0)
            ' move (1, 1, 1) to (2, 2, 2) and then to (3, 2, 2).
            Dim trString As New Transform3DGroup
            trString.Children.Add(New ScaleTransform3D(scl, scl, scl))
            trString.Children.Add(New RotateTransform3D(New QuaternionRotation3D(New Quaternion(rx, ry, rz, rw))))
            trString.Children.Add(New TranslateTransform3D(tx, ty, tz))
            Tform(f_boix) = trString.Clone

            ' All three corners of every triangle in this body get the same colour.
            Dim FColor As Color = Color.FromArgb(bA, bR, bG, bB)

            c = 0
            ' Each facet is three big-endian indices of r bytes each. For example, r = 2 with
            ' bytes 01 2C gives 1 * 256 + 44 = 300. When the block is cut short, every width stops
            ' at the last whole facet and the facets not read keep indices 0, 0, 0.
            Select Case r
                '********** CONNECTIVITY **********
                Case 1
                    Try
                        For j = i To chrVal.Length - 1 Step 3
                            If c >= nPointsInFace Then Exit For
                            OBJ.Body(f_boix).Facet(c).Vertices = {CInt(chrVal(j)), CInt(chrVal(j + 1)), CInt(chrVal(j + 2))}
                            OBJ.Body(f_boix).Facet(c).Color = {FColor, FColor, FColor}
                            c += 1
                        Next j
                    Catch ex As Exception
                        j = j
                    End Try
                Case 2
                    For j = i To chrVal.Length - 6 Step 6
                        If c >= nPointsInFace Then Exit For
                        OBJ.Body(f_boix).Facet(c).Vertices = {CInt(chrVal(j)) * 256 + CInt(chrVal(j + 1)), CInt(chrVal(j + 2)) * 256 + CInt(chrVal(j + 3)), CInt(chrVal(j + 4)) * 256 + CInt(chrVal(j + 5))}
                        OBJ.Body(f_boix).Facet(c).Color = {FColor, FColor, FColor}
                        c += 1
                    Next j
                Case 3
                    For j = i To chrVal.Length - 9 Step 9
                        If c >= nPointsInFace Then Exit For
                        OBJ.Body(f_boix).Facet(c).Vertices = {CInt(chrVal(j)) * 65536 + CInt(chrVal(j + 1)) * 256 + CInt(chrVal(j + 2)), CInt(chrVal(j + 3)) * 65536 + CInt(chrVal(j + 4)) * 256 + CInt(chrVal(j + 5)), CInt(chrVal(j + 6)) * 65536 + CInt(chrVal(j + 7)) * 256 + CInt(chrVal(j + 8))}
                        OBJ.Body(f_boix).Facet(c).Color = {FColor, FColor, FColor}
                        c += 1
                    Next j
                Case 4
                    For j = i To chrVal.Length - 12 Step 12
                        If c >= nPointsInFace Then Exit For
                        OBJ.Body(f_boix).Facet(c).Vertices = {CInt(chrVal(j)) * &H1000000 + CInt(chrVal(j + 1)) * 65536 + CInt(chrVal(j + 2)) * 256 + CInt(chrVal(j + 3)), CInt(chrVal(j + 4)) * &H1000000 + CInt(chrVal(j + 5)) * 65536 + CInt(chrVal(j + 6)) * 256 + CInt(chrVal(j + 7)), CInt(chrVal(j + 8)) * &H1000000 + CInt(chrVal(j + 9)) * 65536 + CInt(chrVal(j + 10)) * 256 + CInt(chrVal(j + 11))}
                        OBJ.Body(f_boix).Facet(c).Color = {FColor, FColor, FColor}
                        c += 1
                    Next j
            End Select

            ' When every triangle has been read, j is the first byte after the last one, and the
            ' next body record starts two bytes later.
            i = j + 2

            If i > chrVal.Length - 1 Then
                Exit Do
            End If
        Loop
        CWFFile.Close()

        ' Every body slot must have been filled by a record, and every triangle needs three
        ' indices inside the vertex array. A file holding fewer records than B therefore fails
        ' here, because the remaining slots are still Nothing.
        Dim MeshValid As Boolean = True
        For c = 0 To OBJ.Body.Length - 1
            If OBJ.Body(c) Is Nothing OrElse OBJ.Body(c).Facet Is Nothing Then
                MeshValid = False
                Exit For
            End If
            For f = 0 To OBJ.Body(c).Facet.Length - 1
                With OBJ.Body(c).Facet(f)
                    If .Vertices Is Nothing OrElse .Vertices.Length < 3 Then
                        MeshValid = False
                    Else
                        For i = 0 To 2
                            If .Vertices(i) < 0 OrElse .Vertices(i) > OBJ.Vertex.Length - 1 Then MeshValid = False
                        Next
                    End If
                End With
                If Not MeshValid Then Exit For
            Next
            If Not MeshValid Then Exit For
        Next
        If Not MeshValid Then
            StatusUpdate(LANG.Translate("CWF File is not valid. Terminating Import", "."), True)
            Return
        End If

        'Removing redundant vertices
        If OBJ.Body.Length > 1 Then
            ' Vertices are renumbered in order of first use across all bodies, and vertices that
            ' no triangle uses are dropped. For example, body 0 using 5 and 2 and body 1 using 2
            ' and 7 gives the array [v5, v2, v7] with 5 to 0, 2 to 1 and 7 to 2, so vertex 2 stays
            ' shared. With a single body this step is skipped and unused vertices remain.
            Dim TmpVertices As List(Of Point3D), FoundVertices() As Boolean, DictVertices As Dictionary(Of Integer, Integer), CurrentRedundantIndex As Integer

            TmpVertices = New List(Of Point3D)
            DictVertices = New Dictionary(Of Integer, Integer)

            CurrentRedundantIndex = 0
            For c = 0 To OBJ.Body.Length - 1
                ReDim FoundVertices(OBJ.Vertex.Length - 1)

                For f = 0 To OBJ.Body(c).Facet.Length - 1
                    With OBJ.Body(c).Facet(f)

                        For i = 0 To 2
                            If Not FoundVertices(.Vertices(i)) AndAlso Not DictVertices.ContainsKey(.Vertices(i)) Then
                                FoundVertices(.Vertices(i)) = True
                                TmpVertices.Add(OBJ.Vertex(.Vertices(i)))
                                ' FoundVertices is reset for each body, so DictVertices is also
                                ' checked, and a vertex index already used by an earlier body
                                ' keeps the new index it was first given.
                                DictVertices.Add(.Vertices(i), CurrentRedundantIndex)

                                CurrentRedundantIndex += 1
                            End If
                        Next
                    End With
                Next
            Next


            OBJ.Vertex = New Point3D(TmpVertices.Count - 1) {}
            TmpVertices.CopyTo(OBJ.Vertex)

            For c = 0 To OBJ.Body.Length - 1
                For f = 0 To OBJ.Body(c).Facet.Length - 1
                    With OBJ.Body(c).Facet(f)
                        For i = 0 To 2
                            ' Every old index is a key in DictVertices, because the loop above
                            ' added each index that any triangle uses.
                            .Vertices(i) = DictVertices(.Vertices(i))
                        Next
                    End With
                Next
            Next
        End If
        '----------

        Dim MovedVertex(OBJ.Vertex.Length - 1) As Boolean
        ' Each body's transform is applied, also when there is exactly one body.
        If Tform.Length > 0 Then
            ' MovedVertex makes each vertex move at most once. A vertex shared by several bodies
            ' takes the transform of the first body, in body order, that uses it and whose
            ' transform is not the identity.
            For c = 0 To OBJ.Body.Length - 1
                Dim matrix As Matrix3D = Tform(c).Value
                If Not matrix.IsIdentity Then
                    Dim tempTform As Transform3D = Tform(c).Clone()

                    For f = 0 To OBJ.Body(c).Facet.Length - 1
                        With OBJ.Body(c).Facet(f)
                            For i = 0 To 2
                                If Not MovedVertex(.Vertices(i)) Then
                                    MovedVertex(.Vertices(i)) = True
                                    OBJ.Vertex(.Vertices(i)) = Tform(c).Transform(OBJ.Vertex(.Vertices(i)))
                                End If
                            Next
                        End With
                    Next
                End If
            Next
        End If
        ' The facet total is reported before the emptiness check below, so a rejected mesh still
        ' shows the Loaded message first.
        Dim TotalFacets As Integer = 0
        For c = 0 To OBJ.Body.Length - 1
            TotalFacets += OBJ.Body(c).Facet.Length
        Next

        StatusUpdate(LANG.Translate("Loaded", " ") & OBJ.Vertex.Length.ToString & " " & LANG.Translate("Vertices and", " ") & TotalFacets.ToString & " " & LANG.Translate("Faces"), True)

        ' Every body is checked for facets. The loops below read Facet(0) of every body,
        ' so each body needs at least one facet.
        If OBJ.Vertex.Length = 0 OrElse OBJ.Body.Length = 0 OrElse OBJ.Body.Any(Function(bd) bd.Facet.Length = 0) Then
            StatusUpdate(LANG.Translate("File does not contain Vertex data. Terminating Import", "."), True)
            Exit Sub
        End If

        ' ModifyUnits receives the U value from the header, which is MM when the key is absent.
        _SurfaceMeshLoaded = True
        ModifyUnits(Units, CFG.WorkUnits, MeshSource.OBJ)

        ' Both lists take the first two corners of facet 0 of a body, read after the transforms
        ' and after ModifyUnits has been called, and both are filled before OBJtoGlobal runs.
        Dim lstSpecialBodies As List(Of Tuple(Of String, Point3D, Point3D)) = New List(Of Tuple(Of String, Point3D, Point3D))
        Dim lstInvisibleBodies As List(Of Tuple(Of Point3D, Point3D, Color)) = New List(Of Tuple(Of Point3D, Point3D, Color))

        For c = 0 To BodyNameCollection.Count - 1
            ' NAME indices outside the body range are skipped, and a repeated index adds one entry
            ' per NAME line.
            If BodyNameCollection(c).Item1 < 0 OrElse BodyNameCollection(c).Item1 > OBJ.Body.Length - 1 Then Continue For
            Dim bfeature As OBJFacet = OBJ.Body(BodyNameCollection(c).Item1)
            Dim p1 As Point3D = OBJ.Vertex(bfeature.Facet(0).Vertices(0))
            Dim p2 As Point3D = OBJ.Vertex(bfeature.Facet(0).Vertices(1))
            lstSpecialBodies.Add(New Tuple(Of String, Point3D, Point3D)(BodyNameCollection(c).Item2, p1, p2))
        Next

        ' One entry per body, carrying the colour of the first corner of its first facet.
        For c = 0 To OBJ.Body.Length - 1
            Dim bfeature As OBJFacet = OBJ.Body(c)
            Dim p1 As Point3D = OBJ.Vertex(bfeature.Facet(0).Vertices(0))
            Dim p2 As Point3D = OBJ.Vertex(bfeature.Facet(0).Vertices(1))
            lstInvisibleBodies.Add(New Tuple(Of Point3D, Point3D, Color)(p1, p2, OBJ.Body(c).Facet(0).Color(0)))
        Next

        OBJtoGlobal(Nothing)

        If lstSpecialBodies.Count > 0 Then
            RenameBodies(lstSpecialBodies)
        End If

        ' This list always has one entry per body, and the check above guarantees at least one
        ' body.
        If lstInvisibleBodies.Count > 0 Then
            ReapplyColors(lstInvisibleBodies)
        End If
    End Sub
    ''' <summary>
    ''' Reads the whole file and decodes four-byte groups at byte offsets 2, 6, 18 and 22 with
    ''' IntFromChars into local values, each group first copied into strInt.
    ''' </summary>
    Private Sub Load3DS(ByRef FileName As String)
        Dim strInt(3) As Byte
        Dim data As Integer
        Dim tLast As Integer
        Dim R As Integer
        Dim G As Integer
        Dim B As Integer
        Dim chrVal() As Byte
        chrVal = My.Computer.FileSystem.ReadAllBytes(FileName)
        ' The highest offset read is 25, so a shorter file is left without reading.
        If chrVal.Length < 26 Then Exit Sub

        strInt(0) = chrVal(2)
        strInt(1) = chrVal(3)
        strInt(2) = chrVal(4)
        strInt(3) = chrVal(5)
        data = IntFromChars(strInt)
        strInt(0) = chrVal(6)
        strInt(1) = chrVal(7)
        strInt(2) = chrVal(8)
        strInt(3) = chrVal(9)
        tLast = IntFromChars(strInt)

        strInt(0) = chrVal(18)
        strInt(1) = chrVal(19)
        strInt(2) = chrVal(20)
        strInt(3) = chrVal(21)
        R = IntFromChars(strInt)

        strInt(0) = chrVal(22)
        strInt(1) = chrVal(23)
        strInt(2) = chrVal(24)
        strInt(3) = chrVal(25)
        G = IntFromChars(strInt)

        strInt(0) = chrVal(22)
        strInt(1) = chrVal(23)
        strInt(2) = chrVal(24)
        strInt(3) = chrVal(25)
        B = IntFromChars(strInt)


    End Sub

End Class

' Builds a PATRAN neutral text file from the window's volume mesh and returns it as bytes in the
' application's system encoding. SaveOUT removes midside nodes first when the configuration says
' "remove". It then appends records in a fixed order: title (25), summary (26), one node record
' (1) per vertex and one element record (2) per written element. Unless surface meshes are turned
' off, it adds named group records (21), first per body for its vertices and then per body for its
' elements, and ends with the end marker (99). Element record numbers are kept in packetID as
' elements are written so the later element groups can refer to them.
Option Compare Text

Imports System.Windows

Partial Public Class f
    Inherits Window

    ''' <summary>
    ''' Folder part of the source path; joined to UseFileName with a backslash to name the source on
    ''' the title line.
    ''' </summary>
    Dim UsePath As String


#Region "File handling"

    ''' <summary>
    ''' Returns the file content as a byte array rather than writing it anywhere; the text is built
    ''' by repeated string concatenation.
    ''' </summary>
    Private Function SaveOUT() As Byte()
        '*  This function saves a NEUTRAL format file

        If CFG.VolumeMeshMidsideNodes.ToLower = "remove" Then RemoveMidNodes()

        StatusUpdate(LANG.Translate("Writing OUT File", "... "), False)
        Dim fromName As String = UsePath & "\" & UseFileName
        ' Keeps only the tail of a long path: for a 60-character path Mid starts at position 10
        ' and returns the last 51 characters.
        If fromName.Length > 50 Then fromName = Mid(fromName, Len(fromName) - 50)

        Dim tempOut As String
        Dim i, p, pt As Integer
        Dim Cpt3D As System.Windows.Media.Media3D.Point3D
        Dim vx, vy, vz As Double
        Dim svx, svy, svz As String

        Dim RoundAt As Integer = CFG.RoundInputDecimals
        ' Always True here, so quadratic element types write a shortened index list (see the
        ' Select Case in the element loop).
        Dim Use1000style As Boolean = True

        Dim vertLine As String
        ' False here, so both the record 26 element count and the element loop keep only elements
        ' whose Type value is 34 or more.
        Dim lineWithThreeElements As Boolean = False
        ' False here, so the fixed coordinate-frame block guarded by it is not emitted.
        Dim workingLine As Boolean = False
        Dim makeBCdataSets As Boolean = True

        ' Group records 21 are written only when _noSurfaceMesh is not set.
        Dim makeSurfMesh As Boolean = Not _noSurfaceMesh

        Dim Surfkey As Integer, VolKey As Integer

        ' CRLF ends every record line.
        vertLine = vbCrLf

        ' Wait cursor is cleared again just before the method returns.
        MainWindow.Cursor = Input.Cursors.Wait

        '1         2         3         4         5         6         7
        '123456789 123456789 123456789 123456789 123456789 123456789 123456789
        'hdr-0     0         n-verts   1         n-elems   0         0         0         1
        tempOut = "25       0       0       1       0       0       0       0       0"
        tempOut &= vertLine
        ' Second line of record 25 is the title text followed by the possibly shortened path.
        tempOut &= "P3/PATRAN Neutral File from: "
        tempOut &= fromName
        tempOut &= vertLine

        ' Counts the elements the element loop will write, using the same Type >= 34 test, so the
        ' summary matches the element records; with no element array the count is written as -1.
        Dim usenelem As Integer = 0
        If VolMesh.Element IsNot Nothing Then
            If lineWithThreeElements = False Then
                For p = 0 To VolMesh.Element.Length - 1
                    If VolMesh.Element(p).Type >= 34 Then
                        usenelem += 1
                    End If
                Next
            Else
                usenelem = VolMesh.Element.Length - 1
            End If
        Else
            usenelem = -1
        End If

        ' Summary record 26: vertex and element counts are right-justified in 8-character fields
        ' by padding with 8 minus their digit count, e.g. 1234 vertices gives four spaces then
        ' 1234.
        tempOut &= "26" & "       0" & "       0" & "       1" & Space(8 - VolMesh.Vertex.Length.ToString.Length) & VolMesh.Vertex.Length.ToString & Space(8 - usenelem.ToString.Length) & usenelem.ToString & "       0" & "       0" & "      -1"
        tempOut &= vertLine

        Dim NowT As Date = Now
        ' Date and time line as MM/DD/YYYY  HH:MM:SS from the local clock, followed by 3.0.
        Dim dtstring As String = Format(NowT.Month, "00") & "/" & Format(NowT.Day, "00") & "/" & Format(NowT.Year, "0000") & "  "
        dtstring &= Format(NowT.Hour, "00") & ":" & Format(NowT.Minute, "00") & ":" & Format(NowT.Second, "00") & "      3.0"
        tempOut &= dtstring
        tempOut &= vertLine
        StatusUpdate("", False)

        ' part one and a half: Vertices
        For i = 0 To VolMesh.Vertex.Length - 1
            '1         2         3         4         5         6         7
            '123456789 123456789 123456789 123456789 123456789 123456789 123456789
            ' 1ROW HEADER  Cooordinate Frame 0         2       0       0       0       0       0
            tempOut &= " 1" & Space(8 - (i + 1).ToString.Length) & (i + 1).ToString & "       0       2       0       0       0       0       0" & vbCrLf
            ' Node IDs in the record 1 header above are i + 1, running from 1 to the vertex count.
            ' Coordinates are converted to a Point3D and rounded to CFG.RoundInputDecimals places
            ' before formatting.
            Cpt3D = Point3Ds.CPt3D(VolMesh.Vertex(i).Loc)
            vx = Math.Round(Cpt3D.X, RoundAt)
            vy = Math.Round(Cpt3D.Y, RoundAt)
            vz = Math.Round(Cpt3D.Z, RoundAt)

            ' Non-negative values get one more decimal than negative ones, so the minus sign does
            ' not widen the field.
            If vx >= 0 Then svx = Format(vx, "0.000000E+0") Else svx = Format(vx, "0.00000E+0")
            If vy >= 0 Then svy = Format(vy, "0.000000E+0") Else svy = Format(vy, "0.00000E+0")
            If vz >= 0 Then svz = Format(vz, "0.000000E+0") Else svz = Format(vz, "0.00000E+0")
            ' Inserts four zeros after the eighth character to lengthen the mantissa: 4.53566
            ' formats as 4.535660E+0 and becomes 4.5356600000E+0, while -4.53566 formats as
            ' -4.53566E+0 and becomes -4.535660000E+0, both 15 characters.
            svx = Mid(svx, 1, 8) & "0000" & Mid(svx, 9)
            svy = Mid(svy, 1, 8) & "0000" & Mid(svy, 9)
            svz = Mid(svz, 1, 8) & "0000" & Mid(svz, 9)

            '1         2         3         4         5         6         7
            '123456789 123456789 123456789 123456789 123456789 123456789 123456789
            '           0.453566000D+00 0.775465E+002-0.475576E+00 0.000000E+000.000000E+000
            ' WHERE ARE THE D's?
            If _intlCommaDelim = True Then
                ' Under comma-decimal culture settings Format emits commas, so they are turned
                ' back into periods for the file.
                tempOut &= " " & svx.Replace(",", ".") & " " & svy.Replace(",", ".") & " " & svz.Replace(",", ".") & " "
                tempOut &= vertLine
            Else
                tempOut &= " " & svx & " " & svy & " " & svz & " "
                tempOut &= vertLine
            End If

            ' Fixed third line of every node record.
            tempOut &= "1G       6       0       0  000000 "
            tempOut &= vertLine
        Next
        StatusUpdate("", False)

        ' part two: write elements
        p = 0
        ' Maps element index to its record 2 number; starts empty and is sized to the element
        ' array when one exists. Elements that are not written keep 0.
        Dim packetID(-1) As Integer
        If VolMesh.Element IsNot Nothing Then ReDim packetID(VolMesh.Element.Length - 1)
        ' The If stops the loop from running when there is no element array.
        For i = 0 To If(VolMesh.Element Is Nothing, -1, VolMesh.Element.Length - 1)
            ' By default every stored vertex index of the element is written.
            pt = VolMesh.Element(i).VIndices.Length - 1

            ' Surfkey goes into the record 2 header as the shape code and VolKey into the next
            ' line as the node count.
            Select Case VolMesh.Element(i).Type
                Case modMeshClasses.Elements.eType.Tri3 : Surfkey = 3 : VolKey = 3
                Case modMeshClasses.Elements.eType.Quad4 : Surfkey = 4 : VolKey = 4
                Case modMeshClasses.Elements.eType.Tetra4 : Surfkey = 5 : VolKey = 4
                Case modMeshClasses.Elements.eType.Pyramid5 : Surfkey = 7 : VolKey = 5
                Case modMeshClasses.Elements.eType.Wedge6 : Surfkey = 7 : VolKey = 6
                Case modMeshClasses.Elements.eType.Hex8 : Surfkey = 8 : VolKey = 8

                ' For quadratic types pt is lowered so only the first pt + 1 indices are written,
                ' e.g. Tetra10 writes indices 0 to 3, four nodes, matching VolKey 4.
                Case modMeshClasses.Elements.eType.Tri6 : Surfkey = 3 : VolKey = 3 : If Use1000style = True Then pt = 2
                Case modMeshClasses.Elements.eType.Quad8 : Surfkey = 4 : VolKey = 4 : If Use1000style = True Then pt = 3
                Case modMeshClasses.Elements.eType.Tetra10 : Surfkey = 5 : VolKey = 4 : If Use1000style = True Then pt = 3
                Case modMeshClasses.Elements.eType.Pyramid13, 314 : Surfkey = 9 : VolKey = 5 : If Use1000style = True Then pt = 5
                Case modMeshClasses.Elements.eType.Wedge15 : Surfkey = 7 : VolKey = 6 : If Use1000style = True Then pt = 5
                Case modMeshClasses.Elements.eType.Hex20 : Surfkey = 8 : VolKey = 8 : If Use1000style = True Then pt = 7
            End Select

            ' Record 2 numbers are consecutive over written elements only, so p can differ from i
            ' + 1 when elements are skipped.
            If VolMesh.Element(i).Type >= 34 Or lineWithThreeElements = True Then
                p += 1
                packetID(i) = p

                '1         2         3         4         5         6         7
                '123456789 123456789 123456789 123456789 123456789 123456789 123456789
                ' 2      1       3       2       0       0       0       0       0       0100000  0
                tempOut &= " 2" & Space(8 - p.ToString.Length) & p.ToString & "       " & Surfkey.ToString & "       2       0       0       0       0       0"
                tempOut &= vertLine
                '1         2         3         4         5         6         7
                '123456789 123456789 123456789 123456789 123456789 123456789 123456789
                '       3       1       1       0 0.000000000E+00 0.000000000E+00 0.000000000E+00
                tempOut &= "       " & VolKey.ToString & "       1       1       0 0.000000000E+00 0.000000000E+00 0.000000000E+00"
                tempOut &= vertLine
                ' All indices go on one line, each right-justified in 8 characters and written as
                ' stored in VIndices.
                For j = 0 To pt
                    tempOut &= Space(8 - VolMesh.Element(i).VIndices(j).ToString.Length) & VolMesh.Element(i).VIndices(j).ToString
                Next
                tempOut &= vertLine
            End If

        Next
        StatusUpdate("", False)


        Dim elemNum As Integer = 0

        ' Fixed coordinate-frame block, emitted only when workingLine is True.
        If workingLine = True Then
            ' a set of models
            tempOut &= " 5       1       1       4       0       0       0       0       0"
            tempOut &= vertLine
            tempOut &= " 0.000000000E+00 0.000000000E+00 0.000000000E+00 0.000000000E+00 0.000000000E+00"
            tempOut &= vertLine
            tempOut &= " 0.100000000E+01 0.707106769E+00 0.707106769E+00 0.000000000E+00 0.707106769E+00"
            tempOut &= vertLine
            tempOut &= " 0.707106769E+00 0.000000000E+00-0.707106769E+00 0.707106769E+00 0.000000000E+00"
            tempOut &= vertLine
            tempOut &= " 0.000000000E+00 0.000000000E+00 0.100000000E+01"
            tempOut &= vertLine
        End If

        If makeSurfMesh = True Then
            ' With no body names, a single default name is stored in the shared VolMeshNames
            ' field, so it remains after this call and vertices tagged 0 form the one group.
            If VolMeshNames Is Nothing Then
                ReDim VolMeshNames(0)
                VolMeshNames(0) = "Body0"
            End If
            For i = 0 To VolMeshNames.Length - 1

                StatusUpdate("", False)
                ' Bodies with an empty name get no vertex group, and elemNum advances only for
                ' groups actually written.
                If VolMeshNames(i) <> "" Then

                    'count vertices
                    pt = 0
                    ' pt counts vertices whose Tag equals the body index.
                    For p = 0 To VolMesh.Vertex.Length - 1
                        If VolMesh.Vertex(p).Tag = i Then pt += 1
                    Next

                    ' Group IDs in records 21 run on across the vertex groups and the element
                    ' groups below.
                    elemNum += 1

                    '1         2         3         4         5         6         7
                    '123456789 123456789 123456789 123456789 123456789 123456789 123456789
                    '21      13      51      61       0       0       0       0       0
                    '0                                                              0

                    '1         2         3         4         5         6         7
                    '123456789 123456789 123456789 123456789 123456789 123456789 123456789
                    ' 2    1461       5      14       1       0       0       0       0       000000
                    '          1        2       0 0.000000000E+00 0.000000000E+00 0.000000000E+00 1
                    '          34520    34521    34522    34523    34524    34525    34526    34527  1
                    '        4134528    34529    34530
                    tempOut &= "21" & Space(8 - elemNum.ToString.Length) & elemNum.ToString & Space(8 - (2 * pt).ToString.Length) & (2 * pt).ToString & Space(8 - (1 + (2 * pt + 9) \ 10).ToString.Length) & (1 + (2 * pt + 9) \ 10).ToString & "       0       0       0       0       0"
                    ' The header above gives 2 * pt data words, since each entry is a type code
                    ' plus an ID, and 1 + ceiling(2 * pt / 10) lines: one for the name and one per
                    ' ten words. For pt = 7 that is 14 words and 1 + 2 = 3 lines.
                    tempOut &= vertLine
                    ' Vertex group names are written in upper case.
                    tempOut &= VolMeshNames(i).ToUpper
                    tempOut &= vertLine

                    ' write surface components
                    Dim sComp As String = ""
                    ' Each entry is 16 characters, type code 5 and the 1-based vertex ID, so five
                    ' entries fill an 80-character line.
                    For p = 0 To VolMesh.Vertex.Length - 1
                        If VolMesh.Vertex(p).Tag = i Then
                            sComp &= "       5" & Space(8 - (p + 1).ToString.Length) & (p + 1).ToString
                        End If
                    Next
                    ' Pads a partial last line with zero fields to exactly 80 characters; e.g. 7
                    ' entries make 112 characters, 112 Mod 80 = 32, so 48 characters are added for
                    ' 160. An empty string gets no padding and produces no lines.
                    Select Case sComp.Length Mod 80
                        Case 16 : sComp &= "       0       0       0       0       0       0       0       0"
                        Case 32 : sComp &= "       0       0       0       0       0       0"
                        Case 48 : sComp &= "       0       0       0       0"
                        Case 64 : sComp &= "       0       0"
                    End Select
                    ' Splits the string into 80-character lines; Mid is 1-based, hence p + 1.
                    For p = 0 To sComp.Length - 1 Step 80
                        tempOut &= Mid(sComp, p + 1, 80)
                        tempOut &= vertLine
                    Next

                End If
            Next

            ' One element group per body index, including bodies with empty names, which are
            ' called BODY followed by the index.
            If makeBCdataSets Then
                For i = 0 To VolMeshNames.Length - 1
                    Dim vBodyName As String
                    If VolMeshNames(i) <> "" Then
                        vBodyName = VolMeshNames(i)
                    Else
                        vBodyName = "BODY" & i.ToString
                    End If

                    'count elements
                    pt = 0
                    ' pt counts elements whose ID equals the body index; the header below uses the
                    ' same word and line arithmetic as the vertex groups.
                    For p = 0 To If(VolMesh.Element Is Nothing, -1, VolMesh.Element.Length - 1)
                        If VolMesh.Element(p).ID = i Then pt += 1
                    Next

                    elemNum += 1

                    '1         2         3         4         5         6         7
                    '123456789 123456789 123456789 123456789 123456789 123456789 123456789
                    '21      13      51      61       0       0       0       0       0
                    '0                                                              0

                    '1         2         3         4         5         6         7
                    '123456789 123456789 123456789 123456789 123456789 123456789 123456789
                    '21      14      10      14       1       0       0       0       0       000000
                    '          1      304       1                         x
                    tempOut &= "21" & Space(8 - elemNum.ToString.Length) & elemNum.ToString & Space(8 - (2 * pt).ToString.Length) & (2 * pt).ToString & Space(8 - (1 + (2 * pt + 9) \ 10).ToString.Length) & (1 + (2 * pt + 9) \ 10).ToString & "       0       0       0       0       0"
                    tempOut &= vertLine
                    ' Element group names keep their original case.
                    tempOut &= vBodyName
                    tempOut &= vertLine

                    ' write surface components

                    Dim sComp As String = ""
                    Dim nString As String
                    For p = 0 To If(VolMesh.Element Is Nothing, -1, VolMesh.Element.Length - 1)
                        If VolMesh.Element(p).ID = i Then
                            nString = "  "
                            ' Code written before each element's record number: 9 for tetrahedra,
                            ' 11 for pyramids and wedges, 12 for hexahedra. Any other type shows a
                            ' message and leaves the loop, so the rest of this body's elements are
                            ' not listed.
                            Select Case VolMesh.Element(p).Type
                                Case modMeshClasses.Elements.eType.Tetra4, modMeshClasses.Elements.eType.Tetra10 : nString = " 9"
                                Case modMeshClasses.Elements.eType.Pyramid5, modMeshClasses.Elements.eType.Pyramid13, 314 : nString = "11"
                                Case modMeshClasses.Elements.eType.Wedge6, modMeshClasses.Elements.eType.Wedge15 : nString = "11"
                                Case modMeshClasses.Elements.eType.Hex8, modMeshClasses.Elements.eType.Hex20 : nString = "12"
                                Case Else
                                    MsgBox(LANG.Translate("Error in Volume Mesh assignment. Please report issue", "."))
                                    Exit For
                            End Select

                            ' packetID turns the element index into the record 2 number written
                            ' earlier; each entry is 16 characters, as in the vertex groups.
                            sComp &= "      " & nString & Space(8 - packetID(p).ToString.Length) & packetID(p).ToString
                        End If
                    Next
                    ' Same 80-character padding and line splitting as for vertex groups.
                    Select Case sComp.Length Mod 80
                        Case 16 : sComp &= "       0       0       0       0       0       0       0       0"
                        Case 32 : sComp &= "       0       0       0       0       0       0"
                        Case 48 : sComp &= "       0       0       0       0"
                        Case 64 : sComp &= "       0       0"
                    End Select
                    For p = 0 To sComp.Length - 1 Step 80
                        tempOut &= Mid(sComp, p + 1, 80)
                        tempOut &= vertLine
                    Next


                Next
            End If
        End If

        ' Record 99 ends the file.
        tempOut &= "99       0       0       1       0       0       0       0       0"
        tempOut &= vertLine

        'Encoding
        Dim byteOUT() As Byte = AppInfo.SysEncoding.GetBytes(tempOut)

        ' Reports the encoded byte count, which depends on AppInfo.SysEncoding and can differ from
        ' the character count.
        StatusUpdate(LANG.Translate("Wrote", " ") & byteOUT.Length.ToString & " " & LANG.Translate("bytes"), True)

        MainWindow.Cursor = Nothing
        Return byteOUT
    End Function
#End Region



End Class

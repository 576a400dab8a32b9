' Turns the shared body, feature, edge and vertex model into flat triangle records and writes them
' as ASCII or binary STL, either to a file or to a byte array handed back through Output. Both
' writers call SaveGSTL first and then read the shared STL array, so that array matches the model
' only after that call. ToSTL builds the same kind of records for one body, keeping only features
' flagged UseFeature, and returns a new array without touching STL; ToOBJ returns that body's
' vertex index triples and the highest index among them. Vertex coordinates are multiplied by the
' factor between the work unit and the STL export unit, while normals are written unscaled.
' Triangle winding comes from the EdgeFlip flags, and the view type decides whether normals come
' from the vertices or from the face.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports System.Math

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' When Output is Nothing the text goes to FileName; otherwise FileName is not used, and the
    ''' same lines are built in memory and returned in Output as a Byte array. The file branch uses
    ''' the writer's line ending, while the memory branch appends vbCrLf itself.
    ''' </summary>
    Private Sub SaveASTL(ByRef FileName As String, Optional ByRef Output As Object = Nothing)
        'save data in  ASCII .STL format

        Dim astlfile As StreamWriter
        Dim i As Integer
        Dim RoundInputDecimals As Integer
        Dim FacetA As Vector3D
        Dim N1 As String
        Dim N2 As String
        Dim N3 As String
        Dim x2 As Double
        Dim y2 As Double
        Dim z2 As Double
        Dim x3 As Double
        Dim y3 As Double
        Dim z3 As Double
        Dim nF As Integer
        Dim q As Integer
        Dim UseScale As Double

        If Output Is Nothing Then
            'open the file
            astlfile = New StreamWriter(FileName, False)

            ' Normals and scaled vertex coordinates are rounded to this many decimals before
            ' formatting; with 3, a coordinate of 12.34567 becomes 12.346 and is written as
            ' 1.2346000e+001.
            RoundInputDecimals = CFG.RoundInputDecimals

            ' This factor is applied only to vertex coordinates; the facet normal is a direction
            ' and is written without it.
            UseScale = UnitConversion(CFG.WorkUnits, CFG.STLExportUnit)

            ' Rebuilds STL from the current bodies so the loop reads fresh triangles; one facet is
            ' written per entry of that array.
            SaveGSTL()

            'write the header
            astlfile.WriteLine("solid ascii")

            'write each facet
            For i = 0 To STL.Length - 1
                'write the sf file
                'facet normal nx ny nz
                FacetA = STL(i).Normal(0)
                x2 = Math.Round(FacetA.X, RoundInputDecimals)
                y2 = Math.Round(FacetA.Y, RoundInputDecimals)
                z2 = Math.Round(FacetA.Z, RoundInputDecimals)

                ' Positive values get seven mantissa decimals and negative ones get six, so both
                ' are 14 characters wide: 1.5 gives 1.5000000e+000 and -1.5 gives -1.500000e+000.
                ' Zero takes the first form.
                If x2 >= 0 Then
                    N1 = Format(x2, "0.0000000e+000")
                Else
                    N1 = Format(x2, "0.000000e+000")
                End If

                If y2 >= 0 Then
                    N2 = Format(y2, "0.0000000e+000")
                Else
                    N2 = Format(y2, "0.000000e+000")
                End If

                If z2 >= 0 Then
                    N3 = Format(z2, "0.0000000e+000")
                Else
                    N3 = Format(z2, "0.000000e+000")
                End If

                ' Format follows the current culture, which may use a comma as the decimal
                ' separator; when _intlCommaDelim is set, commas are replaced so the numbers are
                ' written with a dot.
                If _intlCommaDelim Then
                    astlfile.WriteLine("  facet normal " & N1.Replace(",", ".") & " " & _
                                        N2.Replace(",", ".") & " " & _
                                        N3.Replace(",", "."))
                Else
                    astlfile.WriteLine("  facet normal " & N1 & " " & _
                                        N2 & " " & _
                                        N3)
                End If

                ' Each facet is written as the normal line, outer loop, three vertex lines,
                ' endloop and endfacet, in that order.
                astlfile.WriteLine("    outer loop")

                'all three vertices
                For q = 0 To 2
                    'write each vertex
                    x3 = Math.Round(STL(i).P(q).X * UseScale, RoundInputDecimals)
                    y3 = Math.Round(STL(i).P(q).Y * UseScale, RoundInputDecimals)
                    z3 = Math.Round(STL(i).P(q).Z * UseScale, RoundInputDecimals)

                    ' Vertices use the same sign-dependent widths after scaling and rounding; with
                    ' UseScale 25.4 and 3 decimals, an X of 1 becomes 25.4 and is written as
                    ' 2.5400000e+001.
                    If x3 >= 0 Then
                        N1 = Format(x3, "0.0000000e+000")
                    Else
                        N1 = Format(x3, "0.000000e+000")
                    End If

                    If y3 >= 0 Then
                        N2 = Format(y3, "0.0000000e+000")
                    Else
                        N2 = Format(y3, "0.000000e+000")
                    End If

                    If z3 >= 0 Then
                        N3 = Format(z3, "0.0000000e+000")
                    Else
                        N3 = Format(z3, "0.000000e+000")
                    End If

                    If _intlCommaDelim Then
                        astlfile.WriteLine("      vertex   " & N1.Replace(",", ".") & " " & _
                                            N2.Replace(",", ".") & " " & _
                                            N3.Replace(",", "."))
                    Else
                        astlfile.WriteLine("      vertex   " & N1 & " " & _
                                            N2 & " " & _
                                            N3)
                    End If
                Next q

                'end the facet
                astlfile.WriteLine("    endloop")
                astlfile.WriteLine("  endfacet")

                ' nF ends equal to STL.Length, because each index writes exactly one facet.
                nF = nF + 1
            Next i

            ' When this check fires, the method returns before the endsolid line is written and
            ' before the status message is shown.
            If AppSettings.isTimeExpired Then
                TrialProcessExpired()
                Exit Sub
            End If

            astlfile.WriteLine("endsolid")

            'close the file
            astlfile.Close()

            StatusUpdate(LANG.Translate("Wrote", " ") & nF.ToString & " " & LANG.Translate("facets"), True)
        Else
            RoundInputDecimals = CFG.RoundInputDecimals

            UseScale = UnitConversion(CFG.WorkUnits, CFG.STLExportUnit)

            SaveGSTL()

            'write the header
            Dim ms As New MemoryStream
            ' AddToMemoryStream appends each piece as given, so every line here carries its own
            ' vbCrLf to match the file branch's line layout.
            AddToMemoryStream(ms, "solid ascii" & vbCrLf)

            'write each facet
            For i = 0 To STL.Length - 1
                'write the sf file
                'facet normal nx ny nz
                FacetA = STL(i).Normal(0)
                x2 = Math.Round(FacetA.X, RoundInputDecimals)
                y2 = Math.Round(FacetA.Y, RoundInputDecimals)
                z2 = Math.Round(FacetA.Z, RoundInputDecimals)

                If x2 >= 0 Then
                    N1 = Format(x2, "0.0000000e+000")
                Else
                    N1 = Format(x2, "0.000000e+000")
                End If

                If y2 >= 0 Then
                    N2 = Format(y2, "0.0000000e+000")
                Else
                    N2 = Format(y2, "0.000000e+000")
                End If

                If z2 >= 0 Then
                    N3 = Format(z2, "0.0000000e+000")
                Else
                    N3 = Format(z2, "0.000000e+000")
                End If

                If _intlCommaDelim Then
                    AddToMemoryStream(ms, "  facet normal " & N1.Replace(",", ".") & " " & _
                                        N2.Replace(",", ".") & " " & _
                                        N3.Replace(",", ".") & vbCrLf)
                Else
                    AddToMemoryStream(ms, "  facet normal " & N1 & " " & _
                                        N2 & " " & _
                                        N3 & vbCrLf)
                End If

                AddToMemoryStream(ms, "    outer loop" & vbCrLf)

                'all three vertices
                For q = 0 To 2
                    'write each vertex
                    x3 = Math.Round(STL(i).P(q).X * UseScale, RoundInputDecimals)
                    y3 = Math.Round(STL(i).P(q).Y * UseScale, RoundInputDecimals)
                    z3 = Math.Round(STL(i).P(q).Z * UseScale, RoundInputDecimals)

                    If x3 >= 0 Then
                        N1 = Format(x3, "0.0000000e+000")
                    Else
                        N1 = Format(x3, "0.000000e+000")
                    End If

                    If y3 >= 0 Then
                        N2 = Format(y3, "0.0000000e+000")
                    Else
                        N2 = Format(y3, "0.000000e+000")
                    End If

                    If z3 >= 0 Then
                        N3 = Format(z3, "0.0000000e+000")
                    Else
                        N3 = Format(z3, "0.000000e+000")
                    End If

                    If _intlCommaDelim Then
                        AddToMemoryStream(ms, "      vertex   " & N1.Replace(",", ".") & " " & _
                                            N2.Replace(",", ".") & " " & _
                                            N3.Replace(",", ".") & vbCrLf)
                    Else
                        AddToMemoryStream(ms, "      vertex   " & N1 & " " & _
                                            N2 & " " & _
                                            N3 & vbCrLf)
                    End If
                Next q

                'end the facet
                AddToMemoryStream(ms, "    endloop" & vbCrLf)
                AddToMemoryStream(ms, "  endfacet" & vbCrLf)

                nF = nF + 1
            Next i
            ' Here endsolid is written before the expiry check, but Output is left unchanged if
            ' the check fires.
            AddToMemoryStream(ms, "endsolid" & vbCrLf)

            'close the file
            ms.Close()

            ' MemoryStream.ToArray still returns the contents after Close, so the bytes are taken
            ' from the closed stream.
            Dim bytesOutput() As Byte = ms.ToArray

            If AppSettings.isTimeExpired Then
                TrialProcessExpired()
                Exit Sub
            End If

            ' Output is ByRef, so the caller's variable receives the Byte array; it is set only
            ' after the expiry check passes.
            Output = bytesOutput

            StatusUpdate(LANG.Translate("Wrote", " ") & nF.ToString & " " & LANG.Translate("facets"), True)
        End If
    End Sub

    ''' <summary>
    ''' Writes binary STL: an 80-character header, a 4-byte facet count, then for each facet twelve
    ''' Single values (normal, then three vertices) and a 2-byte attribute, which is 50 bytes per
    ''' facet. Two facets therefore give 84 + 2 * 50 = 184 bytes. When Output is passed, the bytes
    ''' are returned in it instead of written to FileName.
    ''' </summary>
    Private Sub SaveBSTL(ByRef FileName As String, Optional ByRef Output As Object = Nothing)
        'save data in  Binary .STL format

        Dim bstlfile As StreamWriter
        Dim i As Integer
        Dim q As Integer
        Dim FacetA As Vector3D
        Dim bBuf(3) As Byte
        Dim sBuf As String
        Dim UseScale As Double

        ' The scale factor and the rebuilt STL array are prepared before the branch, so both
        ' outputs share them.
        UseScale = UnitConversion(CFG.WorkUnits, CFG.STLExportUnit)

        SaveGSTL()

        ' Bytes travel as characters here: AppInfo.SysEncoding turns each group into text and
        ' back, one character per byte value.
        If Output Is Nothing Then
            'open the file
            bstlfile = New StreamWriter(FileName, False, AppInfo.SysEncoding)

            'write the header
            sBuf = "STL file generated by InStep from " & UsePath & "\" & UseFileName

            ' The header is always 80 characters: longer text is cut at 80, and shorter text is
            ' padded with spaces, so a 50-character path line gets 30 spaces.
            If sBuf.Length > 80 Then
                sBuf = Mid(sBuf, 1, 80)
            Else
                sBuf = sBuf & Space(80 - sBuf.Length)
            End If

            bstlfile.Write(sBuf)

            'write the number of facets
            bBuf = BitConverter.GetBytes(STL.Length)
            ' The count is STL.Length as a 4-byte Int32 in BitConverter's machine byte order;
            ' SaveGSTL has already run, so it matches the number of facets the loop writes.
            bstlfile.Write(CharsFromBytes(bBuf))

            'write each facet
            For i = 0 To STL.Length - 1
                'write each surface
                'write the sf file
                'facet normal nx ny nz
                FacetA = STL(i).Normal(0)
                ' CSng narrows each Double to 4 bytes; in this format normals are neither rounded
                ' nor scaled.
                bBuf = BitConverter.GetBytes(CSng(FacetA.X))
                bstlfile.Write(AppInfo.SysEncoding.GetString(bBuf))
                bBuf = BitConverter.GetBytes(CSng(FacetA.Y))
                bstlfile.Write(AppInfo.SysEncoding.GetString(bBuf))
                bBuf = BitConverter.GetBytes(CSng(FacetA.Z))
                bstlfile.Write(AppInfo.SysEncoding.GetString(bBuf))

                'all three vertices
                For q = 0 To 2
                    'write each vertex
                    bBuf = BitConverter.GetBytes(CSng(STL(i).P(q).X * UseScale))
                    ' GetChars and GetString give the same characters for these bytes. Vertex
                    ' coordinates are scaled here but, unlike the ASCII export, not rounded.
                    bstlfile.Write(AppInfo.SysEncoding.GetChars(bBuf))
                    bBuf = BitConverter.GetBytes(CSng(STL(i).P(q).Y * UseScale))
                    bstlfile.Write(AppInfo.SysEncoding.GetChars(bBuf))
                    bBuf = BitConverter.GetBytes(CSng(STL(i).P(q).Z * UseScale))
                    bstlfile.Write(AppInfo.SysEncoding.GetChars(bBuf))
                Next q

                'end the facet
                bstlfile.Write(vbNullChar & vbNullChar)
            Next i

            ' Each facet ends with two null characters, which fill the 2-byte attribute field with
            ' zeros.
            If AppSettings.isTimeExpired Then
                TrialProcessExpired()
                Exit Sub
            End If

            ' Flushing first makes BaseStream.Length include the buffered characters, so the
            ' reported byte count covers the whole file.
            bstlfile.Flush()
            StatusUpdate(LANG.Translate("Wrote", " ") & bstlfile.BaseStream.Length.ToString & " " & LANG.Translate("bytes"), True)

            'close the file
            bstlfile.Close()
        Else
            ' Everything is gathered in one string and converted to bytes at the end, so the
            ' reported size is the length of the final array.
            Dim outputString As String = ""
            'write the header
            sBuf = "STL file generated by InStep from " & UsePath & "\" & UseFileName

            If sBuf.Length > 80 Then
                sBuf = Mid(sBuf, 1, 80)
            Else
                sBuf = sBuf & Space(80 - sBuf.Length)
            End If

            outputString = outputString & sBuf

            'write the number of facets
            bBuf = BitConverter.GetBytes(STL.Length)
            outputString = outputString & CharsFromBytes(bBuf)

            'write each facet
            For i = 0 To STL.Length - 1
                'write each surface
                'write the sf file
                'facet normal nx ny nz
                FacetA = STL(i).Normal(0)
                bBuf = BitConverter.GetBytes(CSng(FacetA.X))
                outputString = outputString & AppInfo.SysEncoding.GetString(bBuf)
                bBuf = BitConverter.GetBytes(CSng(FacetA.Y))
                outputString = outputString & AppInfo.SysEncoding.GetString(bBuf)
                bBuf = BitConverter.GetBytes(CSng(FacetA.Z))
                outputString = outputString & AppInfo.SysEncoding.GetString(bBuf)

                'all three vertices
                For q = 0 To 2
                    'write each vertex
                    bBuf = BitConverter.GetBytes(CSng(STL(i).P(q).X * UseScale))
                    outputString = outputString & New String(AppInfo.SysEncoding.GetChars(bBuf))
                    bBuf = BitConverter.GetBytes(CSng(STL(i).P(q).Y * UseScale))
                    outputString = outputString & New String(AppInfo.SysEncoding.GetChars(bBuf))
                    bBuf = BitConverter.GetBytes(CSng(STL(i).P(q).Z * UseScale))
                    outputString = outputString & New String(AppInfo.SysEncoding.GetChars(bBuf))
                Next q

                'end the facet
                outputString = outputString & vbNullChar & vbNullChar
            Next i

            ' GetBytes with the same SysEncoding reverses the byte-to-character mapping, so the
            ' array holds the binary STL layout.
            Dim bytesOutput() As Byte = AppInfo.SysEncoding.GetBytes(outputString)

            If AppSettings.isTimeExpired Then
                TrialProcessExpired()
                Exit Sub
            End If

            Output = bytesOutput

            StatusUpdate(LANG.Translate("Wrote", " ") & bytesOutput.Length.ToString & " " & LANG.Translate("bytes"), True)
        End If
    End Sub

    ''' <summary>
    ''' Fills the shared STL array with one record per triangle from every feature of every body,
    ''' whether or not the feature is flagged UseFeature. It leaves STL untouched when Bodies is
    ''' Nothing or empty.
    ''' </summary>
    Private Sub SaveGSTL()
        'generate the internal STL data

        Dim i As Integer
        Dim q As Integer
        Dim r As Integer
        Dim n As Integer
        Dim StlIdx As Integer
        Dim FeatIdx() As Integer
        Dim FeatP() As Point3D
        Dim FeatCs() As String
        Dim StlEnd As Integer
        Dim sameNorms As Boolean

        ReDim FeatIdx(2)
        ReDim FeatP(2)
        ReDim FeatCs(2)

        ' Under any view type other than "flat", each corner gets its own vertex normal; in flat
        ' view all three corners share the face normal.
        If Not CFG.ViewType.ToLower = "flat" Then sameNorms = True

        'determine the total design facets
        StlEnd = 0

        ' Bodies.Length is used here as a condition: under Option Strict Off any nonzero length
        ' counts as True.
        If Not Bodies Is Nothing AndAlso Bodies.Length Then
            For i = 0 To Bodies.Length - 1
                For q = 0 To Bodies(i).Feature.Length - 1
                    ' Every group of three edges counts as one triangle, and integer division
                    ' drops any leftover edges, so a feature with 7 edges adds 2.
                    StlEnd = StlEnd + Bodies(i).Feature(q).Edge.Length \ 3
                Next q
            Next i

            ' An upper bound of StlEnd gives StlEnd + 1 entries, one more than the triangles
            ' counted; that extra last entry is not filled by the loops below.
            ReDim STL(StlEnd)

            For i = 0 To STL.Length - 1
                STL(i) = New STLData
            Next i

            For i = 0 To Bodies.Length - 1
                For q = 0 To Bodies(i).Feature.Length - 1
                    ' A Triangle feature yields exactly one facet, built from its first two edges.
                    If Bodies(i).Feature(q).Type = FeatureGeom.FeatureType.Triangle Then
                        'STL tris stored directly
                        If Bodies(i).Feature(q).EdgeFlip(0) Then
                            ' EdgeFlip sets the winding. If Edge(0) runs from vertex 5 to 8 and
                            ' Edge(1) from 8 to 11 with both flags set, the corners are 5, 8, 11;
                            ' with both flags clear, the first edge is reversed and the third
                            ' corner is Edge(1).P(0), giving 8, 5, 8.
                            FeatIdx(0) = Edges(Bodies(i).Feature(q).Edge(0)).P(0)
                            FeatIdx(1) = Edges(Bodies(i).Feature(q).Edge(0)).P(1)
                        Else
                            FeatIdx(0) = Edges(Bodies(i).Feature(q).Edge(0)).P(1)
                            FeatIdx(1) = Edges(Bodies(i).Feature(q).Edge(0)).P(0)
                        End If

                        If Bodies(i).Feature(q).EdgeFlip(1) Then
                            FeatIdx(2) = Edges(Bodies(i).Feature(q).Edge(1)).P(1)
                        Else
                            FeatIdx(2) = Edges(Bodies(i).Feature(q).Edge(1)).P(0)
                        End If

                        'store each point
                        For n = 0 To 2
                            ' Corner positions are copied from the vertices so the normal and the
                            ' points use the same values.
                            FeatP(n) = Vertices(FeatIdx(n)).Location
                            FeatCs(n) = Vertices(FeatIdx(n)).Tag.ToString
                        Next n

                        With STL(StlIdx)
                            If sameNorms Then
                                .Normal(0) = Vertices(FeatIdx(0)).VertNormal
                                .Normal(1) = Vertices(FeatIdx(1)).VertNormal
                                .Normal(2) = Vertices(FeatIdx(2)).VertNormal

                                .Normal(0).Normalize()
                                .Normal(1).Normalize()
                                .Normal(2).Normalize()
                            Else
                                ' The face normal follows the winding: corners (0,0,0), (1,0,0),
                                ' (0,1,0) give (1,0,0) x (0,1,0) = (0,0,1), so reversing the
                                ' winding flips the normal.
                                .Normal(0) = Vector3D.CrossProduct(Point3D.Subtract(FeatP(1), FeatP(0)), Point3D.Subtract(FeatP(2), FeatP(0)))
                                .Normal(0).Normalize()
                                .Normal(1) = .Normal(0)
                                .Normal(2) = .Normal(0)
                            End If

                            'store each point
                            For r = 0 To 2
                                .P(r) = FeatP(r)
                            Next r

                            'color
                            .Tag = i.ToString
                            ' Tag stores the body index as text, and every corner gets the
                            ' feature's color.
                            .Color(0) = Bodies(i).Feature(q).Color
                            .Color(1) = .Color(0)
                            .Color(2) = .Color(0)
                        End With

                        StlIdx = StlIdx + 1
                    Else
                        ' Other features are read in groups of three edges; each group gives one
                        ' triangle from its first two edges, and its third edge is not read. With
                        ' 6 edges, n takes the values 0 and 3.
                        For n = 0 To Bodies(i).Feature(q).Edge.Length - 1 Step 3
                            If Bodies(i).Feature(q).EdgeFlip(n) Then
                                FeatIdx(0) = Edges(Bodies(i).Feature(q).Edge(n)).P(0)
                                FeatIdx(1) = Edges(Bodies(i).Feature(q).Edge(n)).P(1)
                            Else
                                FeatIdx(0) = Edges(Bodies(i).Feature(q).Edge(n)).P(1)
                                FeatIdx(1) = Edges(Bodies(i).Feature(q).Edge(n)).P(0)
                            End If

                            ' The third corner comes from the group's second edge, chosen by its
                            ' own flip flag in the same way as in the Triangle case.
                            If Bodies(i).Feature(q).EdgeFlip(n + 1) Then
                                FeatIdx(2) = Edges(Bodies(i).Feature(q).Edge(n + 1)).P(1)
                            Else
                                FeatIdx(2) = Edges(Bodies(i).Feature(q).Edge(n + 1)).P(0)
                            End If

                            'store each point
                            For r = 0 To 2
                                FeatP(r) = Vertices(FeatIdx(r)).Location
                            Next r

                            ' In this branch the vertex normals are stored as read, and only the
                            ' face normal is left unnormalized as well.
                            With STL(StlIdx)
                                If sameNorms Then
                                    .Normal(0) = Vertices(FeatIdx(0)).VertNormal
                                    .Normal(1) = Vertices(FeatIdx(1)).VertNormal
                                    .Normal(2) = Vertices(FeatIdx(2)).VertNormal
                                Else
                                    .Normal(0) = Vector3D.CrossProduct(Point3D.Subtract(FeatP(1), FeatP(0)), Point3D.Subtract(FeatP(2), FeatP(0)))
                                    .Normal(1) = .Normal(0)
                                    .Normal(2) = .Normal(0)
                                End If

                                'store each point
                                For r = 0 To 2
                                    .P(r) = FeatP(r)
                                Next r

                                'color
                                .Tag = i.ToString
                                .Color(0) = Bodies(i).Feature(q).Color
                                .Color(1) = .Color(0)
                                .Color(2) = .Color(0)
                            End With

                            StlIdx = StlIdx + 1
                        Next n
                    End If
                Next q
            Next i

            ' Only the last entry is checked: if its first two points are equal and the first
            ' point's X is zero, it is treated as having no area and the array is shortened by
            ' one.
            If STL(STL.Length - 1).P(0) = STL(STL.Length - 1).P(1) AndAlso STL(STL.Length - 1).P(0) = STL(STL.Length - 1).P(1) AndAlso STL(STL.Length - 1).P(0).X = 0 Then
                'if last triangle is 0degree (no area), remove...
                ReDim Preserve STL(STL.Length - 2)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds triangle records for one body in a new array, keeping only features whose UseFeature
    ''' is set. It returns Nothing when Bodies is empty, when BodyNum is out of range, or when that
    ''' body's display entry has no Representation.
    ''' </summary>
    Private Function ToSTL(ByVal BodyNum As Integer) As STLData()
        'generate the internal STL data

        Dim out_STL(1000) As STLData
        Dim i As Integer
        Dim q As Integer
        Dim r As Integer
        Dim n As Integer
        Dim v As Integer
        Dim StlIdx As Integer
        Dim FeatIdx() As Integer
        Dim FeatP() As Point3D
        Dim FeatCs() As String
        Dim sameNorms As Boolean

        ReDim FeatIdx(2)
        ReDim FeatP(2)
        ReDim FeatCs(2)

        If Not CFG.ViewType.ToLower = "flat" Then sameNorms = True

        ' OrElse stops at the first true test, so BodiesDisplay(BodyNum) is read only once BodyNum
        ' is known to be in range.
        If Bodies Is Nothing OrElse Bodies.Length = 0 OrElse BodyNum > Bodies.Length - 1 OrElse BodyNum < 0 OrElse (BodiesDisplay(BodyNum).Representation Is Nothing) Then
            ToSTL = Nothing
            Exit Function
        End If

        ' Each slot gets its own three-element arrays, so writing one record's corners never
        ' changes another record.
        For i = 0 To out_STL.Length - 1
            out_STL(i) = New STLData
            out_STL(i).P = New Windows.Media.Media3D.Point3D(2) {}
            out_STL(i).Color = New System.Windows.Media.Color(2) {}
            out_STL(i).Normal = New Windows.Media.Media3D.Vector3D(2) {}
        Next

        i = BodyNum
        For q = 0 To Bodies(i).Feature.Length - 1
            If Bodies(i).Feature(q).UseFeature Then 'show the feature if requested, else skip
                If Bodies(i).Feature(q).Type = FeatureGeom.FeatureType.Triangle Then
                    'STL tris stored directly
                    If Bodies(i).Feature(q).EdgeFlip(0) Then
                        FeatIdx(0) = Edges(Bodies(i).Feature(q).Edge(0)).P(0)
                        FeatIdx(1) = Edges(Bodies(i).Feature(q).Edge(0)).P(1)
                    Else
                        FeatIdx(0) = Edges(Bodies(i).Feature(q).Edge(0)).P(1)
                        FeatIdx(1) = Edges(Bodies(i).Feature(q).Edge(0)).P(0)
                    End If

                    If Bodies(i).Feature(q).EdgeFlip(1) Then
                        FeatIdx(2) = Edges(Bodies(i).Feature(q).Edge(1)).P(1)
                    Else
                        FeatIdx(2) = Edges(Bodies(i).Feature(q).Edge(1)).P(0)
                    End If

                    'store each point
                    For n = 0 To 2
                        FeatP(n) = Vertices(FeatIdx(n)).Location
                        FeatCs(n) = Vertices(FeatIdx(n)).Tag.ToString
                    Next n

                    ' When StlIdx passes the last index, the array grows by 10001 slots, since the
                    ' new upper bound is oLast + 10000; 1001 entries become 11002, and each new
                    ' slot gets fresh arrays.
                    If StlIdx > out_STL.Length - 1 Then
                        Dim oLast As Integer = out_STL.Length
                        ReDim Preserve out_STL(oLast + 10000)
                        For v = oLast To out_STL.Length - 1
                            If out_STL(v) Is Nothing Then out_STL(v) = New STLData
                            out_STL(v).P = New Windows.Media.Media3D.Point3D(2) {}
                            out_STL(v).Color = New System.Windows.Media.Color(2) {}
                            out_STL(v).Normal = New Windows.Media.Media3D.Vector3D(2) {}
                        Next
                    End If

                    With out_STL(StlIdx)
                        If sameNorms Then
                            .Normal(0) = Vertices(FeatIdx(0)).VertNormal
                            .Normal(1) = Vertices(FeatIdx(1)).VertNormal
                            .Normal(2) = Vertices(FeatIdx(2)).VertNormal

                            .Normal(0).Normalize()
                            .Normal(1).Normalize()
                            .Normal(2).Normalize()
                        Else
                            .Normal(0) = Vector3D.CrossProduct(Point3D.Subtract(FeatP(1), FeatP(0)), Point3D.Subtract(FeatP(2), FeatP(0)))
                            .Normal(0).Normalize()
                            .Normal(1) = .Normal(0)
                            .Normal(2) = .Normal(0)
                        End If

                        'store each point
                        For r = 0 To 2
                            .P(r) = FeatP(r)
                        Next r

                        'color
                        .Tag = i.ToString
                        .Color(0) = Bodies(i).Feature(q).Color
                        .Color(1) = .Color(0)
                        .Color(2) = .Color(0)
                    End With

                    StlIdx = StlIdx + 1
                Else
                    For n = 0 To Bodies(i).Feature(q).Edge.Length - 1 Step 3
                        If Bodies(i).Feature(q).EdgeFlip(n) Then
                            FeatIdx(0) = Edges(Bodies(i).Feature(q).Edge(n)).P(0)
                            FeatIdx(1) = Edges(Bodies(i).Feature(q).Edge(n)).P(1)
                        Else
                            FeatIdx(0) = Edges(Bodies(i).Feature(q).Edge(n)).P(1)
                            FeatIdx(1) = Edges(Bodies(i).Feature(q).Edge(n)).P(0)
                        End If

                        If Bodies(i).Feature(q).EdgeFlip(n + 1) Then
                            FeatIdx(2) = Edges(Bodies(i).Feature(q).Edge(n + 1)).P(1)
                        Else
                            FeatIdx(2) = Edges(Bodies(i).Feature(q).Edge(n + 1)).P(0)
                        End If

                        'store each point
                        For r = 0 To 2
                            FeatP(r) = Vertices(FeatIdx(r)).Location
                        Next r

                        ' Same growth step as in the Triangle branch, checked before every write
                        ' so StlIdx always points at a prepared slot.
                        If StlIdx > out_STL.Length - 1 Then
                            Dim oLast As Integer = out_STL.Length
                            ReDim Preserve out_STL(oLast + 10000)
                            For v = oLast To out_STL.Length - 1
                                If out_STL(v) Is Nothing Then out_STL(v) = New STLData
                                out_STL(v).P = New Windows.Media.Media3D.Point3D(2) {}
                                out_STL(v).Color = New System.Windows.Media.Color(2) {}
                                out_STL(v).Normal = New Windows.Media.Media3D.Vector3D(2) {}
                            Next
                        End If

                        With out_STL(StlIdx)
                            If sameNorms Then
                                .Normal(0) = Vertices(FeatIdx(0)).VertNormal
                                .Normal(1) = Vertices(FeatIdx(1)).VertNormal
                                .Normal(2) = Vertices(FeatIdx(2)).VertNormal
                            Else
                                .Normal(0) = Vector3D.CrossProduct(Point3D.Subtract(FeatP(1), FeatP(0)), Point3D.Subtract(FeatP(2), FeatP(0)))
                                .Normal(1) = .Normal(0)
                                .Normal(2) = .Normal(0)
                            End If

                            'store each point
                            For r = 0 To 2
                                .P(r) = FeatP(r)
                            Next r

                            'color
                            .Tag = i.ToString
                            .Color(0) = Bodies(i).Feature(q).Color
                            .Color(1) = .Color(0)
                            .Color(2) = .Color(0)
                        End With

                        StlIdx = StlIdx + 1
                    Next n
                End If
            End If
        Next q

        ' Trims the array to exactly StlIdx entries; with no facets the upper bound of -1 gives an
        ' empty array, which the Length test below allows for.
        ReDim Preserve out_STL(StlIdx - 1)

        ' Applies the same last-entry test as SaveGSTL, after first making sure the array is not
        ' empty.
        If out_STL.Length > 0 AndAlso out_STL(out_STL.Length - 1).P(0) = out_STL(out_STL.Length - 1).P(1) AndAlso out_STL(out_STL.Length - 1).P(0) = out_STL(out_STL.Length - 1).P(1) AndAlso out_STL(out_STL.Length - 1).P(0).X = 0 Then
            'if last triangle is 0degree (no area), remove...
            ReDim Preserve out_STL(out_STL.Length - 2)
        End If

        Return out_STL
    End Function

    ''' <summary>
    ''' Reads each feature's VertexPoints three at a time as triangles of vertex indices, for every
    ''' feature of the body without checking UseFeature. Each VertexPoints length must be a multiple
    ''' of three, and BodyNum must be a valid index into Bodies.
    ''' </summary>
    Private Function ToOBJ(ByVal BodyNum As Integer) As Tuple(Of List(Of Integer()), Integer)
        'generate the points used for an OBJ file
        Dim outList As New List(Of Integer())

        ' The maximum starts at 0, so a body without points reports 0; the triples {3,7,5} and
        ' {7,9,3} give 9.
        Dim maxPointNum As Integer

        With Bodies(BodyNum)
            For p = 0 To .Feature.Length - 1
                For k = 0 To .Feature(p).VertexPoints.Length - 1 Step 3
                    Dim p1 As Integer = .Feature(p).VertexPoints(k)
                    Dim p2 As Integer = .Feature(p).VertexPoints(k + 1)
                    Dim p3 As Integer = .Feature(p).VertexPoints(k + 2)

                    outList.Add({p1, p2, p3})

                    If p1 > maxPointNum Then maxPointNum = p1
                    If p2 > maxPointNum Then maxPointNum = p2
                    If p3 > maxPointNum Then maxPointNum = p3
                Next
            Next
        End With

        ' The tuple holds the triangles in feature order and the highest vertex index found.
        Return New Tuple(Of List(Of Integer()), Integer)(outList, maxPointNum)
    End Function

End Class

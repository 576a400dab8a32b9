' Exports the form's mesh data to files. The volume mesh (VolMesh vertices and elements) is
' written as Gmsh text in an older ASCII layout or a binary 2.2 layout, and the surface bodies are
' written as Wavefront OBJ with an optional MTL file. The Gmsh writers stream straight to the
' file, nodes first and then elements, numbering nodes from 1. SaveOBJ either writes a single
' uncoloured mesh or hands off to SaveOBJ_wMTL when colour export is on. Both OBJ writers build
' the text in a MemoryStream, then write it to FileName or return the bytes through OutputData.
' Option Compare Text makes the string comparisons below case-insensitive, so "rhino" and "FULL"
' match in any case.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Partial Public Class f
    Inherits System.Windows.Window



#Region "Meshing Subroutines"

#Region "SaveGmshAsciiV1"
    Private Sub SaveGmshAsciiV1(ByRef FileName As String)
        Dim GmshOut As StreamWriter = New StreamWriter(FileName)

        ' Maps the mesh's own element type code, used as an index up to 320, to the number written
        ' in the Gmsh type field; any code not set here maps to 0.
        Dim ElTypes(320) As Integer
        ElTypes(23) = 2
        ElTypes(24) = 3
        ElTypes(26) = 9
        ElTypes(28) = 16
        ElTypes(34) = 4
        ElTypes(310) = 11
        ElTypes(35) = 7
        ElTypes(313) = 19
        ElTypes(36) = 6
        ElTypes(315) = 18
        ElTypes(38) = 5
        ElTypes(320) = 17


        Dim i, j As Integer

        'Nodes
        GmshOut.WriteLine("$NOD")
        ' The node count comes first, then one "index x y z" line per node. Invariant culture
        ' keeps the decimal separator a period whatever the user's locale.
        GmshOut.WriteLine(VolMesh.Vertex.Length.ToString)
        For i = 0 To VolMesh.Vertex.Length - 1
            With VolMesh.Vertex(i)
                GmshOut.WriteLine((i + 1).ToString & " " & .Loc.X.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & .Loc.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & .Loc.Z.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End With
        Next
        GmshOut.WriteLine("$ENDNOD")


        'Elements
        GmshOut.WriteLine("$ELM")
        GmshOut.WriteLine(VolMesh.Element.Length.ToString)
        For i = 0 To VolMesh.Element.Length - 1

            ' Each line holds the 1-based position, the mapped type, two zeros, the type code from
            ' its second character on (34 gives "4", 310 gives "10"), then the vertex indices
            ' exactly as stored.
            With VolMesh.Element(i)

                'Write the Element Index Number
                GmshOut.Write((i + 1).ToString & " ")

                'Write the Element Type Number
                GmshOut.Write(ElTypes(.Type).ToString & " ")

                'Write the Number of Tags
                GmshOut.Write("0 0 ")

                'The Element Type
                GmshOut.Write(Mid(.Type, 2))

                'The Vertex Indices
                For j = 0 To .VIndices.Length - 1
                    GmshOut.Write(" " & .VIndices(j).ToString)
                Next
                GmshOut.WriteLine()

            End With
        Next

        ' If the time check reports expiry, TrialProcessExpired runs and the sub returns before
        ' the end marker, flush and status message.
        If AppSettings.isTimeExpired Then
            TrialProcessExpired()
            Exit Sub
        End If

        GmshOut.WriteLine("$ENDELM")

        GmshOut.Flush()
        ' Flush first so BaseStream.Length includes everything buffered in the writer.
        StatusUpdate(LANG.Translate("Wrote", " ") & Format(GmshOut.BaseStream.Length, "###,###,###,###,###,###") & " " & LANG.Translate("Bytes"), True)

        GmshOut.Close()

    End Sub
#End Region

#Region "SaveGmshBin"

    Private Sub SaveGmshBin(ByRef FileName As String)

        ' Every character below goes through AppInfo.SysEncoding, so the bytes that reach the file
        ' depend on that encoding.
        Dim GmshOut As StreamWriter = New StreamWriter(FileName, False, AppInfo.SysEncoding)

        Dim i, j As Integer

        'Set up element types
        Dim ElTypes(320) As Integer
        ElTypes(23) = 2
        ElTypes(24) = 3
        ElTypes(26) = 9
        ElTypes(28) = 16
        ElTypes(34) = 4
        ElTypes(310) = 11
        ElTypes(35) = 7
        ElTypes(313) = 19
        ElTypes(36) = 6
        ElTypes(315) = 18
        ElTypes(38) = 5
        ElTypes(320) = 17


        'Write the file header
        GmshOut.WriteLine("$MeshFormat")
        ' Header values are version 2.2, file type 1 (binary) and 8-byte doubles. They are
        ' followed by the integer 1 in machine byte order, which a reader uses to detect
        ' endianness.
        GmshOut.WriteLine("2.2 1 8 ")
        Dim ByteOut() As Byte
        ByteOut = BitConverter.GetBytes(1)
        For j = 0 To ByteOut.Length - 1
            ' Each byte is passed to the writer as one character; the node loop below does the
            ' same.
            GmshOut.Write(Chr(ByteOut(j)))
        Next
        GmshOut.WriteLine()
        GmshOut.WriteLine("$EndMeshFormat")

        'Nodes
        GmshOut.WriteLine("$Nodes")
        GmshOut.WriteLine(VolMesh.Vertex.Length.ToString)
        For i = 0 To VolMesh.Vertex.Length - 1
            ' Each node is a 4-byte number i+1 followed by X, Y, Z as 8-byte doubles, with no
            ' separators between nodes. CDbl widens whatever numeric type Loc holds.
            With VolMesh.Vertex(i)
                'Write node number
                ByteOut = BitConverter.GetBytes(i + 1)
                For j = 0 To ByteOut.Length - 1
                    GmshOut.Write(Chr(ByteOut(j)))
                Next
                'Write Vert0
                ByteOut = BitConverter.GetBytes(CDbl(.Loc.X))
                For j = 0 To ByteOut.Length - 1
                    GmshOut.Write(Chr(ByteOut(j)))
                Next
                ByteOut = BitConverter.GetBytes(CDbl(.Loc.Y))
                For j = 0 To ByteOut.Length - 1
                    GmshOut.Write(Chr(ByteOut(j)))
                Next
                ByteOut = BitConverter.GetBytes(CDbl(.Loc.Z))
                For j = 0 To ByteOut.Length - 1
                    GmshOut.Write(Chr(ByteOut(j)))
                Next
            End With
        Next
        GmshOut.WriteLine("$EndNodes")

        'Elements
        GmshOut.WriteLine("$Elements")
        GmshOut.WriteLine(VolMesh.Element.Length.ToString)
        For i = 0 To VolMesh.Element.Length - 1


            ' Every element carries its own block header (mapped type, 1, 2). The element number
            ' i+1 and two zero tags then precede its vertex indices.
            With VolMesh.Element(i)

                'write the element type
                ByteOut = BitConverter.GetBytes(ElTypes(.Type))
                ' Unlike the node loop, this converts the whole 4-byte array at once with
                ' SysEncoding.GetString.
                GmshOut.Write(AppInfo.SysEncoding.GetString(ByteOut))
                'Write the Number of Tags (1)
                ByteOut = BitConverter.GetBytes(1)
                GmshOut.Write(AppInfo.SysEncoding.GetString(ByteOut))
                'write the count of the following int32s (2)
                ByteOut = BitConverter.GetBytes(2)
                GmshOut.Write(AppInfo.SysEncoding.GetString(ByteOut))
                'Write the Element Index Number
                'Write the Element Tags (2)
                ByteOut = BitConverter.GetBytes(i + 1)
                GmshOut.Write(AppInfo.SysEncoding.GetString(ByteOut))
                ByteOut = BitConverter.GetBytes(0)
                GmshOut.Write(AppInfo.SysEncoding.GetString(ByteOut))
                ByteOut = BitConverter.GetBytes(0)
                GmshOut.Write(AppInfo.SysEncoding.GetString(ByteOut))


                'The Vertex Indices
                For j = 0 To .VIndices.Length - 1
                    ' Indices are written unchanged, so they are compared as they stand against
                    ' the node numbers i+1 written above.
                    ByteOut = BitConverter.GetBytes(.VIndices(j))
                    GmshOut.Write(AppInfo.SysEncoding.GetString(ByteOut))
                Next

            End With

        Next

        ' On expiry the sub returns before $EndElements is written.
        If AppSettings.isTimeExpired Then
            TrialProcessExpired()
            Exit Sub
        End If

        GmshOut.WriteLine("$EndElements")


        ' Adds a trailing line break after the end marker.
        GmshOut.WriteLine()

        GmshOut.Flush()
        StatusUpdate(LANG.Translate("Wrote", " ") & Format(GmshOut.BaseStream.Length, "###,###,###,###,###,###") & " " & LANG.Translate("Bytes"), True)

        GmshOut.Close()

    End Sub
#End Region


#End Region

#Region "OBJ Saving Functions"

    ''' <summary>
    ''' When Export_OBJ_IncludeColor is set, all work goes to SaveOBJ_wMTL. Otherwise every mesh
    ''' vertex is written in mesh order and each feature becomes one face. With OutputData Nothing
    ''' the result goes to FileName; any other object passed in is replaced with the byte array and
    ''' no OBJ file is written. Unless SkipMTL is set, the MTL file is written in either case.
    ''' </summary>
    Private Sub SaveOBJ(ByRef FileName As String, Optional ByVal SkipMTL As Boolean = False, Optional ByRef OutputData As Object = Nothing)
        If My.Settings.Export_OBJ_IncludeColor Then
            SaveOBJ_wMTL(FileName, SkipMTL:=SkipMTL, OutputData:=OutputData)
            Exit Sub
        End If

        'iteration counters
        Dim i, j, k As Integer

        Dim stm As New MemoryStream

        Dim eCount As Integer

        Dim isRhino As Boolean
        ' Under Option Compare Text this also matches "Rhino" or "RHINO".
        If CFG.OBJFormat = "rhino" Then
            isRhino = True
        Else
            isRhino = False
        End If

        'Unit Conversion
        Dim UC As Double
        ' Every exported coordinate is multiplied by this factor from the work units to the OBJ
        ' export unit.
        UC = UnitConversion(CFG.WorkUnits, CFG.OBJExportUnit)


        '**** PASS 1  ****

        'create the mtl file
        If SkipMTL = False Then
            ' Cuts the last four characters off FileName, so "part.obj" becomes "part.mtl". This
            ' version writes only a header with a material count of 0.
            Dim sw As New StreamWriter(Mid(FileName, 1, Len(FileName) - 4) & ".mtl")
            sw.WriteLine("# InStep MTL File: ")
            sw.WriteLine("# Material Count: 0")

            sw.Close()
        End If

        'Write the OBJ File
        AddToMemoryStream(stm, "#InStep OBJ File" & vbCrLf)

        If SkipMTL = False Then
            ' Only the file name is referenced, so the MTL must sit beside the OBJ.
            AddToMemoryStream(stm, "mtllib " & Path.GetFileName(Mid(FileName, 1, Len(FileName) - 4) & ".mtl") & vbCrLf)
        End If

        ' vertices
        For i = 0 To Vertices.Length - 1
            ' Vertices follow the mesh array order, so mesh vertex i is OBJ vertex i+1; the faces
            ' below rely on this.
            AddToMemoryStream(stm, "v " & CSng(Vertices(i).Location.X * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & CSng(Vertices(i).Location.Y * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & CSng(Vertices(i).Location.Z * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCrLf)
        Next

        ' vertex normals (if needed)
        If isRhino Then
            For i = 0 To Vertices.Length - 1
                ' Normals use the same order, so each "vn" index equals its vertex index. They are
                ' scaled by UC like the positions.
                AddToMemoryStream(stm, "vn " & CSng(Vertices(i).VertNormal.X * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & CSng(Vertices(i).VertNormal.Y * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & CSng(Vertices(i).VertNormal.Z * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCrLf)
            Next
        End If

        'dump out a default material name
        AddToMemoryStream(stm, "usemtl (null)" & vbCrLf)

        ' Smoothing groups are turned off for every face.
        AddToMemoryStream(stm, "s off" & vbCrLf)

        'polygons
        Dim EIndex() As Integer
        For i = 0 To Bodies.Length - 1
            For j = 0 To Bodies(i).Feature.Length - 1
                ' A feature with n edges can hold at most n distinct vertices, so the array has
                ' one slot per edge and -1 marks an unused slot.
                ReDim EIndex(Bodies(i).Feature(j).Edge.Length - 1)
                For k = 0 To EIndex.Length - 1 : EIndex(k) = -1 : Next
                eCount = 0
                ' Each edge adds its endpoints in an order set by EdgeFlip, skipping vertices
                ' already collected. For example, flipped edges (0,1), (1,2), (2,0) yield 0, 1, 2,
                ' written as "f 1 2 3". An open chain with more distinct vertices than edges would
                ' overrun the array and throw.
                For k = 0 To Bodies(i).Feature(j).Edge.Length - 1
                    If Bodies(i).Feature(j).EdgeFlip(k) Then
                        If Not EIndex.Contains(Edges(Bodies(i).Feature(j).Edge(k)).P(0)) Then
                            EIndex(eCount) = Edges(Bodies(i).Feature(j).Edge(k)).P(0)
                            eCount += 1
                        End If
                        If Not EIndex.Contains(Edges(Bodies(i).Feature(j).Edge(k)).P(1)) Then
                            EIndex(eCount) = Edges(Bodies(i).Feature(j).Edge(k)).P(1)
                            eCount += 1
                        End If
                    Else
                        If Not EIndex.Contains(Edges(Bodies(i).Feature(j).Edge(k)).P(1)) Then
                            EIndex(eCount) = Edges(Bodies(i).Feature(j).Edge(k)).P(1)
                            eCount += 1
                        End If
                        If Not EIndex.Contains(Edges(Bodies(i).Feature(j).Edge(k)).P(0)) Then
                            EIndex(eCount) = Edges(Bodies(i).Feature(j).Edge(k)).P(0)
                            eCount += 1
                        End If
                    End If
                Next

                'dump the face out to the file
                AddToMemoryStream(stm, "f")
                ' Rhino form writes "v//vn" pairs that share one index, because normals were
                ' written in vertex order.
                If isRhino Then
                    For k = 0 To EIndex.Length - 1
                        AddToMemoryStream(stm, " " & (EIndex(k) + 1).ToString & "//" & (EIndex(k) + 1).ToString)
                    Next
                Else
                    For k = 0 To EIndex.Length - 1
                        ' Slots still at -1 (fewer distinct vertices than edges) are written as 0.
                        AddToMemoryStream(stm, " " & (EIndex(k) + 1).ToString)
                    Next
                End If

                AddToMemoryStream(stm, vbCrLf)

            Next j
        Next i


        ' On expiry nothing is written or returned, but the MTL file already exists.
        If AppSettings.isTimeExpired Then
            TrialProcessExpired()
            Exit Sub
        End If


        If OutputData Is Nothing Then

            ' The buffer size equals the whole content, so the data goes out in one write.
            ' WriteThrough asks the OS to bypass its cache.
            Using fs As New FileStream(FileName,
                FileMode.Create,
                FileAccess.Write,
                FileShare.None,
                CInt(stm.Length),
                FileOptions.WriteThrough)

            stm.WriteTo(fs)
            StatusUpdate(LANG.Translate("Wrote", " ") & Format(stm.Length, "###,###,###,###,###,###,###") & " " & LANG.Translate("bytes"), True)

            fs.Close()
            fs.Dispose()
            End Using
        Else
            ' The caller receives the OBJ bytes in place of whatever object it passed.
            OutputData = CType(stm.ToArray(), Object)
            StatusUpdate(LANG.Translate("Wrote", " ") & CType(OutputData, Byte()).Length.ToString & " " & LANG.Translate("bytes"), True)
        End If

    End Sub


    ''' <summary>
    ''' Exports only bodies whose representation is FULL, each with its own group, object and
    ''' material. Vertices are shared across bodies and written once, at first use. Bodies,
    ''' BodiesDisplay and the MTL material names "body"&amp;i are matched by the same index i.
    ''' </summary>
    Private Sub SaveOBJ_wMTL(ByRef FileName As String, Optional ByVal SkipMTL As Boolean = False, Optional ByRef OutputData As Object = Nothing)
        'iteration counters
        Dim i, j, k As Integer

        Dim stm As New MemoryStream

        Dim isRhino As Boolean
        If CFG.OBJFormat = "rhino" Then
            isRhino = True
        Else
            isRhino = False
        End If

        'Unit Conversion
        Dim UC As Double
        UC = UnitConversion(CFG.WorkUnits, CFG.OBJExportUnit)

        'MTL name
        Dim MTLName As String = Mid(FileName, 1, Len(FileName) - 4) & ".mtl"

        'Vertex (not normal) Index Dictionary key=mesh index, val = OBJ index
        Dim vDic As Dictionary(Of Integer, Integer)
        ' Next OBJ vertex index to assign; OBJ indices start at 1.
        Dim vI As Integer

        '**** PASS 1  ****

        'create the mtl file
        If SkipMTL = False Then
            Dim sw As New StreamWriter(MTLName)
            Dim visCount As Integer = 0
            ' The material count equals the number of FULL bodies, one material per body.
            For i = 0 To BodiesDisplay.Length - 1
                If BodiesDisplay(i).Representation.ToUpper = "FULL" Then visCount += 1
            Next
            sw.WriteLine("# InStep MTL File: ")
            sw.WriteLine("# Material Count: " & visCount.ToString)

            For i = 0 To BodiesDisplay.Length - 1
                If BodiesDisplay(i).Representation.ToUpper = "FULL" Then
                    sw.WriteLine("newmtl body" & i)
                    sw.WriteLine("Ka 0.000000 0.000000 0.000000")
                    ' Diffuse colour is the body colour scaled to 0–1 with six decimals; for
                    ' example R=128 gives 0.501961.
                    sw.WriteLine("Kd " & (Bodies(i).Color.R / 255).ToString("0.000000", System.Globalization.CultureInfo.InvariantCulture) & " " &
                                 (Bodies(i).Color.G / 255).ToString("0.000000", System.Globalization.CultureInfo.InvariantCulture) & " " &
                                 (Bodies(i).Color.B / 255).ToString("0.000000", System.Globalization.CultureInfo.InvariantCulture))
                    sw.WriteLine("Ks 0.200000 0.200000 0.200000")
                    sw.WriteLine("Ns 5.000000")
                    sw.WriteLine("illum 2")
                    sw.WriteLine("")
                End If
            Next
            sw.Close()
        End If

        'Write the OBJ File
        AddToMemoryStream(stm, "#InStep OBJ File" & vbCrLf)

        If SkipMTL = False Then
            ' Only the file name is written, so the OBJ refers to the MTL relative to its own
            ' folder.
            AddToMemoryStream(stm, "mtllib " & My.Computer.FileSystem.GetFileInfo(MTLName).Name & vbCrLf)
        End If

        ' Maps a mesh vertex index to its OBJ index. For example, if body 0 uses mesh vertices 5,
        ' 9, 2 they become 1, 2, 3; if body 1 then uses 9, 7, vertex 9 reuses 2 and 7 becomes 4.
        vDic = New Dictionary(Of Integer, Integer)

        vI = 1
        For i = 0 To Bodies.Length - 1
            ' Hidden or non-FULL bodies contribute no vertices, faces or groups.
            If BodiesDisplay(i).Representation = "FULL" Then

                ' object group header
                AddToMemoryStream(stm, "g " & Bodies(i).Name & vbCrLf)
                AddToMemoryStream(stm, "o " & Bodies(i).Name & vbCrLf)

                ' vertices
                ' (IMPORTANT:  duplicate vertices could be in this body, so this goes through already created bodies
                For j = 0 To Bodies(i).Feature.Length - 1
                    For k = 0 To Bodies(i).Feature(j).VertexPoints.Length - 1
                        Dim vMIndex As Integer = Bodies(i).Feature(j).VertexPoints(k)
                        ' Only the first use of a mesh vertex writes a "v" line; later features
                        ' and bodies reuse its index.
                        If vDic.ContainsKey(vMIndex) = False Then
                            AddToMemoryStream(stm, "v " & CSng(Vertices(vMIndex).Location.X * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & CSng(Vertices(vMIndex).Location.Y * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & CSng(Vertices(vMIndex).Location.Z * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCrLf)
                            vDic.Add(vMIndex, vI)
                            vI += 1

                            ' Each "vn" follows its "v", so normal and vertex indices stay equal.
                            If isRhino Then
                                AddToMemoryStream(stm, "vn " & CSng(Vertices(vMIndex).VertNormal.X * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & CSng(Vertices(vMIndex).VertNormal.Y * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & CSng(Vertices(vMIndex).VertNormal.Z * UC).ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCrLf)
                            End If
                        End If
                    Next
                Next

                ' material
                AddToMemoryStream(stm, "usemtl body" & i & vbCrLf)

                ' faces
                For j = 0 To Bodies(i).Feature.Length - 1
                    AddToMemoryStream(stm, "f")
                    Dim pIndex, m As Integer
                    If isRhino Then
                        For pIndex = 0 To Bodies(i).Feature(j).VertexPoints.Length - 1
                            m = Bodies(i).Feature(j).VertexPoints(pIndex)
                            ' Every vertex of this body's features was added to vDic in the loop
                            ' above, so these lookups always find a key.
                            AddToMemoryStream(stm, " " & vDic(m).ToString & "//" & vDic(m).ToString)
                        Next
                    Else
                        For pIndex = 0 To Bodies(i).Feature(j).VertexPoints.Length - 1
                            m = Bodies(i).Feature(j).VertexPoints(pIndex)
                            AddToMemoryStream(stm, " " & vDic(m).ToString)
                        Next
                    End If
                    AddToMemoryStream(stm, vbCrLf)
                Next

            End If
        Next i

        ' On expiry nothing is written or returned, though the MTL file may already exist.
        If AppSettings.isTimeExpired Then
            TrialProcessExpired()
            Exit Sub
        End If

        If OutputData Is Nothing Then

            Using fs As New FileStream(FileName,
                FileMode.Create,
                FileAccess.Write,
                FileShare.None,
                CInt(stm.Length),
                FileOptions.WriteThrough)

            stm.WriteTo(fs)
            StatusUpdate(LANG.Translate("Wrote", " ") & Format(stm.Length, "###,###,###,###,###,###,###") & " " & LANG.Translate("bytes"), True)

            fs.Close()
            fs.Dispose()
            End Using
        Else
            ' Replaces the caller's object with the OBJ bytes; no OBJ file is written in this
            ' case.
            OutputData = CType(stm.ToArray(), Object)
            StatusUpdate(LANG.Translate("Wrote", " ") & CType(OutputData, Byte()).Length.ToString & " " & LANG.Translate("bytes"), True)
        End If

    End Sub


#End Region



End Class

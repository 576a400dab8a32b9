' Writes the loaded model to three export formats from the window's shared state (Bodies, Edges,
' Vertices, Camera3D, VolMesh). SaveX3D builds a whole X3D scene as text in a MemoryStream through
' AddToMemoryStream, then either writes it to disk or hands back its bytes. SaveCFE writes the
' triangle elements of VolMesh and the nodes they use as fixed-width text columns. SaveIBF writes
' an XML header with per-body display settings and the camera, then reopens the file to append a
' data block of vertices, edges and per-body polygon records, each byte written as a character.
' SaveX3D and SaveCFE check AppSettings.isTimeExpired after preparing their data and stop without
' finishing the export when it is set.
Imports Microsoft.Win32
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports VB = Microsoft.VisualBasic
Imports InStep.modMeshClasses
Imports System.Collections.Generic

Partial Public Class f
    Inherits Window

    ''' <summary>
    ''' Saves the model as an X3D.
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="Output">Pass a MemoryStream object if output should be
    ''' send to memory and not to file. Output will then be a Byte array</param>
    ''' <remarks></remarks>
    Private Sub SaveX3D(ByRef FileName As String, Optional ByRef Output As Object = Nothing)
        ' The whole document is built in memory first, so nothing reaches the file until the trial
        ' check further down has passed.
        Dim ms As New MemoryStream()
        ' Sky colour is a blend of the top and bottom 2D background colours, each weighted by
        ' half, computed on the Color's own components.
        Dim Msc As Color = Color.Add(Color.Multiply(CFG.BackgroundColor2DTop, 0.5F), Color.Multiply(CFG.BackgroundColor2DBottom, 0.5F))

        Dim B As String
        B = ""
        B += "<?xml version=""1.0"" encoding =""UTF-8""?>" + vbCrLf
        B += "" + vbCrLf
        B += "<X3D profile=""Immersive"" version=""3.0"">" + vbCrLf
        B += "  <head>" + vbCrLf
        ' FileName goes into the attribute as it stands, with no XML escaping of quotes or
        ' ampersands.
        B += "    <meta name=""filename"" content=""" + FileName + """/>" + vbCrLf
        B += "    <meta name=""generator"" content=""InStep V2.0 (" & AppInfo.SiteLocation & ")""/>" + vbCrLf
        B += "    <meta name=""numberofelements"" content=""5""/>" + vbCrLf
        B += "  </head>" + vbCrLf
        B += "  <Scene>" + vbCrLf
        ' X3D colours run from 0 to 1, so each byte channel is divided by 255 and rounded to six
        ' places; a channel of 255 becomes "1". Invariant culture keeps the decimal point a dot
        ' whatever the user's locale.
        B += "    <Background skyColor=""" & Math.Round(Msc.R / 255, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Msc.G / 255, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Msc.B / 255, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & """/>" + vbCrLf
        ' Camera3D.FieldOfView is in degrees and X3D wants radians, so 45 becomes 45/180*pi =
        ' 0.785398. The orientation string comes from ViewOrientation applied to the look
        ' direction, and the centre of rotation is mCenter.
        B += "    <Viewpoint fieldOfView=""" & Math.Round(Camera3D.FieldOfView / 180 * Math.PI, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & """ position=""" & Math.Round(Camera3D.Position.X, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Camera3D.Position.Y, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Camera3D.Position.Z, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & """ description=""Default View"" orientation=""" & ViewOrientation(Camera3D.LookDirection) & """ centerOfRotation=""" & Math.Round(mCenter.X, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(mCenter.Y, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(mCenter.Z, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & """/>" + vbCrLf
        ' The type list is written inside single quotes so that the double-quoted mode names can
        ' sit in it unescaped.
        B += "    <NavigationInfo type='""EXAMINE"" ""FLY"" ""ANY""' speed=""4"" headlight=""true""/>" + vbCrLf
        B += "    <DirectionalLight ambientIntensity=""1"" intensity=""0"" color=""1 1 1""/>" + vbCrLf
        ' All the scene content below, axes and model alike, is nested in this ROOT transform,
        ' which is closed near the end of the method.
        B += "    <Transform DEF=""ROOT"" translation=""0 0 0"">" + vbCrLf
        B += "      <DirectionalLight direction=""-0.111619 -0.766044 -0.633022"" color=""1 0.97232 0.90222"" intensity=""0.75"" on=""true""/>" + vbCrLf
        B += "      <DirectionalLight direction=""0.0449435 0.965926 -0.254887"" color=""0.90824 0.93314 1"" intensity=""0.25"" on=""true""/>" + vbCrLf
        B += "      <DirectionalLight direction=""-0.939693 0 0.34202"" color=""0.9998 0.9998 0.9998"" intensity=""0.214286"" on=""true""/>" + vbCrLf
        B += "      <DirectionalLight direction=""0.939693 0 0.34202"" color=""0.9998 0.9998 0.9998"" intensity=""0.214286"" on=""true""/>" + vbCrLf
        ' A fixed set of three line segments running from -1 to 1 along the x, y and z axes, each
        ' with its own per-vertex colour, drawn at half scale.
        B += "      <Transform translation=""0 -2.98023e-008 0"" rotation=""0 0 1 -0"" scale=""0.5 0.5 0.5"">" + vbCrLf
        B += "        <Shape>" + vbCrLf
        B += "          <Appearance>" + vbCrLf
        B += "            <Material ambientIntensity=""0"" emissiveColor=""0 0 0"" diffuseColor=""1 1 1"" specularColor=""0 0 0"" shininess=""0.0078125"" transparency=""0""/>" + vbCrLf
        B += "          </Appearance>" + vbCrLf
        ' In X3D a -1 in coordIndex ends a polyline, so each pair of indices here is one separate
        ' segment.
        B += "          <IndexedLineSet colorPerVertex=""true"" coordIndex=""" + vbCrLf
        B += "            0 1 -1 " + vbCrLf
        B += "            2 3 -1 " + vbCrLf
        B += "            4 5 -1 " + vbCrLf
        B += "            "">" + vbCrLf
        B += "            <Coordinate DEF=""VTKcoordinates0000"" point=""" + vbCrLf
        B += "              -1 0 0," + vbCrLf
        B += "              1 0 0," + vbCrLf
        B += "              0 -1 0," + vbCrLf
        B += "              0 1 0," + vbCrLf
        B += "              0 0 -1," + vbCrLf
        B += "              0 0 1," + vbCrLf
        B += "              """ + "/>" + vbCrLf
        B += "            <Color DEF=""VTKcolors0000"" color=""" + vbCrLf
        B += "              1 0 0," + vbCrLf
        B += "              1 0 0," + vbCrLf
        B += "              0.996078 1 0," + vbCrLf
        B += "              0.996078 1 0," + vbCrLf
        B += "              0 1 0," + vbCrLf
        B += "              0 1 0," + vbCrLf
        B += "              """ + "/>" + vbCrLf
        B += "          </IndexedLineSet>" + vbCrLf
        B += "        </Shape>" + vbCrLf
        B += "      </Transform>" + vbCrLf
        B += "      <Transform translation=""0 0 0"" rotation=""0 0 1 -0"" scale=""1 1 1""/>" + vbCrLf
        ' The model's geometry follows in this transform, written as one IndexedFaceSet that
        ' covers all bodies together.
        B += "      <Transform translation=""0 0 0"" rotation=""0 0 1 -0"" scale=""1 1 1"">" + vbCrLf
        B += "        <Shape>" + vbCrLf
        B += "          <Appearance>" + vbCrLf
        B += "            <Material ambientIntensity=""0"" emissiveColor=""0 0 0"" diffuseColor=""1 1 1"" specularColor=""0.1 0.1 0.1"" shininess=""0.78125"" transparency=""0""/>" + vbCrLf
        B += "          </Appearance>" + vbCrLf
        ' With normalPerVertex false, the normalIndex list written later needs one entry per face
        ' rather than one per vertex.
        B += "          <IndexedFaceSet solid=""false"" colorPerVertex=""true"" normalPerVertex=""false"" coordIndex=""" + vbCrLf
        ' The fixed header is flushed into the stream at this point, and everything after it is
        ' appended in pieces.
        AddToMemoryStream(ms, B)



        ' Written after every triangle, because X3D uses -1 to end each face in coordIndex.
        Dim iRes As Int32 = -1
        Dim iVerts(2) As Int32

        Dim i As Int32, j As Int32, k As Int32

        ' The P values of each edge are written directly as coordIndex entries, so they must be
        ' 0-based positions in Vertices; the Coordinate list below writes Vertices in that same
        ' order.
        For i = 0 To Bodies.Length - 1
            For j = 0 To Bodies(i).Feature.Length - 1
                ' Edges are read three at a time, so each group of three edge references forms one
                ' triangle. Only the first two edges are used: the first gives two corners and the
                ' second gives its end corner, with EdgeFlip swapping the ends.
                For k = 0 To Bodies(i).Feature(j).Edge.Length - 1 Step +3
                    ' For every k the loop reads Edge(k+1) and EdgeFlip(k+1), so an edge count
                    ' that leaves a remainder of 1 when divided by 3 would read past the end of
                    ' the array.
                    If Bodies(i).Feature(j).EdgeFlip(k) = True Then
                        iVerts(0) = Edges(Bodies(i).Feature(j).Edge(k)).P(1)
                        iVerts(1) = Edges(Bodies(i).Feature(j).Edge(k)).P(0)
                    Else
                        iVerts(0) = Edges(Bodies(i).Feature(j).Edge(k)).P(0)
                        iVerts(1) = Edges(Bodies(i).Feature(j).Edge(k)).P(1)
                    End If
                    If Bodies(i).Feature(j).EdgeFlip(k + 1) = True Then
                        iVerts(2) = Edges(Bodies(i).Feature(j).Edge(k + 1)).P(0)
                    Else
                        iVerts(2) = Edges(Bodies(i).Feature(j).Edge(k + 1)).P(1)
                    End If
                    ' The corners are written as 0, 2, 1, which reverses the order found by
                    ' walking the edges. For example, edge k with P=(4,7) and edge k+1 with
                    ' P=(7,9), neither flipped, give iVerts 4,7,9 and the line "4 9 7 -1".
                    AddToMemoryStream(ms, "              " & iVerts(0) & " " & iVerts(2) & " " & iVerts(1) & " " & iRes & vbNewLine)
                Next
            Next
        Next
        ' This closes the coordIndex attribute and opens normalIndex in the same IndexedFaceSet
        ' tag.
        AddToMemoryStream(ms, "            "" normalIndex=""" & vbCrLf)

        ' Add normals as indexed faces in order for triangles
        '
        AddToMemoryStream(ms, "            ")
        ' Counts features across all bodies, so it always matches the position of the next vector
        ' in the Normal list.
        Dim iFace As Int32 = 0
        ' One normal index per triangle written above, in the same body and feature order as the
        ' Normal list written below, so each triangle points at its feature's vector there.
        For i = 0 To Bodies.Length - 1
            For j = 0 To Bodies(i).Feature.Length - 1
                For k = 0 To Bodies(i).Feature(j).Edge.Length - 1 Step +3
                    ' Writes one entry for each triangle written above. A feature with 6 edges
                    ' followed by one with 3 gives "0 0 1".
                    AddToMemoryStream(ms, iFace & " ")
                Next
                ' Advanced once per feature, even for a feature with no edges, because the Normal
                ' loop below also writes one vector for every feature.
                iFace += 1
            Next
        Next
        AddToMemoryStream(ms, """>" & vbCrLf)

        ' Add the points and normals
        '
        AddToMemoryStream(ms, "            <Coordinate DEF=""VTKcoordinates0002"" point=""" & vbCrLf)
        ' The point list is written in array order, so a triangle's index n means Vertices(n).
        For i = 0 To Vertices.Length - 1
            AddToMemoryStream(ms, "              " & Vertices(i).Location.X.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Vertices(i).Location.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Vertices(i).Location.Z.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & vbCrLf)
        Next
        AddToMemoryStream(ms, "              """ + "/>" & vbCrLf)

        AddToMemoryStream(ms, "            <Normal DEF=""VTKnormals0002"" vector=""" & vbCrLf)
        For i = 0 To Bodies.Length - 1
            For j = 0 To Bodies(i).Feature.Length - 1
                ' Vectors are separated only by commas with no line breaks, so the whole Normal
                ' list ends up on one line.
                AddToMemoryStream(ms, "              " & Bodies(i).Feature(j).Normal.X.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Bodies(i).Feature(j).Normal.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Bodies(i).Feature(j).Normal.Z.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",")
            Next
        Next
        AddToMemoryStream(ms, "              """ + "/>" & vbCrLf)

        AddToMemoryStream(ms, "          </IndexedFaceSet>" & vbCrLf)
        AddToMemoryStream(ms, "        </Shape>" & vbCrLf)
        AddToMemoryStream(ms, "      </Transform>" & vbCrLf)
        AddToMemoryStream(ms, "    </Transform>" & vbCrLf)
        AddToMemoryStream(ms, "  </Scene>" & vbCrLf)
        ' By this point the complete document sits in ms, so on expiry the method returns before
        ' any file is created and before Output is changed.
        AddToMemoryStream(ms, "</X3D>" & vbCrLf)

        If AppSettings.isTimeExpired Then
            Call TrialProcessExpired()
            Exit Sub
        End If

        ' Output is tested only for Nothing; anything else passed in is replaced by the finished
        ' byte array through ByRef.
        If Output Is Nothing Then

            ' The buffer size is set to the full document length, so WriteTo hands the data over
            ' in one go. ms is never empty here because the header has already been written, which
            ' keeps the size positive.
            Dim fs As New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.None, CType(ms.Length, Integer), FileOptions.WriteThrough)
            Try
                ms.WriteTo(fs)

                ' The custom format groups the byte count with thousands separators, for example
                ' 1234567 is shown as 1,234,567.
                Call StatusUpdate(LANG.Translate("Wrote", " ") & VB.Format(ms.Length, "###,###,###,###,###,###,###") & " " & LANG.Translate("bytes"), True)
            Finally
                fs.Close()
                fs.Dispose()
            End Try

        Else

            ' ToArray copies the stream contents, and the caller gets a Byte array in place of the
            ' object it passed in.
            Output = ms.ToArray()
            Call StatusUpdate(LANG.Translate("Wrote", " ") & ms.Length.ToString() & " " & LANG.Translate("bytes"), True)

        End If

    End Sub

    ''' <summary>Write file in a format readable for the emigma software</summary>
    ''' <remarks>
    ''' A text file with one header line holding the node and element counts, one line
    ''' per triangle with its three vertex indices followed by the check value "0.000 1",
    ''' and one line per used vertex with its x,y,z coordinates in 10 character columns.
    ''' </remarks>
    Private Sub SaveCFE(ByVal FileName As String)


        ' Overwrites any existing file, using StreamWriter's default encoding.
        Dim StrmFile As New StreamWriter(FileName)               ' Stream file
        Dim Strm As StreamWriter = StrmFile                      ' Stream for writing
        Dim Space10 As Int32 = 10                                ' Leading white space
        With Strm
            ' The header is written before any filtering, so it holds the total vertex and element
            ' counts of VolMesh, not the number of triangles and nodes written below.
            Dim NumNodes As Integer = VolMesh.Vertex.Length
            ' Each count is right-aligned in a 10-character column; 250 is written as seven spaces
            ' followed by "250".
            .WriteLine(Space(Space10 - Len(NumNodes.ToString())) & VolMesh.Vertex.Length & _
                       Space(Space10 - Len(VolMesh.Element.Length.ToString())) & VolMesh.Element.Length)
            ' Write element indices
            Dim i As Int32
            Dim ElemIndx(2) As Integer            ' Indices of vertices making up the element
            Dim Elem As Elements
            Dim NumTri As Int32                   ' Number of triangles
            Dim VertInd As New List(Of Integer)   ' List of used nodes
            For i = 0 To VolMesh.Element.Length - 1
                Elem = VolMesh.Element(i)
                ' Only elements whose type is Line3 or Virtual are written, and each is treated as
                ' three vertex indices taken from VIndices(0) to VIndices(2).
                If Elem.Type = MeshElemType.Line3 OrElse Elem.Type = MeshElemType.Virtual Then
                    ElemIndx(0) = Elem.VIndices(0)     ' Write coordinate indices
                    ElemIndx(1) = Elem.VIndices(1)
                    ElemIndx(2) = Elem.VIndices(2)
                    Dim j As Int32
                    For j = 0 To 2
                        ' Same right alignment as the header line, with three columns per element
                        ' line.
                        .Write(Space(10 - Len(ElemIndx(j).ToString())) & ElemIndx(j).ToString())
                    Next
                    .WriteLine("     0.000 1")                  ' Write check value
                    NumTri += 1                                 ' Increment triangle count
                    For j = 0 To 2
                        ' VertInd keeps each node once, in the order it is first referenced, so
                        ' the triangles (3,1,2) and (2,4,3) give the node order 3,1,2,4.
                        If Not VertInd.Contains(ElemIndx(j)) Then VertInd.Add(ElemIndx(j))
                    Next
                End If                                          ' Is triangle
            Next                                                ' Next mesh element
            ' Checked after the element lines have been written, so on expiry the file is left
            ' with its header and element lines and no node coordinates.
            If AppSettings.isTimeExpired Then
                Call TrialProcessExpired()
                Exit Sub
            End If
            ' When no element qualified, no node section is written and a status message reports
            ' it instead.
            If NumTri > 0 Then
                ' Write the node coordinates
                '
                Dim X As String
                Dim Y As String
                Dim Z As String
                For i = 0 To VertInd.Count - 1
                    Try
                        ' The element indices are 1-based, so node n is read from Vertex(n-1).
                        With VolMesh.Vertex(VertInd(i) - 1).Loc
                            X = .X.ToString(System.Globalization.CultureInfo.InvariantCulture)         ' Get the node's coordinates
                            Y = .Y.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            Z = .Z.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        End With
                        ' Pad with spaces to prepare 10.3 format
                        If X.Length < 10 Then
                            ' Short values are padded on the left to fill 10 characters, so "1.5"
                            ' becomes seven spaces and "1.5".
                            X = Space(10 - Len(X)) & X
                        Else
                            ' Values of 10 characters or more are cut to their first 10
                            ' characters, which drops trailing digits instead of rounding them.
                            X = Mid(X, 1, 10)
                        End If
                        If Y.Length < 10 Then
                            Y = Space(10 - Len(Y)) & Y
                        Else
                            Y = Mid(Y, 1, 10)
                        End If
                        If Z.Length < 10 Then
                            Z = Space(10 - Len(Z)) & Z
                        Else
                            Z = Mid(Z, 1, 10)
                        End If
                        ' If reading or formatting a vertex throws, the Catch below swallows it
                        ' and no line is written for that node.
                        .WriteLine(X & Y & Z)

                    Catch Exp As Exception
                    End Try
                Next                                        ' All vertices
            Else                                              ' Has NumTri triangles
                Call StatusUpdate(LANG.Translate("No surface elements available. No Element data written", "."), True)
                StrmFile.Close()
                Exit Sub
            End If                                              ' Has NumTri triangles
        End With
        ' Flushing first makes BaseStream.Length include every buffered character, so the reported
        ' byte count is the full file size.
        StrmFile.Flush()
        Call StatusUpdate(LANG.Translate("Wrote", " ") & StrmFile.BaseStream.Length.ToString() & " " & LANG.Translate("bytes"), True)
        StrmFile.Close()
    End Sub

    Private Sub SaveIBF(ByRef FileName As String)
        ' The first writer overwrites the file, while the second one further down appends to it,
        ' both using AppInfo.SysEncoding.
        Dim StrmFile As New StreamWriter(FileName, False, AppInfo.SysEncoding)
        ' Written into DATA_DEPTH further down; nothing else in this method reads it.
        Dim DataLevel As Int32 = 2   ' Export complete data
        Dim PDefLen As Int32
        Dim NumPoly As Int32 = 0
        Dim k As Int32

        StrmFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no"" ?>")
        StrmFile.WriteLine("<INSTEP xmlns=""https://www.valvatix.com/InStepSchema"" version=""1.0.0"">")
        With StrmFile
            ' Date and time are formatted with the current culture, so their text depends on the
            ' user's regional settings.
            .WriteLine(" <HEADER Name=""" & UseFileName & """ User=""" & Environment.UserName.ToString & """ Date=""" & Now() & "|" & TimeOfDay.ToString & """/>")

            ' Write the graphical definition of each body
            '
            For i As Int32 = 0 To Bodies.Length - 1
                .WriteLine("  <BODY_DEFINTION_GRAPHICAL")
                ' Index is written as "i:last", so the first of three bodies is "0:2".
                .WriteLine("     Index=""" & i.ToString & ":" & (Bodies.Length - 1).ToString & """")
                .WriteLine("     Name=""" & Bodies(i).Name & """")
                .WriteLine("     Max=""" & Bodies(i).ExtentMax.ToString & """")
                .WriteLine("     Min=""" & Bodies(i).ExtentMin.ToString & """")
                .WriteLine("     Area=""" & Bodies(i).SurfaceArea.ToString & """")
                .WriteLine("     Vertices=""" & Bodies(i).NumVertices.ToString & """")
                .WriteLine("     Edges=""" & Bodies(i).NumEdges.ToString & """")
                .WriteLine("     Color=""" & Bodies(i).Color.ToString & """")
                .WriteLine("     Opacity=""" & BodiesDisplay(i).Opacity.ToString & """")
                .WriteLine("     Diffuse=""" & BodiesDisplay(i).DiffuseIsEnabled.ToString & """")
                .WriteLine("     Specular=""" & BodiesDisplay(i).SpecularIsEnabled.ToString & """")
                .WriteLine("     SpecularPower=""" & BodiesDisplay(i).SpecularPwr.ToString & """")
                .WriteLine("     Emissive=""" & BodiesDisplay(i).EmissiveIsEnabled.ToString & """")
                ' These values come from the parallel BodiesDisplay array, so it needs at least as
                ' many entries as Bodies.
                .WriteLine("     Representation=""" & BodiesDisplay(i).Representation.ToString & """/>")
            Next i

            '  Make Location and Look Direction taking into account the Camara.Offset
            Dim Offset As New Matrix3D                     ' Viewpoint  offset 
            ' Builds a new matrix from every field of the camera transform, so Offset holds the
            ' same values as Transform.Value.
            With Camera3D.Transform.Value
                Offset = New Matrix3D(.M11, .M12, .M13, .M14, .M21, .M22, .M23, .M24, .M31, .M32, .M33, .M34, .OffsetX, .OffsetY, .OffsetZ, .M44)
            End With
            .WriteLine("  <CAMERA ")
            ' A point multiplied by the matrix takes its translation, while the Vector3D.Multiply
            ' on the next line ignores translation, so the look direction only turns and scales.
            .WriteLine("    Location=""" & Point3D.Multiply(Camera3D.Position, Offset).ToString & """")
            .WriteLine("    LookDirection=""" & Vector3D.Multiply(Camera3D.LookDirection, Offset).ToString & """")
            .WriteLine("    Up=""0 1 0"" />")

            .WriteLine("  <DATA_DEPTH Level=""" & DataLevel & """ />")
            .Write("  <DATA")                               ' Writing all data is next
            ' Closing the writer flushes the XML text, so the appending writer sees the file's
            ' true length when it computes the data offset.
            .Close()
        End With

        ' Write all the data to the file
        '
        StrmFile = New StreamWriter(FileName, True, AppInfo.SysEncoding)
        With StrmFile
            ' Opening in append mode puts the stream at the end of the file, so its length is the
            ' byte count so far. A 1000-byte header gives 1000+16+1 = 1017, which is the offset
            ' where the data starts after the 16-character field and the ">" are added.
            Dim DataLen As Int32 = CType(.BaseStream.Length + 16 + 1, Int32)
            ' The offset is right-aligned in a 16-character field, for example twelve spaces and
            ' "1017" followed by ">". This only holds if each character takes one byte in
            ' AppInfo.SysEncoding.
            .Write(Space(16 - Len(DataLen.ToString)) & DataLen.ToString & ">")
            ' Write number of vertices
            Dim a() As Byte
            ' Each byte from the helpers is written as the character Chr of its value, so the
            ' bytes stored in the file depend on how AppInfo.SysEncoding encodes those characters.
            a = CharsFromInt(Vertices.Length)
            For k = 0 To 3
                .Write(Chr(a(k)))
            Next k
            ' Write vertex location
            For i As Int32 = 0 To Vertices.Length - 1
                ' Each vertex record starts with a zero marker and then holds X, Y and Z as
                ' Singles, narrowed from the Location values.
                .Write(Chr(0))
                a = ConvertSingleToChars(CType(Vertices(i).Location.X, Single))
                For k = 0 To a.Length - 1
                    .Write(Chr(a(k)))
                Next k
                a = ConvertSingleToChars(CType(Vertices(i).Location.Y, Single))
                For k = 0 To a.Length - 1
                    .Write(Chr(a(k)))
                Next k
                a = ConvertSingleToChars(CType(Vertices(i).Location.Z, Single))
                For k = 0 To a.Length - 1
                    .Write(Chr(a(k)))
                Next k

            Next i
            ' Write edge length and edge definitions
            '
            Dim NumSub As Int32
            ' The edge count is followed by one record per edge: a flag of &HFF when UseEdge is
            ' set and 0 otherwise, then the two end-point indices.
            a = CharsFromInt(Edges.Length)
            For k = 0 To a.Length - 1
                .Write(Chr(a(k)))
            Next k
            For i As Int32 = 0 To Edges.Length - 1
                If Edges(i).UseEdge Then
                    .Write(Chr(&HFF))
                Else
                    .Write(Chr(0))
                End If
                a = CharsFromInt(Edges(i).P(0))
                For k = 0 To a.Length - 1
                    .Write(Chr(a(k)))
                Next k
                a = CharsFromInt(Edges(i).P(1))
                For k = 0 To a.Length - 1
                    .Write(Chr(a(k)))
                Next k
            Next i

            ' Write all the body data
            '
            For i As Int32 = 0 To Bodies.Length - 1
                With Bodies(i)
                    ' Write the body index of this body definition
                    a = CharsFromInt(i + 1)
                    ' Bodies are numbered from 1 in the data block, while the XML Index attribute
                    ' above numbers them from 0.
                    For k = 0 To a.Length - 1
                        StrmFile.Write(Chr(a(k)))
                    Next k

                    ' Calculate body block length 
                    PDefLen = 3 * 4 * .Feature.Length                     ' Subblock count (for surfaces, virtual surfaces and holes)
                    ' Three 4-byte integers per feature (edge count, hole count, hole-edge total),
                    ' 4 bytes per edge reference, and three Boolean arrays of ceil(n/8) bytes
                    ' each. A feature with 10 edges adds 12+40+2*3 = 58.
                    For j As Int32 = 0 To .Feature.Length - 1
                        PDefLen += 4 * .Feature(j).Edge.Length                  ' Length of edge reference section
                        ' Integer division compared with real division tests for a remainder,
                        ' which rounds up: 10 gives 1 against 1.25, so 2 bytes; 16 gives 2 against
                        ' 2, so 2 bytes.
                        If (.Feature(j).Edge.Length \ 8) <> CSng(.Feature(j).Edge.Length / 8) Then
                            PDefLen += ((.Feature(j).Edge.Length \ 8) + 1) * 3  ' Length of boolean arrays
                        Else
                            PDefLen += ((.Feature(j).Edge.Length \ 8)) * 3
                        End If
                    Next j
                    For j As Int32 = 0 To .Feature.Length - 1
                        If .Feature(j).Holes IsNot Nothing Then
                            ' Each hole adds a 4-byte edge count, 4 bytes per edge reference and a
                            ' single rounded-up EdgeFlip array, which matches the hole records
                            ' written below.
                            PDefLen += 4 * .Feature(j).Holes.Length                  ' Length of holes block
                            For ii As Int32 = 0 To .Feature(j).Holes.Length - 1
                                PDefLen += 4 * .Feature(j).Holes(ii).Edge.Length                 ' Length of holes edge reference section
                                If (.Feature(j).Holes(ii).Edge.Length \ 8) <> CSng(.Feature(j).Holes(ii).Edge.Length / 8) Then
                                    PDefLen += (.Feature(j).Holes(ii).Edge.Length \ 8) + 1
                                Else
                                    PDefLen += (.Feature(j).Holes(ii).Edge.Length \ 8)
                                End If
                            Next ii
                        End If
                    Next j

                    ' NumPoly starts at 0 and is not changed in this method, so this branch always
                    ' adds 3*0.
                    If (NumPoly \ 8) <> CSng(NumPoly / 8) Then
                        PDefLen += 3 * ((NumPoly \ 8) + 1)  ' Assume virtual edges for all
                    Else
                        PDefLen += 3 * ((NumPoly \ 8) + 0)
                    End If

                    ' Write the body's polygon block length
                    a = CharsFromInt(PDefLen)
                    ' The length is written before the polygons, so it must match exactly the
                    ' bytes written by the feature loop below.
                    For k = 0 To a.Length - 1
                        StrmFile.Write(Chr(a(k)))
                    Next k

                    ' Write all polygons for this body
                    '
                    For j As Int32 = 0 To .Feature.Length - 1
                        ' Write the number of edges and sub-blocks for this polygon and its bounding Boolean arrays
                        a = CharsFromInt(.Feature(j).Edge.Length)
                        For k = 0 To a.Length - 1
                            StrmFile.Write(Chr(a(k)))
                        Next k

                        ' The holes array can be Nothing, and then two zero integers take the
                        ' place of the hole count and the hole-edge total.
                        If .Feature(j).Holes IsNot Nothing Then
                            ' Encode the number of holes 
                            a = CharsFromInt(.Feature(j).Holes.Length)
                            For k = 0 To a.Length - 1
                                StrmFile.Write(Chr(a(k)))
                            Next k

                            ' Calculate Number of edges in all holes
                            NumSub = 0
                            For ii As Int32 = 0 To .Feature(j).Holes.Length - 1
                                NumSub += .Feature(j).Holes(ii).Edge.Length
                            Next ii

                            ' Write the number of edges in all holes
                            a = CharsFromInt(NumSub)
                            For k = 0 To a.Length - 1
                                StrmFile.Write(Chr(a(k)))
                            Next k
                        Else
                            ' Write zero
                            ReDim a(3)
                            ' A freshly ReDimmed array holds four zero bytes, giving an encoded
                            ' integer 0 without calling CharsFromInt.
                            For k = 0 To a.Length - 1
                                StrmFile.Write(Chr(a(k)))
                            Next k
                            ReDim a(3)
                            For k = 0 To a.Length - 1
                                StrmFile.Write(Chr(a(k)))
                            Next k
                        End If


                        With .Feature(j)
                            ' Write the Boolean arrays for this polygon
                            '
                            a = CharsFromBoolean(.EdgeFlip)
                            ' The arrays are written in the order EdgeFlip, EdgeUse, IsHoleEdge,
                            ' and then the edge references follow.
                            For k = 0 To a.Length - 1
                                StrmFile.Write(Chr(a(k)))
                            Next k
                            a = CharsFromBoolean(.EdgeUse)
                            For k = 0 To a.Length - 1
                                StrmFile.Write(Chr(a(k)))
                            Next k
                            a = CharsFromBoolean(.IsHoleEdge)
                            For k = 0 To a.Length - 1
                                StrmFile.Write(Chr(a(k)))
                            Next k

                            ' Write the edge references
                            '
                            For ii As Int32 = 0 To .Edge.Length - 1
                                ' These are indices into the Edges records written earlier in this
                                ' block.
                                a = CharsFromInt(.Edge(ii))
                                For k = 0 To a.Length - 1
                                    StrmFile.Write(Chr(a(k)))
                                Next k
                            Next ii

                            ' Write holes
                            '
                            If .Holes IsNot Nothing Then
                                For IHole As Int32 = 0 To .Holes.Length - 1
                                    With .Holes(IHole)
                                        ' Each hole record holds its edge count, its EdgeFlip
                                        ' array only, and its edge references.
                                        a = CharsFromInt(.Edge.Length)
                                        For k = 0 To a.Length - 1
                                            StrmFile.Write(Chr(a(k)))
                                        Next k
                                        a = CharsFromBoolean(.EdgeFlip)
                                        For k = 0 To a.Length - 1
                                            StrmFile.Write(Chr(a(k)))
                                        Next k
                                        For ii As Int32 = 0 To .Edge.Length - 1
                                            a = CharsFromInt(.Edge(ii))
                                            For k = 0 To a.Length - 1
                                                StrmFile.Write(Chr(a(k)))
                                            Next k
                                        Next ii
                                    End With                                ' Hole block
                                Next IHole                                  ' Next Hole
                            End If
                        End With                                        ' Feature block
                    Next j
                End With                                            ' Body block
            Next i

            ' Close the data block
            '
            a = CharsFromInt(0)
            ' A zero integer after the last body closes the sequence of body records.
            For k = 0 To a.Length - 1
                .Write(Chr(a(k)))
            Next k
            ' WriteLine ends the data line before the closing tags, which are written as ordinary
            ' text after the binary block.
            .WriteLine()
            .WriteLine("  </DATA>")
            .WriteLine("</INSTEP>")
            .Close()
        End With

    End Sub

    ''' <summary>
    ''' Encodes with AppInfo.SysEncoding, so the bytes in the stream follow that encoding even
    ''' though the X3D declaration names UTF-8.
    ''' </summary>
    Private Sub AddToMemoryStream(ByRef ms As MemoryStream, ByVal AddedString As String)
        Dim data As Byte() = AppInfo.SysEncoding.GetBytes(AddedString)
        ms.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Same as AddToMemoryStream but adds vbNewLine before encoding.
    ''' </summary>
    Private Sub AddToMemoryStreamLine(ByRef ms As MemoryStream, ByVal AddedString As String)
        Dim data As Byte() = AppInfo.SysEncoding.GetBytes(AddedString & vbNewLine)
        ms.Write(data, 0, data.Length)
    End Sub

End Class

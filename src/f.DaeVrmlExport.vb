' Builds 3D export files from the shared model data: SaveDAE writes COLLADA 1.4.1 XML and SaveVRML
' writes VRML 2.0 text, and ViewOrientation turns the camera's look direction into a VRML
' orientation. Both exporters read the global Vertices array, the Edges array and the Bodies with
' their Feature face loops, and build the whole file in a MemoryStream before anything leaves the
' method. Every triangle corner is an index into the global Vertices array, so each body's mesh
' points at the same shared vertex list. After building, both methods check
' AppSettings.isTimeExpired and stop without output if it is set. Otherwise they write the bytes
' to FileName, or return them through the optional ByRef argument when the caller passes a
' non-Nothing object.
Imports System.Windows.Media

Partial Public Class f
    Inherits System.Windows.Window


    ''' <summary>
    ''' Emits one COLLADA geometry, material and effect per body, all placed under a single visual
    ''' scene node, then writes the bytes to FileName or returns them in OutData. Elements refer to
    ''' each other by "#ID" URLs, so the ID arrays built below must stay in step across every
    ''' section.
    ''' </summary>
    Private Sub SaveDAE(ByRef FileName As String, Optional ByRef OutData As Object = Nothing)

        Dim i As Integer, j As Integer, k As Integer
        Dim S As New IO.MemoryStream

        AddToMemoryStream(S, "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no"" ?>")
        AddToMemoryStream(S, vbCrLf & "<COLLADA xmlns=""http://www.collada.org/2005/11/COLLADASchema"" version=""1.4.1"">")
        Dim NowUtc As DateTime = DateTime.UtcNow
        ' Zero-padded ISO 8601 UTC stamp in the yyyy-MM-ddTHH:mm:ssZ pattern, used for both
        ' created and modified.
        Dim DN As String = Format(NowUtc.Year, "0000") & "-" & Format(NowUtc.Month, "00") & "-" & Format(NowUtc.Day, "00") & "T" & Format(NowUtc.Hour, "00") & ":" & Format(NowUtc.Minute, "00") & ":" & Format(NowUtc.Second, "00") & "Z"
        AddToMemoryStream(S, vbCrLf & "    <asset>")
        AddToMemoryStream(S, vbCrLf & "        <contributor>")
        AddToMemoryStream(S, vbCrLf & "            <authoring_tool>" & AppInfo.AppName & " V" & AppInfo.AppVer & " " & AppInfo.AppBuild & "</authoring_tool>")
        AddToMemoryStream(S, vbCrLf & "        </contributor>")
        AddToMemoryStream(S, vbCrLf & "        <created>" & DN & "</created>")
        AddToMemoryStream(S, vbCrLf & "        <modified>" & DN & "</modified>")
        ' The invariant culture keeps the decimal point a period whatever the user's locale, which
        ' the XML reader needs.
        AddToMemoryStream(S, vbCrLf & "        <unit meter=""" & UnitScale.ToString(System.Globalization.CultureInfo.InvariantCulture) & """ name=""" & UnitName.ToString & """ />")
        AddToMemoryStream(S, vbCrLf & "        <up_axis>Z_UP</up_axis>")
        AddToMemoryStream(S, vbCrLf & "    </asset>")

        AddToMemoryStream(S, vbCrLf & "    <library_visual_scenes>")
        ' ID1 is reserved for the visual scene and is referenced by instance_visual_scene at the
        ' end of the file.
        AddToMemoryStream(S, vbCrLf & "        <visual_scene id=""ID1"">")
        AddToMemoryStream(S, vbCrLf & "            <node name=""VisualNode"">")

        ' Now for each body write the geometry to the XHTML style file, unfortunately we have to make more tags
        Dim ID_Geom(Bodies.Length - 1) As Integer
        Dim ID_Material(Bodies.Length - 1) As Integer
        Dim ID_Source_Geom(Bodies.Length - 1) As Integer
        Dim ID_Float_Geom(Bodies.Length - 1) As Integer
        Dim ID_Source_Norm(Bodies.Length - 1) As Integer
        Dim ID_Float_Norm(Bodies.Length - 1) As Integer
        Dim ID_Tag(Bodies.Length - 1) As Integer
        Dim ID_Effect(Bodies.Length - 1) As Integer
        ' Each body gets a block of ten IDs, with offsets 2 to 9 used. Body 0 gets ID2 to ID9 and
        ' body 3 gets ID32 to ID39. Offsets stay below 10, so blocks never overlap and never reach
        ' ID1.
        For i = 0 To Bodies.Length - 1
            ID_Geom(i) = 2 + i * 10
            ID_Source_Geom(i) = 3 + i * 10
            ID_Float_Geom(i) = 4 + i * 10
            ID_Source_Norm(i) = 5 + i * 10
            ID_Float_Norm(i) = 6 + i * 10
            ID_Tag(i) = 7 + i * 10
            ID_Material(i) = 8 + i * 10
            ID_Effect(i) = 9 + i * 10
        Next
        For i = 0 To Bodies.Length - 1
            AddToMemoryStream(S, vbCrLf & "                <instance_geometry url=""#ID" & ID_Geom(i).ToString & """>")
            AddToMemoryStream(S, vbCrLf & "                    <bind_material>")
            AddToMemoryStream(S, vbCrLf & "                        <technique_common>")
            ' The symbol "Material" & i must match the material attribute on this body's triangles
            ' element; target points at the material in library_materials.
            AddToMemoryStream(S, vbCrLf & "                            <instance_material symbol=""Material" & i.ToString & """ target=""#ID" & ID_Material(i).ToString & """>")
            AddToMemoryStream(S, vbCrLf & "                                <bind_vertex_input semantic=""UVSET0"" input_semantic=""TEXCOORD"" input_set=""0"" />")
            AddToMemoryStream(S, vbCrLf & "                            </instance_material>")
            AddToMemoryStream(S, vbCrLf & "                        </technique_common>")
            AddToMemoryStream(S, vbCrLf & "                    </bind_material>")
            AddToMemoryStream(S, vbCrLf & "                </instance_geometry>")
        Next
        AddToMemoryStream(S, vbCrLf & "            </node>")
        AddToMemoryStream(S, vbCrLf & "        </visual_scene>")
        AddToMemoryStream(S, vbCrLf & "    </library_visual_scenes>")

        AddToMemoryStream(S, vbCrLf & "    <library_geometries>")
        ' Writes one geometry per body, each with a position source, a normal source, a vertices
        ' wrapper and a triangle list.
        For i = 0 To Bodies.Length - 1
            AddToMemoryStream(S, vbCrLf & "        <geometry id=""ID" & ID_Geom(i).ToString & """>")
            AddToMemoryStream(S, vbCrLf & "            <mesh>")
            AddToMemoryStream(S, vbCrLf & "                <source id=""ID" & ID_Source_Geom(i).ToString & """>" & vbCrLf)
            ' Every body repeats the whole global Vertices array, so the vertex indices in its p
            ' list can be written unchanged from Edges. With 100 vertices, count is 300.
            AddToMemoryStream(S, "                    <float_array id=""ID" & ID_Float_Geom(i).ToString & """ count=""" & (3 * Vertices.Length).ToString & """>")
            Dim SS As New List(Of String)

            For j = 0 To Vertices.Length - 1
                ' A space goes before each triple except the first, giving single-space separated
                ' floats rounded to 6 decimals.
                If j > 0 Then AddToMemoryStream(S, " ")
                AddToMemoryStream(S, (Math.Round(Vertices(j).Location.X, 6)).ToString(System.Globalization.CultureInfo.InvariantCulture) & " ")
                AddToMemoryStream(S, (Math.Round(Vertices(j).Location.Y, 6)).ToString(System.Globalization.CultureInfo.InvariantCulture) & " ")
                AddToMemoryStream(S, (Math.Round(Vertices(j).Location.Z, 6)).ToString(System.Globalization.CultureInfo.InvariantCulture))
            Next
            AddToMemoryStream(S, "</float_array>")
            AddToMemoryStream(S, vbCrLf & "                    <technique_common>")
            AddToMemoryStream(S, vbCrLf & "                        <accessor count=""" & Vertices.Length.ToString & """ source=""#ID" & ID_Float_Geom(i).ToString & """ stride=""3"">")
            AddToMemoryStream(S, vbCrLf & "                            <param name=""X"" type=""float"" />")
            AddToMemoryStream(S, vbCrLf & "                            <param name=""Y"" type=""float"" />")
            AddToMemoryStream(S, vbCrLf & "                            <param name=""Z"" type=""float"" />")
            AddToMemoryStream(S, vbCrLf & "                        </accessor>")
            AddToMemoryStream(S, vbCrLf & "                    </technique_common>")
            AddToMemoryStream(S, vbCrLf & "                </source>")

            AddToMemoryStream(S, vbCrLf & "                <source id=""ID" & ID_Source_Norm(i).ToString & """>" & vbCrLf)
            ' One normal per feature (face), so count is three floats per feature. A body with 12
            ' features gives 36.
            AddToMemoryStream(S, "                    <float_array id=""ID" & ID_Float_Norm(i).ToString & """ count=""" & (Bodies(i).Feature.Length * 3).ToString & """>")
            For j = 0 To Bodies(i).Feature.Length - 1
                If j > 0 Then AddToMemoryStream(S, " ")
                With Bodies(i).Feature(j)
                    AddToMemoryStream(S, (Math.Round(.Normal.X, 6)).ToString(System.Globalization.CultureInfo.InvariantCulture) & " ")
                    AddToMemoryStream(S, (Math.Round(.Normal.Y, 6)).ToString(System.Globalization.CultureInfo.InvariantCulture) & " ")
                    AddToMemoryStream(S, (Math.Round(.Normal.Z, 6)).ToString(System.Globalization.CultureInfo.InvariantCulture))
                End With
            Next
            AddToMemoryStream(S, vbCrLf & "</float_array>")
            AddToMemoryStream(S, vbCrLf & "                    <technique_common>")
            AddToMemoryStream(S, vbCrLf & "                        <accessor count=""" & Bodies(i).Feature.Length.ToString & """ source=""#ID" & ID_Float_Norm(i).ToString & """ stride=""3"">")
            AddToMemoryStream(S, vbCrLf & "                            <param name=""X"" type=""float"" />")
            AddToMemoryStream(S, vbCrLf & "                            <param name=""Y"" type=""float"" />")
            AddToMemoryStream(S, vbCrLf & "                            <param name=""Z"" type=""float"" />")
            AddToMemoryStream(S, vbCrLf & "                        </accessor>")
            AddToMemoryStream(S, vbCrLf & "                    </technique_common>")
            AddToMemoryStream(S, vbCrLf & "                </source>")
            ' The triangles refer to this vertices element rather than directly to the position
            ' source.
            AddToMemoryStream(S, vbCrLf & "                <vertices id=""ID" & ID_Tag(i).ToString & """>")
            AddToMemoryStream(S, vbCrLf & "                    <input semantic=""POSITION"" source=""#ID" & ID_Source_Geom(i).ToString & """ />")
            AddToMemoryStream(S, vbCrLf & "                </vertices>")


            ' The triangle count is the total number of edges over all features divided by three,
            ' since each group of three edges in a face's loop is one triangle.
            Dim TriCount As Integer = 0
            For j = 0 To Bodies(i).Feature.Length - 1
                ' Integer division drops any remainder, so a loop of 9 edges counts 3 triangles.
                TriCount += Bodies(i).Feature(j).Edge.Length \ 3
            Next
            AddToMemoryStream(S, vbCrLf & "                <triangles count=""" & TriCount.ToString & """ material=""Material" & i.ToString & """>")
            ' The vertex input is at offset 0 and the normal input at offset 1, so the p list holds
            ' a vertex index followed by the face index for each corner.
            AddToMemoryStream(S, vbCrLf & "                    <input offset=""0"" semantic=""VERTEX"" source=""#ID" & ID_Tag(i).ToString & """ />")
            AddToMemoryStream(S, vbCrLf & "                    <input offset=""1"" semantic=""NORMAL"" source=""#ID" & ID_Source_Norm(i).ToString & """ />" & vbCrLf)
            AddToMemoryStream(S, "                    <p>")
            ' For each edge in the face loop, the start vertex in loop direction is written: P(1)
            ' if the edge is flipped, else P(0), then j as the normal index. For feature 2, an
            ' unflipped edge with P = (4, 7) adds "4 2".
            For j = 0 To Bodies(i).Feature.Length - 1
                With Bodies(i).Feature(j)
                    ' Separates one feature's indices from the previous feature's.
                    If j > 0 Then AddToMemoryStream(S, " ")
                    For k = 0 To .Edge.Length - 1
                        If .EdgeFlip(k) = True Then
                            AddToMemoryStream(S, Edges(.Edge(k)).P(1).ToString)
                        Else
                            AddToMemoryStream(S, Edges(.Edge(k)).P(0).ToString)
                        End If
                        AddToMemoryStream(S, " " & j.ToString)
                        If k < .Edge.Length - 1 Then AddToMemoryStream(S, " ")
                    Next
                End With
            Next
            AddToMemoryStream(S, vbCrLf & "</p>")
            AddToMemoryStream(S, vbCrLf & "                </triangles>")
            AddToMemoryStream(S, vbCrLf & "            </mesh>")
            AddToMemoryStream(S, vbCrLf & "        </geometry>")
        Next
        AddToMemoryStream(S, vbCrLf & "    </library_geometries>")

        AddToMemoryStream(S, vbCrLf & "    <library_materials>")
        For i = 0 To Bodies.Length - 1
            ' The material ID and effect URL come from the same per-body block as its geometry.
            AddToMemoryStream(S, vbCrLf & "        <material id=""ID" & ID_Material(i).ToString & """ name=""material_" & i.ToString & """>")
            AddToMemoryStream(S, vbCrLf & "            <instance_effect url=""#ID" & ID_Effect(i).ToString & """ />")
            AddToMemoryStream(S, vbCrLf & "        </material>")
        Next
        AddToMemoryStream(S, vbCrLf & "    </library_materials>")

        AddToMemoryStream(S, vbCrLf & "    <library_effects>")
        For i = 0 To Bodies.Length - 1
            AddToMemoryStream(S, vbCrLf & "        <effect id=""ID" & ID_Effect(i).ToString & """>")
            AddToMemoryStream(S, vbCrLf & "            <profile_COMMON>")
            AddToMemoryStream(S, vbCrLf & "                <technique sid=""COMMON"">")
            ' A plain lambert shader with only a diffuse color taken from the body.
            AddToMemoryStream(S, vbCrLf & "                    <lambert>")
            AddToMemoryStream(S, vbCrLf & "                        <diffuse>")
            ' Byte channels are scaled to 0 to 1 and rounded to 4 decimals in RGBA order. A
            ' channel of 128 becomes 0.502 and 255 becomes 1.
            AddToMemoryStream(S, vbCrLf & "                            <color>" & Math.Round(Bodies(i).Color.R / 255, 4).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Bodies(i).Color.G / 255, 4).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Bodies(i).Color.B / 255, 4).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Bodies(i).Color.A / 255, 4).ToString(System.Globalization.CultureInfo.InvariantCulture) & "</color>")
            AddToMemoryStream(S, vbCrLf & "                        </diffuse>")
            AddToMemoryStream(S, vbCrLf & "                    </lambert>")
            AddToMemoryStream(S, vbCrLf & "                </technique>")
            AddToMemoryStream(S, vbCrLf & "            </profile_COMMON>")
            AddToMemoryStream(S, vbCrLf & "        </effect>")
        Next
        AddToMemoryStream(S, vbCrLf & "    </library_effects>")

        AddToMemoryStream(S, vbCrLf & "    <scene>")
        ' Points at the visual scene declared with id ID1.
        AddToMemoryStream(S, vbCrLf & "        <instance_visual_scene url=""#ID1"" />")
        AddToMemoryStream(S, vbCrLf & "    </scene>")
        AddToMemoryStream(S, vbCrLf & "</COLLADA>")
        ' Checked only after the whole document is built. On expiry nothing is written and OutData
        ' is left as passed.
        If AppSettings.isTimeExpired Then
            TrialProcessExpired()
            Exit Sub
        End If
        ' A Nothing OutData means write to disk; any other object is replaced by the byte array.
        If OutData Is Nothing Then

            ' FileMode.Create replaces an existing file. The buffer is sized to the whole
            ' document, and WriteThrough asks the OS to skip its cache.
            Dim fs As New IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, CInt(S.Length), IO.FileOptions.WriteThrough)
            Try
                S.WriteTo(fs)

                ' The byte count is formatted with digit grouping, for example 1234567 shows as
                ' 1,234,567 under an English culture.
                StatusUpdate(LANG.Translate("Wrote", " ") & Format(S.Length, "###,###,###,###,###,###,###") & " " & LANG.Translate("bytes"), True)
            Finally
                ' Runs even if WriteTo throws, so the file handle is released.
                fs.Close()
                fs.Dispose()
            End Try
        Else
            ' Only the in-memory result gets this trailing line break, and this branch posts no
            ' status message.
            AddToMemoryStream(S, vbCrLf)
            OutData = S.ToArray


        End If
        ' Drops the local array references; the early expiry exit returns before reaching here.
        ID_Geom = Nothing
        ID_Material = Nothing
        ID_Source_Geom = Nothing
        ID_Float_Geom = Nothing
        ID_Source_Norm = Nothing
        ID_Float_Norm = Nothing
        ID_Tag = Nothing
        ID_Effect = Nothing
    End Sub

    ''' <summary>
    ''' Writes a VRML scene made of a background, a viewpoint copied from Camera3D, a fixed light
    ''' rig, an axis marker and one IndexedFaceSet holding every body's triangles. Output goes to
    ''' FileName or into Output as bytes.
    ''' </summary>
    Private Sub SaveVRML(ByRef FileName As String, Optional ByRef Output As Object = Nothing)

        Dim S As New IO.MemoryStream

        ' Halves the top and bottom 2D background colors with the WPF Color operators and adds
        ' them, giving a single sky color between the two.
        Dim BCol As Color = Color.Add(Color.Multiply(CFG.BackgroundColor2DTop, 0.5F), Color.Multiply(CFG.BackgroundColor2DBottom, 0.5F))
        AddToMemoryStreamLine(S, "#VRML V2.0 utf8")
        AddToMemoryStreamLine(S, "# VRML file written by InStep V2.0")
        AddToMemoryStreamLine(S, "")
        AddToMemoryStreamLine(S, "    Background {")
        ' Each byte channel is divided by 255 and rounded to 6 decimals.
        AddToMemoryStreamLine(S, "    skyColor [" & Math.Round(BCol.R / 255, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(BCol.G / 255, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(BCol.B / 255, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", ]")
        AddToMemoryStreamLine(S, "    }")
        AddToMemoryStreamLine(S, "     Viewpoint")
        AddToMemoryStreamLine(S, "      {")
        ' The WPF camera gives its field of view in degrees, but VRML expects radians. For
        ' example, 45 becomes 0.785398.
        AddToMemoryStreamLine(S, "      fieldOfView " & Math.Round(Camera3D.FieldOfView / 180 * Math.PI, 6).ToString(System.Globalization.CultureInfo.InvariantCulture))
        AddToMemoryStreamLine(S, "      position " & Math.Round(Camera3D.Position.X, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Camera3D.Position.Y, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Camera3D.Position.Z, 6).ToString(System.Globalization.CultureInfo.InvariantCulture))
        AddToMemoryStreamLine(S, "      description ""Default View""")
        ' The axis-angle from ViewOrientation makes the VRML default -Z view look the same way as
        ' the WPF camera.
        AddToMemoryStreamLine(S, "      orientation " & ViewOrientation(Camera3D.LookDirection))
        AddToMemoryStreamLine(S, "      }")
        AddToMemoryStreamLine(S, "    NavigationInfo {")
        AddToMemoryStreamLine(S, "      type [""EXAMINE"",""FLY""]")
        AddToMemoryStreamLine(S, "      speed 4.000000")
        ' The headlight is off; lighting comes from the fixed DirectionalLight nodes below, one of
        ' which is switched off.
        AddToMemoryStreamLine(S, "      headlight FALSE}")

        Dim i As Integer, j As Integer, k As Integer
        'Add the directional lights
        Dim St As String = ""
        St &= "    DirectionalLight { ambientIntensity 1 intensity 0 # ambient light" & vbCrLf
        St &= "      color 1.000000 1.000000 1.000000 }" & vbCrLf
        St &= vbCrLf
        St &= "    DirectionalLight {" & vbCrLf
        St &= "      direction -0.675129 -0.595797 -0.435003" & vbCrLf
        St &= "      color 1.000000 1.000000 1.000000" & vbCrLf
        St &= "      intensity 1.000000" & vbCrLf
        St &= "      on FALSE" & vbCrLf
        St &= "      }" & vbCrLf
        St &= "    DirectionalLight {" & vbCrLf
        St &= "      direction -0.675129 -0.595797 -0.435003" & vbCrLf
        St &= "      color 0.999800 0.999800 0.999800" & vbCrLf
        St &= "      intensity 0.250000" & vbCrLf
        St &= "      on TRUE" & vbCrLf
        St &= "      }" & vbCrLf
        St &= "    DirectionalLight {" & vbCrLf
        St &= "      direction -0.111619 -0.766044 -0.633022" & vbCrLf
        St &= "      color 1.000000 0.972320 0.902220" & vbCrLf
        St &= "      intensity 0.750000" & vbCrLf
        St &= "      on TRUE" & vbCrLf
        St &= "      }" & vbCrLf
        St &= "    DirectionalLight {" & vbCrLf
        St &= "      direction 0.044943 0.965926 -0.254887" & vbCrLf
        St &= "      color 0.908240 0.933140 1.000000" & vbCrLf
        St &= "      intensity 0.250000" & vbCrLf
        St &= "      on TRUE" & vbCrLf
        St &= "      }" & vbCrLf
        St &= "    DirectionalLight {" & vbCrLf
        St &= "      direction -0.939693 0.000000 0.342020" & vbCrLf
        St &= "      color 0.999800 0.999800 0.999800" & vbCrLf
        St &= "      intensity 0.214286" & vbCrLf
        St &= "      on TRUE" & vbCrLf
        St &= "      }" & vbCrLf
        St &= "    DirectionalLight {" & vbCrLf
        St &= "      direction 0.939693 0.000000 0.342020" & vbCrLf
        St &= "      color 0.999800 0.999800 0.999800" & vbCrLf
        St &= "      intensity 0.214286" & vbCrLf
        St &= "      on TRUE" & vbCrLf
        St &= "      }" & vbCrLf
        ' A half-scale axis marker: three lines from -1 to 1 on X, Y and Z, each drawn with its
        ' own color.
        St &= "    Transform {" & vbCrLf
        St &= "      translation 0 -2.98023e-008 0" & vbCrLf
        St &= "      rotation 0 0 1 0" & vbCrLf
        St &= "      scale 0.5 0.5 0.5" & vbCrLf
        St &= "      children [" & vbCrLf
        St &= "        Shape {" & vbCrLf
        St &= "          appearance Appearance {" & vbCrLf
        St &= "            material Material {" & vbCrLf
        St &= "              ambientIntensity 0" & vbCrLf
        St &= "              diffuseColor 1 1 1" & vbCrLf
        St &= "              specularColor 0 0 0" & vbCrLf
        St &= "              shininess 0.0078125" & vbCrLf
        St &= "              transparency 0" & vbCrLf
        St &= "              }" & vbCrLf
        St &= "            }" & vbCrLf
        St &= "          geometry IndexedLineSet {" & vbCrLf
        St &= "            coord DEF VTKcoordinates Coordinate {" & vbCrLf
        St &= "              point [" & vbCrLf
        St &= "              -1 0 0," & vbCrLf
        St &= "              1 0 0," & vbCrLf
        St &= "              0 -1 0," & vbCrLf
        St &= "              0 1 0," & vbCrLf
        St &= "              0 0 -1," & vbCrLf
        St &= "              0 0 1," & vbCrLf
        St &= "              ]" & vbCrLf
        St &= "            }" & vbCrLf
        ' The six colors pair with the six points in order, so the X line is red, the Y line
        ' yellow and the Z line green.
        St &= "            color DEF VTKcolors Color {" & vbCrLf
        St &= "              color [" & vbCrLf
        St &= "           1 0 0," & vbCrLf
        St &= "           1 0 0," & vbCrLf
        St &= "           0.996078 1 0," & vbCrLf
        St &= "           0.996078 1 0," & vbCrLf
        St &= "           0 1 0," & vbCrLf
        St &= "           0 1 0," & vbCrLf
        St &= "            ]" & vbCrLf
        St &= "          }" & vbCrLf
        St &= "            coordIndex  [" & vbCrLf
        ' Each pair of point indices ends with -1, which ends one polyline in an IndexedLineSet.
        St &= "              0, 1, -1," & vbCrLf
        St &= "              2, 3, -1," & vbCrLf
        St &= "              4, 5, -1," & vbCrLf
        St &= "            ]" & vbCrLf
        St &= "          }" & vbCrLf
        St &= "        }" & vbCrLf
        St &= "      ]" & vbCrLf
        St &= "    }" & vbCrLf
        St &= "    Transform {" & vbCrLf
        St &= "      translation 0 0 0" & vbCrLf
        St &= "      rotation 0 0 1 0" & vbCrLf
        St &= "      scale 1 1 1" & vbCrLf
        St &= "      children [" & vbCrLf
        St &= "      ]" & vbCrLf
        St &= "    }" & vbCrLf
        ' All model geometry sits in this identity transform with one white material, so body
        ' colors are not carried into the VRML file.
        St &= "    Transform {" & vbCrLf
        St &= "      translation 0 0 0" & vbCrLf
        St &= "      rotation 0 0 1 0" & vbCrLf
        St &= "      scale 1 1 1" & vbCrLf
        St &= "      children [" & vbCrLf
        St &= "        Shape {" & vbCrLf
        St &= "          appearance Appearance {" & vbCrLf
        St &= "            material Material {" & vbCrLf
        St &= "              ambientIntensity 0" & vbCrLf
        St &= "              diffuseColor 1 1 1" & vbCrLf
        St &= "              specularColor 0.1 0.1 0.1" & vbCrLf
        St &= "              shininess 0.78125" & vbCrLf
        St &= "              transparency 0" & vbCrLf
        St &= "              }" & vbCrLf
        St &= "            }" & vbCrLf
        St &= "          geometry IndexedFaceSet {" & vbCrLf
        ' With solid FALSE, viewers draw both sides of each face, so triangle winding does not
        ' hide faces.
        St &= "            solid FALSE" & vbCrLf
        St &= "            coord DEF VTKcoordinates Coordinate {" & vbCrLf
        St &= "              point [" & vbCrLf
        ' St already ends with a line break, so the plain write is used instead of
        ' AddToMemoryStreamLine.
        AddToMemoryStream(S, St)
        ' All global vertices are written at full double precision, so coordIndex values from
        ' Edges index this list directly.
        For i = 0 To Vertices.Length - 1
            AddToMemoryStreamLine(S, "              " & Vertices(i).Location.X.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Vertices(i).Location.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Vertices(i).Location.Z.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",")
        Next
        AddToMemoryStreamLine(S, "              ]")
        AddToMemoryStreamLine(S, "            }")
        AddToMemoryStreamLine(S, "            coordIndex  [")
        ' D is the -1 that ends each face in coordIndex; T holds the three corners of the current
        ' triangle.
        Dim D As Integer = -1
        Dim T(2) As Integer
        ' Every body's triangles go into the same coordIndex list.
        For i = 0 To Bodies.Length - 1
            For j = 0 To Bodies(i).Feature.Length - 1
                With Bodies(i).Feature(j)
                    ' Each group of three edges is one triangle, but only the first two edges are
                    ' read. The first edge gives two corners and the end of the second edge
                    ' gives the third. Edge.Length must reach at least k + 2 at each step, or the
                    ' k + 1 access goes out of range.
                    For k = 0 To .Edge.Length - 1 Step 3
                        ' T(0) and T(1) are the start and end of the first edge in loop direction.
                        If .EdgeFlip(k) = True Then
                            T(0) = Edges(.Edge(k)).P(1)
                            T(1) = Edges(.Edge(k)).P(0)
                        Else
                            T(0) = Edges(.Edge(k)).P(0)
                            T(1) = Edges(.Edge(k)).P(1)
                        End If
                        ' The end of the second edge in loop direction is its P(0) when flipped
                        ' and its P(1) otherwise.
                        If .EdgeFlip(k + 1) = True Then
                            T(2) = Edges(.Edge(k + 1)).P(0)
                        Else
                            T(2) = Edges(.Edge(k + 1)).P(1)
                        End If
                        ' Corners are written in the order 0, 2, 1, which reverses the loop's
                        ' winding. Edges 5→8 then 8→11 give "5, 11, 8, -1,".
                        AddToMemoryStreamLine(S, "              " & T(0) & ", " & T(2) & ", " & T(1) & ", " & D & ",")
                    Next
                End With
            Next
        Next

        AddToMemoryStreamLine(S, "            ]")
        AddToMemoryStreamLine(S, "          }")
        AddToMemoryStreamLine(S, "        }")
        AddToMemoryStreamLine(S, "      ]")
        AddToMemoryStreamLine(S, "    }")
        ' Same expiry gate as SaveDAE; on expiry nothing is written and Output is left as passed.
        If AppSettings.isTimeExpired Then
            TrialProcessExpired()
            Exit Sub
        End If
        If Output Is Nothing Then
            ' Same file write as SaveDAE: the file is replaced, the buffer holds the whole
            ' document, and the handle is closed in Finally.
            Dim fs As New IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, CInt(S.Length), IO.FileOptions.WriteThrough)
            Try
                S.WriteTo(fs)
                StatusUpdate(LANG.Translate("Wrote", " ") & Format(S.Length, "###,###,###,###,###,###,###") & " " & LANG.Translate("bytes"), True)
            Finally
                fs.Close()
                fs.Dispose()
            End Try
        Else
            ' Unlike SaveDAE, no trailing line break is added here, and the status shows the raw
            ' count without digit grouping.
            Output = S.ToArray
            StatusUpdate(LANG.Translate("Wrote", " ") & S.Length.ToString & " " & LANG.Translate("bytes"), True)
        End If
    End Sub

    ''' <summary>
    ''' Gives the VRML axis and angle that turn the default -Z view direction onto Look.
    ''' </summary>
    Private Shared Function ViewOrientation(ByVal Look As System.Windows.Media.Media3D.Vector3D) As String
        ' Vector3D is a structure passed ByVal, so normalizing changes only this copy and not the
        ' caller's camera vector.
        Look.Normalize()
        ' (Look.Y, -Look.X, 0) is the cross product of (0, 0, -1) with Look, so rotating about it
        ' turns -Z toward Look.
        Dim Axis As New System.Windows.Media.Media3D.Vector3D(Look.Y, -Look.X, 0)
        ' The dot product of -Z with the unit Look is -Look.Z. Clamping keeps rounding error from
        ' pushing Acos outside [-1, 1].
        Dim Angle As Double = Math.Acos(Math.Max(-1.0, Math.Min(1.0, -Look.Z)))
        ' When Look is along ±Z the cross product vanishes. The Y axis then gives angle 0 for -Z
        ' and a half turn for +Z, both valid.
        If Axis.Length < 0.000001 Then Axis = New System.Windows.Media.Media3D.Vector3D(0, 1, 0) Else Axis.Normalize()
        ' For Look = (1, 0, 0), the result is "0 -1 0 1.570796", a quarter turn about -Y that
        ' carries -Z onto +X.
        Return Math.Round(Axis.X, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Axis.Y, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Axis.Z, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & Math.Round(Angle, 6).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function


End Class

' Imports a VRML text mesh into the shared OBJ structure. loadVRML scans Transform blocks line by
' line and collects point coordinates, coordIndex groups and specularColor values. If it finds no
' index groups, it hands the file to LoadWRML, which rebuilds OBJ from Shape/IndexedFaceSet blocks
' by counting braces and offsetting each shape's indices. Both paths end with QuadOBJtoTris,
' ModifyUnits and FindOBJBodies, in that order. Keywords count only when no '#' comes before them
' on the line.
Option Compare Text
Imports System.IO
Imports System.IO.Ports
Imports System.Windows.Media
Imports System.Windows.Threading
Imports InStep.modMeshClasses
Imports InStep.modExtSettings
Imports System.Windows.Media.Media3D
Imports Pen = System.Windows.Media.Pen
Imports Point = System.Windows.Point

Partial Public Class f
	Inherits System.Windows.Window

#Region "Variables"

#End Region

	''' <summary>
	''' One StreamReader is advanced by the outer and all nested loops, so each inner loop consumes
	''' lines that the outer loop then never sees.
	''' </summary>
	Private Sub loadVRML(ByRef FileName As String)
		Dim reader As StreamReader = New StreamReader(FileName)
		Dim buffer As String
		' Splitting on both spaces and commas turns "1.5, 2, 3," into the three tokens "1.5", "2"
		' and "3".
		Dim seperator() As Char = New Char() {" "c, ","c}
		Dim words() As String
		Dim posx, posy, posz As Double
		Dim coord As Integer()
		Dim vertice As Integer
		Dim z As Boolean
		Dim groups As ArrayList = New ArrayList
		Dim points As ArrayList = New ArrayList
		Dim colorList As ArrayList = New ArrayList
		Dim CommaDecimal As Boolean = False

		' Format uses the current culture, so "0,1" means commas are decimal separators there;
		' point tokens then get their dots swapped before Double.TryParse, which parses in the
		' current culture.
		If Format(0.1F, "0.0") = "0,1" Then CommaDecimal = True

		Try
		Do
			buffer = reader.ReadLine
			' A line matches when the keyword is present and either it has no '#' or the '#' comes
			' later; "# transform" has '#' at 1 before the keyword at 3, so it is ignored. The
			' empty branches just pass over those nodes.
			If InStr(buffer.ToLower, "background") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "background"))) Then              'background
			ElseIf InStr(buffer.ToLower, "viewpoint") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "viewpoint"))) Then               'viewpoint
			ElseIf InStr(buffer.ToLower, "navigationinfo") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "navigationinfo"))) Then          'navigationinfo
			ElseIf InStr(buffer.ToLower, "directionallight") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "directionallight"))) Then        'directionallight
			ElseIf InStr(buffer.ToLower, "transform") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "transform"))) Then               'Transform
				' The closing-brace test runs before anything else, including on the Transform
				' line itself, so the block ends at the first line holding '}'.
				Do
					If InStr(buffer, "}") > 0 Then Exit Do
					If InStr(buffer.ToLower, "translation") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "translation"))) Then         'transformation
					ElseIf InStr(buffer.ToLower, "rotation") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "rotation"))) Then            'rotation
					ElseIf InStr(buffer.ToLower, "scale") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "scale"))) Then               'scale
					ElseIf InStr(buffer.ToLower, "children") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "children"))) Then            'children
						' The line after "children" is expected to hold "["; if it already
						' contains "]", the children list is skipped.
						buffer = reader.ReadLine ' [
						If InStr(buffer, "]") = 0 Then
							Do
								' Scanning stops at an IndexedLineSet geometry, so its points and
								' indices are not collected.
								If InStr(buffer.ToLower, "geometry indexedlineset") > 0 Then
									Exit Do
								End If
								If InStr(buffer.ToLower, "ambientintensity") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "ambientintensity"))) Then     'schatten
								ElseIf InStr(buffer.ToLower, "diffusecolor") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "diffusecolor"))) Then
								ElseIf InStr(buffer.ToLower, "specularcolor") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "specularcolor"))) Then
									' "specularColor 0.8 0.4 1.2" gives (204, 102, 255), with
									' values above 1 capped at 255. A missing component or a
									' negative value throws, and the catch falls back to
									' LightCoral. InvariantCulture keeps the dot as the decimal
									' sign here.
									words = buffer.Split(seperator, StringSplitOptions.RemoveEmptyEntries)
									Try
										If words(1) <> "" AndAlso words(2) <> "" AndAlso words(3) <> "" Then
											colorList.Add(Color.FromArgb(Byte.MaxValue, Math.Min(Single.Parse(words(1), System.Globalization.CultureInfo.InvariantCulture) * 255, 255S), Math.Min(Single.Parse(words(2), System.Globalization.CultureInfo.InvariantCulture) * 255, 255S), Math.Min(Single.Parse(words(3), System.Globalization.CultureInfo.InvariantCulture) * 255, 255S)))
										Else
											colorList.Add(Colors.LightCoral)
										End If
									Catch ex As Exception
										colorList.Add(Colors.LightCoral)
									End Try
								ElseIf InStr(buffer.ToLower, "shininess") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "shininess"))) Then
								ElseIf InStr(buffer.ToLower, "transparency") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "transparency"))) Then
								ElseIf InStr(buffer.ToLower, "point") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "point"))) Then               'points
									' Lines are read until one contains "]"; that line is not
									' parsed. The "point [" line itself fails TryParse on its
									' first token and adds nothing.
									Do
										If InStr(buffer, "]") > 0 Then Exit Do
										words = buffer.Split(seperator, StringSplitOptions.RemoveEmptyEntries)
										If CommaDecimal AndAlso words.Length >= 3 Then
											words(0) = words(0).Replace(".", ",")
											words(1) = words(1).Replace(".", ",")
											words(2) = words(2).Replace(".", ",")
										End If
										Try
											' Lines that do not start with three numbers are
											' skipped. Tokens past the third are ignored.
											If Double.TryParse(words(0), posx) AndAlso Double.TryParse(words(1), posy) AndAlso Double.TryParse(words(2), posz) Then points.Add(New Point3D(posx, posy, posz))
										Catch ex As Exception

										End Try
										buffer = reader.ReadLine
									Loop Until reader.EndOfStream
								ElseIf InStr(buffer.ToLower, "coordindex") > 0 AndAlso (InStr(buffer, "#") = 0 Or (InStr(buffer, "#") > InStr(buffer.ToLower, "coordindex"))) Then          'groups
									' Each line becomes at most one index group. The "coordIndex
									' [" line fails on its keyword token.
									Do
										words = buffer.Split(seperator, StringSplitOptions.RemoveEmptyEntries)
										Try
											z = False
											ReDim coord(words.Length - 1)
											For vertice = 0 To words.Length - 1
												' A token such as "-1]" is cleaned, and "]" goes
												' into an added slot beyond the For bound fixed at
												' entry, so "0, 1, 2, -1]" still parses fully. A
												' standalone "]" token fails to parse, and that line
												' adds no group.
												If InStr(words(vertice), "]") > 0 Then
													ReDim Preserve words(words.Length)
													words(vertice) = words(vertice).Replace("]", "")
													words(vertice + 1) = "]"
												End If
												If Integer.TryParse(words(vertice), coord(vertice)) Then
													z = True
												Else
													z = False
													Exit For
												End If
											Next
											If z Then
												' Only a trailing negative terminator is dropped:
												' {0,1,2,-1} becomes {0,1,2}. Indices point into the
												' shared points list and are not offset per
												' Transform.
												If coord(coord.Length - 1) < 0 Then ReDim Preserve coord(coord.Length - 2)
												groups.Add(coord)
											End If

										Catch ex As Exception

										End Try
										If InStr(buffer, "]") > 0 Then Exit Do
										buffer = reader.ReadLine
									Loop Until reader.EndOfStream
								End If
								buffer = reader.ReadLine
							Loop Until reader.EndOfStream
						End If
					End If
					buffer = reader.ReadLine
				Loop Until reader.EndOfStream
			End If
		Loop Until reader.EndOfStream
		Finally
			reader.Close()
		End Try

		' With no points, ReDim to -1 gives an empty array rather than failing.
		ReDim OBJ.Vertex(points.Count - 1)
		For vertice = 0 To points.Count - 1
			OBJ.Vertex(vertice) = CType(points(vertice), Point3D)
		Next

		ReDim OBJ.Body(0)
		' All groups go into the single body 0.
		ReDim OBJ.Body(0).Facet(groups.Count - 1)
		For vertice = 0 To groups.Count - 1
			OBJ.Body(0).Facet(vertice).Vertices = groups(vertice)
		Next

		' Every vertex gets the last specularColor read, or LightCoral when none was read.
		If colorList.Count = 0 Then colorList.Add(Colors.LightCoral)
		ReDim OBJ.Color(points.Count - 1)
		For vertice = 0 To OBJ.Color.Length - 1
			OBJ.Color(vertice) = CType(colorList.Item(colorList.Count - 1), Color)
		Next
		' LoadWRML replaces OBJ entirely, so the vertices and colours set above are discarded on
		' this path.
		If groups.Count = 0 Then                                                   'load from WRML as it has information about facets
			StatusUpdate(LANG.Translate("Using WRML Option"), True)
			LoadWRML(FileName)
			StatusUpdate(LANG.Translate("Found", " ") & OBJ.Body(0).Facet.Length & " " & LANG.Translate("Facets"), True)
		Else
			StatusUpdate(LANG.Translate("Found", " ") & groups.Count & " " & LANG.Translate("Facets"), True)
		End If

		' Triangulate first, then convert from the import unit to the working unit, then split
		' into bodies.
		QuadOBJtoTris()
		ModifyUnits(CFG.OBJImportUnit, CFG.WorkUnits, MeshSource.OBJ)
		FindOBJBodies(Nothing)
	End Sub

	''' <summary>
	''' child holds the brace depth inside the current Shape, and the inner loop ends when it falls
	''' to zero. Vertices from all shapes go into one list, and cover offsets each shape's local
	''' indices into it.
	''' </summary>
	Private Sub LoadWRML(ByRef FileName As String)
		Dim reader As StreamReader = New StreamReader(FileName)
		Dim buffer As String
		Dim i, j, z, cover As Integer
		Dim inface As Boolean = False
		Dim child As Integer

		Dim body As New OBJBody
		Dim shapes As New List(Of OBJFacet)
		Dim vertexes As New List(Of Point3D)
		Dim facets As List(Of Integer())
		Dim facetCount As Integer
		Dim eof As Boolean
		Dim splitbuffer As String()


		Dim meshgroup As OBJFacet
		Dim facetArray As FacetGroup()

		Dim CommaDecimal As Boolean = False
		If Format(0.1F, "0.0") = "0,1" Then CommaDecimal = True
		Try

		Do
			buffer = reader.ReadLine
			If IsUnCommented(buffer, "SHAPE", False, "#") Then                                         'if there is a shape command
				' When the Shape's "{" is on the next line, child is not reset here; the inner
				' loop's first read counts that brace instead.
				If IsUnCommented(buffer, "{", False, "#") Then child = 1                               'if this belongs to shape then add 1 to child
				Do
					buffer = reader.ReadLine
					If IsUnCommented(buffer, "{", False, "#") Then child += 1                              'if there is a parenthesis then add 1 to child
					If IsUnCommented(buffer, "}", False, "#") Then child -= 1                              'if parenthesis is closed reduce child
					' inface follows the latest geometry line. A point list met outside an
					' IndexedFaceSet forces child to 0 and ends this shape.
					If IsUnCommented(buffer, "geometry", False, "#") Then                                  'look for a facet designation
						If IsUnCommented(buffer, "IndexedFaceSet", False, "#") Then
							inface = True
						Else
							inface = False
						End If
					End If
					If IsUnCommented(buffer, "point", False, "#") Then
						If Not inface Then
							child = 0
							inface = False
							Exit Do
						End If
						' Coordinates on the "point [" line and on the line holding "]" are not
						' read.
						Do
							buffer = reader.ReadLine
							eof = InStr(buffer, "]") > 0
							If IsUnCommented(buffer, "{", False, "#") Then child += 1                              'if there is a parenthesis then add 1 to child
							If IsUnCommented(buffer, "}", False, "#") Then child -= 1                              'if parenthesis is closed reduce child
							If Not eof Then
								' Trailing commas are removed so that "x y z" is left for
								' parsing in the current culture.
								buffer = buffer.Replace(",", "")
								If CommaDecimal Then buffer = buffer.Replace(".", ",")

								splitbuffer = buffer.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
								' Double.Parse throws on a line without three numbers. With no
								' Catch here, the exception leaves the method once Finally has
								' closed the reader.
								vertexes.Add(New Point3D(Double.Parse(splitbuffer(0)), Double.Parse(splitbuffer(1)), Double.Parse(splitbuffer(2))))                                 'add a vertex for use with this shape
							End If
						Loop Until eof   'Loop until coordinates are obtained 
					End If
					If IsUnCommented(buffer, "coordIndex", False, "#") Then
						facets = New List(Of Integer())                                         'open coordinates into 
						Do
							buffer = reader.ReadLine
							eof = InStr(buffer, "]") > 0
							If Not eof Then
								If IsUnCommented(buffer, "{", False, "#") Then child += 1                              'if there is a parenthesis then add 1 to child
								If IsUnCommented(buffer, "}", False, "#") Then child -= 1                              'if parenthesis is closed reduce child

								splitbuffer = buffer.Split({","c}, StringSplitOptions.RemoveEmptyEntries)     'extract the first three of what should be a list of vertexes (1,2,3,-1)
								' Only the first three indices of each line are kept, so "4, 5, 6,
								' 7, -1" yields the triangle {4,5,6}, shifted by cover.
								facets.Add(New Integer() {CInt(splitbuffer(0)) + cover, CInt(splitbuffer(1)) + cover, CInt(splitbuffer(2)) + cover})
							End If
						Loop Until eof  'Finish when coordinates are closed
						' After a shape with 8 points, cover becomes 8, so the next shape's "0, 1,
						' 2" maps to {8,9,10}. This relies on each shape's points coming before
						' its coordIndex.
						cover = vertexes.Count
						ReDim facetArray(facets.Count - 1)
						For i = 0 To facetArray.Length - 1
							facetArray(i).Vertices = facets(i)
							' Each facet corner is coloured light gray.
							facetArray(i).Color = {Colors.LightGray, Colors.LightGray, Colors.LightGray}
						Next
						meshgroup = New OBJFacet
						meshgroup.Facet = facetArray
						shapes.Add(meshgroup)
					End If
				Loop Until child <= 0 OrElse reader.EndOfStream
			End If
		Loop Until reader.EndOfStream
		Finally
			reader.Close()
		End Try

		' A fresh OBJBody replaces whatever loadVRML built.
		OBJ = New OBJBody
		ReDim OBJ.Body(0)
		ReDim OBJ.Vertex(vertexes.Count - 1)
		ReDim OBJ.Color(vertexes.Count - 1)
		facetCount = 0
		' The facet counts are summed first so the single body's array can be sized before the
		' shapes are flattened into it in file order.
		For i = 0 To shapes.Count - 1
			facetCount += shapes(i).Facet.Count
		Next
		ReDim OBJ.Body(0).Facet(facetCount - 1)
		z = 0
		For i = 0 To shapes.Count - 1
			For j = 0 To shapes(i).Facet.Length - 1
				OBJ.Body(0).Facet(z) = shapes(i).Facet(j)
				z += 1
			Next
		Next
		' Vertex colours are set to light gray to match the facet colours.
		For i = 0 To vertexes.Count - 1
			OBJ.Vertex(i) = vertexes(i)
			OBJ.Color(i) = Colors.LightGray
		Next
	End Sub
End Class

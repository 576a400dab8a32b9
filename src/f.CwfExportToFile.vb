' Exports every body whose display representation is "FULL" as one compact mesh file. The file has
' a text header with body names and parameters, then a block of quantized, deduplicated vertices,
' then one block per body: directive lines followed by packed triangle indices. All output is
' built in a MemoryStream through AddToMemoryStream, then either written to a file or handed back
' as a byte array. The vertex pass must run before the face pass, because it fills VertexMap,
' which the face pass uses to renumber indices for formats 1–3. Option Compare Text makes the
' module's string comparisons case-insensitive.
Option Compare Text

Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Media.Media3D

Partial Public Class f
Inherits Window

#Region "InstantImagingData"
#End Region

#Region "Functions"

	''' <summary>
	''' Writes to FileName when Output is omitted; otherwise FileName is ignored and Output receives
	''' the bytes. Both parameters are ByRef, so the caller's variable is replaced with the byte
	''' array.
	''' </summary>
	Private Sub SaveCompressedOBJ(ByRef FileName As String, Optional ByRef Output As Object = Nothing)

		' Holds the entire output until the end, so nothing reaches disk if the method returns
		' early.
		Dim CWFIO As New MemoryStream
		Dim BodySaveCount, VertexCount, LocalSaveCount, VertexSaveCount, LenBodyDefStart As Integer
		Dim CWFWebsite As String = "http://www.cwf-format.example/instep/cwf.htm"
		Dim BytesFormat As Integer = 2
		Dim Description As String = ""
		Dim MaxSize As Double = Double.MinValue
		Dim FoundValue As Integer

		' Only the first character of the setting is read, so "3,0" selects 3 bytes per
		' coordinate. A parsed value outside 1–4 falls back to 2 without being saved. An
		' unparsable value is both replaced and saved as "2,0".
		If Integer.TryParse(Mid(CFG.CWFBytesFormat, 1, 1), BytesFormat) Then
			If BytesFormat <= 0 OrElse BytesFormat >= 5 Then
				BytesFormat = 2
			End If
		Else
			BytesFormat = 2
			CFG.CWFBytesFormat = "2,0"
			CFG.SaveToFile()
		End If

		' Update all Selected Features to reflect current locations
		UpdateFeatureVertices()

		' Header comment lines are wrapped in '#'. Each FULL body then gets a "Name,n=" line,
		' where n counts only FULL bodies and is not the index in Bodies.
		Description = "#InStep Compressed Wavefront File#" + vbNewLine
		Description += "#Format Description available at :#" + vbNewLine
		Description += "# " + CWFWebsite + " #" + vbNewLine

		' Determine number of features for Compressing
		BodySaveCount = 0
		For FoundValue = 0 To BodiesDisplay.Length - 1
			If BodiesDisplay(FoundValue).Representation.ToUpper() = "FULL" Then
				Description += "Name," + BodySaveCount.ToString + "=" + Chr(34) + Bodies(FoundValue).Name + Chr(34) + vbNewLine
				BodySaveCount += 1
			End If
		Next

		' B and C both carry the FULL body count. M and T are written as fixed zeros.
		Description += "B=" + BodySaveCount.ToString
		Description += ",C=" + BodySaveCount.ToString
		Description += ",U=" + CFG.WorkUnits
		Description += ",M=0"
		Description += ",T=0"

		' Formats 1–3 store coordinates divided by the largest absolute X, Y or Z, so each stored
		' value lies in -1..1. For example, a largest coordinate of -250 gives S=250, and a point
		' at 125 is stored as 0.5. With no vertices, MaxSize stays at Double.MinValue.
		If BytesFormat < 4 Then
			Description += ",P=" + BytesFormat.ToString     ' Bytes per Point

			For VertexCount = 0 To Vertices.Length - 1
				With Vertices(VertexCount).Location
					If Math.Abs(.X) > MaxSize Then MaxSize = Math.Abs(.X)
					If Math.Abs(.Y) > MaxSize Then MaxSize = Math.Abs(.Y)
					If Math.Abs(.Z) > MaxSize Then MaxSize = Math.Abs(.Z)
				End With
			Next
		ElseIf BytesFormat = 4 Then
			Description += ",P=4"
			MaxSize = 1.0  ' Force a scaling factor of 1 (No scale)
		Else
			MsgBox("Byte Length not valid")
			Return
		End If

		' The invariant culture keeps '.' as the decimal separator whatever the user's locale.
		Description += ",S=" + MaxSize.ToString("0.0###########", System.Globalization.CultureInfo.InvariantCulture)     ' Scaling Factor

		' FullVertexData collects the unique encoded vertices. CharData maps an encoded vertex
		' string to its new index. VertexMap maps each original vertex index to that new index.
		Dim FullVertexData As New List(Of Char)
		Dim CharData As New Dictionary(Of String, Integer)
		Dim VertexMap As New Dictionary(Of Integer, Integer)
		Dim VertexIndex As Integer = 0
		Dim FoundCount As Integer = 0
		If BytesFormat = 2 Then

			For VertexCount = 0 To Vertices.Length - 1
				Dim Data(5) As Char
				With Vertices(VertexCount).Location
					' The helper's bytes are written in reverse array order, index 1 then index 0.
					' The 6 characters of one vertex become its dictionary key.
					Dim X As Byte() = TwoByteFloat(.X / MaxSize)
					Data(0) = Chr(X(1))
					Data(1) = Chr(X(0))
					Dim Y As Byte() = TwoByteFloat(.Y / MaxSize)
					Data(2) = Chr(Y(1))
					Data(3) = Chr(Y(0))
					Dim Z As Byte() = TwoByteFloat(.Z / MaxSize)
					Data(4) = Chr(Z(1))
					Data(5) = Chr(Z(0))
				End With

				' Deduplication compares the quantized encoding, not the original doubles, so two
				' distinct but very close points can merge into one index.
				If CharData.TryGetValue(New String(Data), FoundCount) Then         ' Duplicate Vertex Found
					VertexMap.Add(VertexCount, FoundCount)
				Else
					CharData.Add(New String(Data), VertexIndex)
					VertexMap.Add(VertexCount, VertexIndex)
					VertexIndex += 1                          ' VertexIndex one larger than last found Vertex
					For LocalSaveCount = 0 To 5
						FullVertexData.Add(Data(LocalSaveCount))
					Next
				End If
			Next

			' V is the count of unique vertices, not Vertices.Length.
			Description += ",V=" + VertexIndex.ToString
			Description += ",H="
			' The 7 covers the four digits, the ';' and the two-character vbNewLine, so H is the
			' full header length including its line break. For example, a 120-character
			' description gives H=0127, and 120+4+1+2 = 127.
			Description += Format(Description.Length + 7, "0000") + ";"

			' Write Body
			AddToMemoryStream(CWFIO, Description + vbNewLine)

			For VertexSaveCount = 0 To FullVertexData.Count - 1
				AddToMemoryStream(CWFIO, FullVertexData(VertexSaveCount))
			Next

		ElseIf BytesFormat = 1 Then
			' Same scheme as the 2-byte branch, using one byte per coordinate and a 3-character
			' key.
			For VertexCount = 0 To Vertices.Length - 1
				Dim Data(2) As Char
				With Vertices(VertexCount).Location
					Dim X As Byte = OneByteFloat(.X / MaxSize)
					Data(0) = Chr(X)
					Dim Y As Byte = OneByteFloat(.Y / MaxSize)
					Data(1) = Chr(Y)
					Dim Z As Byte = OneByteFloat(.Z / MaxSize)
					Data(2) = Chr(Z)
				End With

				If CharData.TryGetValue(New String(Data), FoundCount) Then         ' Duplicate Vertex Found
					VertexMap.Add(VertexCount, FoundCount)
				Else
					CharData.Add(New String(Data), VertexIndex)
					VertexMap.Add(VertexCount, VertexIndex)
					VertexIndex += 1
					For LocalSaveCount = 0 To 2
						FullVertexData.Add(Data(LocalSaveCount))
					Next
				End If
			Next
			Description += ",V=" + VertexIndex.ToString
			Description += ",H="
			Description += Format(Description.Length + 7, "0000") + ";"

			AddToMemoryStream(CWFIO, Description + vbNewLine)
			For VertexSaveCount = 0 To FullVertexData.Count - 1
				AddToMemoryStream(CWFIO, FullVertexData(VertexSaveCount))
			Next


		ElseIf BytesFormat = 3 Then
			For VertexCount = 0 To Vertices.Length - 1
				Dim Data(8) As Char
				With Vertices(VertexCount).Location
					Dim X As Byte() = ThreeByteFloat(.X / MaxSize)
					' The three bytes are written in reverse array order, giving a 9-character
					' vertex key.
					Data(0) = Chr(X(2))
					Data(1) = Chr(X(1))
					Data(2) = Chr(X(0))
					Dim Y As Byte() = ThreeByteFloat(.Y / MaxSize)
					Data(3) = Chr(Y(2))
					Data(4) = Chr(Y(1))
					Data(5) = Chr(Y(0))
					Dim Z As Byte() = ThreeByteFloat(.Z / MaxSize)
					Data(6) = Chr(Z(2))
					Data(7) = Chr(Z(1))
					Data(8) = Chr(Z(0))
				End With

				If CharData.TryGetValue(New String(Data), FoundCount) Then         ' Duplicate Vertex Found
					VertexMap.Add(VertexCount, FoundCount)
				Else
					CharData.Add(New String(Data), VertexIndex)
					VertexMap.Add(VertexCount, VertexIndex)
					VertexIndex += 1
					For LocalSaveCount = 0 To 8
						FullVertexData.Add(Data(LocalSaveCount))
					Next
				End If
			Next
			Description += ",V=" + VertexIndex.ToString
			Description += ",H="
			Description += Format(Description.Length + 7, "0000") + ";"

			AddToMemoryStream(CWFIO, Description + vbNewLine)
			For VertexSaveCount = 0 To FullVertexData.Count - 1
				AddToMemoryStream(CWFIO, FullVertexData(VertexSaveCount))
			Next

		ElseIf BytesFormat = 4 Then
			' Format 4 performs no scaling and no deduplication. Every vertex is written as three
			' 4-byte Single values, so V equals Vertices.Length and the original indices stay
			' valid.
			Description += ",V=" + Vertices.Length.ToString
			Description += ",H="
			Description += Format(Description.Length + 7, "0000") + ";"

			AddToMemoryStream(CWFIO, Description + vbNewLine)
			For VertexCount = 0 To Vertices.Length - 1
				With Vertices(VertexCount).Location

					' Write out X
					Dim X As Byte() = ConvertSingleToChars(CSng(.X))
					For LocalSaveCount = 0 To 3
						AddToMemoryStream(CWFIO, Chr(X(LocalSaveCount)))
					Next

					' Write out Y
					Dim Y As Byte() = ConvertSingleToChars(CSng(.Y))
					For LocalSaveCount = 0 To 3
						AddToMemoryStream(CWFIO, Chr(Y(LocalSaveCount)))
					Next

					' Write out Z
					Dim Z As Byte() = ConvertSingleToChars(CSng(.Z))
					For LocalSaveCount = 0 To 3
						AddToMemoryStream(CWFIO, Chr(Z(LocalSaveCount)))
					Next

				End With
			Next
		End If

		' Grab Bodies
		For VertexCount = 0 To Bodies.Length - 1

			If BodiesDisplay(VertexCount).Representation.ToUpper() = "FULL" Then

				' ToOBJ's Item1 holds the faces as index triples. Item2 is compared against 255,
				' 65535 and 16777215 to choose the index width: !L1 through !L4 mean 1–4 bytes per
				' index.
				Dim NewFace As Tuple(Of List(Of Integer()), Integer) = ToOBJ(VertexCount)

				If NewFace.Item2 <= Byte.MaxValue Then
					AddToMemoryStream(CWFIO, "!L1" + vbNewLine)
				ElseIf NewFace.Item2 <= UInt16.MaxValue Then
					AddToMemoryStream(CWFIO, "!L2" + vbNewLine)
				ElseIf NewFace.Item2 <= 16777215 Then               ' Max 24 bit Number
					AddToMemoryStream(CWFIO, "!L3" + vbNewLine)
				Else
					AddToMemoryStream(CWFIO, "!L4" + vbNewLine)
				End If

				' Each body block has fixed directives: a type marker, A/R/G/B color components
				' padded to three digits, zero rotation and translation, unit scale, and an empty
				' BT entry.
				AddToMemoryStream(CWFIO, "!T0" + vbNewLine)

				AddToMemoryStream(CWFIO, "!CA=" + Format(BodiesDisplay(VertexCount).Color.A, "000") + vbNewLine)
				AddToMemoryStream(CWFIO, "!CR=" + Format(BodiesDisplay(VertexCount).Color.R, "000") + vbNewLine)
				AddToMemoryStream(CWFIO, "!CG=" + Format(BodiesDisplay(VertexCount).Color.G, "000") + vbNewLine)
				AddToMemoryStream(CWFIO, "!CB=" + Format(BodiesDisplay(VertexCount).Color.B, "000") + vbNewLine)
				AddToMemoryStream(CWFIO, "!RX=0;" + vbNewLine)
				AddToMemoryStream(CWFIO, "!RY=0;" + vbNewLine)
				AddToMemoryStream(CWFIO, "!RZ=0;" + vbNewLine)
				AddToMemoryStream(CWFIO, "!RW=0;" + vbNewLine)
				AddToMemoryStream(CWFIO, "!TX=0;" + vbNewLine)
				AddToMemoryStream(CWFIO, "!TY=0;" + vbNewLine)
				AddToMemoryStream(CWFIO, "!TZ=0;" + vbNewLine)
				AddToMemoryStream(CWFIO, "!SC=1;" + vbNewLine)
				AddToMemoryStream(CWFIO, "!BT=<>;" + vbNewLine)

				Dim FullData As New List(Of Char)
				Dim VertexCounter As Integer = 0

				' The index width chosen here must match the !L line already written, or readers
				' would misparse the face bytes.
				If NewFace.Item2 <= Byte.MaxValue Then

					If BytesFormat < 4 Then
						For LenBodyDefStart = 0 To NewFace.Item1.Count - 1
							Dim Face As Integer() = NewFace.Item1(LenBodyDefStart)
							For LocalSaveCount = 0 To 2
								' Indices are renumbered in place inside the arrays returned by
								' ToOBJ. The renumbered values are never larger than the
								' originals, so they still fit the chosen width.
								Face(LocalSaveCount) = VertexMap(Face(LocalSaveCount))
							Next

							' Verify Triangle is still valid (3+ Different Vertices)
							If Face(0) <> Face(1) AndAlso _
							   Face(0) <> Face(2) AndAlso _
							   Face(1) <> Face(2) Then
								For LocalSaveCount = 0 To 2
									Dim Temp As Byte() = ToByteInt(Face(LocalSaveCount))
									' Only byte 0 of ToByteInt's result is kept, one byte per
									' index at this width.
									FullData.Add(Chr(Temp(0)))
								Next
								VertexCounter += 1
							End If
						Next

					ElseIf BytesFormat = 4 Then
						For LenBodyDefStart = 0 To NewFace.Item1.Count - 1
							' Format 4 keeps the original vertex numbering, so no VertexMap lookup
							' is done.
							Dim Face As Integer() = NewFace.Item1(LenBodyDefStart)
							' Verify Triangle is still valid (3+ Different Vertices)
							If Face(0) <> Face(1) AndAlso _
							   Face(0) <> Face(2) AndAlso _
							   Face(1) <> Face(2) Then
								For LocalSaveCount = 0 To 2
									Dim Temp As Byte() = ToByteInt(Face(LocalSaveCount))
									FullData.Add(Chr(Temp(0)))
								Next
							End If
						Next
					End If
				ElseIf NewFace.Item2 <= UInt16.MaxValue Then

					If BytesFormat < 4 Then
						For LenBodyDefStart = 0 To NewFace.Item1.Count - 1
							Dim Face As Integer() = NewFace.Item1(LenBodyDefStart)
							For LocalSaveCount = 0 To 2
								Face(LocalSaveCount) = VertexMap(Face(LocalSaveCount))
							Next
							' Verify Triangle is still valid (3+ Different Vertices)
							If Face(0) <> Face(1) AndAlso _
							   Face(0) <> Face(2) AndAlso _
							   Face(1) <> Face(2) Then
								For LocalSaveCount = 0 To 2
									Dim Temp As Byte() = ToByteInt(Face(LocalSaveCount))
									' Two bytes per index, written in reverse array order (1, then
									' 0).
									FullData.Add(Chr(Temp(1)))
									FullData.Add(Chr(Temp(0)))
								Next
							End If
						Next
					ElseIf BytesFormat = 4 Then
						For LenBodyDefStart = 0 To NewFace.Item1.Count - 1
							Dim Face As Integer() = NewFace.Item1(LenBodyDefStart)
							' Verify Triangle is still valid (3+ Different Vertices)
							If Face(0) <> Face(1) AndAlso _
							   Face(0) <> Face(2) AndAlso _
							   Face(1) <> Face(2) Then
								For LocalSaveCount = 0 To 2
									Dim Temp As Byte() = ToByteInt(Face(LocalSaveCount))
									FullData.Add(Chr(Temp(1)))
									FullData.Add(Chr(Temp(0)))
								Next
							End If
						Next
					End If
				ElseIf NewFace.Item2 <= 16777215 Then               ' Max 24 bit Number

					If BytesFormat < 4 Then
						For LenBodyDefStart = 0 To NewFace.Item1.Count - 1
							Dim Face As Integer() = NewFace.Item1(LenBodyDefStart)
							For LocalSaveCount = 0 To 2
								Face(LocalSaveCount) = VertexMap(Face(LocalSaveCount))
							Next
							' Verify Triangle is still valid (3+ Different Vertices)
							If Face(0) <> Face(1) AndAlso _
							   Face(0) <> Face(2) AndAlso _
							   Face(1) <> Face(2) Then
								For LocalSaveCount = 0 To 2
									Dim Temp As Byte() = ToByteInt(Face(LocalSaveCount))
									' Three bytes per index, written in reverse array order (2, 1,
									' 0).
									FullData.Add(Chr(Temp(2)))
									FullData.Add(Chr(Temp(1)))
									FullData.Add(Chr(Temp(0)))
								Next
							End If
						Next
					ElseIf BytesFormat = 4 Then
						For LenBodyDefStart = 0 To NewFace.Item1.Count - 1
							Dim Face As Integer() = NewFace.Item1(LenBodyDefStart)
							' Verify Triangle is still valid (3+ Different Vertices)
							If Face(0) <> Face(1) AndAlso _
							   Face(0) <> Face(2) AndAlso _
							   Face(1) <> Face(2) Then
								For LocalSaveCount = 0 To 2
									Dim Temp As Byte() = ToByteInt(Face(LocalSaveCount))
									FullData.Add(Chr(Temp(2)))
									FullData.Add(Chr(Temp(1)))
									FullData.Add(Chr(Temp(0)))
								Next
							End If
						Next
					End If
				Else

					If BytesFormat < 4 Then
						For LenBodyDefStart = 0 To NewFace.Item1.Count - 1
							Dim Face As Integer() = NewFace.Item1(LenBodyDefStart)
							For LocalSaveCount = 0 To 2
								Face(LocalSaveCount) = VertexMap(Face(LocalSaveCount))
							Next
							' Verify Triangle is still valid (3+ Different Vertices)
							If Face(0) <> Face(1) AndAlso _
							   Face(0) <> Face(2) AndAlso _
							   Face(1) <> Face(2) Then
								For LocalSaveCount = 0 To 2
									Dim Temp As Byte() = ToByteInt(Face(LocalSaveCount))
									' Four bytes per index, written in reverse array order (3, 2,
									' 1, 0).
									FullData.Add(Chr(Temp(3)))
									FullData.Add(Chr(Temp(2)))
									FullData.Add(Chr(Temp(1)))
									FullData.Add(Chr(Temp(0)))
								Next
							End If
						Next
					ElseIf BytesFormat = 4 Then
						For LenBodyDefStart = 0 To NewFace.Item1.Count - 1
							Dim Face As Integer() = NewFace.Item1(LenBodyDefStart)
							' Verify Triangle is still valid (3+ Different Vertices)
							If Face(0) <> Face(1) AndAlso _
							   Face(0) <> Face(2) AndAlso _
							   Face(1) <> Face(2) Then
								For LocalSaveCount = 0 To 2
									Dim Temp As Byte() = ToByteInt(Face(LocalSaveCount))
									FullData.Add(Chr(Temp(3)))
									FullData.Add(Chr(Temp(2)))
									FullData.Add(Chr(Temp(1)))
									FullData.Add(Chr(Temp(0)))
								Next
							End If
						Next
					End If
				End If

				' The face count is the byte count divided by three indices times the index width.
				' For example, 36 bytes at width 2 gives 36 \ 6 = 6 faces. NF counts only the
				' faces that passed the validity check.
				If NewFace.Item2 <= Byte.MaxValue Then
					AddToMemoryStream(CWFIO, "!NF=" + (FullData.Count \ 3).ToString + ";" + vbNewLine)
				ElseIf NewFace.Item2 <= UInt16.MaxValue Then
					AddToMemoryStream(CWFIO, "!NF=" + (FullData.Count \ 6).ToString + ";" + vbNewLine)
				ElseIf NewFace.Item2 <= 16777215 Then               ' Max 24 bit Number
					AddToMemoryStream(CWFIO, "!NF=" + (FullData.Count \ 9).ToString + ";" + vbNewLine)
				Else
					AddToMemoryStream(CWFIO, "!NF=" + (FullData.Count \ 12).ToString + ";" + vbNewLine)
				End If

				For LocalSaveCount = 0 To FullData.Count - 1
					AddToMemoryStream(CWFIO, FullData(LocalSaveCount))
				Next
			End If
		Next

		If Output Is Nothing Then
			' The buffer size equals the stream length, and WriteThrough asks the OS to write past
			' its cache. FileMode.Create overwrites any existing file.
			Using WriteFile As New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.None, CInt(CWFIO.Length), FileOptions.WriteThrough)
			CWFIO.WriteTo(WriteFile)
			StatusUpdate(LANG.Translate("Wrote", " ") + Format(CWFIO.Length, "###,###,###,###,###,###,###") + " " + LANG.Translate("bytes"), True)
			WriteFile.Close()
			WriteFile.Dispose()
			End Using
		Else
			' Only the in-memory result gets a trailing line break, so the byte array is one
			' newline longer than the file output.
			AddToMemoryStream(CWFIO, vbNewLine)
			Output = CWFIO.ToArray
			StatusUpdate(LANG.Translate("Wrote", " ") + CWFIO.Length.ToString + " " + LANG.Translate("bytes"), True)
		End If

		' Releases the vertex map and forces a collection after a possibly large export.
		VertexMap = Nothing
		GC.Collect()

	End Sub

#End Region

#Region "Properties"

#End Region

End Class

' Imports a binary finite-element geometry file, read from disk or from an in-memory demo byte
' array, into the form's shared VolMesh and VolMeshNames. A text pass over the header records
' whether node and element ID arrays are present, collects part names, and finds the "coordinates"
' record whose position anchors every later byte offset. The data is then read as one byte array,
' or through a random-access stream when the file is too large for one. First the vertex block is
' handed to LoadGEOVertices; then a loop walks element blocks by type, computing each block's last
' byte from its count and nodes per element and validating it with CheckGEOBlock before reading.
' CFG.SurfaceMeshLoading chooses which blocks are stored, and an optional large-file mode streams
' each part out through SaveOUT instead of keeping it. Afterwards vertices are merged or pruned, a
' summary is reported, and the surface view may be built.
Option Compare Text
Imports System.Math
Imports System.IO
Imports System.Threading
Imports System.Windows.Threading
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Animation
Imports System.Windows
Imports System.Windows.Input
Imports InStep.modMeshClasses
Imports InStep.modMeshFunctions
Partial Public Class f
    Inherits System.Windows.Window

#Region "FELoading"

    ''' <summary>
    ''' Reads DemoFile when it is supplied and FileName otherwise; results land in VolMesh,
    ''' VolMeshNames and _VolMeshLoaded. Failures after the Try opens are shown through StatusUpdate
    ''' instead of being thrown, and the Finally closes whichever reader and stream were opened.
    ''' </summary>
    Private Sub LoadGEO(ByRef FileName As String, Optional DemoFile() As Byte = Nothing)
        Dim FELoad As StreamReader = Nothing
        ' True means the matching ID array is present in each block and must be skipped over; the
        ' header text "node id off" clears it.
        Dim HaveNodes As Boolean = True
        ' Cleared by "element id off" in the header; when True, every element block carries Count
        ' four-byte IDs ahead of its connectivity, which the offset arithmetic jumps over.
        Dim HaveElems As Boolean = True
        Dim i, j, k As Long
        ' Written into the ID of every stored element; it is 0 for the first part and goes up by
        ' one at each "part " block in the element loop.
        Dim PartIndex As Integer = 0
        Dim Ln As Integer
        Dim MeshName, LineIn As String
        ' Set whenever a surface block type is met, even when the mode skips storing it, and it
        ' later triggers Surface2DRepresentation.
        Dim IsTriz As Boolean = False
        ' Counts only surface elements that were actually stored, for the summary text.
        Dim DoneLastMesh As Long
        ' Byte offsets into the data: VNodePos is the first byte of the current array and VElemPos
        ' the last byte of the current block, so the next record header always begins at VElemPos
        ' + 1.
        Dim VNodePos, VElemPos As Long
        ' Added to every connectivity value read. It stays 0 for the first part and is reset from
        ' the vertex count before each later part is loaded.
        Dim BaseIndex As Integer = 0
        ' Holds the file length only for the size warning; it stays 0 for demo data.
        Dim ReadPos As Long = 0
        Dim StatusUpdater As Boolean = True
        ' Passed as the third argument of StatusUpdate and reset to a fixed value after each
        ' stage.
        Dim StatusBaseIndex As Integer = 0
        Dim SizeviaStream As Boolean = False
        Dim FELoadStream As System.IO.Stream = Nothing
        ' One-based position of the first "coordinates" text in the header string; it stays 0 if
        ' the scan never finds it.
        Dim TagLocation As Long
        Dim MeshExportResult As Nullable(Of Boolean)
        Dim KeepPartNames As Boolean
        ' True when surface blocks (tria3, tria6, quad4, quad8) are stored in VolMesh.
        Dim CompletedLoadOnly As Boolean
        ' True when volume blocks (tetra4, pyramid5, penta6, hexa8) are stored in VolMesh; their
        ' bytes are skipped either way.
        Dim LastSurfVert As Boolean

        ' For demo data no reader is opened and ReadPos stays 0, so the large-file prompt never
        ' appears.
        If DemoFile Is Nothing Then
            ' Opened before the Try, so an exception raised while opening the file goes to the
            ' caller instead of the status line.
            FELoad = New StreamReader(FileName, True)
            ReadPos = FELoad.BaseStream.Length
        End If

        Try

            ' The threshold is 10,000,000 bytes. Answering No leaves through Exit Sub, which still
            ' runs the Finally and closes the reader.
            If ReadPos > 10000000 Then 'If the file's size is greater than 10Mb alert user it may crash
                If MsgBox(LANG.Translate("Warning, the file you are about to load is very large and may crash the application if insufficient memory is available", ".") + vbNewLine + _
                          LANG.Translate("Status updates are minimal for this operation, please monitor the application's performance (Ctrl+Shift+Esc) to determine if it is still runnning", ".") + vbNewLine + _
                          LANG.Translate("Continue", "?"), vbYesNo, LANG.Translate("Large File load")) = vbNo Then Exit Sub
            End If

            ' Past this point ReadPos takes no part in positioning; every offset is derived from
            ' TagLocation and the block counts.
            ReadPos = 0

            ' Always True here, so every part name found in the header is stored.
            KeepPartNames = True

            Dim BinaryRead() As Byte
            ' Five-character prefixes of the record names the loop can handle; the element loop
            ' continues only while the next record's first five characters match one. "part "
            ' keeps its space to make five characters.
            Dim SuppFormats() As String = {"tria3", "tria6", "quad4", "quad8", "tetra", "pyram", "penta", "hexa8", "nface", "part "}
            Me.Cursor = Cursors.Wait

            ' Mode table: SURFACESONLY stores surfaces only; TOSURFACE stores both; FROM3D and
            ' 3DONLY store volume elements only; anything else, including NONE, stores both.
            Select Case CFG.SurfaceMeshLoading.ToUpper
                Case "SURFACESONLY"
                    CompletedLoadOnly = True
                    LastSurfVert = False
                Case "TOSURFACE"
                    CompletedLoadOnly = True
                    LastSurfVert = True
                Case "FROM3D"
                    CompletedLoadOnly = False
                    LastSurfVert = True
                Case "3DONLY"
                    CompletedLoadOnly = False
                    LastSurfVert = True
                Case Else
                    CompletedLoadOnly = True
                    LastSurfVert = True
            End Select

            StatusUpdate(LANG.Translate("Reading GEO file", "... "), False)

            Dim BinaryString As String = ""

            ' Header scan: reads text until "coordinates" is found, setting the ID flags and
            ' collecting part names on the way.
            If DemoFile Is Nothing Then
                If FELoad Is Nothing Then
                    MsgBox("Internal Error: Stream Undefined. Please report issue", MsgBoxStyle.OkOnly)
                    Exit Sub
                End If
                Do
                    'header files for each part read left to right, per line: PartID, Part Name
                    'Faces and material listed per line per chunk: ElementID (always 1), number of elements, material
                    'The end of the part listing is flagged by a flag called part -2
                    'Elements are then enumerated by chunks (much better I say, much better than nodes)
                    'The first line of each chunk is Element Type, #of elements, #of integer tags
                    'The following lines read left to right: ElementIndex, property tag value, node values
                    'The file is read sequentially. 
                    LineIn = FELoad.ReadLine
                    ' The "|" stands in for the terminator ReadLine strips, so with a one-byte
                    ' terminator each character position in BinaryString matches a byte offset in
                    ' the file, which TagLocation relies on later.
                    BinaryString &= LineIn & "|"

                    ' The "C BINARY" marker line only appends to BinaryString; no flag test is
                    ' made on it.
                    If InStr(LineIn.ToUpper, "C BINARY") > 0 Then
                        Continue Do
                    End If

                    ' The tests run in this order and only the first match acts, so a line holding
                    ' both "part" and "coordinates" is handled as a part line.
                    If InStr(LineIn.ToLower, "node id off") > 0 Then
                        HaveNodes = False
                    ElseIf InStr(LineIn.ToLower, "element id off") > 0 Then
                        HaveElems = False
                    ElseIf InStr(LineIn.ToLower, "part") > 0 Then
                        ' A part line at the very end of the stream ends the scan with TagLocation
                        ' still 0.
                        If FELoad.EndOfStream Then Exit Do
                        ' The line after a part line is taken as the part's name and is not itself
                        ' tested for keywords.
                        LineIn = FELoad.ReadLine()
                        BinaryString &= LineIn & "|"
                        ' Takes up to 79 characters starting at the fifth and removes every space;
                        ' for example "abc Wing Root" becomes "WingRoot".
                        MeshName = Mid(LineIn, 5, 79).Replace(" ", "")
                        ' VolMeshNames grows by one slot for each part line: a one-slot array is
                        ' created first, and later parts extend it while keeping the existing
                        ' names.
                        If VolMeshNames Is Nothing Then
                            ReDim VolMeshNames(0)
                        Else
                            ReDim Preserve VolMeshNames(VolMeshNames.Length)
                        End If
                        If KeepPartNames Then
                            VolMeshNames(VolMeshNames.Length - 1) = MeshName
                        End If
                    ElseIf InStr(LineIn.ToLower, "coordinates") > 0 OrElse InStr(BinaryString.ToLower, "coordinates") > 0 Then
                        ' InStr is one-based; TagLocation is the index of the first occurrence in
                        ' the accumulated text.
                        TagLocation = InStr(BinaryString.ToLower, "coordinates")
                        Exit Do
                    End If
                Loop Until FELoad.EndOfStream
                ' The header text is no longer needed; the whole file is read again as bytes
                ' below.
                FELoad.Close()
            Else
                ' Demo path: lines are split at LF bytes and keep the LF, and no "|" is added, so
                ' positions in BinaryString equal byte offsets directly.
                Dim k2 As Integer = 0
                Do
                    LineIn = ""
                    ' Copies bytes from k2 up to and including the next LF; k ends on the LF, or
                    ' on the last byte when none follows.
                    For k = k2 To DemoFile.Length - 1
                        LineIn += Chr(DemoFile(k))
                        If DemoFile(k) = Asc(vbLf) Then Exit For
                    Next
                    ' Next line starts just after the LF.
                    k2 = k + 1
                    BinaryString &= LineIn
                    If InStr(LineIn.ToUpper, "C BINARY") > 0 Then Continue Do
                    If InStr(LineIn.ToLower, "node id off") > 0 Then
                        HaveNodes = False
                    ElseIf InStr(LineIn.ToLower, "element id off") > 0 Then
                        HaveElems = False
                    ElseIf InStr(LineIn.ToLower, "part") > 0 Then
                        ' A part line that reaches the end of the data ends the scan.
                        If k2 >= DemoFile.Length - 1 Then
                            Exit Do
                        Else
                            LineIn = ""
                            For k = k2 To DemoFile.Length - 1
                                LineIn += Chr(DemoFile(k))
                                If DemoFile(k) = Asc(vbLf) Then Exit For
                            Next
                            k2 = k + 1
                            BinaryString &= LineIn

                            MeshName = Mid(LineIn, 5, 79).Replace(" ", "")
                            If VolMeshNames Is Nothing Then
                                ReDim VolMeshNames(0)
                            Else
                                ReDim Preserve VolMeshNames(VolMeshNames.Length)
                            End If
                            If KeepPartNames Then
                                VolMeshNames(VolMeshNames.Length - 1) = MeshName
                            End If
                        End If
                    ElseIf InStr(LineIn.ToLower, "coordinates") > 0 OrElse InStr(BinaryString.ToLower, "coordinates") > 0 Then
                        TagLocation = InStr(BinaryString.ToLower, "coordinates")
                        Exit Do
                    End If
                Loop Until k2 >= DemoFile.Length - 1
            End If


            ' StatusUpdater is always True in this method.
            If StatusUpdater Then
                StatusUpdate("", True)
                StatusUpdate("Reading Header", False)
                StatusBaseIndex = 6
            End If

            'Node Load Commences
            ReDim BinaryRead(0)
            If DemoFile Is Nothing Then
                ' Files smaller than Integer.MaxValue bytes are read whole into one array; larger
                ' ones are read through a seekable stream.
                If My.Computer.FileSystem.GetFileInfo(FileName).Length < Integer.MaxValue Then
                    BinaryRead = My.Computer.FileSystem.ReadAllBytes(FileName)
                    SizeviaStream = False
                Else
                    SizeviaStream = True
                End If
            Else
                ' Demo bytes are used in place; they serve as both the header and the data.
                BinaryRead = DemoFile
            End If

            ' Four-byte scratch buffer reused for every integer in the file; IntFromChars turns it
            ' into a number.
            Dim UInt32Bin(3) As Byte
            Dim CurrentIndex As Integer = 0
            Dim DataLength As Long
            If SizeviaStream Then
                'Open (another) stream to the binary read area of the file
                FELoadStream = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read, 100, FileOptions.RandomAccess)
                DataLength = FELoadStream.Length
                ' TagLocation - 1 is the zero-based start of the 80-byte "coordinates" record, so
                ' the count follows at TagLocation + 79; for example, a record at byte 400 gives
                ' TagLocation 401 and a count at bytes 480 to 483.
                FELoadStream.Position = TagLocation + 79
                FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
            Else
                DataLength = BinaryRead.Length
                UInt32Bin(0) = BinaryRead(TagLocation + 79)
                UInt32Bin(1) = BinaryRead(TagLocation + 80)
                UInt32Bin(2) = BinaryRead(TagLocation + 81)
                UInt32Bin(3) = BinaryRead(TagLocation + 82)
            End If

            Dim VertCount As Long = IntFromChars(UInt32Bin)

            ' Example with VertCount 100 and TagLocation 401: without IDs VNodePos is 484 and
            ' VElemPos 883; with IDs the 400 ID bytes are skipped, giving VNodePos 884 and
            ' VElemPos 1283.
            If HaveNodes = False Then
                VNodePos = TagLocation + 79 + 4
                VElemPos = VNodePos + VertCount * 4 - 1
            Else
                VNodePos = TagLocation + 79 + 4 + VertCount * 4
                VElemPos = TagLocation + 79 + 4 + 2 * VertCount * 4 - 1
            End If

            Try
                ' Called inside this inner Try so that an out-of-range vertex block produces the
                ' "Error Loading Vertices" message and ends the load.
                CheckGEOBlock(VertCount, VElemPos, DataLength)
                If StatusUpdater Then
                    StatusUpdate("Vertices", False, StatusBaseIndex)
                    StatusBaseIndex = 8
                End If
                If SizeviaStream Then
                    ' False and PartIndex 0 mark the first part; the stream and byte-array
                    ' overloads take the same bounds.
                    LoadGEOVertices(VNodePos, VElemPos, FELoadStream, VertCount, False, PartIndex)
                Else
                    LoadGEOVertices(VNodePos, VElemPos, BinaryRead, VertCount, False, PartIndex)
                End If
                If StatusUpdater Then
                    StatusUpdate(" Done", False, 0)
                    StatusBaseIndex += 5
                End If

            Catch ex As Exception
                StatusUpdate(LANG.Translate("Error Loading Vertices. Exiting", "."), True)
                Exit Sub
            End Try

            'Next, read in the volume elements
            Dim ExportFileName As String = ""
            ' Large-file mode asks for an .out file and streams the mesh to it part by part
            ' instead of keeping all of it in VolMesh.
            If CFG.UseLargeFELoading Then
                Dim ExportLarge As New Microsoft.Win32.SaveFileDialog
                With ExportLarge
                    .Filter = "Patran Neutral File (*.out)|*.out|All Files(*.*)|*.*"
                    .Title = "Stepwise Export to Patran Format"
                    ' Reuses the last chosen filter when one was recorded, otherwise the first.
                    If _LastExportIndex > 0 Then
                        .FilterIndex = _LastExportIndex
                    Else
                        .FilterIndex = 1
                    End If
                    .OverwritePrompt = True
                End With

                MeshExportResult = ExportLarge.ShowDialog()

                If (MeshExportResult.HasValue AndAlso MeshExportResult.Value) Then 'open 
                    ExportFileName = ExportLarge.FileName
                    ' Stage 0 is written to the chosen file before any elements are read; stages
                    ' 1, 2, 3 and 5 follow later in this method.
                    SaveOUT(ExportLarge.FileName, 0)
                    _LastExportIndex = 6  '(end with an Patran out file, only, nothing more.)
                    'if this flag is made, that means large
                    'Chunk mode is activated.
                    VolMesh = New Mesh(0, 0)
                    ' After this VolMesh holds a single empty vertex slot, so the next part's
                    ' BaseIndex comes out as 0.
                    VolMesh.Vertex = New Verts(0) {}
                Else
                    ' Cancelling ends the load before any element block is read; the Finally still
                    ' closes the stream.
                    Exit Sub
                End If
            End If

            StatusUpdate("", False)

            Dim StringText As String = ""

            ' The first probe reads 11 bytes starting at VElemPos, the last byte of the vertex
            ' block, so the type name begins one character in; the Contains tests below still find
            ' it.
            If SizeviaStream Then
                FELoadStream.Position = VElemPos 'reset stream (to the "cursor position")

                For i = 0 To 10
                    ' ReadByte gives -1 past the end of the file, and CByte then throws, which the
                    ' outer handler reports.
                    StringText &= Chr(CByte(FELoadStream.ReadByte))
                Next i
            Else
                For i = 0 To 10
                    StringText &= Chr(BinaryRead(VElemPos + i))
                Next i
            End If

            ' A new Mesh is created only if none exists, so a mesh built in large-file mode is
            ' kept.
            If VolMesh Is Nothing Then VolMesh = New Mesh 'If the mesh hasn't been defined up to this point (check for solids) then define it
            ' Each pass handles one block: it reads the element count, moves VNodePos past any
            ' IDs, sets VElemPos to the block's last byte, validates the block, stores it when the
            ' mode allows, and then probes the next record name.
            Do

                If StringText.ToLower.Contains("tetra4") Then
                    StatusUpdate("", False)
                    If StatusUpdater Then
                        StatusUpdate("Tetras", False, StatusBaseIndex)
                        StatusBaseIndex = 6
                    End If
                    If SizeviaStream Then
                        ' The type record is 80 bytes starting at VElemPos + 1, so the element
                        ' count sits at VElemPos + 81 to + 84.
                        FELoadStream.Position = VElemPos + 80 + 1
                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                    Else
                        UInt32Bin(0) = BinaryRead(VElemPos + 80 + 1)
                        UInt32Bin(1) = BinaryRead(VElemPos + 81 + 1)
                        UInt32Bin(2) = BinaryRead(VElemPos + 82 + 1)
                        UInt32Bin(3) = BinaryRead(VElemPos + 83 + 1)
                    End If

                    Dim TetCount As Integer = IntFromChars(UInt32Bin)

                    ' Without IDs the connectivity starts right after the count; with IDs it
                    ' starts TetCount * 4 bytes later.
                    If HaveElems = False Then
                        VNodePos = VElemPos + 84 + 1
                    Else
                        VNodePos = VElemPos + 84 + 1 + TetCount * 4
                    End If

                    ' Four nodes of four bytes each per tetrahedron; for example VNodePos 1408 and
                    ' 10 tetrahedra give VElemPos 1567, so the next record name is read from 1568.
                    VElemPos = VNodePos + TetCount * 4 * 4 - 1
                    CheckGEOBlock(TetCount, VElemPos, DataLength)

                    ' When volumes are not stored, VElemPos has already moved past this block, so
                    ' the next record is still found.
                    If LastSurfVert Then
                        Try
                            ' Growth rule: an array of more than one slot is extended by this
                            ' block's count, and a missing one is sized for it. An array of one
                            ' slot is sized to hold the elements stored so far plus this block.
                            If VolMesh.Element IsNot Nothing AndAlso VolMesh.Element.Length > 1 Then
                                ReDim Preserve VolMesh.Element(VolMesh.Element.Length - 1 + TetCount)
                            ElseIf VolMesh.Element Is Nothing Then
                                VolMesh.SizeElementArray(TetCount - 1)
                            Else
                                ReDim Preserve VolMesh.Element(CurrentIndex + TetCount - 1)
                            End If
                        Catch ex As Exception
                            ' The Catch replaces the whole VolMesh with one sized for this block,
                            ' so vertices and elements loaded earlier are no longer held in it.
                            VolMesh = New Mesh(TetCount - 1)
                        End Try

                        ' The stream is positioned once and read in sequence; j only counts
                        ' elements, so 1408 to 1567 in steps of 16 gives exactly 10 passes.
                        If (SizeviaStream) Then
                            FELoadStream.Position = VNodePos
                            For j = VNodePos To VElemPos Step 16
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)

                                    .Type = modMeshClasses.Elements.eType.Tetra4 ' "tetra"
                                    Ln = 0
                                    .VIndices = New Integer(3) {}

                                    For k = 0 To 4 * 4 - 1 Step 4
                                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                                        ' Each stored index is the file value plus BaseIndex; with
                                        ' BaseIndex 100 a stored 1 becomes 101.
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    ' Every element is stamped with the current part number.
                                    .ID = PartIndex
                                    CurrentIndex += 1

                                End With
                            Next
                        Else
                            ' Byte-array path: element j's nodes are at j, j + 4, j + 8 and j +
                            ' 12.
                            For j = VNodePos To VElemPos Step 16
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)

                                    .Type = modMeshClasses.Elements.eType.Tetra4 ' "tetra"
                                    Ln = 0
                                    .VIndices = New Integer(3) {}

                                    For k = 0 To 4 * 4 - 1 Step 4
                                        UInt32Bin(0) = BinaryRead(j + k)
                                        UInt32Bin(1) = BinaryRead(j + k + 1)
                                        UInt32Bin(2) = BinaryRead(j + k + 2)
                                        UInt32Bin(3) = BinaryRead(j + k + 3)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1

                                End With
                            Next
                        End If
                    End If
                ElseIf StringText.ToLower.Contains("pyramid5") Then
                    StatusUpdate("", False)
                    If StatusUpdater Then
                        StatusUpdate("Pyramids", False, StatusBaseIndex)
                        StatusBaseIndex = 8
                    End If
                    If SizeviaStream Then
                        FELoadStream.Position = VElemPos + 80 + 1
                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4) 'The read buffer simply passes the read four bytes onto the memory buffer associated with the UInt32 value
                    Else 'Read via more legacy method
                        UInt32Bin(0) = BinaryRead(VElemPos + 80 + 1)
                        UInt32Bin(1) = BinaryRead(VElemPos + 81 + 1)
                        UInt32Bin(2) = BinaryRead(VElemPos + 82 + 1)
                        UInt32Bin(3) = BinaryRead(VElemPos + 83 + 1)
                    End If
                    Dim PyrCount As Integer = IntFromChars(UInt32Bin)

                    If HaveElems = False Then
                        VNodePos = VElemPos + 84 + 1
                    Else
                        VNodePos = VElemPos + 84 + 1 + PyrCount * 4
                    End If

                    ' A pyramid takes five four-byte node indices, 20 bytes; 10 pyramids starting
                    ' at byte 2000 end at byte 2199.
                    VElemPos = VNodePos + PyrCount * 5 * 4 - 1
                    CheckGEOBlock(PyrCount, VElemPos, DataLength)

                    If LastSurfVert Then
                        Try
                            ' If VolMesh is Nothing the ElseIf test throws, and the Catch builds a
                            ' mesh sized for this block.
                            If VolMesh IsNot Nothing AndAlso VolMesh.Element IsNot Nothing AndAlso VolMesh.Element.Length > 1 Then
                                ReDim Preserve VolMesh.Element(VolMesh.Element.Length - 1 + PyrCount)
                            ElseIf VolMesh.Element Is Nothing Then
                                VolMesh.SizeElementArray(PyrCount - 1)
                            Else
                                ReDim Preserve VolMesh.Element(CurrentIndex + PyrCount - 1)
                            End If
                        Catch ex As Exception
                            VolMesh = New Mesh(PyrCount - 1)
                        End Try

                        If SizeViaStream Then
                            FELoadStream.Position = VNodePos
                            ' Steps of 20 bytes, one per pyramid, so the loop runs PyrCount times.
                            For j = VNodePos To VElemPos Step 20
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Pyramid5 ' "pyramid"
                                    Ln = 0
                                    .VIndices = New Integer(4) {}
                                    For k = 0 To 5 * 4 - 1 Step 4
                                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                End With
                            Next
                        Else
                            For j = VNodePos To VElemPos Step 20
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Pyramid5 ' "pyramid"
                                    Ln = 0
                                    .VIndices = New Integer(4) {}
                                    For k = 0 To 5 * 4 - 1 Step 4
                                        UInt32Bin(0) = BinaryRead(j + k)
                                        UInt32Bin(1) = BinaryRead(j + k + 1)
                                        UInt32Bin(2) = BinaryRead(j + k + 2)
                                        UInt32Bin(3) = BinaryRead(j + k + 3)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                End With
                            Next
                        End If

                    End If
                ElseIf StringText.ToLower.Contains("penta6") Then
                    If StatusUpdater Then
                        StatusUpdate("Wedges", False, StatusBaseIndex)
                        StatusBaseIndex = 6
                    End If
                    StatusUpdate("", False)

                    If SizeViaStream Then
                        FELoadStream.Position = VElemPos + 80 + 1
                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                    Else
                        UInt32Bin(0) = BinaryRead(VElemPos + 80 + 1)
                        UInt32Bin(1) = BinaryRead(VElemPos + 81 + 1)
                        UInt32Bin(2) = BinaryRead(VElemPos + 82 + 1)
                        UInt32Bin(3) = BinaryRead(VElemPos + 83 + 1)
                    End If
                    Dim PntaCount As Integer = IntFromChars(UInt32Bin)

                    If HaveElems = False Then
                        VNodePos = VElemPos + 84 + 1   'The 80 is a common start to a line
                    Else
                        VNodePos = VElemPos + 84 + 1 + PntaCount * 4
                    End If

                    ' A wedge takes six four-byte node indices, 24 bytes; 10 wedges starting at
                    ' byte 2000 end at byte 2239.
                    VElemPos = VNodePos + PntaCount * 6 * 4 - 1
                    CheckGEOBlock(PntaCount, VElemPos, DataLength)

                    If LastSurfVert Then
                        Try
                            If VolMesh IsNot Nothing AndAlso VolMesh.Element IsNot Nothing AndAlso VolMesh.Element.Length > 1 Then
                                ReDim Preserve VolMesh.Element(VolMesh.Element.Length - 1 + PntaCount)
                            ElseIf VolMesh.Element Is Nothing Then
                                VolMesh.SizeElementArray(PntaCount - 1)
                            Else
                                ReDim Preserve VolMesh.Element(CurrentIndex + PntaCount - 1)
                            End If
                        Catch ex As Exception
                            ' Unlike the other blocks, this Catch replaces only the element array,
                            ' so VolMesh and its vertices are kept.
                            VolMesh.Element = New Elements(PntaCount - 1) {}
                        End Try

                        If SizeViaStream Then
                            FELoadStream.Position = VNodePos
                            ' Steps of 24 bytes, one per wedge; the stream is read in sequence
                            ' from VNodePos.
                            For j = VNodePos To VElemPos Step 24
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Wedge6 ' "wedge"
                                    Ln = 0
                                    .VIndices = New Integer(5) {}
                                    For k = 0 To 6 * 4 - 1 Step 4
                                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                End With
                            Next
                        Else
                            For j = VNodePos To VElemPos Step 24
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Wedge6 ' "wedge"
                                    Ln = 0
                                    .VIndices = New Integer(5) {}
                                    For k = 0 To 6 * 4 - 1 Step 4
                                        UInt32Bin(0) = BinaryRead(j + k)
                                        UInt32Bin(1) = BinaryRead(j + k + 1)
                                        UInt32Bin(2) = BinaryRead(j + k + 2)
                                        UInt32Bin(3) = BinaryRead(j + k + 3)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                End With
                            Next
                        End If

                    End If
                ElseIf StringText.ToLower.Contains("hexa8") Then
                    If StatusUpdater Then
                        StatusUpdate("Hexahedrals", False, StatusBaseIndex)
                        StatusBaseIndex = 11
                    End If
                    StatusUpdate("", False)

                    If SizeViaStream Then
                        FELoadStream.Position = VElemPos + 80 + 1
                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                    Else
                        UInt32Bin(0) = BinaryRead(VElemPos + 80 + 1)
                        UInt32Bin(1) = BinaryRead(VElemPos + 81 + 1)
                        UInt32Bin(2) = BinaryRead(VElemPos + 82 + 1)
                        UInt32Bin(3) = BinaryRead(VElemPos + 83 + 1)
                    End If
                    Dim HexaCount As Integer = IntFromChars(UInt32Bin)

                    If HaveElems = False Then
                        VNodePos = VElemPos + 84 + 1   'The 80 is a common start to a line
                    Else
                        VNodePos = VElemPos + 84 + 1 + HexaCount * 4
                    End If

                    ' A hexahedron takes eight four-byte node indices, 32 bytes; 10 hexahedra
                    ' starting at byte 2000 end at byte 2319.
                    VElemPos = VNodePos + HexaCount * 4 * 8 - 1
                    CheckGEOBlock(HexaCount, VElemPos, DataLength)

                    If LastSurfVert Then
                        Try
                            If VolMesh IsNot Nothing AndAlso VolMesh.Element IsNot Nothing AndAlso VolMesh.Element.Length > 1 Then
                                ReDim Preserve VolMesh.Element(VolMesh.Element.Length - 1 + HexaCount)
                            ElseIf VolMesh.Element Is Nothing Then
                                VolMesh.SizeElementArray(HexaCount - 1)
                            Else
                                ReDim Preserve VolMesh.Element(CurrentIndex + HexaCount - 1)
                            End If
                        Catch ex As Exception
                            VolMesh = New Mesh(HexaCount - 1)
                        End Try

                        If SizeviaStream Then
                            FELoadStream.Position = VNodePos
                            For j = VNodePos To VElemPos Step 32
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Hex8 ' "hexa8"
                                    Ln = 0
                                    ' Eight slots, indices 0 to 7, one per corner node.
                                    ReDim .VIndices(7)
                                    For k = 0 To 8 * 4 - 1 Step 4
                                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                End With
                            Next
                        Else
                            For j = VNodePos To VElemPos Step 32
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Hex8 ' "hexa8"
                                    Ln = 0
                                    ReDim .VIndices(7)
                                    For k = 0 To 8 * 4 - 1 Step 4
                                        UInt32Bin(0) = BinaryRead(j + k)
                                        UInt32Bin(1) = BinaryRead(j + k + 1)
                                        UInt32Bin(2) = BinaryRead(j + k + 2)
                                        UInt32Bin(3) = BinaryRead(j + k + 3)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                End With
                            Next
                        End If
                    End If

                ElseIf StringText.ToLower.Contains("tria3") Then

                    If StatusUpdater Then
                        StatusUpdate("Triangles", False, StatusBaseIndex)
                        StatusBaseIndex = 9
                    End If
                    StatusUpdate("", False)
                    ' Set before the mode check, so the surface view is built later even when
                    ' these triangles are not stored.
                    IsTriz = True

                    If SizeviaStream Then
                        FELoadStream.Position = VElemPos + 80 + 1
                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                    Else
                        UInt32Bin(0) = BinaryRead(VElemPos + 80 + 1)
                        UInt32Bin(1) = BinaryRead(VElemPos + 81 + 1)
                        UInt32Bin(2) = BinaryRead(VElemPos + 82 + 1)
                        UInt32Bin(3) = BinaryRead(VElemPos + 83 + 1)
                    End If

                    Dim TriaCount As Integer = IntFromChars(UInt32Bin)

                    If HaveElems = False Then
                        VNodePos = VElemPos + 84 + 1   'The 80 is a common start to a line
                    Else
                        VNodePos = VElemPos + 84 + 1 + TriaCount * 4
                    End If

                    ' A three-node triangle takes 12 bytes; 10 triangles starting at byte 2000 end
                    ' at byte 2119.
                    VElemPos = VNodePos + TriaCount * 3 * 4 - 1
                    CheckGEOBlock(TriaCount, VElemPos, DataLength)

                    If CompletedLoadOnly Then 'completedloadonly indicates, that the surface bool needs to be set. It is a bit sloppy, but it gets the job done.
                        Try
                            If VolMesh IsNot Nothing AndAlso VolMesh.Element IsNot Nothing AndAlso VolMesh.Element.Length > 1 Then
                                ReDim Preserve VolMesh.Element(VolMesh.Element.Length - 1 + TriaCount)
                            ElseIf VolMesh.Element Is Nothing Then
                                VolMesh.SizeElementArray(TriaCount - 1)
                            Else
                                ReDim Preserve VolMesh.Element(CurrentIndex + TriaCount - 1)
                            End If
                        Catch ex As Exception
                            VolMesh = New Mesh(TriaCount - 1)
                        End Try

                        If SizeviaStream Then
                            FELoadStream.Position = VNodePos
                            ' Steps of 12 bytes, one per triangle.
                            For j = VNodePos To VElemPos Step 12
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Tri3 ' "triangle"
                                    Ln = 0
                                    .VIndices = New Integer(2) {}
                                    For k = 0 To 3 * 4 - 1 Step 4
                                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                    ' Only surface blocks add to DoneLastMesh, which the summary
                                    ' reports as the number of surfaces used.
                                    DoneLastMesh += 1
                                End With
                            Next
                        Else
                            For j = VNodePos To VElemPos Step 12
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Tri3 ' "triangle"
                                    Ln = 0
                                    .VIndices = New Integer(2) {}
                                    For k = 0 To 3 * 4 - 1 Step 4
                                        UInt32Bin(0) = BinaryRead(j + k)
                                        UInt32Bin(1) = BinaryRead(j + k + 1)
                                        UInt32Bin(2) = BinaryRead(j + k + 2)
                                        UInt32Bin(3) = BinaryRead(j + k + 3)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                    DoneLastMesh += 1
                                End With
                            Next
                        End If

                    End If
                ElseIf StringText.ToLower.Contains("tria6") Then

                    If StatusUpdater Then
                        StatusUpdate("Triangles", False, StatusBaseIndex)
                        StatusBaseIndex = 9
                    End If
                    StatusUpdate("", False)
                    ' Six-node triangles also mark the load as having surfaces.
                    IsTriz = True

                    If SizeviaStream Then
                        FELoadStream.Position = VElemPos + 80 + 1
                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                    Else
                        UInt32Bin(0) = BinaryRead(VElemPos + 80 + 1)
                        UInt32Bin(1) = BinaryRead(VElemPos + 81 + 1)
                        UInt32Bin(2) = BinaryRead(VElemPos + 82 + 1)
                        UInt32Bin(3) = BinaryRead(VElemPos + 83 + 1)
                    End If

                    Dim Tria6Count As Integer = IntFromChars(UInt32Bin)

                    If HaveElems = False Then
                        VNodePos = VElemPos + 84 + 1   'The 80 is a common start to a line
                    Else
                        VNodePos = VElemPos + 84 + 1 + Tria6Count * 4
                    End If

                    ' A six-node triangle takes 24 bytes; 10 of them starting at byte 2000 end at
                    ' byte 2239.
                    VElemPos = VNodePos + Tria6Count * 6 * 4 - 1
                    CheckGEOBlock(Tria6Count, VElemPos, DataLength)

                    If CompletedLoadOnly Then 'completedloadonly indicates, that the surface bool needs to be set. It is a bit sloppy, but it gets the job done.
                        Try
                            If VolMesh IsNot Nothing AndAlso VolMesh.Element IsNot Nothing AndAlso VolMesh.Element.Length > 1 Then
                                ReDim Preserve VolMesh.Element(VolMesh.Element.Length - 1 + Tria6Count)
                            ElseIf VolMesh.Element Is Nothing Then
                                VolMesh.SizeElementArray(Tria6Count - 1)
                            Else
                                ReDim Preserve VolMesh.Element(CurrentIndex + Tria6Count - 1)
                            End If
                        Catch ex As Exception
                            VolMesh = New Mesh(Tria6Count - 1)
                        End Try

                        If (SizeviaStream) Then
                            FELoadStream.Position = VNodePos
                            For j = VNodePos To VElemPos Step 24
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    ' Six-node triangles are stored as Tri6 with all six indices
                                    ' kept.
                                    .Type = modMeshClasses.Elements.eType.Tri6
                                    Ln = 0
                                    .VIndices = New Integer(5) {}
                                    For k = 0 To 6 * 4 - 1 Step 4
                                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                    DoneLastMesh += 1
                                End With
                            Next
                        Else
                            For j = VNodePos To VElemPos Step 24
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Tri6
                                    Ln = 0
                                    .VIndices = New Integer(5) {}
                                    For k = 0 To 6 * 4 - 1 Step 4
                                        UInt32Bin(0) = BinaryRead(j + k)
                                        UInt32Bin(1) = BinaryRead(j + k + 1)
                                        UInt32Bin(2) = BinaryRead(j + k + 2)
                                        UInt32Bin(3) = BinaryRead(j + k + 3)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                    DoneLastMesh += 1
                                End With
                            Next
                        End If

                    End If

                ElseIf StringText.ToLower.Contains("quad4") Then

                    If StatusUpdater Then
                        StatusUpdate("Quads", False, StatusBaseIndex)
                        StatusBaseIndex = 5
                    End If
                    StatusUpdate("", False)
                    ' Quadrilaterals also mark the load as having surfaces.
                    IsTriz = True

                    If SizeViaStream Then
                        FELoadStream.Position = VElemPos + 80 + 1
                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                    Else
                        UInt32Bin(0) = BinaryRead(VElemPos + 80 + 1)
                        UInt32Bin(1) = BinaryRead(VElemPos + 81 + 1)
                        UInt32Bin(2) = BinaryRead(VElemPos + 82 + 1)
                        UInt32Bin(3) = BinaryRead(VElemPos + 83 + 1)
                    End If
                    Dim QuadCount As Integer = IntFromChars(UInt32Bin)

                    If HaveElems = False Then
                        VNodePos = VElemPos + 84 + 1   'The 80 is a common start to a line
                    Else
                        VNodePos = VElemPos + 84 + 1 + QuadCount * 4
                    End If

                    ' A four-node quadrilateral takes 16 bytes; 10 of them starting at byte 2000
                    ' end at byte 2159.
                    VElemPos = VNodePos + QuadCount * 4 * 4 - 1
                    CheckGEOBlock(QuadCount, VElemPos, DataLength)

                    If CompletedLoadOnly Then 'completedloadonly indicates, that the surface bool needs to be set. It is a bit sloppy, but it gets the job done.
                        Try
                            If VolMesh IsNot Nothing AndAlso VolMesh.Element IsNot Nothing AndAlso VolMesh.Element.Length > 1 Then
                                ReDim Preserve VolMesh.Element(VolMesh.Element.Length - 1 + QuadCount)
                            ElseIf VolMesh.Element Is Nothing Then
                                VolMesh.SizeElementArray(QuadCount - 1)
                            Else
                                ReDim Preserve VolMesh.Element(CurrentIndex + QuadCount - 1)
                            End If
                        Catch ex As Exception
                            VolMesh = New Mesh(QuadCount - 1)
                        End Try

                        If SizeviaStream Then
                            FELoadStream.Position = VNodePos
                            For j = VNodePos To VElemPos Step 16
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Quad4 ' "quad"
                                    Ln = 0
                                    .VIndices = New Integer(3) {}
                                    For k = 0 To 4 * 4 - 1 Step 4
                                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                    DoneLastMesh += 1
                                End With
                            Next
                        Else
                            For j = VNodePos To VElemPos Step 16
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Quad4 ' "quad"
                                    Ln = 0
                                    .VIndices = New Integer(3) {}
                                    For k = 0 To 4 * 4 - 1 Step 4
                                        UInt32Bin(0) = BinaryRead(j + k)
                                        UInt32Bin(1) = BinaryRead(j + k + 1)
                                        UInt32Bin(2) = BinaryRead(j + k + 2)
                                        UInt32Bin(3) = BinaryRead(j + k + 3)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                    DoneLastMesh += 1
                                End With
                            Next
                        End If

                    End If
                ElseIf StringText.ToLower.Contains("quad8") Then

                    If StatusUpdater Then
                        StatusUpdate("Quads", False, StatusBaseIndex)
                        StatusBaseIndex = 5
                    End If
                    StatusUpdate("", False)
                    ' Eight-node quadrilaterals also mark the load as having surfaces.
                    IsTriz = True

                    If SizeviaStream Then
                        FELoadStream.Position = VElemPos + 80 + 1
                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                    Else
                        UInt32Bin(0) = BinaryRead(VElemPos + 80 + 1)
                        UInt32Bin(1) = BinaryRead(VElemPos + 81 + 1)
                        UInt32Bin(2) = BinaryRead(VElemPos + 82 + 1)
                        UInt32Bin(3) = BinaryRead(VElemPos + 83 + 1)
                    End If
                    Dim QuadCount As Integer = IntFromChars(UInt32Bin)

                    If HaveElems = False Then
                        VNodePos = VElemPos + 84 + 1   'The 80 is a common start to a line
                    Else
                        VNodePos = VElemPos + 84 + 1 + QuadCount * 4
                    End If

                    ' An eight-node quadrilateral takes 32 bytes; 10 of them starting at byte 2000
                    ' end at byte 2319.
                    VElemPos = VNodePos + QuadCount * 8 * 4 - 1
                    CheckGEOBlock(QuadCount, VElemPos, DataLength)

                    If CompletedLoadOnly Then 'completedloadonly indicates, that the surface bool needs to be set. It is a bit sloppy, but it gets the job done.
                        Try
                            If VolMesh IsNot Nothing AndAlso VolMesh.Element IsNot Nothing AndAlso VolMesh.Element.Length > 1 Then
                                ReDim Preserve VolMesh.Element(VolMesh.Element.Length - 1 + QuadCount)
                            ElseIf VolMesh.Element Is Nothing Then
                                VolMesh.SizeElementArray(QuadCount - 1)
                            Else
                                ReDim Preserve VolMesh.Element(CurrentIndex + QuadCount - 1)
                            End If
                        Catch ex As Exception
                            VolMesh = New Mesh(QuadCount - 1)
                        End Try

                        If SizeviaStream Then
                            FELoadStream.Position = VNodePos
                            For j = VNodePos To VElemPos Step 32
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Quad8 ' "quad(8)"
                                    Ln = 0
                                    .VIndices = New Integer(7) {}
                                    For k = 0 To 8 * 4 - 1 Step 4
                                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                    DoneLastMesh += 1
                                End With
                            Next
                        Else
                            For j = VNodePos To VElemPos Step 32
                                VolMesh.Element(CurrentIndex) = New Elements

                                With VolMesh.Element(CurrentIndex)
                                    .Type = modMeshClasses.Elements.eType.Quad8 ' "quad(8)"
                                    Ln = 0
                                    .VIndices = New Integer(7) {}
                                    For k = 0 To 8 * 4 - 1 Step 4
                                        UInt32Bin(0) = BinaryRead(j + k)
                                        UInt32Bin(1) = BinaryRead(j + k + 1)
                                        UInt32Bin(2) = BinaryRead(j + k + 2)
                                        UInt32Bin(3) = BinaryRead(j + k + 3)
                                        .VIndices(Ln) = IntFromChars(UInt32Bin) + BaseIndex
                                        Ln += 1
                                    Next

                                    .ID = PartIndex
                                    CurrentIndex += 1
                                    DoneLastMesh += 1
                                End With
                            Next
                        End If

                    End If
                ElseIf StringText.ToLower.Contains("nfaced") Then
                    'n-Faced elements are not supported by this loader. The code area is here simply to count the n-faced entries,
                    'so that the total bytes used by the n-face block can be added to VElemPos and the block skipped.

                    If StatusUpdater Then
                        ' The n-faced block is measured, not stored: its length depends on two
                        ' variable-length lists whose totals have to be summed first.
                        StatusUpdate("Skipping Polys", False, StatusBaseIndex)
                        StatusBaseIndex = 14
                    End If
                    StatusUpdate("", False)

                    'Find the header of the n-faced elements
                    If SizeviaStream Then
                        FELoadStream.Position = VElemPos + 80 + 1
                        FELoadStream.Read(buffer:=UInt32Bin, offset:=0, count:=4)
                    Else
                        UInt32Bin(0) = BinaryRead(VElemPos + 80 + 1)
                        UInt32Bin(1) = BinaryRead(VElemPos + 81 + 1)
                        UInt32Bin(2) = BinaryRead(VElemPos + 82 + 1)
                        UInt32Bin(3) = BinaryRead(VElemPos + 83 + 1)
                    End If

                    ' The number of n-faced elements, read from the same offset as the other block
                    ' counts.
                    Dim NFaceCount As Integer = IntFromChars(UInt32Bin)
                    If HaveElems = False Then
                        VNodePos = VElemPos + 84 + 1   'The 80 is a common start to a line
                    Else
                        VNodePos = VElemPos + 84 + 1 + NFaceCount * 4
                    End If

                    ' Validates the faces-per-element list before it is summed.
                    CheckGEOBlock(NFaceCount, VNodePos + NFaceCount * 4 - 1, DataLength)
                    Dim NumFaceList As Long = 0
                    Dim NumNodeList As Long = 0

                    If SizeviaStream Then
                        FELoadStream.Position = VNodePos
                        ' Sums NFaceCount values, the number of faces of each element, into
                        ' NumFaceList.
                        For i = VNodePos To VNodePos + NFaceCount * 4 - 4 Step 4
                            FELoadStream.Read(UInt32Bin, 0, 4)
                            NumFaceList += IntFromChars(UInt32Bin)
                        Next i
                        ' Validates the nodes-per-face list, NumFaceList entries long, before it
                        ' is read.
                        CheckGEOBlock(NumFaceList, VNodePos + NFaceCount * 4 + NumFaceList * 4 - 1, DataLength)
                        ' Moves to the nodes-per-face list that follows the faces-per-element
                        ' list.
                        FELoadStream.Position = VNodePos + NFaceCount * 4 'reposition to the start of the NumNode List
                        ' Sums the node count of every face into NumNodeList.
                        For j = VNodePos + NFaceCount * 4 To VNodePos + NFaceCount * 4 + NumFaceList * 4 - 4 Step 4
                            FELoadStream.Read(UInt32Bin, 0, 4)
                            NumNodeList += IntFromChars(UInt32Bin)
                        Next

                    Else
                        For j = VNodePos To VNodePos + NFaceCount * 4 - 4 Step 4
                            UInt32Bin(0) = BinaryRead(j)
                            UInt32Bin(1) = BinaryRead(j + 1)
                            UInt32Bin(2) = BinaryRead(j + 2)
                            UInt32Bin(3) = BinaryRead(j + 3)
                            NumFaceList += IntFromChars(UInt32Bin)
                        Next
                        CheckGEOBlock(NumFaceList, VNodePos + NFaceCount * 4 + NumFaceList * 4 - 1, DataLength)
                        For j = VNodePos + NFaceCount * 4 To VNodePos + NFaceCount * 4 + NumFaceList * 4 - 4 Step 4
                            UInt32Bin(0) = BinaryRead(j)
                            UInt32Bin(1) = BinaryRead(j + 1)
                            UInt32Bin(2) = BinaryRead(j + 2)
                            UInt32Bin(3) = BinaryRead(j + 3)
                            NumNodeList += IntFromChars(UInt32Bin)
                        Next
                    End If

                    ' Example: two elements with 4 and 5 faces give NumFaceList 9; if each face
                    ' has 3 nodes, NumNodeList is 27, and the block spans 8 + 36 + 108 = 152
                    ' bytes, ending at VNodePos + 151.
                    VElemPos = VNodePos + NFaceCount * 4 + NumFaceList * 4 + NumNodeList * 4 - 1
                    CheckGEOBlock(NumNodeList, VElemPos, DataLength)

                    ' Reports how many n-faced elements were skipped; nothing from this block is
                    ' stored in VolMesh.
                    StatusUpdate(LANG.Translate("Found", " ") + NFaceCount.ToString + " " + LANG.Translate("n-Faced Elements. These are not suppored and will be skipped"), True)
                ElseIf StringText.ToLower.Contains("part ") Then


                    ' Layout from VElemPos + 1: an 80-byte "part" record, a 4-byte part number at
                    ' +81, an 80-byte description at +85, an 80-byte "coordinates" record at +165,
                    ' then the vertex count at +245.
                    StatusUpdate("", False)
                    'Read positions
                    Dim PartChars As Long = VElemPos + 85
                    ' Rebuilt from the 80-byte description starting at VElemPos + 85.
                    MeshName = ""
                    If SizeviaStream Then
                        FELoadStream.Position = PartChars

                        For j = PartChars To PartChars + 79
                            MeshName += Chr(CByte(FELoadStream.ReadByte))
                        Next

                    Else
                        For j = PartChars To PartChars + 79
                            MeshName += Chr(BinaryRead(j))
                        Next
                    End If


                    ' Spaces are removed as in the header scan, so the names stored for parts
                    ' found here and in the header are formed the same way.
                    MeshName = MeshName.Replace(" ", "")
                    'Save to array 

                    If VolMeshNames Is Nothing Then
                        ReDim VolMeshNames(0)
                    Else
                        ReDim Preserve VolMeshNames(VolMeshNames.Length)
                    End If
                    ' Stored without the KeepPartNames check used in the header scan.
                    VolMeshNames(VolMeshNames.Length - 1) = MeshName
                    ' Taken from the vertex count before this part's vertices are added; with 101
                    ' vertices loaded it is 100.
                    BaseIndex = VolMesh.Vertex.Length - 1

                    If SizeviaStream Then
                        ' +245 is 80 + 4 + 80 + 80 bytes past the start of the part record at
                        ' VElemPos + 1.
                        FELoadStream.Position = VElemPos + 245
                        FELoadStream.Read(UInt32Bin, 0, 4)
                    Else
                        UInt32Bin(0) = BinaryRead(VElemPos + 245)
                        UInt32Bin(1) = BinaryRead(VElemPos + 246)
                        UInt32Bin(2) = BinaryRead(VElemPos + 247)
                        UInt32Bin(3) = BinaryRead(VElemPos + 248)
                    End If

                    VertCount = IntFromChars(UInt32Bin)
                    'Make sure to jump the header bits (N+2 header bits)
                    If HaveNodes = False Then
                        ' Coordinates follow the count directly when there are no node IDs.
                        VNodePos = VElemPos + 249
                    Else
                        ' With node IDs present, VertCount * 4 bytes of IDs are skipped first.
                        VNodePos = VElemPos + 249 + VertCount * 4
                    End If
                    VElemPos = VNodePos + VertCount * 4 - 1
                    CheckGEOBlock(VertCount, VElemPos, DataLength)

                    ' Incremented before the load, so this part's vertices and its later elements
                    ' share the new number.
                    PartIndex += 1 'prepare for next part
                    If StatusUpdater Then
                        StatusUpdate("Reading Vertices", False, StatusBaseIndex)
                        StatusBaseIndex = 16
                    End If
                    If SizeviaStream Then
                        ' True marks a part after the first; the same PartIndex goes with it.
                        LoadGEOVertices(VNodePos, VElemPos, FELoadStream, VertCount, True, PartIndex)
                    Else
                        LoadGEOVertices(VNodePos, VElemPos, BinaryRead, VertCount, True, PartIndex)
                    End If
                    If StatusUpdater Then
                        StatusUpdate("Read Vertices", False, StatusBaseIndex)
                        StatusBaseIndex = 13
                    End If

                    ' Stage 1 writes this part, then the vertex array is cut back to one slot so
                    ' memory does not grow across parts and the next BaseIndex is 0.
                    If CFG.UseLargeFELoading Then
                        SaveOUT(ExportFileName, 1)
                        ReDim VolMesh.Vertex(0)
                    End If

                End If

                'Setup and read next instances of data types.
                StringText = ""
                If SizeviaStream Then
                    ' Probes the next record name; reaching the end of the data ends the element
                    ' loop normally instead of raising an error.
                    Try 'Find next meshname
                        Dim EofFound As Boolean = False
                        ' Reads the tenth byte of the probe first; -1 means fewer than ten bytes
                        ' remain, which ends the loop.
                        FELoadStream.Position = VElemPos + 10
                        If FELoadStream.ReadByte = -1 Then
                            EofFound = True
                        Else
                            ' The name probe starts at VElemPos + 1, the first byte after the
                            ' current block.
                            FELoadStream.Position = VElemPos + 1
                            For j = 1 To 10
                                StringText &= Chr(CByte(FELoadStream.ReadByte))
                            Next
                        End If
                        If EofFound Then Exit Do
                    Catch exit1 As Exception
                        'The next search reaches beyond what is possible with the current mesh. Since binary files have a defined length
                        'we can simply drop to the next region to proceed.
                        Exit Do
                    End Try
                Else
                    Try
                        Dim EofFound As Boolean = False
                        For j = 1 To 10
                            ' Any probe byte past the end of the array marks the end of the data
                            ' and ends the loop.
                            If (VElemPos + j) > BinaryRead.Length - 1 Then
                                EofFound = True
                                Exit For
                            Else
                                StringText &= Chr(BinaryRead(VElemPos + j))
                            End If
                        Next
                        If EofFound Then Exit Do
                    Catch exit2 As Exception
                        Exit Do
                    End Try
                End If

            Loop While SuppFormats.Contains(Mid(StringText, 1, 5))

            ' Releases the whole-file byte array before the post-processing steps.
            BinaryRead = Nothing

            ' Large-file mode finishes the .out file with stages 2, 3 and 5, then ends here, with
            ' only the single-slot element array left in VolMesh and _VolMeshLoaded not set.
            If CFG.UseLargeFELoading AndAlso ExportFileName <> "" Then
                SaveOUT(ExportFileName, 2)
                SaveOUT(ExportFileName, 3)
                SaveOUT(ExportFileName, 5)
                StatusUpdate(LANG.Translate("Direct Export converted GEO file to OUT file. No volume mesh is available"), True)
                ReDim VolMesh.Element(0)
                Exit Sub
            End If

            ' Sends the final StatusBaseIndex once more when status updates are on.
            If StatusUpdater Then StatusUpdate("", False, StatusBaseIndex)
            StatusUpdate(LANG.Translate("Done"), True)

            ' The duplicate merge runs unless the mode is 3DONLY or CFG.CheckGEONodes is "YES";
            ' the Else branch covers both of those cases.
            If CFG.SurfaceMeshLoading.ToUpper <> "3DONLY" AndAlso CFG.CheckGEONodes.ToUpper <> "YES" Then
                CompletedLoadOnly = False
                LastSurfVert = True
                'Check for overlap of volume nodes
                Dim TotalCombinedVNodes As Long
                Try
                    ' The call is given True and returns how many vertices were combined; an
                    ' exception ends the load before _VolMeshLoaded is set.
                    TotalCombinedVNodes = DuplicateMeshVertexCheck(True)
                Catch ex As Exception
                    StatusUpdate(LANG.Translate("Error Checking Vertices", ": ") + ex.Message, True)
                    Exit Sub
                End Try
                ' Reports the merged count, or "None Found" when it is 0.
                If TotalCombinedVNodes > 0 Then
                    StatusUpdate(" " & LANG.Translate("combined", " ") & TotalCombinedVNodes.ToString, True)
                Else
                    StatusUpdate(" " & LANG.Translate("None Found"), True)
                End If
            Else
                StatusUpdate(LANG.Translate("Duplicate check skipped (only 3D elements loaded)"), True)
                StatusUpdate(LANG.Translate("Auto-removing unused vertices"), True)
                ' Removes volume vertices that no element references.
                tlbRemUnusedVolVerts()
            End If

            ' The wait cursor is cleared here and again in the Finally.
            Me.Cursor = Nothing

            Try

                ' Summary text by mode; 3DONLY and unlisted modes print nothing. The "###,###"
                ' pattern groups digits in thousands, and PartIndex + 1 is the number of groups
                ' read.
                Select Case CFG.SurfaceMeshLoading.ToUpper
                    Case "NONE"
                        StatusUpdate(LANG.Translate("Read", " ") + Format(VolMesh.Vertex.Length, "###,###,###,###,###") + " " + LANG.Translate("Nodes") + vbNewLine + Format(VolMesh.Element.Length, "###,###,###,###,###") + " " + LANG.Translate("Elements") + vbNewLine + LANG.Translate("In", " ") + (PartIndex + 1).ToString + " " + LANG.Translate("Groups"), True)
                    Case "SURFACESONLY"
                        StatusUpdate(LANG.Translate("Read", " ") + Format(VolMesh.Vertex.Length, "###,###,###,###,###") + " " + LANG.Translate("Nodes") + vbNewLine + Format(VolMesh.Element.Length, "###,###,###,###,###") + " " + LANG.Translate("Elements") + vbNewLine + LANG.Translate("In", " ") + (PartIndex + 1).ToString + " " + LANG.Translate("Groups") + vbNewLine + LANG.Translate("Using", " ") + DoneLastMesh.ToString + " " + LANG.Translate("surfaces only"), True)
                    Case "TOSURFACE"
                        StatusUpdate(LANG.Translate("Read", " ") + Format(VolMesh.Vertex.Length, "###,###,###,###,###") + " " + LANG.Translate("Nodes") + vbNewLine + Format(VolMesh.Element.Length, "###,###,###,###,###") + " " + LANG.Translate("Elements") + vbNewLine + "In " + (PartIndex + 1).ToString + " " + LANG.Translate("Groups") + vbNewLine + LANG.Translate("Using", " ") + DoneLastMesh.ToString + " " + LANG.Translate("surfaces"), True)
                    Case "FROM3D"
                        StatusUpdate(LANG.Translate("Read", " ") + Format(VolMesh.Vertex.Length, "###,###,###,###,###") + " " + LANG.Translate("Nodes") + vbNewLine + Format(VolMesh.Element.Length, "###,###,###,###,###") + " Elements" + vbNewLine + LANG.Translate("In", " ") + (PartIndex + 1).ToString + " " + LANG.Translate("Groups") + vbNewLine + LANG.Translate("No surfaces loaded", ": "), True)
                End Select

            Catch ex As Exception
                ' Reached when VolMesh.Vertex or VolMesh.Element is Nothing, for example, because
                ' reading Length then throws; the load ends without being marked as done.
                StatusUpdate(LANG.Translate("Could not read the file with the current settings. Aborting"), True)
                Exit Sub
            End Try

            ' Set only on this path, after vertices are merged or pruned and the summary is shown.
            _VolMeshLoaded = True

            ' Builds the surface view when any surface block was met, or when the mode is FROM3D.
            If IsTriz Or CFG.SurfaceMeshLoading.ToUpper = "FROM3D" Then
                Surface2DRepresentation()
            End If

        Catch ex As Exception
            ' Catches failures from any step, including CheckGEOBlock on element blocks, and shows
            ' the exception message.
            StatusUpdate("Error: " + ex.Message, True)
        Finally
            ' The reader was closed after the header scan; closing it again does nothing, and the
            ' data stream exists only in stream mode.
            If FELoad IsNot Nothing Then FELoad.Close()
            If FELoadStream IsNot Nothing Then FELoadStream.Close()
            Me.Cursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Stateless bounds check shared by every block: a negative count or a last byte index at or
    ''' past DataLength throws InvalidDataException, which the caller's handler reports. With
    ''' DataLength 1000, an EndPos of 999 passes and 1000 fails; a zero count gives an EndPos one
    ''' byte before the block and passes.
    ''' </summary>
    Private Shared Sub CheckGEOBlock(ByVal Count As Long, ByVal EndPos As Long, ByVal DataLength As Long)
        If Count < 0 OrElse EndPos >= DataLength Then
            Throw New InvalidDataException("GEO block extends beyond the end of the file data")
        End If
    End Sub
#End Region

End Class 'End Partial Class

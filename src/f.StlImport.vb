Option Compare Text

Imports System, System.IO, System.Collections
Imports System.Windows, System.Windows.Media, System.Windows.Media.Media3D
Imports Microsoft.Win32
Imports System.Text


Partial Public Class f
    Inherits Window

#Region " Global Declarations "

#End Region


#Region " Load/Save STL Data "

#Region " ASCII STL "

    ' Loads an ASCII formatted STL file
    Private Function LoadAsciiSTL(ByRef FileName As String, Optional Demo As String = "") As Integer

        Dim STLin As StreamReader
        If FileName <> "" Then
            STLin = New StreamReader(FileName, True)
        Else
            Return -1
        End If

        Dim S As String     '  single line of data
        Dim V As Integer    '  vertex counter

        Dim R As Integer    ' ready this number of indexes

        Dim Col As Integer  ' Color backup

        Dim ThisColor As Color = Color.FromArgb(255, 240, 240, 240)

        STL = New STLData(10000) {}        ' Start with 10000 triangles

        For R = 0 To STL.Length - 1  ' make a bunch of facets to speed up performance
            STL(R) = New STLData()
        Next

        ' normal, vertex, vertex, ,vertex, normal, ...

        Dim CurIndex As Integer = -1   ' Current STL data index

        Msg = Nothing

        Dim aa() As String = New String(0) {}
        Dim ii As Integer = 0 ' If Demo is set, read data from this array.
        Try
        Do

            If Demo <> "" Then
                S = aa(ii) : ii += 1 : If ii = aa.Length Then Exit Do
            Else
                S = If(STLin.ReadLine, "")
            End If

            Msg = S
            ' NORMAL is tested first, so each "facet normal" line opens a new facet before its
            ' vertex lines arrive.
            If S.ToUpper.Contains("NORMAL") Then
                ' Get next index                
                CurIndex += 1
                '
                ' Check STL array size, increase if necessary
                If CurIndex > STL.Length - 1 Then
                    ' The array grows 10,000 at a time. At CurIndex 10001 the upper bound becomes
                    ' 20000, and the new slots are filled with fresh facets.
                    ReDim Preserve STL(CurIndex + 10000 - 1)
                    For R = CurIndex To STL.Length - 1 ' make a bunch of facets to speed up performance
                        STL(R) = New STLData()
                    Next
                End If
                '
                ' Set the color and normal
                STL(CurIndex).Normal(0) = GroupedValues(S)
                STL(CurIndex).Normal(1) = GroupedValues(S)
                STL(CurIndex).Normal(2) = GroupedValues(S)
                '
                STL(CurIndex).Color(0) = ThisColor
                STL(CurIndex).Color(1) = ThisColor
                STL(CurIndex).Color(2) = ThisColor

            ElseIf S.ToUpper.Contains("VERTEX") Then

                ' V is not reset when a new normal starts. Each facet must have exactly three
                ' vertex lines, or the points shift into the wrong facets.
                STL(CurIndex).P(V) = GroupedValues(S)

                V += 1 : If V > 2 Then V = 0

            ElseIf S.ToUpper.Contains("COLO") Then

                ' A value that is non-numeric or outside 0-255 after rounding makes CByte throw.
                ' ThisColor then keeps its earlier value.
                Try ' the RGB709 value is stored in X, Y, and Z.
                    Dim Src As Point3D = GroupedValues(S)
                    ThisColor = Color.FromRgb(CByte(Src.X), CByte(Src.Y), CByte(Src.Z))
                Catch ex As Exception
                End Try

                ' Each colour line adds one slot to the current facet's Color array. A colour seen
                ' before any facet goes to STL(0). If the resize fails, the array is cut back to
                ' the single new colour.
                Try
                    If CurIndex >= 0 Then
                        ReDim Preserve STL(CurIndex).Color(STL(CurIndex).Color.Length)
                        STL(CurIndex).Color(Col) = ThisColor
                    Else
                        ReDim Preserve STL(0).Color(STL(0).Color.Length)
                        STL(0).Color(Col) = ThisColor
                    End If
                Catch ex As Exception  ' Probably, most likely, we are exporting with STLAscii.
                    If CurIndex >= 0 Then
                        ReDim STL(CurIndex).Color(0) : STL(CurIndex).Color(0) = ThisColor
                    Else
                        ReDim STL(0).Color(0) : STL(0).Color(0) = ThisColor
                    End If
                End Try

                ' Col cycles 0-2 across all colour lines, not per facet.
                Col += 1 : If Col > 2 Then Col = 0
            End If
        Loop While (STLin Is Nothing OrElse Not STLin.EndOfStream)
        Finally
            STLin.Close()
        End Try
        '
        If Demo = "" Then
            STLin.Close()
        Else
            _SurfaceMeshLoaded = True
            _FacetsConsolidated = False
            AppInfo.CurrentTitleBase = AppInfo.AppName & "   - " & Demo & ".stl"
            Me.Title = AppInfo.CurrentTitleBase

            STLin.Close()
        End If

        ' This trims to the facets actually read. With no normal lines, CurIndex is -1 and STL
        ' ends up empty.
        ReDim Preserve STL(CurIndex)

        Dim LastFacet As Integer = STL.Length
        ' Coordinates are converted to working units before facets are grouped into bodies.
        ModifyUnits(CFG.STLImportUnit, CFG.WorkUnits, MeshSource.STL)
        ApplyTolerancing()

        Dim T As ArrayList = STLtoOBJ(True)
        FindOBJBodies(T)

        Return LastFacet
    End Function


    Private Function LoadBinSTL(ByRef FileName As String, Optional DemoFile As Byte() = Nothing) As Integer
        ' Open Binary STL file.
        Dim Data() As Byte

        Dim x As Integer, y As Integer
        Dim COLColor As Color
        Dim SR As StreamReader
        Dim Header(79) As Char
        Dim HS As String = ""       ' Header as a string
        Dim LC As Integer = 0       ' location of COLOR= tag in header, if it exists
        '
        ' try to find color information in the header;  
        ' keep in mind that files that are saved out with colors will not have this data.
        '
        ' THE "COLOR=" field is general to .stl, but the data point to the source's way of
        ' parsing the color data stream.  The color format here is BYTES of 32-bit numbers
        ' in RGBA format, not 5-bit numbers as in the other cases.  Some programs might use 
        ' the old methods, but we'll save those for other format readers.
        '
        If DemoFile Is Nothing Then
            ' The header is read through a text decoder, so non-ASCII bytes may not come back as
            ' their raw values.
            SR = New StreamReader(FileName)
            SR.ReadBlock(Header, 0, 80)
            '
            For x = 0 To 79
                HS = HS & Header(x)
            Next
            SR.Close()
            '
            LC = InStr(HS.ToUpper, "COLOR=")
        End If
        '
        Try
            ' Mid past the end of the header gives an empty string and Asc then throws, which
            ' lands on Beige. Demo data never sets LC, so it always gets Coral.
            If LC > 0 Then
                ' COLOR=rrggbbaa(vertex)
                COLColor.R = Asc(Mid(HS, LC + 7, 1))
                COLColor.G = Asc(Mid(HS, LC + 8, 1))
                COLColor.B = Asc(Mid(HS, LC + 9, 1))
                COLColor.A = Asc(Mid(HS, LC + 10, 1))        ' If A = 0, ignore entire color.
            Else
                ' no color data at start
                COLColor = Colors.Coral
            End If
        Catch ex As Exception
            COLColor = Colors.Beige
        End Try


        If DemoFile Is Nothing Then
            Data = My.Computer.FileSystem.ReadAllBytes(FileName)
        Else
            Data = DemoFile
        End If

        '
        ' Get the number of facets - this is documented.
        If Data.Length < 84 Then Return -1

        Dim Hex(3) As Byte
        Hex(0) = Data(80) : Hex(1) = Data(81) : Hex(2) = Data(82) : Hex(3) = Data(83)
        '
        Dim FacetCount As Integer = IntFromChars(Hex)
        '
        Dim MaxAllowed As Boolean = False
        If INI IsNot Nothing Then
            If Not INI.TryGet("NoMaxBinSTL", MaxAllowed) Then MaxAllowed = False
        Else
            MaxAllowed = False
        End If

        ' Counts above 10,000,000 return -2 unless the INI value NoMaxBinSTL is true.
        If FacetCount > 10000000 AndAlso Not MaxAllowed Then Return -2

        '
        ' Check the file length; if not long enough, we're going to
        ' warn the user and load up what we've got for now...
        Dim FileLength As Integer = ((FacetCount * 50) + 83) ' size of current data
        '
        If FileLength >= Data.Length Then
            ' Declining returns -3. Accepting loads only the whole facets present in the data.
            If MsgBox(LANG.Translate("STL file header has incorrect information. Attempt to load file anyway? Errors may occur", "."), vbYesNo, LANG.Translate("Incorrect STL Format")) = vbNo Then
                StatusUpdate(LANG.Translate("User aborted import"), True)
                Return -3
            End If
            '
            FileLength = Data.Length - 1        ' go to the end of the data
            ' Each facet takes 50 bytes (12 normal, 36 vertex, 2 attribute) after the 84-byte
            ' header and count. This sizes the array to the whole facets present. For 200 bytes,
            ' (199 - 83) \ 50 = 2 facets, and FileLength becomes 183.
            ReDim STL(((FileLength - 83) \ 50) - 1)
            FileLength = (STL.Length * 50) + 83 ' set the actual data length
        Else
            ReDim STL(FacetCount - 1)
        End If
        '
        Dim VNormal(2) As Single
        Dim V1(2) As Single, V2(2) As Single, V3(2) As Single
        '
        Dim dat As Integer      ' Data pointer
        '
        ' Read the data
        Try
            For dat = 84 To FileLength Step 50
                '
                ' Read bytes, flip, if necessary, and convert 
                ' to single.  This seems to work on the system
                ' here; it's possible that an upload to a non-
                ' Intel based processor will blow the x-compiled
                ' code to sow.
                For x = 0 To 2
                    Hex(0) = Data(dat + (x * 4)) : Hex(1) = Data(dat + 1 + (x * 4)) : Hex(2) = Data(dat + 2 + (x * 4)) : Hex(3) = Data(dat + 3 + (x * 4))
                    VNormal(x) = ConvertHexToSingle(Hex)
                Next x
                ' Vertex 1:
                For x = 0 To 2
                    Hex(0) = Data(dat + (x * 4) + 12) : Hex(1) = Data(dat + 13 + (x * 4)) : Hex(2) = Data(dat + 14 + (x * 4)) : Hex(3) = Data(dat + 15 + (x * 4))
                    V1(x) = ConvertHexToSingle(Hex)
                Next x
                ' Vertex 2:
                For x = 0 To 2
                    Hex(0) = Data(dat + (x * 4) + 24) : Hex(1) = Data(dat + 25 + (x * 4)) : Hex(2) = Data(dat + 26 + (x * 4)) : Hex(3) = Data(dat + 27 + (x * 4))
                    V2(x) = ConvertHexToSingle(Hex)
                Next x
                ' Vertex 3:
                For x = 0 To 2
                    Hex(0) = Data(dat + (x * 4) + 36) : Hex(1) = Data(dat + 37 + (x * 4)) : Hex(2) = Data(dat + 38 + (x * 4)) : Hex(3) = Data(dat + 39 + (x * 4))
                    V3(x) = ConvertHexToSingle(Hex)
                Next x
                '
                ' Read Attribute
                Hex(0) = Data(dat + 48) : Hex(1) = Data(dat + 49) : Hex(2) = 0 : Hex(3) = 0
                Dim BA As New System.Collections.BitArray(Hex)
                ' Bit 15 of the little-endian attribute word marks a 5-bit-per-channel colour:
                ' bits 10-14 are R, 5-9 are G and 0-4 are B. When it is clear, COLColor keeps the
                ' previous facet's value, so a colour carries forward.
                If BA.Get(15) Then
                    COLColor.R = ByteFrom4Bits(New Boolean() {BA.Get(10), BA.Get(11), BA.Get(12), BA.Get(13), BA.Get(14)})
                    COLColor.G = ByteFrom4Bits(New Boolean() {BA.Get(5), BA.Get(6), BA.Get(7), BA.Get(8), BA.Get(9)})
                    COLColor.B = ByteFrom4Bits(New Boolean() {BA.Get(0), BA.Get(1), BA.Get(2), BA.Get(3), BA.Get(4)})
                End If

                STL(y) = New STLData()
                STL(y).P(0) = New Point3D(V1(0), V1(1), V1(2))
                STL(y).P(1) = New Point3D(V2(0), V2(1), V2(2))
                STL(y).P(2) = New Point3D(V3(0), V3(1), V3(2))
                '
                STL(y).Normal(0) = New Vector3D(VNormal(0), VNormal(1), VNormal(2))
                STL(y).Normal(1) = New Vector3D(VNormal(0), VNormal(1), VNormal(2))
                STL(y).Normal(2) = New Vector3D(VNormal(0), VNormal(1), VNormal(2))
                '
                STL(y).Color(0) = COLColor : STL(y).Color(1) = COLColor : STL(y).Color(2) = COLColor
                '
                y += 1
            Next
        Catch ex As Exception
            Throw ex
        End Try

        ' After the loop, dat is one step past the last facet read. A full file of N facets ends
        ' at 84 + 50N, one past the expected last byte 83 + 50N. For N = 2, dat ends at 184
        ' against 183. Anything more than 5 bytes away means fewer facets were read than the
        ' header claimed.
        If dat > ((FacetCount * 50) + 83 + 5) OrElse dat < ((FacetCount * 50) + 83 - 5) Then
            StatusUpdate(LANG.Translate("File appears to contain invalid data", "...") & vbCrLf & LANG.Translate("Going to attempt to load. If issues arise and file is valid, please report", "."), True)
        End If

        StatusUpdate(LANG.Translate("Loaded", " ") & STL.Length & " " & LANG.Translate("Facets"), True)
        ' -1 also covers a missing file name and data shorter than the 84-byte header.
        If STL.Length < 1 Then Return -1

        ModifyUnits(CFG.STLImportUnit, CFG.WorkUnits, MeshSource.STL)
        '


        Dim T As ArrayList = STLtoOBJ(True)
        FindOBJBodies(T)

        Return STL.Length
    End Function


#End Region

#End Region


End Class

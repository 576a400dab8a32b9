Option Compare Text
Imports System.Globalization, System.Threading
Imports System.Windows.Resources
Imports System.Net
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Imports InStep.eZstl
Imports Microsoft.Win32
Imports System.Math


Partial Public Class f
    Inherits System.Windows.Window

#Region "Variables definitions"
#Region "Point Cloud data"

#End Region

#Region "Vector Labels"

#End Region
    'App specific
    Private _titleUpdateTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Both timers are stopped only in TrialProcessExpired, and each stop is guarded by a Nothing
    ''' test, so expiry works even if a timer was never created.
    ''' </summary>
    Private _exitTimer As System.Windows.Threading.DispatcherTimer
    'non-application specific

#Region "Faceted Geometry"

#End Region


#End Region ' VARIABLES

#Region "Error Reporting"

    ''' <summary>
    ''' Starts an automatic asynchronous submission of the exception unless AppErrs is already busy.
    ''' It then builds the text shown to the user from the exception message, falling back to
    ''' ErrorMessage and then to "Unknown". If the user agrees to report, it either sends them to
    ''' the download page when a newer version is online, or composes Msg and opens the bug report
    ''' window through SendErrMessage. The outer empty Catch keeps any failure in this handler from
    ''' escaping to the caller.
    ''' </summary>
    Private Sub ErrorHandling(ByVal ErrorMessage As String, ByVal ModuleLoc As String, ByVal ErrorEx As Exception)
        ' Clearing the cursor first means the question box is not shown under a wait cursor left
        ' by the failed operation.
        Cursor = Nothing
        ' While an earlier submission is still running, this exception is not sent automatically,
        ' and only the user-driven path below can report it.
        If Not AppErrs.IsBusy Then
            AppErrs.ErrEx = ErrorEx
            AppErrs.SubmitCurrentErrAsync()
        End If

        Dim ErrText As String
        Try
            ' The message is read between switching to the user culture and back to the app
            ' culture. If anything here throws, control goes to the Catch and the second
            ' SetCulture call does not run.
            SetCulture(AppInfo.UsrCulture)
            If ErrorEx IsNot Nothing Then
                ErrText = ErrorEx.Message
            Else
                ErrText = "Unknown"
            End If
            SetCulture(AppInfo.AppCulture)
        Catch ex As Exception
            If ErrorMessage IsNot Nothing Then
                ErrText = ErrorMessage
            Else
                ErrText = "Unknown"
            End If
        End Try

        Try
            ' Only a Yes answer leads to a report window. On No, nothing is sent beyond the
            ' automatic submission above.
            If MsgBox(LANG.Translate("An unhandled error occurred", ":") & ErrText & vbCrLf & LANG.Translate("Ok to report", "?"), MsgBoxStyle.YesNo, "") = MsgBoxResult.Yes Then
                Try
                    Cursor = Cursors.Wait
                    Dim LatestVersion As Single
                    Dim UserName As String, PreviousMsg As String
                    Try
                        ' A failed version lookup counts as 0, so a network problem here does not
                        ' stop the report.
                        LatestVersion = GetLatestAppVersion()
                    Catch ex As Exception
                        LatestVersion = 0
                    End Try

                    ' Accepting the newer version leaves the method before Msg is changed or any
                    ' report window opens.
                    If LatestVersion > AppInfo.AppNum AndAlso MsgBox("There is a newer Version available online which may resolve the issue you are encountering. Would you like to try the newer Version before submitting a request?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Cursor = Nothing
                        GotoDownloadPage()
                        Exit Sub
                    End If

                    UserName = Environment.UserName.ToString
                    If Msg IsNot Nothing Then
                        PreviousMsg = Msg.ToString
                    Else
                        PreviousMsg = ""
                    End If
                    ' Msg keeps its previous value in braces, so repeated errors nest their
                    ' history. For example, a prior Msg "x" becomes "(user)build-Module:text{x}".
                    ' LoadAsciiSTL leaves the last line it read in Msg, so a parse failure there
                    ' carries that line into the report.
                    Msg = "(" & UserName & ")" & AppInfo.AppBuild & "-" & ModuleLoc & ":" & ErrorMessage & "{" & PreviousMsg & "}"

                    Try
                        ' SendErrMessage reads Msg, so it has to run after Msg is composed above.
                        SendErrMessage()
                        Cursor = Nothing
                    Catch ex As Exception
                        Cursor = Nothing
                        MsgBox(LANG.Translate("Error", ": ") & ex.Message, MsgBoxStyle.OkOnly)
                    End Try
                Catch ex As Exception
                    ' When building the report itself fails, a compact key=value record is sent
                    ' through AppErrs.SubmitErr with NA placeholders. The user is then shown the
                    ' original ErrorMessage rather than the new exception.
                    AppErrs.SubmitErr("fn=ErrHandle&fp=0&feats=NA&ver=" & AppInfo.AppBuild.Replace(" ", "") & "&email=NA&hash=" & UsrInfo.GetCurrentUserHash() & "&msg=" & AppErrs.UserStepName(ex.Message) & "&steps=NA")
                    Cursor = Nothing
                    MsgBox(LANG.Translate("Error", ":") & vbCrLf & ErrorMessage, MsgBoxStyle.OkOnly)
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fills a windowBugReport owned by this window with the loaded file, the current status text
    ''' and Msg, followed by the external CFG file's text under a "### CFG" header, then shows it
    ''' modally. A failed CFG read appends a marker instead of aborting. Msg.ToString is called
    ''' directly, so Msg must not be Nothing here.
    ''' </summary>
    Private Sub SendErrMessage()
        Dim BugReport As New windowBugReport(LANG)
        BugReport.Owner = Me
        BugReport._sourceFile = LoadedFile
        BugReport._status = StatusWindow.Text
        Dim BugData As String = Msg.ToString
        Try
            BugData = BugData & vbCrLf & "### CFG" & Format(CDbl(0.1F), ".#") & " ###" & vbCrLf & My.Computer.FileSystem.ReadAllText(CFG.ExternalFile)
        Catch ex As Exception
            BugData &= "-- CFG Read Error --"
        End Try
        BugReport._bugData = BugData
        BugReport.ShowDialog()
    End Sub

    ''' <summary>
    ''' Always encodes as UTF-8, so a non-ASCII character such as "é" becomes two bytes.
    ''' </summary>
    Public Shared Function StrToByteArray(ByVal str As String) As Byte()
        Dim Encoding As New System.Text.UTF8Encoding()
        Return Encoding.GetBytes(str)
    End Function

    ''' <summary>
    ''' Uploads Data as a single .log file over FTP STOR with SSL enabled, using credentials from
    ''' the user settings. The name is "ERR" plus fourteen digits of UTC time: four for the year and
    ''' two each for month, day, hour, minute and second. Two uploads in the same second therefore
    ''' get the same name.
    ''' </summary>
    Private Sub SendErr(ByVal Data() As Byte)
        Dim Zone As TimeZone = TimeZone.CurrentTimeZone
        Dim LocalTime As Date = Date.Now
        Dim UtcTime As Date = Zone.ToUniversalTime(LocalTime)
        Dim FileName As String = UtcTime.ToString
        Dim Server As String = "ftp://reports.example"

        FileName = Format(UtcTime.Year, "0000")
        FileName &= Format(UtcTime.Month, "00")
        FileName &= Format(UtcTime.Day, "00")
        FileName &= Format(UtcTime.Hour, "00")
        FileName &= Format(UtcTime.Minute, "00")
        FileName &= Format(UtcTime.Second, "00")
        FileName = "ERR" & FileName

        Dim Request As FtpWebRequest = CType(WebRequest.Create(Server & "/" & FileName & ".log"), FtpWebRequest)
        ' The login comes from the user's settings, not from the program file.
        Request.Credentials = New NetworkCredential(My.Settings.ErrFtpUser, My.Settings.ErrFtpPassword)
        Request.Method = "STOR"
        Request.EnableSsl = True

        ' The stream is closed in Finally, so it is released even when Write throws.
        Dim RequestStream As Stream = Request.GetRequestStream()
        Try
            RequestStream.Write(Data, 0, Data.Length)
        Finally
            RequestStream.Close()
            RequestStream.Dispose()
        End Try
    End Sub

#End Region

#Region "I/O"

    ''' <summary>
    ''' Does nothing until AppSettings.isTimeExpired is True. It then stops both timers so neither
    ''' fires again while the modal message box is open, reports the expiry in the status line, and
    ''' closes the window.
    ''' </summary>
    Private Sub TrialProcessExpired()
        'Wait until session time runs out.. then close
        If AppSettings.isTimeExpired = False Then Exit Sub
        If _exitTimer IsNot Nothing Then _exitTimer.Stop()
        If _titleUpdateTimer IsNot Nothing Then _titleUpdateTimer.Stop()

        StatusUpdate(LANG.Translate("Trial Session-Time Expired", ""), False)
        MsgBox(AppLang.Trans("The application will now shut down", "."), MsgBoxStyle.Critical, AppLang.Trans("Session time has expired"))
        Close()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Scans the lines by keyword rather than by file structure. A NORMAL line sets all three
    ''' normals of the current facet, each VERTEX line fills the next corner, and the third corner
    ''' completes the facet and starts a fresh one. Color lines cycle through three per-vertex
    ''' colors, and a copy of them goes into each completed facet. After conversion of units,
    ''' tolerancing, conversion to OBJ and body detection, it returns the number of facets read.
    ''' </summary>
    Private Function LoadAsciiSTL(ByRef Data() As String, ByVal Name As String) As Integer
        Dim line As String
        Dim PointCounter As Integer, ColorCounter As Integer, i As Integer
        Dim FacetColor As Color = Color.FromArgb(255, 240, 240, 240)

        ' STL is replaced wholesale by Facets.ToArray at the end. Msg is cleared so that during
        ' the loop it holds only the line currently being parsed.
        STL = New STLData(0) {}
        Msg = Nothing

        Dim Facets As New List(Of STLData)
        Dim Facet As New STLData
        Dim VertexColors(2) As Color
        Dim Groups As ArrayList

        For i = 0 To Data.Length - 1
            line = Data(i)
            Msg = line

            ' Keywords are matched anywhere in the upper-cased line, and the branches are tested
            ' in this order. A line containing both NORMAL and VERTEX therefore counts as a
            ' normal, and lines such as "endfacet" fall through untouched.
            If line.ToUpper.Contains("NORMAL") Then
                Dim FacetNormal As Vector3D = CType(GroupedValues(line), Vector3D)
                Facet.Normal = New Vector3D() {FacetNormal, FacetNormal, FacetNormal}

            ElseIf line.ToUpper.Contains("VERTEX") Then
                Facet.P(PointCounter) = GroupedValues(line)
                PointCounter += 1
                ' On the third VERTEX line PointCounter reaches 3, the facet is stored and the
                ' counter returns to 0. One or two vertices left over at the end of the data never
                ' form a facet and are dropped.
                If PointCounter > 2 Then
                    ' The clone gives each facet its own color array; otherwise later color lines
                    ' would change facets already stored.
                    Facet.Color = CType(VertexColors.Clone(), Color())
                    Facets.Add(Facet)
                    Facet = New STLData
                    PointCounter = 0
                End If

            ElseIf line.ToUpper.Contains("COLO") Then
                ' CByte throws for values outside 0 to 255, as does a line that will not parse. In
                ' either case FacetColor keeps its previous value (light gray 240,240,240 at the
                ' start), and that value is still written into the next slot.
                Try
                    Dim ColorValues As Point3D = GroupedValues(line)
                    FacetColor = Color.FromRgb(CByte(ColorValues.X), CByte(ColorValues.Y), CByte(ColorValues.Z))
                Catch ex As Exception
                End Try

                VertexColors(ColorCounter) = FacetColor
                ColorCounter += 1
                ' The color slot cycles 0, 1, 2, 0 on its own counter, independent of
                ' PointCounter, so colors line up with corners only if they appear in step with
                ' the vertices.
                If ColorCounter > 2 Then
                    ColorCounter = 0
                End If
            End If
        Next i

        STL = Facets.ToArray

        _SurfaceMeshLoaded = True
        _FacetsConsolidated = False

        AppInfo.CurrentTitleBase = AppInfo.AppName & "   - " & Name & ".stl"
        Title = AppInfo.CurrentTitleBase

        ' The count is taken before ModifyUnits and the later steps run, so the return value is
        ' the number of facets parsed.
        Dim FacetCount As Integer = STL.Length
        ModifyUnits(CFG.STLImportUnit, CFG.WorkUnits, MeshSource.STL)
        ApplyTolerancing()
        Groups = STLtoOBJ(True)
        FindOBJBodies(Groups)
        Return FacetCount
    End Function

    ''' <summary>
    ''' Expects the binary layout: an 80-byte header, a 4-byte facet count at bytes 80 to 83, then
    ''' 50-byte records. It returns the facet count on success. It returns -1 for data under 84
    ''' bytes or with no facets, -2 for more than 10,000,000 facets unless NoMaxBinSTL is set, and
    ''' -3 when the user declines a header mismatch.
    ''' </summary>
    Private Function LoadBinSTL(ByRef Data() As Byte, ByVal Name As String) As Integer
        Dim FacetColor As Color
        Dim FacetIndex As Integer
        Dim Result As Integer, i As Integer, j As Integer
        Dim HeaderText As String = ""
        Dim ColorPos As Integer = 0

        ' Min keeps the header read inside data shorter than 80 bytes.
        For i = 0 To Min(79, Data.Length - 1)
            HeaderText &= Chr(Data(i))
        Next i
        ' InStr is 1-based and returns 0 when the text is missing. If "COLOR=" starts at position
        ' 5, Mid reads R, G, B, A from header characters 11 through 14. A header that ends before
        ' those characters makes Mid return "" and Asc throw, which gives Beige.
        ColorPos = InStr(HeaderText.ToUpper, "COLOR=", CompareMethod.Text)

        Dim Bytes() As Byte
        Dim FacetTotal As Integer
        Dim NoMaxSize As Boolean
        Dim LastByte As Integer
        Dim FacetNormal() As Single, Vertex1() As Single, Vertex2() As Single, Vertex3() As Single
        Dim AttributeBits As BitArray
        Dim Groups As ArrayList

        Try
            If ColorPos > 0 Then
                FacetColor.R = CByte(Asc(Mid(HeaderText, ColorPos + 6, 1)))
                FacetColor.G = CByte(Asc(Mid(HeaderText, ColorPos + 7, 1)))
                FacetColor.B = CByte(Asc(Mid(HeaderText, ColorPos + 8, 1)))
                FacetColor.A = CByte(Asc(Mid(HeaderText, ColorPos + 9, 1)))
            Else
                FacetColor = Colors.Coral
            End If
        Catch ex As Exception
            FacetColor = Colors.Beige
        End Try

        ' 84 bytes is the smallest well-formed file: the header plus the count, with no facets.
        If Data.Length < 84 Then
            Result = -1
        Else
            ReDim Bytes(3)
            Bytes(0) = Data(80)
            Bytes(1) = Data(81)
            Bytes(2) = Data(82)
            Bytes(3) = Data(83)
            FacetTotal = IntFromChars(Bytes)

            NoMaxSize = False
            If INI IsNot Nothing Then
                If Not INI.TryGet("NoMaxBinSTL", NoMaxSize) Then
                    NoMaxSize = False
                End If
            Else
                NoMaxSize = False
            End If

            ' The limit applies whenever INI is missing, the key is absent, or the key is False.
            If FacetTotal > 10000000 AndAlso Not NoMaxSize Then
                Result = -2
            Else
                ' Long avoids Integer overflow for large counts. For 100 facets the last byte is
                ' 100*50+83 = 5083, the final byte of the record that starts at 5034.
                Dim ExpectedLastByte As Long = CLng(FacetTotal) * 50 + 83
                ' A negative count, or a count needing more bytes than the data holds, leads to
                ' the user being asked whether to load anyway.
                If FacetTotal < 0 OrElse ExpectedLastByte > Data.Length - 1 Then
                    If MsgBox(LANG.Translate("STL file header has incorrect information. Attempt to load file anyway? Errors may occur", "."), MsgBoxStyle.YesNo, LANG.Translate("Incorrect STL Format")) = MsgBoxResult.No Then
                        StatusUpdate(LANG.Translate("User aborted import"), True)
                        Return -3
                    End If
                    LastByte = Data.Length - 1
                    ' The facet count is derived from the data length instead of the header. For a
                    ' length of 5100, LastByte is 5099, (5099-83)\50-1 = 99 gives 100 facets, and
                    ' LastByte is reset to 5083, so the 16 trailing bytes are ignored.
                    ReDim STL((LastByte - 83) \ 50 - 1)
                    LastByte = STL.Length * 50 + 83
                Else
                    LastByte = CInt(ExpectedLastByte)
                    ReDim STL(FacetTotal - 1)
                End If

                ReDim FacetNormal(2)
                ReDim Vertex1(2)
                ReDim Vertex2(2)
                ReDim Vertex3(2)

                Try
                    ' i visits record starts 84, 134, and so on. The last start is at most
                    ' LastByte-49, and on exit i is one step past it.
                    For i = 84 To LastByte Step 50
                        For j = 0 To 2
                            Bytes(0) = Data(i + j * 4)
                            Bytes(1) = Data(i + 1 + j * 4)
                            Bytes(2) = Data(i + 2 + j * 4)
                            Bytes(3) = Data(i + 3 + j * 4)
                            ' Within a record, the normal is at offsets 0 to 11, the three
                            ' vertices at 12 to 23, 24 to 35 and 36 to 47, and the attribute at 48
                            ' to 49, four bytes per value.
                            FacetNormal(j) = ConvertHexToSingle(Bytes)
                        Next j

                        For j = 0 To 2
                            Bytes(0) = Data(i + j * 4 + 12)
                            Bytes(1) = Data(i + 13 + j * 4)
                            Bytes(2) = Data(i + 14 + j * 4)
                            Bytes(3) = Data(i + 15 + j * 4)
                            Vertex1(j) = ConvertHexToSingle(Bytes)
                        Next j

                        For j = 0 To 2
                            Bytes(0) = Data(i + j * 4 + 24)
                            Bytes(1) = Data(i + 25 + j * 4)
                            Bytes(2) = Data(i + 26 + j * 4)
                            Bytes(3) = Data(i + 27 + j * 4)
                            Vertex2(j) = ConvertHexToSingle(Bytes)
                        Next j

                        For j = 0 To 2
                            Bytes(0) = Data(i + j * 4 + 36)
                            Bytes(1) = Data(i + 37 + j * 4)
                            Bytes(2) = Data(i + 38 + j * 4)
                            Bytes(3) = Data(i + 39 + j * 4)
                            Vertex3(j) = ConvertHexToSingle(Bytes)
                        Next j

                        Bytes(0) = Data(i + 48)
                        Bytes(1) = Data(i + 49)
                        Bytes(2) = 0
                        Bytes(3) = 0
                        ' The two attribute bytes are padded to 32 bits, and BitArray bit 0 is the
                        ' lowest bit of the first byte. Bit 15 flags a color, and bits 10 to 14, 5
                        ' to 9 and 0 to 4 give R, G and B. FacetColor is not reset per facet, so a
                        ' flagged color carries on to later unflagged facets.
                        AttributeBits = New BitArray(Bytes)
                        If AttributeBits(15) Then
                            FacetColor.R = ByteFrom4Bits(New Boolean() {AttributeBits(10), AttributeBits(11), AttributeBits(12), AttributeBits(13), AttributeBits(14)})
                            FacetColor.G = ByteFrom4Bits(New Boolean() {AttributeBits(5), AttributeBits(6), AttributeBits(7), AttributeBits(8), AttributeBits(9)})
                            FacetColor.B = ByteFrom4Bits(New Boolean() {AttributeBits(0), AttributeBits(1), AttributeBits(2), AttributeBits(3), AttributeBits(4)})
                        End If

                        ' The single facet normal and color are repeated for all three corners.
                        STL(FacetIndex) = New STLData
                        STL(FacetIndex).P(0) = New Point3D(Vertex1(0), Vertex1(1), Vertex1(2))
                        STL(FacetIndex).P(1) = New Point3D(Vertex2(0), Vertex2(1), Vertex2(2))
                        STL(FacetIndex).P(2) = New Point3D(Vertex3(0), Vertex3(1), Vertex3(2))
                        STL(FacetIndex).Normal(0) = New Vector3D(FacetNormal(0), FacetNormal(1), FacetNormal(2))
                        STL(FacetIndex).Normal(1) = New Vector3D(FacetNormal(0), FacetNormal(1), FacetNormal(2))
                        STL(FacetIndex).Normal(2) = New Vector3D(FacetNormal(0), FacetNormal(1), FacetNormal(2))
                        STL(FacetIndex).Color(0) = FacetColor
                        STL(FacetIndex).Color(1) = FacetColor
                        STL(FacetIndex).Color(2) = FacetColor
                        FacetIndex += 1
                    Next i
                Catch ex As Exception
                    Throw ex
                End Try

                ' For a matching header with 100 facets, i ends at 5084 against an expected 5083,
                ' which is inside the ±5 window. A header count that disagrees with the data
                ' length falls outside the window and triggers the warning.
                If i > ExpectedLastByte + 5 OrElse i < ExpectedLastByte - 5 Then
                    StatusUpdate(LANG.Translate("File appears to contain invalid data", "...") & vbCrLf & LANG.Translate("Going to attempt to load. If issues arise and file is valid, please report", "."), True)
                End If

                StatusUpdate(LANG.Translate("Loaded", " ") & CStr(STL.Length) & " " & LANG.Translate("Facets"), True)

                If STL.Length < 1 Then
                    Result = -1
                Else
                    _SurfaceMeshLoaded = True
                    _FacetsConsolidated = False

                    AppInfo.CurrentTitleBase = AppInfo.AppName & "   - " & Name & ".stl"
                    Title = AppInfo.CurrentTitleBase

                    ModifyUnits(CFG.STLImportUnit, CFG.WorkUnits, MeshSource.STL)
                    ApplyTolerancing()
                    Groups = STLtoOBJ(True)
                    FindOBJBodies(Groups)
                    Result = STL.Length
                End If
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Reads "v " lines into OBJ.Vertex and "f " lines into the facets of a single body, growing
    ''' each array by 100000 slots when it fills and trimming both to the used counts at the end. If
    ''' the first pass yields no faces or no vertices, it calls itself once with UsedirectParse True
    ''' to rebuild OBJ with the second parser. Afterwards it remaps negative indices, splits quads,
    ''' optionally removes duplicates, converts units and finds bodies.
    ''' </summary>
    Private Sub LoadOBJ(ByRef Data() As String, ByVal Name As String, Optional ByVal UsedirectParse As Boolean = False)
        Dim tmp() As String, tmp2() As String, i As Integer, j As Integer
        Dim Sep() As Char = {" "}, Sep2() As Char = {"/"}, line As String

        OBJ = New OBJBody
        OBJ.Body(0) = New OBJFacet(100000)
        ReDim OBJ.Vertex(100000)
        Dim VColor As Color = Colors.Coral


        Dim IsCommaDecimalformatUsed As Boolean

        ' Formatting 0.1 reveals the current culture's decimal separator. The result decides which
        ' separator replacement is applied before CDbl, which converts using the current culture.
        If Format(0.1F, "0.0") = "0.1" Then
            IsCommaDecimalformatUsed = True
        Else IsCommaDecimalformatUsed = False

        End If

        Dim VCounter As Integer = 0, FCounter As Integer = 0



        If Not UsedirectParse Then ' normal parsing

            For Each line In Data

                ' Only the first two characters are compared, so "vn" and "vt" lines do not match,
                ' because their second character is not a space.
                If Mid(line.ToUpper(), 1, 2) = "V " Then
                    tmp = line.Split(Sep, StringSplitOptions.RemoveEmptyEntries)
                    ' A vertex line with fewer than three coordinates is skipped without being
                    ' counted, which shifts the indices of every later vertex.
                    If tmp.Length >= 4 Then 'Make sure correct values were returned


                        If IsCommaDecimalformatUsed = True Then

                            OBJ.Vertex(VCounter) = New Point3D(CDbl(tmp(1).Replace(",", ".")), CDbl(tmp(2).Replace(",", ".")), CDbl(tmp(3).Replace(",", ".")))
                        Else

                            OBJ.Vertex(VCounter) = New Point3D(CDbl(tmp(1).Replace(".", ",")), CDbl(tmp(2).Replace(".", ",")), CDbl(tmp(3).Replace(".", ",")))

                        End If


                        VCounter += 1
                        ' The array grows as soon as VCounter reaches the last index, so a free
                        ' slot always remains for the next vertex.
                        If OBJ.Vertex.Length - 1 <= VCounter Then 'extend storagespace
                            ReDim Preserve OBJ.Vertex(OBJ.Vertex.Length + 100000)
                        End If
                    End If


                ElseIf Mid(line.ToUpper(), 1, 2) = "F " Then
                    tmp = line.Split(Sep, StringSplitOptions.RemoveEmptyEntries)
                    ' Tokens include the leading "f", so the argument is one less than the number
                    ' of index tokens, and the loop below writes Vertices(0) through
                    ' Vertices(tmp.Length-2).
                    OBJ.Body(0).Facet(FCounter) = New FacetGroup(tmp.Length - 2)
                    For i = 1 To tmp.Length - 1
                        tmp2 = tmp(i).Split(Sep2)
                        ' Only the part before the first slash of "v/vt/vn" is used. Positive
                        ' indices are 1-based, so 5 becomes 4. Negative ones count back from the
                        ' vertices read so far, so -1 with VCounter 10 becomes 9, the last vertex
                        ' read.
                        Dim vIdx As Integer = CInt(tmp2(0))
                        OBJ.Body(0).Facet(FCounter).Vertices(i - 1) = If(vIdx < 0, VCounter + vIdx, vIdx - 1)
                    Next i
                    FCounter += 1
                    If tmp.Length > 5 Then FCounter = FCounter

                    If OBJ.Body(0).Facet.Length - 1 <= FCounter Then 'extend storagespace
                        ReDim Preserve OBJ.Body(0).Facet(OBJ.Body(0).Facet.Length + 100000)
                    End If

                End If
            Next

        Else
            'faster but not as accurate Parsing
            Dim pointparse As Point3D
            For Each line In Data

                If Mid(line.ToUpper(), 1, 2) = "V " Then
                    ' Turns "v 1.5 2 3" into "1.5,2,3" for Point3D.Parse. Repeated spaces produce
                    ' empty fields, which makes Parse throw; the user is told and the exception is
                    ' rethrown.
                    line = line.Replace(",", ".")
                    line = line.Replace(";", ",") 'Precise Format
                    line = line.Replace(" ", ",") 'Standart Format-Space bar is Separator

                    line = Mid(line, 3)
                    Try
                        OBJ.Vertex(VCounter) = pointparse.Parse(line)
                    Catch ex As Exception

                        MsgBox(LANG.Translate("Vertex Data is corrupt", ".") & LANG.Translate("Please check source file for issues", "."), MsgBoxStyle.Critical, LANG.Translate("Error in file"))
                        Throw ex

                    End Try

                    VCounter += 1
                    If OBJ.Vertex.Length - 1 <= VCounter Then 'extend storagespace
                        ReDim Preserve OBJ.Vertex(OBJ.Vertex.Length + 100000)
                    End If


                ElseIf Mid(line.ToUpper(), 1, 2) = "F " Then
                    tmp = line.Split(Sep, StringSplitOptions.RemoveEmptyEntries)
                    OBJ.Body(0).Facet(FCounter) = New FacetGroup(tmp.Length - 2)
                    line = Mid(line, 3)

                    For i = 1 To tmp.Length - 1
                        tmp2 = tmp(i).Split(Sep2)
                        ' Integer.Parse here, unlike CInt in the first parser, rejects fractional
                        ' text instead of rounding it.
                        Dim vIdx As Integer = Integer.Parse(tmp2(0))
                        OBJ.Body(0).Facet(FCounter).Vertices(i - 1) = If(vIdx < 0, VCounter + vIdx, vIdx - 1)

                    Next i
                    FCounter += 1
                    If tmp.Length > 5 Then FCounter = FCounter

                    If OBJ.Body(0).Facet.Length - 1 <= FCounter Then 'extend storagespace
                        ReDim Preserve OBJ.Body(0).Facet(OBJ.Body(0).Facet.Length + 100000)
                    End If

                End If
            Next
        End If


        'reduce size to used size:
        ReDim OBJ.Color(VCounter - 1)
        ' Every vertex gets the same Coral color, since OBJ color data is not read.
        For i = 0 To VCounter - 1
            OBJ.Color(i) = VColor
        Next

        ' With no faces the bound is -1, which gives an empty array, and the length test below
        ' relies on that.
        ReDim Preserve OBJ.Body(0).Facet(FCounter - 1)
        ReDim Preserve OBJ.Vertex(VCounter - 1)

        If OBJ.Body(0).Facet.Length = 0 OrElse OBJ.Vertex.Length = 0 Then
            If UsedirectParse = False Then
                ' The retry rebuilds OBJ and, when it finds data, runs all the post-processing
                ' itself, so this call exits after reporting. If the retry also finds nothing, it
                ' returns early and this call continues with the checks below.
                LoadOBJ(Data, Name, True)

                StatusUpdate(LANG.Translate("Loaded", " ") & OBJ.Vertex.Length.ToString & " " & LANG.Translate("Vertices and", " ") & OBJ.Body(0).Facet.Length.ToString & " " & LANG.Translate("Faces through alt. importer"), True)
                If OBJ.Body(0).Facet.Length > 0 AndAlso OBJ.Vertex.Length > 0 Then Exit Sub
            Else
                Exit Sub
            End If
        Else StatusUpdate(LANG.Translate("Loaded", " ") & OBJ.Vertex.Length.ToString & " " & LANG.Translate("Vertices and", " ") & OBJ.Body(0).Facet.Length.ToString & " " & LANG.Translate("Faces"), True)
        End If

        ' Only on the first pass may missing faces be generated with the user's consent; missing
        ' vertices always end the import.
        If UsedirectParse = False Then
            If OBJ.Body(0).Facet.Length = 0 Then
                If MsgBox(LANG.Translate("Attempt to Autogenerate", "?") & " " & LANG.Translate("Issues may arise", "."), MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    StatusUpdate(LANG.Translate("File does not contain Face data. Terminating Import", "."), True)
                    Exit Sub
                Else
                    Generate123OBJFacets()
                End If

            End If

            If OBJ.Vertex.Length = 0 Then
                StatusUpdate(LANG.Translate("File does not contain Vertex data. Terminating Import", "."), True)
                Exit Sub
            End If

        End If


        _SurfaceMeshLoaded = True

        ' The shift uses the final vertex count rather than the count at the point each face was
        ' read.
        Dim VertNum As Integer = OBJ.Vertex.Length 'Hypotetically to translate negative vertex entry values

        'All Negative entries to positive
        For i = 0 To OBJ.Body(0).Facet.Length - 1
            With OBJ.Body(0).Facet(i)
                For j = 0 To .Vertices.Length - 1
                    If .Vertices(j) < 0 Then .Vertices(j) = VertNum + .Vertices(j) + 1
                Next j
            End With
        Next i

        _SurfaceMeshLoaded = True
        _FacetsConsolidated = False

        AppInfo.CurrentTitleBase = AppInfo.AppName & "   - " & Name & ".obj"
        Title = AppInfo.CurrentTitleBase
        ' Quads are split before duplicate removal and unit conversion. Under Option Compare Text
        ' the <> test ignores case, so "NO" also skips both cleanups.
        QuadOBJtoTris()
        If CFG.CheckOverlaps <> "no" Then RemoveDuplicateOBJVertices()

        ModifyUnits(CFG.OBJImportUnit, CFG.WorkUnits, MeshSource.OBJ)
        If CFG.CheckOverlaps <> "no" Then RemoveMultiFacets()

        ' Unlike the STL loaders, which pass the groups from STLtoOBJ, this passes Nothing.
        FindOBJBodies(Nothing)

    End Sub


#End Region

End Class

' Debug and timing tools for the main window: menu handlers benchmark sorting, rounding,
' membership searches and power functions with Stopwatch and report the times in message boxes or
' a temporary text file. Other routines work on the shared geometry arrays (Bodies, Edges,
' Vertices, STL): they snap vertex coordinates to a grid, dump a byte file as array source text,
' and write the first body as mesh markup. The advanced fixer launch reads that geometry together
' with the cached issue list _geomIssues, shows a modal window, and rebuilds the loaded data from
' its output in a fixed order. Option Compare Text makes string comparisons here case-insensitive.
Option Compare Text
Option Strict Off

Imports System.Windows.Media.Media3D
Imports System.Windows.Input
Imports System.ComponentModel

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Cached issue lists passed to the advanced fixer window; LaunchFixer_V2 replaces it only
    ''' while _geomIssuesNeedsUpdating is set and a search returns results, and otherwise it keeps
    ''' its value between launches.
    ''' </summary>
    Private _geomIssues() As IntegerArrayList

    Private Sub ClearErrors()
        ' Resets the accumulated file I/O error text to an empty string.
        _fileIOerrors = ""
    End Sub

    ''' <summary>
    ''' Changes only Opacity, so a hidden window stays open and keeps its layout and size while
    ''' invisible.
    ''' </summary>
    Private Sub HideGUI(ByVal Hidden As Boolean)
        If Hidden Then
            Me.Opacity = 0
        Else
            Me.Opacity = 1
        End If
    End Sub

    Private Sub RoundVerticesToValue(ByVal RoundValue As Double)
        'Round vertices to the nearest multiple of RoundValue
        'Attempting to clear rounding errors

        If Vertices Is Nothing Then Exit Sub
        ' With a zero step the division below would give infinity or NaN, which CLng cannot
        ' convert.
        If RoundValue = 0 Then Exit Sub '<----------------------- EXIT CONDITION
        ' A negative step would snap to the same multiples, so the sign is dropped and only the
        ' magnitude is used.
        RoundValue = Math.Abs(RoundValue)

        Dim i As Integer
        Dim x As Double
        Dim y As Double
        Dim z As Double

        For i = 0 To Vertices.Length - 1
            With Vertices(i).Location
                x = .X
                y = .Y
                z = .Z
            End With

            ' CLng rounds halves to even: with step 0.5, x = 1.3 gives 2.6 -> 3 -> 1.5, while x =
            ' 1.25 gives 2.5 -> 2 -> 1.0. A ratio beyond the Long range throws an overflow error.
            x = CLng(x / RoundValue) * RoundValue
            y = CLng(y / RoundValue) * RoundValue
            z = CLng(z / RoundValue) * RoundValue

            ' The whole point is assigned back rather than editing X, Y and Z on Location one by
            ' one.
            Vertices(i).Location = New Point3D(x, y, z)
        Next
    End Sub

    Private Sub TestSortAlgs() Handles TestIndexSort.Click
        'TESTING CODE--> Test Sort Algs
        'Tests depend upon the type of data loaded. Needs to be revisited at a later date, but has utility for now.

        Dim SortSize As Integer = CInt(InputBox("Size of Integer to sort (1eX):", "Define Test Size", "1E6"))
        Dim DataFormat As MsgBoxResult = MsgBox("Randomize Data? (Yes/No=Ordered/Cancel=Reversely Ordered)", MsgBoxStyle.YesNoCancel, "Data Format")
        Dim NumProc As Integer = CInt(InputBox("Processors for parallel run:", "Parallel Configuation", "1"))
        Dim NumLoopTimes As Integer = CInt(InputBox("Number of times to run loops:", "Multiple iteration averaging", "1"))
        ' The size is an upper bound, so the default "1E6" (parsed as 1,000,000) gives arrays of
        ' 1,000,001 elements.
        Dim dataArray() As Integer = New Integer(SortSize) {}
        Dim standardArray() As Integer = New Integer(SortSize) {}
        Dim parallelArray() As Integer = New Integer(SortSize) {}
        Dim dataSource As IndexSort
        Dim i, j As Integer
        Dim t1, t2, t3, t4, t5, t6 As New Stopwatch()
        Dim ts1, ts2, ts3 As Long

        'Fill Dataset
        If DataFormat = MsgBoxResult.Yes Then
            'Random Dataset
            Dim MaxRangeMultiplier As Integer = CInt(InputBox("Max Multiplier:", "Maximum Range multiplier for random number", "10"))
            Dim randomGen As New Random()
            For i = 0 To dataArray.Length - 1
                ' The upper limit is exclusive and is computed as an Integer, so for example 1E6
                ' with multiplier 10 draws values from 0 to 9,999,999.
                dataArray(i) = randomGen.[Next](0, SortSize * MaxRangeMultiplier)
            Next
        ElseIf DataFormat = MsgBoxResult.No Then
            'Ordered dataset
            For i = 0 To dataArray.Length - 1
                dataArray(i) = i
            Next
        ElseIf DataFormat = MsgBoxResult.Cancel Then
            'Reversed Dataset
            For i = dataArray.Length - 1 To 0 Step -1
                ' Index 0 receives Length-1 and the last index receives 0, giving a strictly
                ' descending array.
                dataArray(i) = dataArray.Length - 1 - i
            Next
        End If

        'Clone Dataset to appropriate arrays
        standardArray = DirectCast(dataArray.Clone(), Integer())
        ' The clones give each algorithm the same starting data. Array.Sort below sorts dataArray
        ' in place, so every pass after the first receives input that is already sorted.
        parallelArray = DirectCast(dataArray.Clone(), Integer())

        t4.Start()

        For j = 0 To NumLoopTimes - 1
            t1.Restart()
            Array.Sort(Of Integer)(dataArray)
            t1.Stop()
            ' Each pass adds its milliseconds to ts1, and the integer division after the loop
            ' turns the sum into a truncated average; a loop count of zero makes that division
            ' throw.
            ts1 += t1.ElapsedMilliseconds
        Next
        t4.Stop()
        ts1 = ts1 \ NumLoopTimes

        t5.Start()
        For j = 0 To NumLoopTimes - 1
            dataSource = New IndexSort(standardArray)
            t2.Restart()
            ' standardArray is replaced by the sorted result, so the next pass builds its
            ' IndexSort from that output.
            standardArray = dataSource.IndexedSort
            t2.Stop()
            ts2 += t2.ElapsedMilliseconds
        Next
        t5.Stop()
        ts2 = ts2 \ NumLoopTimes

        dataSource = New IndexSort(parallelArray)

        If NumLoopTimes = 1 Then
            ' The "#E00" format writes the size in exponent form, for example 1000000 as "1E06".
            MsgBox("Size:" & SortSize.ToString("#E00") & vbCrLf & _
                                       "Quicksort: " & ts1 & vbCrLf & _
                                       "IndexSort: " & ts2 & vbCrLf & _
                                       "Parallel IndexSort: " & ts3)
        Else
            MsgBox("Size:" & SortSize.ToString("#E00") & vbCrLf & _
                                       "Quicksort: " & ts1 & vbCrLf & _
                                       "IndexSort: " & ts2 & vbCrLf & _
                                       "Parallel IndexSort: " & ts3 & vbCrLf & vbCrLf & _
                                       "Loop Times (" & NumLoopTimes.ToString & vbCrLf & _
                                       "Quick " & t4.ElapsedMilliseconds & vbCrLf & _
                                       "Index: " & t5.ElapsedMilliseconds & vbCrLf & _
                                       "Par Index: " & t6.ElapsedMilliseconds)
        End If

        dataArray = Nothing
    End Sub

    Private Sub PI_Test() Handles Tools_PITest.Click
        'coded from, but modifed using PI formula

        Dim i, loopMax As Integer
        loopMax = 100
        Dim piEstimate As New Decimal(0)

        For i = 0 To loopMax - 1
            ' Each term is computed in Double before CDec, so the sum has Double precision per
            ' term. Once 16^i passes about 1E28, a term converts to zero in Decimal, so roughly
            ' the first two dozen passes fix the result.
            piEstimate += CDec(1 / 16 ^ i * (4 / (8 * i + 1) - 2 / (8 * i + 4) - 1 / (8 * i + 5) - 1 / (8 * i + 6)))
        Next
        MsgBox(piEstimate.ToString)
    End Sub

    Private Sub RoundingComparison() Handles TestRoundingTime.Click
        'Testing round function time for a very large array 

        Dim values(1000000) As Double
        Dim i As Integer
        Dim t1, t2 As New Stopwatch
        Dim myRandomGen As New Random()
        For i = 0 To values.Length - 1
            ' Dividing by the Single literal makes the quotient a Single before it widens to
            ' Double. The values run from 0 to about 2147.48 with Single precision.
            values(i) = myRandomGen.Next(0, 21474836) / 10000.0F
        Next

        Dim values1(values.Length - 1) As Double
        t1.Start()
        For i = 0 To values.Length - 1
            ' Math.Round with no mode rounds midpoints to even, whereas the string method below
            ' truncates past the sixth decimal.
            values1(i) = Math.Round(values(i), 6)
        Next
        t1.Stop()

        Dim values2(values.Length - 1) As Double
        t2.Start()
        Dim sngDb As String
        For i = 0 To values.Length - 1
            sngDb = Format(values(i), "0.0000000000000000E0000")
            ' Example: 1234.5678 formats to "1.2345678000000000E0003". The first 8 characters keep
            ' one digit, the point and six decimals, truncated rather than rounded. The exponent
            ' is read from the 20th character on, giving 1234.567.
            values2(i) = Double.Parse(Mid(sngDb, 1, 8) & "E" & Mid(sngDb, 20))
        Next
        t2.Stop()

        MsgBox("Math Library rounding: " & t1.Elapsed.ToString & vbCrLf & _
               "String Rounding: " & t2.Elapsed.ToString)
    End Sub

    Private Sub ContainsTest() Handles ContainsTimeTest.Click
        'Testing comparison of contains function
        'In low sample size, the contains check was faster, but massively slower with large sample

        Dim values(1000000) As Integer
        Dim compoundList(1000) As Integer
        Dim i As Integer
        Dim j As Integer

        Dim t1, t2 As New Stopwatch
        Dim myRandomGen As New Random()
        For i = 0 To values.Length - 1
            ' Search values come from a range ten times wider than the targets below, so many
            ' targets are not found and the scan covers the whole array.
            values(i) = myRandomGen.[Next](0, 214748365)
        Next
        For i = 0 To compoundList.Length - 1
            compoundList(i) = myRandomGen.[Next](0, 21474836)
        Next

        'Used Contains
        t1.Start()
        For i = 0 To compoundList.Length - 1
            ' The result is discarded; only the time of the LINQ Contains scan over the 1,000,001
            ' values is measured.
            values.Contains(compoundList(i))
        Next
        t1.Stop()

        'Used in-loop check
        t2.Start()
        For i = 0 To compoundList.Length - 1
            ' The manual scan stops at the first match, so a hit costs up to its index and a miss
            ' costs the full array.
            For j = 0 To values.Length - 1
                If values(j) = compoundList(i) Then
                    Exit For
                End If
            Next
        Next
        t2.Stop()

        MsgBox("Contains Check: " & t1.Elapsed.ToString & vbCrLf & _
               "For-Loop Check: " & t2.Elapsed.ToString)
    End Sub

    Private Sub SendErrorEmail() Handles errEmailCall.Click
        ' The loaded file path is wrapped in double quotes before it goes into the mail link.
        Dim reportFile As String = """" & LoadedFile & """"
        Dim MsgRes As MsgBoxResult = MsgBox("An unhandled error occurred. Is it ok to submit this information via email for troubleshooting purposes? No personal information will be collected and your file will only be used to identify the issue. Your default email editor is used for this purpose.", MsgBoxStyle.YesNo, "Submit Error Email?")

        If MsgRes = MsgBoxResult.Yes Then
            Dim errString As String = "User Submitted Error Report" & vbCrLf & _
                                "---------------------------" & vbCrLf & vbCrLf
            errString &= "File: " & UseFileName & vbCrLf & "Path: " & UsePath & vbCrLf
            ' Module and error fields are fixed literal text; only the sample number formatting
            ' varies.
            errString &= "Module: " & "ModuleLoc" & "Error Message: " & "ErrorMessageNumber" & " Format: " & Format(-1.0F, "0.000") & vbCrLf
            errString &= "Working Memory: " & Environment.WorkingSet.ToString() & vbCrLf & _
                "OS: " & Environment.OSVersion.ToString()
            ' Asc reads only the first character of the newline string, for example 13 when it is
            ' a CR LF pair.
            errString &= "Lf Char: " & Asc(Environment.NewLine)

            ' Only the body is escaped, so its line breaks and spaces survive the URI; the quoted
            ' attachment path is inserted as it is. Process.Start passes the mailto link to the
            ' system's default handler.
            Process.Start("mailto:support@helpdesk.example?subject=error_report&attachment=" & reportFile & "&body=" & Uri.EscapeDataString(errString))

        End If
    End Sub

    Private Sub PiercedFacetCheck_BinMethod() Handles overlapCheckbins.Click
        ' The checker is built from the current shared Bodies, Vertices and Edges; the point pair
        ' and the three counts are fixed arguments.
        Dim Checker As New IntersectionCheck(Bodies, Vertices, Edges, New Point3D(0, 0, 0), New Point3D(1, 1, 1), 100, 100, 100)
        Checker.FindIntersectingPairs()
    End Sub

    'TESTING CODE--> License Version Change
    Private Sub LicenseVersionDialog() Handles licSelection.Click
        ' The licensing dialog gets the current language object and blocks until it is closed.
        Dim YourWindow As New windowLicensing(LANG)
        YourWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Writes any file's bytes as Visual Basic source text declaring a Byte array initialiser, for
    ''' embedding the file in code.
    ''' </summary>
    Private Sub ConvertBinaryFileToBinaryArray() Handles binFileToArray.Click
        Dim fileSelector As New Microsoft.Win32.OpenFileDialog
        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog

        With fileSelector
            .Filter = "All Files(*.*)|*.*"
            .CheckFileExists = True
            .Multiselect = False
            .Title = "Import File for conversion"
        End With

        ' ShowDialog returns a nullable Boolean, so a cancelled or closed dialog fails this test
        ' in the same way as False.
        If fileSelector.ShowDialog = True Then
            Dim cFileContents() As Byte = My.Computer.FileSystem.ReadAllBytes(fileSelector.FileName)

            With saveFileDialog
                .OverwritePrompt = True
                .DefaultExt = ".txt"
                .Title = "Save As text file"
            End With

            If saveFileDialog.ShowDialog = True Then
                Dim J As Integer
                Dim objWriter As New System.IO.StreamWriter(saveFileDialog.FileName)

                objWriter.WriteLine("'### Automatically generated binary array ###")
                objWriter.WriteLine("'### b.Length of array is " & cFileContents.Length.ToString & " ###")
                objWriter.Write("dim b() as byte ={")

                ' The first and last bytes are written outside the loop so commas fall only
                ' between values. A one-byte file writes only its last byte; an empty file has no
                ' index 0.
                If cFileContents.Length > 1 Then objWriter.Write(cFileContents(0).ToString & ",")

                ' Every hundredth index ends its line with a comma and a line continuation, so the
                ' generated source is split into lines of about a hundred values.
                For J = 1 To cFileContents.Length - 2
                    If J Mod 100 = 0 Then
                        objWriter.WriteLine(cFileContents(J).ToString & ", _")
                    Else
                        objWriter.Write(cFileContents(J).ToString & ",")
                    End If
                Next

                ' The closing brace is written here, so the emitted statement is complete whenever
                ' the file has at least one byte.
                objWriter.WriteLine(cFileContents(cFileContents.Length - 1).ToString & "}")
                objWriter.Close()

                MsgBox("Done")
            End If
        End If
    End Sub

    Private Sub ContainsVsLoopCheck()
        'Testing variances in contains method and explicit looping check
        Dim rnd1 As Random
        ' A fixed set of 10,000 search targets is reused for each of the source sizes 10^2 through
        ' 10^6.
        Dim findInList(9999) As Long
        Dim srcList() As Long
        Dim srcLow() As Long
        Dim i As Integer
        Dim j As Integer
        Dim p As Integer
        Dim res As String = ""

        Dim lpAns As Boolean

        Dim lpTimer As Stopwatch
        Dim conTimer As Stopwatch

        For p = 2 To 6
            ReDim srcList(CInt(Math.Pow(10, p) - 1))
            ReDim srcLow(CInt(Math.Pow(10, p) - 1))

            For i = 0 To srcList.Length - 1
                ' Seeding a new Random with the index makes the values repeat between runs, and
                ' findInList uses the same seeds. Target i therefore equals srcList(i) whenever i
                ' is below the source length, and every value lies from 0 to 1000.
                rnd1 = New Random(i)
                srcList(i) = CLng(rnd1.NextDouble * 1000)
            Next
            ' The clone lets the manual loop search an identical but separate array.
            srcLow = DirectCast(srcList.Clone, Long())

            For i = 0 To findInList.Length - 1
                rnd1 = New Random(i)
                findInList(i) = CLng(rnd1.NextDouble * 1000)
            Next

            'Use Contains Method
            conTimer = New Stopwatch
            conTimer.Start()
            For j = 0 To findInList.Length - 1
                srcList.Contains(findInList(j))
            Next
            conTimer.Stop()
            ' Each power of ten adds one line to res, holding both timings in milliseconds.
            res &= "Contains @ 10^" & p.ToString & " [ms] : " & conTimer.ElapsedMilliseconds.ToString & " ; "

            'Include Loop Method
            lpTimer = New Stopwatch
            lpTimer.Start()
            For j = 0 To findInList.Length - 1
                lpAns = ContainsCheck(srcLow, findInList(j))
            Next
            lpTimer.Stop()
            res &= "For-Loop @ 10^" & p.ToString & " [ms] : " & lpTimer.ElapsedMilliseconds.ToString & vbCrLf
        Next

        Dim routStr As String = System.IO.Path.GetTempFileName
        ' GetTempFileName creates an empty .tmp file; its last three characters are swapped for
        ' "txt", so for example tmp1A2B.tmp becomes tmp1A2B.txt.
        Dim tempName As String = Mid(routStr, 1, Len(routStr) - 3) & "txt"

        Try
            ' RenameFile takes only a file name, so the last path segment of the new name is
            ' passed.
            My.Computer.FileSystem.RenameFile(routStr, tempName.Split("\"c)(tempName.Split("\"c).Length - 1))
        Catch ex As Exception
            MsgBox("Error: " & vbCrLf & ex.Message)
        End Try

        ' The writer opens tempName for overwrite, so it creates the file even when the rename
        ' above failed.
        Dim routFile As New System.IO.StreamWriter(tempName, False)
        routFile.Write(res)
        routFile.Close()

        ' Opening the .txt path hands it to whatever program the system associates with text
        ' files.
        Process.Start(tempName)
    End Sub

    ''' <summary>
    ''' Linear search that stops at the first equal element; an empty array returns False.
    ''' </summary>
    Private Function ContainsCheck(ByRef DataArray() As Long, ByRef CheckValue As Long) As Boolean
        Dim k As Integer
        ContainsCheck = False

        For k = 0 To DataArray.Length - 1
            If DataArray(k) = CheckValue Then
                ContainsCheck = True
                Exit For
            End If
        Next
    End Function

    Private Sub ObjectItemized()
        'SPECIAL PURPOSE: Write Bodies(0) as MeshGeometry3D markup

        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog
        With saveFileDialog
            .Filter = "Text Files(*.txt)|*.txt|All Files(*.*)|*.*"
            .FilterIndex = 1
        End With

        If saveFileDialog.ShowDialog() Then
            Dim fs2 As New System.IO.StreamWriter(saveFileDialog.FileName)
            Dim Fct, E As Integer
            Dim P() As Integer
            Dim p1 As Integer

            fs2.Write("<MeshGeometry3D Positions=" & Chr(34) & " ")

            ' Each feature of body 0 becomes one triangle built from the first three distinct
            ' vertex indices met along its edges.
            For Fct = 0 To Bodies(0).Feature.Length - 1
                With Bodies(0).Feature(Fct)
                    ' Each edge contributes both endpoints, so the buffer holds twice the edge
                    ' count, and shared corners appear twice until duplicates are removed.
                    ReDim P(.Edge.Length * 2 - 1)
                    p1 = 0
                    For E = 0 To .Edge.Length - 1
                        P(p1) = Edges(.Edge(E)).P(0)
                        p1 += 1
                        P(p1) = Edges(.Edge(E)).P(1)
                        p1 += 1
                    Next

                    Dim q As New Duplicates(P)
                    P = q.RemoveIntegerDuplicates

                    ' Only indices 0 to 2 are written, so a feature with fewer than three distinct
                    ' vertices would index past the array.
                    For E = 0 To 2
                        fs2.Write(Math.Round(Vertices(P(E)).Location.X, 3).ToString() & "," & _
                                  Math.Round(Vertices(P(E)).Location.Y, 3).ToString() & "," & _
                                  Math.Round(Vertices(P(E)).Location.Z, 3).ToString() & " ")
                    Next

                End With
            Next Fct
            fs2.WriteLine(Chr(34))

            fs2.Write("                          TriangleIndices = " & Chr(34) & " ")

            ' Positions were written three per feature with none shared, so feature k uses indices
            ' 3k, 3k+1 and 3k+2.
            p1 = 0
            For Fct = 0 To Bodies(0).Feature.Length - 1
                fs2.Write(p1.ToString() & "," & (p1 + 1).ToString & "," & (p1 + 2).ToString & " ")
                p1 += 3
            Next Fct
            fs2.WriteLine(Chr(34))

            fs2.Write("                          Normals= " & Chr(34) & " ")
            For Fct = 0 To Bodies(0).Feature.Length - 1
                With Bodies(0).Feature(Fct)
                    ' The feature normal is repeated for all three corners, so each triangle is
                    ' flat-shaded.
                    For E = 0 To 2
                        fs2.Write(Math.Round(.Normal.X, 3).ToString() & "," & _
                                  Math.Round(.Normal.Y, 3).ToString() & "," & _
                                  Math.Round(.Normal.Z, 3).ToString() & " ")
                    Next
                End With
            Next Fct
            fs2.WriteLine(Chr(34) & "/>")
            fs2.Close()
        End If
    End Sub

    Private Function GenLangTestList() As List(Of String)
        ' Copies the dictionary entries of the language object into a new list.
        GenLangTestList = New List(Of String)(LANG.GetDictionaryEntries())

    End Function

    Private Sub LaunchFixer_V2()
        'Launch the advanced Fixer
        Dim i As Integer
        Dim AdvFix As windowFixer2
        Dim BodyReadOnly() As Boolean
        Dim bufferSTL() As STLData
        Dim tempOBJ As ArrayList
        Dim PiercedFacetIssues() As IntegerArrayList
        Dim reachedLimit As Boolean = True

        If Bodies Is Nothing OrElse (Bodies.Length = 0) Then Return            '---------------> EXIT CONDITION
        Me.Cursor = Cursors.Wait
        ReDim BodyReadOnly(Bodies.Length - 1)

        ' Bodies shown in the "FULL" representation are flagged; only unflagged bodies are
        ' converted back to STL after the fixer closes.
        For i = 0 To BodiesDisplay.Length - 1
            If BodiesDisplay(i).Representation.ToUpper = "FULL" Then
                BodyReadOnly(i) = True
            Else
                BodyReadOnly(i) = False
            End If
        Next

        ' Edge and vertex association runs on every launch, before the issue lists are built and
        ' the geometry goes to the window.
        AssociateEdges()
        AssociateVertices()

        'Test for file consistency
        'Run only if modified flag set
        If _geomIssuesNeedsUpdating Then          'True is only set when data was consolidated [default value of _geomIssuesNeedsUpdating = false]
            Dim tGeomIssues() As IntegerArrayList = GetIssueLocations()
            ' A Nothing result from the issue search leaves the previous cached list in place.
            If tGeomIssues IsNot Nothing Then
                _geomIssues = DirectCast(tGeomIssues.Clone, IntegerArrayList())
            End If

            ' The pierced facet search runs only when the CheckPierced setting is anything other
            ' than "yes", ignoring case.
            If CFG.CheckPierced.ToLower <> "yes" Then
                'Run pierced facet check
                PiercedFacetIssues = CheckForOverlaps()    'This check time is greater than the geometry fix check

                ' Slots 4 and 104 are copied only when slot 4 of the pierced results has entries.
                ' A missing issue set is first created as 105 empty lists, so both indices exist.
                If PiercedFacetIssues(4).AL IsNot Nothing AndAlso (PiercedFacetIssues(4).AL.Count > 0) Then
                    If tGeomIssues Is Nothing Then
                        ReDim tGeomIssues(104)
                        For i = 0 To tGeomIssues.Length - 1
                            tGeomIssues(i).AL = New ArrayList
                        Next
                    End If
                    tGeomIssues(4) = PiercedFacetIssues(4)
                    tGeomIssues(104) = PiercedFacetIssues(104)
                    _geomIssues = DirectCast(tGeomIssues.Clone, IntegerArrayList())
                    ' The flag is cleared only on this path; otherwise it stays set and the next
                    ' launch searches again.
                    _geomIssuesNeedsUpdating = False
                End If
            End If
        End If
        'END test for file consistency

        'Launch GUI fixer
        AdvFix = New windowFixer2(CFG, LANG, Bodies, Edges, Vertices, BodyReadOnly, _geomIssues, reachedLimit)
        ' The owner is set before the modal call, and the wait cursor is cleared first because
        ' ShowDialog blocks until the window closes.
        AdvFix.Owner = Me
        Me.Cursor = Nothing
        AdvFix.ShowDialog()

        ' A Nothing result from the window leaves all shared geometry unchanged.
        If AdvFix.STLData IsNot Nothing Then

            'Strip all visible bodies from data
            ReDim STL(10000)
            ' countSTL counts the filled slots in STL. The array starts with 10,001 slots and each
            ' ReDim Preserve adds 100,001, so slot countSTL always exists before it is written.
            Dim countSTL As Integer = 0
            For i = 0 To BodyReadOnly.Length - 1
                If BodyReadOnly(i) = False Then
                    Dim k As Integer
                    bufferSTL = ToSTL(i)

                    If bufferSTL IsNot Nothing Then
                        For k = 0 To bufferSTL.Length - 1
                            If countSTL > STL.Length - 1 Then ReDim Preserve STL(STL.Length + 100000)
                            STL(countSTL) = bufferSTL(k)
                            countSTL += 1
                        Next
                    End If
                End If
            Next

            'Add guide data
            For i = 0 To AdvFix.STLData.Length - 1
                If countSTL > STL.Length - 1 Then ReDim Preserve STL(STL.Length + 100000)

                If STL(countSTL) Is Nothing Then STL(countSTL) = New STLData
                STL(countSTL) = AdvFix.STLData(i)

                ' After both loops STL is trimmed to countSTL entries; with nothing kept and
                ' nothing returned it becomes an empty array.
                countSTL += 1
            Next

            'size array
            ReDim Preserve STL(countSTL - 1)

            'Remove previous loads to clear memory
            tempOBJ = STLtoOBJ(True)
            ' The rebuild order matters: STL becomes OBJ lists, bodies are found, the
            ' consolidation flag is reset and the loaded data is reinitialised before cleanup,
            ' normals and per-body statistics run.
            FindOBJBodies(tempOBJ)
            _FacetsConsolidated = False
            InitLoadedData()

            'Perform standard data cleanup tasks selected in fTab_Model
            RunImportAnalysisWizard(Me, Nothing)

            'Recalculate Normals as some have inverted or been inverted
            CalculateNormalsAndAreas(-1)
            ' Edge, vertex and surface area counts are refreshed for every body after the normals
            ' and areas are recalculated.
            For i = 0 To Bodies.Length - 1
                With Bodies(i)
                    .NumEdges = NumberOfEdgesInBody(i)
                    .NumVertices = NumberOfVerticesInBody(i)
                    .SurfaceArea = BodySurfaceArea(i)
                End With
            Next

            UpdateFeatureVertices()

            ' Selecting the previously selected body again refreshes the view against the rebuilt
            ' data.
            BodySelected(_SelBody)

            GC.Collect()
        End If
    End Sub

    Private Sub TestError()
        Dim e As New System.Exception("Test")
        ' The exception is created but never thrown; it only supplies a message for the
        ' ErrorHandling call.
        ErrorHandling("Test: Nil", "TestXYZ", e)
    End Sub

    Private Sub defineNearFarPlanes()
        ' The prompt is prefilled with the current near and far distances, separated by a comma.
        Dim UseStr As String = InputBox("zNear, zFar input:", "Define Near & Far Plane values", Camera3D.NearPlaneDistance.ToString() & "," & Camera3D.FarPlaneDistance.ToString)
        Dim UseVals() As String
        Try
            ' Either comma or semicolon separates the values, so "0.1;1000" gives near 0.1 and far
            ' 1000; fewer than two entries throws and is reported by the handler.
            UseVals = UseStr.Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)

            Dim zNear As Double = Double.Parse(UseVals(0))
            Dim zFar As Double = Double.Parse(UseVals(1))

            ' Both values are parsed before either is assigned, so a parse failure leaves the
            ' camera unchanged.
            Camera3D.NearPlaneDistance = zNear
            Camera3D.FarPlaneDistance = zFar
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub


    Private Sub PI_LengthTest()
        'Testing for duplicity in my number stats

        Dim PiStr As String = My.Computer.FileSystem.ReadAllText("D:\Busi_DATA\PROJECTS\NUMBERED\0012x\00123\pi1000000.txt")
        Dim ampList As New List(Of Long)
        Dim BinCounter As Boolean()
        Dim n As Integer

        ' One flag for each number up to eight digits, 0 through 99,999,999.
        BinCounter = New Boolean(100000000 - 1) {}

        ' An eight-character window starts at character 3 and moves one character per step,
        ' covering 65,535 positions.
        For n = 3 To 2 ^ 8 * 2 ^ 8 + 1
            Dim strSeg As String
            Dim strVal As String
            Dim BinaryPostfix As Integer
            strSeg = Mid(PiStr, n, 8)

            ' Each nonzero 8-bit mask picks a subset of the window's digits. Bit 1 takes the last
            ' character and is appended first, so the digits come out in reverse: for window
            ' "12345678", mask 3 gives "87" and mask 255 gives "87654321".
            For BinaryPostfix = 1 To 2 ^ 8 - 1

                strVal = ""
                If (1 And BinaryPostfix) > 0 Then
                    strVal &= Mid(strSeg, 8, 1)
                End If
                If (2 And BinaryPostfix) > 0 Then
                    strVal &= Mid(strSeg, 7, 1)
                End If
                If (4 And BinaryPostfix) > 0 Then
                    strVal &= Mid(strSeg, 6, 1)
                End If
                If (8 And BinaryPostfix) > 0 Then
                    strVal &= Mid(strSeg, 5, 1)
                End If
                If (16 And BinaryPostfix) > 0 Then
                    strVal &= Mid(strSeg, 4, 1)
                End If
                If (32 And BinaryPostfix) > 0 Then
                    strVal &= Mid(strSeg, 3, 1)
                End If
                If (64 And BinaryPostfix) > 0 Then
                    strVal &= Mid(strSeg, 2, 1)
                End If
                If (128 And BinaryPostfix) > 0 Then
                    strVal &= Mid(strSeg, 1, 1)
                End If

                ' CInt drops leading zeros, so "07" and "7" mark the same flag.
                BinCounter(CInt(strVal)) = True
            Next

        Next

        ' Only flags below 2^24 (16,777,216) are checked for values that never appeared.
        For n = 0 To 2 ^ 8 * 2 ^ 8 * 2 ^ 8 - 1
            If BinCounter(n) = False Then
                ampList.Add(n)
            End If

        Next

        GC.Collect()
        StatusUpdate("Completed PI check. Missing " & ampList.Count.ToString & " values", True)
    End Sub

    Private Sub SquareVsTailorSpeedTest()
        'Testing speed of power, square root and square functions

        Dim dataSource(100000) As Double
        Dim i As Integer
        Dim result() As Double

        'Fill Dataset
        Dim randomGen As New Random()
        For i = 0 To dataSource.Length - 1
            dataSource(i) = randomGen.NextDouble * 10000
        Next

        result = New Double(dataSource.Length - 1) {}

        'Power Function Test
        Dim myTimer As New Stopwatch
        myTimer.Start()
        For i = 0 To dataSource.Length - 1
            ' All three loops compute from the same data in place in result: first the absolute
            ' value via two Pow calls, then via Sqrt of a Pow, and last only the square.
            result(i) = Math.Pow(Math.Pow(dataSource(i), 2), 0.5)
        Next
        myTimer.Stop()
        Dim tT1 As Long = myTimer.ElapsedMilliseconds

        myTimer.Restart()
        For i = 0 To dataSource.Length - 1
            result(i) = Math.Sqrt(Math.Pow(dataSource(i), 2))
        Next
        myTimer.Stop()
        Dim tT2 As Long = myTimer.ElapsedMilliseconds

        myTimer.Restart()
        For i = 0 To dataSource.Length - 1
            ' The ^ operator on Double calls Math.Pow, so this loop times a single Pow call per
            ' element.
            result(i) = dataSource(i) ^ 2
        Next
        myTimer.Stop()
        Dim tT3 As Long = myTimer.ElapsedMilliseconds
    End Sub

End Class

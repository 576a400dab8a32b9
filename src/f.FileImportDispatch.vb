' Imports geometry files into the model window. A dialog or a command line yields file paths, the
' file extension picks a format loader, and a post-load pass refreshes derived geometry and the
' interface. FileImportPre shows the open dialog and filters the picks through
' CheckFileNameExtension according to the design and FE licence flags. FileImportCMD parses
' command-line switches and drives mnuImport, mnuExport and macro commands without the dialog.
' FileImportSelection maps one file's extension to its loader and returns a code for the kind of
' mesh loaded, and FileImportPost then recomputes normals, per-body totals and menu visibility.
' Option Compare Text makes the = and Select Case string tests here case-insensitive.
Option Compare Text

Imports System.Numerics
Imports System.Windows.Media.Media3D
Imports System.Threading
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Text.Encoding
Imports System.Xml.XPath
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Shell
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Color = System.Windows.Media.Color
Imports DashStyle = System.Windows.Media.DashStyle
Imports DashStyles = System.Windows.Media.DashStyles
Imports Point = System.Windows.Point
Imports System.Windows.Media.Effects
Imports System.Runtime.InteropServices
Imports InStep.brilelin.CSys
Imports Media = System.Windows.Media
Imports System.Windows.Media.Media3D.Point3D
Imports System.Deployment.Application
Imports InStep.brilelin
Imports InStep.brilelin.FileOps
Imports InStep.brilelin.BRILELINClasses
Imports InStep.brilelin.FEBasic


Partial Public Class f
    Inherits System.Windows.Window

#Region "Loading"

#Region "Instance Variables"

    ''' <summary>
    ''' Filter index the user last chose in the import dialog, counted from 1 as the dialog counts.
    ''' FileImportPre reuses it so the dialog reopens on the same format. It stays zero until a
    ''' dialog is first accepted.
    ''' </summary>
    Private _LastImportIndex As Integer
    Private t As Thread
    ' ReSharper disable once MemberCanBePrivate.Global

    ' ReSharper disable once FieldCanBeMadeReadOnly.Local
    ' ReSharper disable once FieldCanBeMadeReadOnly.Local

    Private _CLtolerance As Double?


#End Region

#Region "Import and Process Data"

    ''' <summary>
    ''' Snaps every vertex of every STL facet to the nearest multiple of _CLtolerance on each axis.
    ''' It does nothing when no tolerance is set, or when STL is Nothing, empty or starts with
    ''' Nothing. Points that round to the same multiple become exactly equal.
    ''' </summary>
    Private Sub ApplyTolerancing()
        If _CLtolerance.HasValue Then
            If STL Is Nothing OrElse STL.Length = 0 OrElse STL(0) Is Nothing Then Exit Sub
            ' At verbosity 3 the console gets a progress line that is opened with Write here and
            ' closed by the WriteLine after the loops.
            If _CLverbosity = 3 Then _CLcmd.Write("Applying Tolerance Settings to " & STL.Length & " Facets... ")
            ' The step must be nonzero. Dividing by zero gives infinite or NaN quotients that CLng
            ' cannot convert, and a very small step can push the quotient past the Long range.
            Dim i, j As Integer, tol As Double = _CLtolerance.Value
            For i = 0 To STL.Length - 1
                For j = 0 To STL(i).P.Length - 1
                    ' Each coordinate is divided by the step, rounded to a whole count with .5
                    ' going away from zero, and multiplied back. For example, tol 0.01 and X
                    ' -0.047 gives -4.7, which rounds to -5 and is stored as -0.05.
                    Dim IntX As Long = CLng(Math.Round(STL(i).P(j).X / tol, 0, MidpointRounding.AwayFromZero))
                    Dim IntY As Long = CLng(Math.Round(STL(i).P(j).Y / tol, 0, MidpointRounding.AwayFromZero))
                    Dim IntZ As Long = CLng(Math.Round(STL(i).P(j).Z / tol, 0, MidpointRounding.AwayFromZero))
                    ' A new Point3D is written back into the array element, replacing the vertex
                    ' in place.
                    STL(i).P(j) = New Point3D(tol * IntX, tol * IntY, tol * IntZ)
                Next
            Next
            If _CLverbosity = 3 Then _CLcmd.WriteLine(" Done")
        End If
    End Sub

    ''' <summary>
    ''' Shows the open-file dialog and returns the chosen files that pass CheckFileNameExtension. It
    ''' returns Nothing when importing is unavailable, the dialog is cancelled, or no pick has an
    ''' accepted extension, so it never returns an empty array.
    ''' </summary>
    Private Function FileImportPre() As String()

        Dim myDialog As New OpenFileDialog
        Dim Filt As String

        Dim MultiLoad As Boolean = False
        Dim FELoad As Boolean = False

        ' While the import button or menu is hidden, importing is refused, and callers get the
        ' same Nothing as for a cancelled dialog.
        If _DEMO_ONLY_ Then Return Nothing
        If BtnImport.Visibility = Visibility.Collapsed Then Return Nothing
        If Menu_Import.Visibility = Windows.Visibility.Collapsed OrElse
           Menu_Import.Visibility = Windows.Visibility.Hidden Then Return Nothing

        ' The temperature-extraction menu is hidden before any file is chosen, so it stays hidden
        ' even when the dialog is then cancelled.
        mnu_ExtractTemperature.Visibility = Windows.Visibility.Collapsed

        ' Either licence allows picking several files. Only the FE licence adds the finite-element
        ' mesh formats, both to the filter and to the accepted extensions.
        If _DesignLicenseOK OrElse _FELicenseOK Then
            MultiLoad = True
        Else
            MultiLoad = False
        End If

        If _FELicenseOK Then
            FELoad = True
        Else
            FELoad = False
        End If

        ' Filter entries come as label|pattern pairs, and the dialog numbers them from 1, so the
        ' eight base entries are 1 to 8. The .txt pattern appears under both STL and XYZ point
        ' data, so FileImportSelection tells them apart by content, not by which filter was
        ' chosen.
        Filt = "Stereolithography Files(*.stl;*.txt)|*.stl;*.txt|Wavefront Object Files(*.obj)|*.obj|" &
               "Collada Files(*.dae)|*.dae|GDML Files(*.gdml)|*.gdml|" &
               "VRML Files(*.vrml;*.wrml;*.wrl)|*.vrml;*.wrml;*.wrl|" &
               "X3D Files(*.x3d)|*.x3d|" &
               "XYZ Triplet Point Data(*.txt)|*.txt|" &
               "Compact Wavefront Format(*.cwf)|*.cwf|"

        ' maxFilters ends as the index of the final All Files entry: 9 without the FE formats and
        ' 15 with them.
        Dim maxFilters As Integer = 8
        If FELoad Then
            Filt = Filt & "Nastran Mesh Files(*.nas;*.bdf;*.dat)|*.nas;*.bdf;*.dat|" &
                "Ansys Poly Files(*.poly)|*.poly|" &
                "EnSight Gold Files(*.geo;*.geom)|*.geo;*.geom|" &
                "Patran Neutral Files(*.out;*.neu)|*.out;*.neu|" &
                "Gmsh Files(*.gmsh;*.msh)|*.gmsh;*.msh|" &
                "CFE Mesh Files(*.cfe)|*.cfe|"
            maxFilters += 6
        End If
        Filt = Filt & "All Files(*.*)|*.*"
        maxFilters += 1

        With myDialog
            .Filter = Filt
            .CheckFileExists = True
            .Title = "Import File"
            ' The stored index is reused only if it is below maxFilters. A last choice of All
            ' Files (index equal to maxFilters), or an FE index such as 12 once the FE licence is
            ' gone, resets the dialog to the STL entry.
            If _LastImportIndex > 0 AndAlso _LastImportIndex < maxFilters Then
                .FilterIndex = _LastImportIndex
            Else
                .FilterIndex = 1
            End If
            .Multiselect = If(MultiLoad, True, False)
        End With

        ' ShowDialog returns a nullable Boolean, and both False and Nothing are treated as a
        ' cancel here.
        If myDialog.ShowDialog Then
            ' The index is saved even if every picked file is later rejected by extension.
            _LastImportIndex = myDialog.FilterIndex
            Dim files As String() = CheckFileNameExtension(MultiLoad, FELoad, myDialog.FileNames)
            If files.Length > 0 Then
                Return files
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Runs an import from a command line without the dialog. It returns True when it carried out a
    ''' conversion, an import sequence or a macro, and False when no usable input was given or the
    ''' macro could not load. With no recognised switch other than -x it converts one file; with
    ''' switches it handles licence, config, macro, tolerance, combine and export in a fixed order.
    ''' </summary>
    Private Function FileImportCMD(ByVal CommandLine As String) As Boolean

        ' Spaces inside quotes are masked first so a quoted path stays one token, and then the
        ' quote characters are dropped. For example, "C:\My Files\a.stl" b.stp splits into two
        ' tokens, not three.
        CommandLine = MaskQuotedSpaces(CommandLine).Replace("""", "")
        ' The whole line is lowercased, so switches match in any case and file paths reach the
        ' loaders in lower case. The executable name becomes a split marker, so the text after it
        ' is the argument list.
        CommandLine = CommandLine.ToLower.Replace("instep.exe", "|")
        Dim CmndLineArr() As String = CommandLine.Split("|".ToCharArray, StringSplitOptions.None)
        If CmndLineArr.Length = 0 Then Return False
        Dim xArr() As String
        ' If the text holds no executable name, the whole line is the argument list; otherwise
        ' only the part after the first occurrence is used.
        If CmndLineArr.Length = 1 Then
            xArr = CmndLineArr(0).Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        Else
            xArr = CmndLineArr(1).Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        End If
        Dim m As Integer
        Dim prgList As New List(Of Tuple(Of String, String))
        ' prgCommand tags each later value token with the latest switch; values that come before
        ' any switch keep the tag null and are never read.
        Dim prgCommand As String = "null"
        ' prgStatus holds one flag per switch: 0 licence, 1 check, 2 macro, 3 combine, 4 cfg, 5
        ' tolerance and 6 exit.
        Dim prgStatus(6) As Boolean
        Dim GoodToGo As Boolean = False

        ' Obtain the Commands from the Command Line
        For m = 0 To xArr.Length - 1
            ' Masked spaces are restored per token, after splitting, so a quoted path gets its
            ' spaces back.
            xArr(m) = xArr(m).Replace(ChrW(1), " "c)
            ' A token starting with a dash is a switch. Switches that reset the tag to null (-l,
            ' -c, -comb) cause any value placed after them to be ignored.
            If Mid(xArr(m), 1, 1) = "-" Then
                Select Case xArr(m).ToLower
                    Case "-l", "-lic" ' place license file
                        prgCommand = "null"
                        prgStatus(0) = True
                        GoodToGo = True
                    Case "-c" ' check license
                        prgCommand = "null"
                        prgStatus(1) = True
                        GoodToGo = True
                    Case "-m", "-macro" ' run macro command file
                        prgCommand = "macro"
                        prgStatus(2) = True
                        GoodToGo = True
                    Case "-comb" ' combine all separate bodies into a contiguous surface with no gaps
                        prgCommand = "null"
                        prgStatus(3) = True
                        GoodToGo = True
                    Case "-cfg" ' load program configuration file at startup
                        prgCommand = "cfg"
                        prgStatus(4) = True
                        GoodToGo = True
                    Case "-t", "-tol" ' program tolerance settings for vertice positioning - round vertices
                        prgCommand = "tol"
                        prgStatus(5) = True
                        GoodToGo = True
                    ' -x only sets the exit flag and leaves GoodToGo False. So in.stl out.stp -x
                    ' still takes the plain conversion path and then closes.
                    Case "-x", "-exit" ' close program when finished
                        prgCommand = "exit"
                        prgStatus(6) = True
                    Case Else
                        ' do nothing, ignore the unknown command
                End Select
            Else
                ' Value tokens are classed by position among all tokens, switches included: token
                ' 0 is the import file, token 1 the export file, and later ones take the current
                ' tag. For example, part.stl part.obj -t 0.01 yields tol 0.01. A leading switch
                ' shifts this, so in -t 0.01 a.stl the 0.01 becomes the export name and a.stl the
                ' tol value.
                If m = 0 Then
                    prgList.Add(New Tuple(Of String, String)("import", xArr(m)))
                ElseIf m = 1 Then
                    prgList.Add(New Tuple(Of String, String)("export", xArr(m)))
                Else
                    prgList.Add(New Tuple(Of String, String)(prgCommand, xArr(m)))
                End If
            End If
        Next

        Dim imp As String = ""
        Dim exp As String = ""

        ' Plain conversion runs when no switch other than -x was given: the file is imported and
        ' exported with no other processing.
        If Not GoodToGo Then

            ' This option will accept the file name and just load and save the geometry only
            ' Remember to verify that facets face outwards from a solid

            For m = 0 To prgList.Count - 1
                If prgList(m) IsNot Nothing AndAlso
                   prgList(m).Item1 IsNot Nothing AndAlso
                   prgList(m).Item2 IsNot Nothing Then
                    If prgList(m).Item1.ToLower = "import" Then imp = prgList(m).Item2.ToString
                    If prgList(m).Item1.ToLower = "export" Then exp = prgList(m).Item2.ToString
                End If
            Next

            ' With only an input, the export path uses the same folder and base name with the
            ' extension replaced by .stp, so c:\work\part.stl gives c:\work\part.stp. With no
            ' input, the command fails.
            If imp = "" OrElse exp = "" Then
                If imp <> "" AndAlso exp = "" Then
                    exp = My.Computer.FileSystem.GetParentPath(imp) &
                          "\" & My.Computer.FileSystem.GetName(imp).Replace(My.Computer.FileSystem.GetFileInfo(imp).Extension, ".stp")
                Else
                    Return False ' there is no input or output specified, get out
                End If
            End If

            Dim slist As New List(Of String)
            slist.Add(imp)
            Dim listIn As New Tuple(Of List(Of String), Boolean)(slist, False)
            ' The menu handlers are reused with Nothing for sender and event args, and the path is
            ' passed in the tuple's list. Export runs after import so that it writes the geometry
            ' just loaded.
            mnuImport(Nothing, Nothing, listIn)

            slist = New List(Of String)
            slist.Add(exp)
            listIn = New Tuple(Of List(Of String), Boolean)(slist, False)
            mnuExport(Nothing, Nothing, listIn)

            ' Close is called only after the export has run.
            If prgStatus(6) Then Close()
            Return True

        End If

        ' This option performs other functions besides file loading (Re-center, Edge Detect)

        For m = 0 To prgList.Count - 1
            ' This is the same scan for import and export names as in the plain path, repeated for
            ' the switch path.
            If prgList(m) IsNot Nothing AndAlso
               prgList(m).Item1 IsNot Nothing AndAlso
               prgList(m).Item2 IsNot Nothing Then
                If prgList(m).Item1.ToLower = "import" Then imp = prgList(m).Item2.ToString
                If prgList(m).Item1.ToLower = "export" Then exp = prgList(m).Item2.ToString
            End If
        Next

        ' The licence step runs before config and loading, so the later steps see the status left
        ' by updateLicenseStatus.
        If prgStatus(0) Then
            ' Check for Local License files
            CheckForLocalLicenseFile(False, Nothing)
            updateLicenseStatus()
        End If
        If prgStatus(4) Then
            ' Load config file if specified in the command parameter
            Dim CfgFile As String = ""
            ' When several values are tagged cfg, the last one wins; the macro and tol scans below
            ' behave the same way.
            For m = 0 To prgList.Count - 1
                If prgList(m) IsNot Nothing AndAlso
                   prgList(m).Item1.ToLower = "cfg" Then CfgFile = prgList(m).Item2.ToString
            Next
            ' If no value was tagged cfg, the current CFG is kept. A load that throws is reported
            ' through StatusUpdate and also leaves CFG unchanged.
            If CfgFile <> "" Then
                Try
                    CFG = New ExternalSettings(CfgFile, LANG)
                Catch ex As Exception
                    StatusUpdate(ex.Message, True)
                End Try
            End If
        End If

        ' A macro replaces the import, tolerance, combine and export sequence entirely. Its
        ' commands run in file order, invalid ones are skipped, and the import and export names
        ' from the command line are not used. The exit flag is not checked in this branch.
        If prgStatus(2) Then
            Dim MacroFile As String = ""
            For m = 0 To prgList.Count - 1
                If prgList(m) IsNot Nothing AndAlso
                   prgList(m).Item1.ToLower = "macro" Then MacroFile = prgList(m).Item2.ToString
            Next
            ' False is returned before any command runs when no value was tagged macro or when the
            ' macro file fails to load.
            If MacroFile = "" Then Return False
            Dim curMacro As New Macro(MacroFile)
            If curMacro.FailedToLoad Then Return False
            For m = 0 To curMacro.Commands.Count - 1
                Dim mc As MacroCommand = curMacro.Commands(m)
                If mc.isValid Then RunMacroCommand(mc.type, mc.file, mc.bool)
            Next
            HideGUI(False)
        Else
            ' Without a macro, an import file is required. The steps run in the order import,
            ' tolerance rounding, combine, export and exit, each working on the geometry the
            ' previous one left.
            If imp <> "" Then
                Dim slist As New List(Of String)
                slist.Add(imp)
                Dim listIn As New Tuple(Of List(Of String), Boolean)(slist, False)
                mnuImport(Nothing, Nothing, listIn)
            Else
                Return False
            End If
            If prgStatus(5) Then
                Dim tol As String = ""
                For m = 0 To prgList.Count - 1
                    If prgList(m) IsNot Nothing AndAlso
                       prgList(m).Item1.ToLower = "tol" Then tol = prgList(m).Item2.ToString
                Next
                ' Double.Parse uses the current culture and throws when -t had no value tagged
                ' tol. Normals and areas are recomputed afterwards because rounding moves
                ' vertices.
                RoundVerticesToValue(Double.Parse(tol))
                CalculateNormalsAndAreas(-1)
            End If
            If prgStatus(3) Then
                tlbCombineFeatures(Nothing, Nothing, -1)
            End If
            If exp <> "" Then
                Dim slist As New List(Of String)
                slist.Add(exp)
                Dim listIn As New Tuple(Of List(Of String), Boolean)(slist, False)
                mnuExport(Nothing, Nothing, listIn)
            End If
            ' Close runs only after every requested step, including the export.
            If prgStatus(6) Then Close()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Scans up to the first 102 lines of text already read and returns True once more than two of
    ''' them contain VERTEX in any case; the caller takes that as ASCII STL. LineStrings receives
    ''' every line examined, replacing what the caller passed. A Nothing line makes ToUpper throw.
    ''' </summary>
    Private Function IsBinarySTL(ByVal FileData() As String, Optional ByRef LineStrings As List(Of String) = Nothing) As Boolean

        Dim a As Integer, str As String, Vcount As Integer = 0

        LineStrings = New List(Of String)

        For a = 0 To FileData.Length - 1
            str = FileData(a)
            LineStrings.Add(str)
            If str.ToUpper.Contains("VERTEX") Then Vcount += 1
            ' Stopping at the third VERTEX line keeps LineStrings short for text files.
            If Vcount > 2 OrElse a > 100 Then Exit For
        Next

        If Vcount > 2 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Runs the same scan on raw file text cut to its first 1200 characters, but gives the opposite
    ''' result: True when two or fewer lines contain VERTEX.
    ''' </summary>
    Private Function IsBinarySTL(ByVal FileObject As String, Optional ByRef LineStrings As List(Of String) = Nothing) As Boolean

        Dim a As Integer, str As String, Vcount As Integer = 0

        If FileObject.Length > 1200 Then FileObject = Mid(FileObject, 1, 1200)
        ' Splitting on both CR and LF with RemoveEmptyEntries drops the blank pieces that CR LF
        ' pairs leave, so Windows and Unix line endings produce the same lines.
        Dim FileLines() As String = FileObject.Split({vbCr, vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        LineStrings = New List(Of String)

        For a = 0 To FileLines.Length - 1
            str = FileLines(a)
            LineStrings.Add(str)
            If str.ToUpper.Contains("VERTEX") Then Vcount += 1
            If Vcount > 2 OrElse a > 100 Then Exit For
        Next

        If Vcount > 2 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Loads one file into the model according to its extension and returns a code. The code is 2
    ''' for surface-mesh formats, 3 for finite-element formats, 1 when LoadPointGridData returns -1,
    ''' and -1 for an unknown extension, an STL that loads no points, or any exception from a
    ''' loader. Afterwards, edges of the bodies added by this load are marked for use.
    ''' </summary>
    Private Function FileImportSelection(ByVal FileName As String) As Integer

        ' AppErrs.FnName and FnPt are updated before each stage, so they hold the last point
        ' reached if a loader throws.
        AppErrs.FnName = "fileImportSelectionSub"

        Dim FileExt As String = GetFileNameExtension(FileName)
        Dim RC As Integer = 0
        Dim s As Integer

        ' s is the body count before loading; the edge pass at the end starts from it, so bodies
        ' loaded earlier are not touched.
        s = If(Bodies Is Nothing, 0, Bodies.Length)

        AppErrs.FnPt = 1000000

        Try
            Select Case FileExt

                Case "STL", "TXT"

                    AppErrs.FnPt = 1000004
                    ' The reader detects the encoding from a byte-order mark and reads up to 21
                    ' lines, fewer if the stream ends first. Finally closes it even if the check
                    ' throws, and an empty file yields a Nothing line whose check throws into the
                    ' outer Catch.
                    Dim FS = New StreamReader(FileName, True)
                    ' Read the first lines of the file to check if it is text or binary
                    Dim FileTextStrings As New List(Of String)
                    Dim i As Integer = 0
                    Dim n As Integer
                    Dim FileBinaryStrings As New List(Of String)
                    Try
                        Do
                            FileTextStrings.Add(FS.ReadLine)
                            If FS.EndOfStream Then Exit Do
                            i += 1
                        Loop Until i > 20
                        ' n is 5 when more than two VERTEX lines were seen and 0 otherwise; only
                        ' the n > 2 test below reads it.
                        If IsBinarySTL(FileTextStrings.ToArray, FileBinaryStrings) Then
                            n = 5
                        Else
                            n = 0
                        End If
                    Finally
                        FS.Close()
                    End Try

                    ' The ASCII path returns 2 without checking what LoadAsciiSTL loaded.
                    If n > 2 Then
                        AppErrs.FnName = "fileImportSelectionSubASTL"
                        LoadAsciiSTL(FileName, "")
                        AppErrs.FnName = "fileImportSelectionSubASTLEnd"
                        RC = 2 ' Surface Mesh Loaded, allow remeshing

                    Else

                        AppErrs.FnName = "fileImportSelectionSubBSTL"
                        AppErrs.FnPt = 1000006
                        Dim numPts As Integer

                        ' A .txt file whose first line holds a comma is tried as XYZ point data,
                        ' which needs the first four lines each to parse as Point3D x,y,z. Any
                        ' failure, including a file under four lines, sends it to the binary STL
                        ' loader. A .stl file always goes to the binary loader here.
                        If FileBinaryStrings(0).Contains(",") AndAlso FileExt <> "STL" Then

                            Try
                                For i = 0 To 3
                                    Dim tmp As Point3D = Point3D.Parse(FileBinaryStrings(i))
                                Next
                                numPts = LoadPointGridData(FileName)
                                ' Returning here skips the edge pass below.
                                If numPts = -1 Then Return 1
                                RC = 2
                            Catch ex As Exception
                                ' load an stl file
                                numPts = LoadBinSTL(FileName, Nothing)
                                RC = 2
                            End Try

                        Else

                            numPts = LoadBinSTL(FileName, Nothing)
                            RC = 2

                        End If

                        ' A loader count below 1 marks the file as invalid, and only a positive
                        ' count sets _SurfaceMeshLoaded.
                        If numPts < 1 Then
                            StatusUpdate(LANG.Translate("File does not appear to be valid", ".") & ControlChars.CrLf & LANG.Translate("Please check input and report issue if problem persists", "."), True)
                            RC = -1
                        Else
                            _SurfaceMeshLoaded = True
                        End If

                        AppErrs.FnName = "fileImportSelectionSubBSTLEnd"

                    End If

                Case "OBJ"

                    AppErrs.FnName = "fileImportSelectionSubOBJ"
                    LoadOBJ(FileName, False)
                    AppErrs.FnName = "fileImportSelectionSubOBJEnd"
                    RC = 2

                Case "CWF"

                    AppErrs.FnName = "fileImportSelectionSubCWF"
                    LoadCWF(FileName)
                    AppErrs.FnName = "fileImportSelectionSubCWFEnd"
                    RC = 2

                Case "DAE"

                    AppErrs.FnName = "fileImportSelectionSubDAE"
                    LoadDAE(FileName)
                    AppErrs.FnName = "fileImportSelectionSubDAEEnd"
                    RC = 2

                Case "GDML"

                    AppErrs.FnName = "fileImportSelectionSubGDML"
                    LoadGDML(FileName)
                    AppErrs.FnName = "fileImportSelectionSubGDMLEnd"
                    RC = 2

                Case "VRML", "WRML", "WRL"

                    AppErrs.FnName = "fileImportSelectionSubVRL"
                    loadVRML(FileName)
                    AppErrs.FnName = "fileImportSelectionSubVRLEnd"
                    RC = 2

                Case "X3D"

                    AppErrs.FnName = "fileImportSelectionSubX3D"
                    LoadX3D(FileName)
                    AppErrs.FnName = "fileImportSelectionSubX3DEnd"
                    RC = 2

                ' Finite-element formats return 3 instead of the 2 used for surface meshes.
                Case "NAS", "BDF", "DAT"

                    AppErrs.FnName = "fileImportSelectionSubNAS"
                    LoadNAS(FileName)
                    AppErrs.FnName = "fileImportSelectionSubNASEnd"
                    RC = 3

                Case "POLY"

                    AppErrs.FnName = "fileImportSelectionSubPOLY"
                    LoadPOLY(FileName)
                    AppErrs.FnName = "fileImportSelectionSubPOLYEnd"
                    RC = 3

                Case "GEO", "GEOM"

                    AppErrs.FnName = "fileImportSelectionSubGEO"
                    LoadGEO(FileName, Nothing)
                    AppErrs.FnName = "fileImportSelectionSubGEOEnd"
                    RC = 3

                Case "OUT", "NEU"

                    AppErrs.FnName = "fileImportSelectionSubOUT"
                    LoadOUT(FileName)
                    AppErrs.FnName = "fileImportSelectionSubOUTEnd"
                    RC = 3

                ' The CASE extension has no dialog filter entry, but CheckFileNameExtension
                ' accepts it under the FE licence, and it loads through the same LoadGEO as GEO.
                Case "CASE"

                    AppErrs.FnName = "fileImportSelectionSubCASE"
                    LoadGEO(FileName, Nothing)
                    AppErrs.FnName = "fileImportSelectionSubCASEEnd"
                    RC = 3

                Case "MSH", "GMSH"

                    AppErrs.FnName = "fileImportSelectionSubGMSH"
                    LoadGMSH(FileName)
                    AppErrs.FnName = "fileImportSelectionSubGMSHEnd"
                    RC = 3

                Case "CFE"

                    AppErrs.FnName = "fileImportSelectionSubCFE"
                    LoadCFE(FileName)
                    AppErrs.FnName = "fileImportSelectionSubCFEEnd"
                    RC = 3

                Case Else

                    AppErrs.FnName = "fileImportSelectionSubX"
                    StatusUpdate(LANG.Translate("Unknown File Type, File NOT processed"), True)
                    RC = -1

            End Select

        Catch ex As Exception
            ' Any exception from a loader is reported only as -1, and the edge pass below still
            ' runs.
            RC = -1
        End Try

        AppErrs.FnPt = 1000001

        ' From body s onward, every edge index listed by any feature is flagged UseEdge in Edges.
        ' The guard checks Edges, Bodies and the first body's Feature array before the loops read
        ' them.
        If Edges IsNot Nothing AndAlso Bodies IsNot Nothing AndAlso Bodies(0).Feature IsNot Nothing Then
            Dim m, n As Integer
            For m = s To Bodies.Length - 1
                For n = 0 To Bodies(m).Feature.Length - 1
                    Dim p As Integer
                    For p = 0 To Bodies(m).Feature(n).Edge.Length - 1
                        Edges(Bodies(m).Feature(n).Edge(p)).UseEdge = True
                    Next
                Next
            Next
        End If

        AppErrs.FnPt = 1000002

        Return RC

    End Function

    ''' <summary>
    ''' Refreshes the view and menus after an import and recomputes derived geometry: normals and
    ''' areas, per-body edge, vertex and area totals, feature vertices, then volumes and the current
    ''' selection. Errors in the first block go to ErrorHandling with a context name built from
    ''' FileName.
    ''' </summary>
    Private Sub FileImportPost(ByVal FileName As String)

        Dim n As Integer

        Try

            AppErrs.FnPt = 1018010

            BtnViewModeIcon.Source = New BitmapImage(New Uri("pack://application:,,,/resources/icons/viewfaces.ico"))
            ViewMode = ModelViewMode.Faces

            ' The append button is shown only with a licence and an existing model.
            If _DesignLicenseOK OrElse _FELicenseOK Then
                If Bodies IsNot Nothing Then
                    BtnAppendImport.Visibility = Visibility.Visible
                Else
                    BtnAppendImport.Visibility = Visibility.Collapsed
                End If
            Else
                BtnAppendImport.Visibility = Visibility.Collapsed
            End If

            AppErrs.FnPt = 1018020

            ' The volume-mesh menu items follow _VolMeshLoaded and are hidden after a surface-only
            ' load.
            If _VolMeshLoaded Then
                mnu_OffsetShellElements.Visibility = Visibility.Visible
                mnu_DelVertexAndElements.Visibility = Visibility.Visible
                mnu_RunVolMeshCheck.Visibility = Visibility.Visible
            Else
                mnu_OffsetShellElements.Visibility = Visibility.Collapsed
                mnu_DelVertexAndElements.Visibility = Visibility.Collapsed
                mnu_RunVolMeshCheck.Visibility = Visibility.Collapsed
            End If

            AppErrs.FnPt = 1018030

            ' With no bodies, the sub exits right after resetting the cursor, so the collection,
            ' the volume reset and the _FacetsConsolidated reset below do not run.
            If Bodies Is Nothing Then
                Cursor = Nothing
                Exit Sub
            End If

            AppErrs.FnPt = 1018040

            CalculateNormalsAndAreas(-1)

            Dim m As Integer
            For m = 0 To Bodies.Length - 1
                With Bodies(m)
                    .NumEdges = NumberOfEdgesInBody(m)
                    .NumVertices = NumberOfVerticesInBody(m)
                    .SurfaceArea = BodySurfaceArea(m)
                End With
            Next

            AppErrs.FnPt = 1018050

            UpdateFeatureVertices()

            AppErrs.FnPt = 1018060

        Catch ex As Exception
            ' The context name uses the last three characters of the path: c:\a\part.stl gives
            ' MenuImportSTL and model.gdml gives MenuImportDML. An empty name gives
            ' MenuImport_PRE.
            If FileName <> "" Then ' this is for the import commands, all other invocations are file references.
                ErrorHandling(ex.Message, "MenuImport" & Mid(FileName, Len(FileName) - 2, 3).ToUpper, ex)
            Else
                ErrorHandling(ex.Message, "MenuImport_PRE", ex)
            End If
        End Try

        AppErrs.FnPt = 1018070

        Try
            ' A forced garbage collection follows the load, and any exception from it is ignored.
            GC.Collect()
        Catch ex As Exception

        End Try

        AppErrs.FnPt = 1018080

        ' Volume is overwritten for every body, not only the new ones, and then BodySelected
        ' refreshes the current selection _SelBody.
        If Bodies IsNot Nothing Then
            For n = 0 To Bodies.Length - 1
                Try
                    Bodies(n).Volume = -2
                Catch ex As Exception
                    Bodies(n).Volume = -1
                End Try
            Next
            BodySelected(_SelBody)
        End If

        AppErrs.FnPt = 1018090

        ' The flag is cleared because the facet set has just changed.
        _FacetsConsolidated = False
        Cursor = Nothing

    End Sub

    Private Function GetFileNameExtension(ByVal FileName As String) As String

        ' Returns the extension without its dot, in upper case, so Part.Stl gives STL. A name
        ' without an extension gives an empty string, which falls to Case Else in
        ' FileImportSelection.
        Return Mid(My.Computer.FileSystem.GetFileInfo(FileName).Extension, 2).ToUpper

    End Function

    ''' <summary>
    ''' Replaces spaces inside double-quoted segments with ChrW(1) so they survive splitting on spaces.
    ''' </summary>
    Private Function MaskQuotedSpaces(ByVal s As String) As String
        ' Each quote toggles the state before it is appended, so quotes are kept and only the
        ' spaces between them change. For example, in a "b c" d only the space between b and c is
        ' masked, and an unmatched quote masks every later space.
        Dim sb As New System.Text.StringBuilder(s.Length)
        Dim inQuote As Boolean = False
        For Each ch As Char In s
            If ch = """"c Then inQuote = Not inQuote
            sb.Append(If(inQuote AndAlso ch = " "c, ChrW(1), ch))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Keeps only the file names whose extension is allowed and returns them as an array. Without
    ''' multi-load, only the first name is checked and FE formats are refused. With multi-load but
    ''' no FE licence, each name is checked against the surface formats only; with both, either list
    ''' may match. IsExport adds STP.
    ''' </summary>
    Private Function CheckFileNameExtension(ByVal AllowMultiLoad As Boolean, ByVal AllowFELoad As Boolean,
                         ByVal FileNames() As String, Optional ByVal IsExport As Boolean = False) As String()

        ' Enumerable.Contains on these arrays compares case-sensitively regardless of Option
        ' Compare Text, so matches depend on GetFileNameExtension returning upper case.
        Dim goodExt() As String = {"STL", "TXT", "OBJ", "DAE", "GDML", "VRML", "WRML", "WRL", "X3D", "CWF"}
        Dim goodFEExt() As String = {"NAS", "BDF", "DAT", "POLY", "GEO", "GEOM", "OUT", "NEU", "CASE", "MSH", "GMSH", "CFE"}
        Dim outFiles As New List(Of String)

        If IsExport Then

            ' ReDim to the current Length grows the array by one slot, which then receives STP.
            ReDim Preserve goodExt(goodExt.Length)
            goodExt(goodExt.Length - 1) = "STP"

        End If

        ' see if we want to load the multiple files
        If Not AllowMultiLoad Then

            ' we can only load one file
            If Not goodFEExt.Contains(GetFileNameExtension(FileNames(0))) AndAlso goodExt.Contains(GetFileNameExtension(FileNames(0))) Then
                outFiles.Add(FileNames(0))
            End If

        ElseIf Not AllowFELoad Then

            ' we can load multiple files, but no FE Files allowed
            For i As Integer = 0 To FileNames.Length - 1
                If Not goodFEExt.Contains(GetFileNameExtension(FileNames(i))) AndAlso
                        goodExt.Contains(GetFileNameExtension(FileNames(i))) Then outFiles.Add(FileNames(i))
            Next

        Else

            ' we can load multiple files
            For i As Integer = 0 To FileNames.Length - 1
                If goodFEExt.Contains(GetFileNameExtension(FileNames(i))) OrElse
                   goodExt.Contains(GetFileNameExtension(FileNames(i))) Then outFiles.Add(FileNames(i))
            Next

        End If

        ' An upper bound of Count - 1 gives a zero-length array when nothing passed, so callers
        ' get an empty array rather than Nothing.
        Dim str(outFiles.Count - 1) As String
        outFiles.CopyTo(str)
        Return str

    End Function

#End Region

#End Region

End Class

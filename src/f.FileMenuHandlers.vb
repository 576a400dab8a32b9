' Handles the window's File and Tools menus. It opens and saves .ibf files through dialogs, builds
' the Demo menu from a downloaded index and loads the chosen demo as STL or GEO data, and turns a
' Nastran bulk file's pressure loads into a node-averaged CSV. It also opens the settings,
' language and volume-mesh tools, and has helpers that zip and delete local files. Most handlers
' call SetCulture first and record FnName, FnPt or UserSteps, so ErrorHandling and AppErrs can
' report where a failure happened. Option Compare Text makes = and Select Case string comparisons
' in this file case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D

Partial Public Class f
    Inherits Window

#Region " Menu Items and Variables "

    ''' <summary>
    ''' File name currently shown in the title bar; mnuDemo_Selected sets it to the demo's file name
    ''' from the menu Tag.
    ''' </summary>
    Public UseFileName As String
    ''' <summary>
    ''' Cleared to Nothing whenever a demo is loaded, so no earlier base name carries over to the
    ''' demo model.
    ''' </summary>
    Public UseFileBaseName As String



    'License Controls:


#End Region

#Region " Program Routine "

    ''' <summary>
    ''' Deletes each path permanently, skipping the recycle bin, and shows only error dialogs; there
    ''' is no catch, so an exception on one path leaves the later paths untouched.
    ''' </summary>
    Private Sub RemoveLocalFile(ByVal FileNames As String())
        For Each FileName As String In FileNames
            My.Computer.FileSystem.DeleteFile(FileName, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
        Next
    End Sub

    ''' <summary>
    ''' Opens the package at ZipName, or creates it, and adds one file as a new part; Finally closes
    ''' the package so it is written out even if adding fails.
    ''' </summary>
    Private Sub ZipFile(ByVal FileName As String, ByVal ZipName As String)
        Dim Zip As System.IO.Packaging.Package = System.IO.Packaging.Package.Open(ZipName, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite)
        Try
            AddToArchive(Zip, FileName)
        Finally
            Zip.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The part name comes from the path with spaces turned to underscores, keeping only the file
    ''' name after a leading slash: "C:\My Data\part 1.stl" becomes "/part_1.stl". CreatePart throws
    ''' if the archive already holds a part with that name. The whole file is read into memory
    ''' before writing.
    ''' </summary>
    Private Sub AddToArchive(ByVal zip As System.IO.Packaging.Package, ByVal fileToAdd As String)
        Dim zipUriString As String = fileToAdd.Replace(" ", "_")
        Dim zipUri As String = String.Concat("/", IO.Path.GetFileName(zipUriString))
        Dim partUri As New Uri(zipUri, UriKind.Relative)
        Dim contentType As String = System.Net.Mime.MediaTypeNames.Application.Zip
        Dim pkgPart As System.IO.Packaging.PackagePart = zip.CreatePart(partUri, contentType, IO.Packaging.CompressionOption.Normal)
        Dim bites As Byte() = IO.File.ReadAllBytes(fileToAdd)

        ' Retries the write until it succeeds or more than 10 seconds have passed; exceptions are
        ' swallowed, so if every try fails the part stays empty and no error reaches the caller.
        Dim starttime As DateTime = Now
        Dim success As Boolean = False
        Do
            Try
                pkgPart.GetStream().Write(bites, 0, bites.Length)
                success = True
            Catch ex As Exception
            End Try
            If success = True Then
                Exit Do
            End If
            ' Duration keeps the elapsed time non-negative even if the clock moves backwards.
            If (Now - starttime).Duration.TotalSeconds > 10.0 Then
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Returns the stored OAuth key as it is; no request is made here.
    ''' </summary>
    Private Function GetOAuthAccess() As String
        Return OnshapeData.OnshapeOAuth.OAuthKey
    End Function

#End Region

#Region " FILE Menu Items "

    ''' <summary>
    ''' Shows a single-selection .ibf dialog; CheckFileExists means LoadIBF only ever gets an
    ''' existing path, and any loader exception is reported under "MenuOpen".
    ''' </summary>
    Private Sub mnuOpen() Handles Menu_Open.Click

        'call localization:       
        SetCulture(AppCulture)

        'get and declare the dialog box:
        Dim dialog As New Microsoft.Win32.OpenFileDialog

        Try

            'set properties:
            With dialog
                .Filter = "InStep Data File(*.ibf)|*.ibf|All Files(*.*)|*.*"
                .CheckFileExists = True
                .Multiselect = False
                .Title = "Open InStep File"
            End With

            'show dialog box:
            If dialog.ShowDialog Then
                LoadIBF(dialog.FileName)
            End If

        Catch ex As Exception
            ErrorHandling(ex.Message, "MenuOpen", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Saves via SaveIBF to the chosen path; OverwritePrompt makes the dialog ask before replacing
    ''' an existing file.
    ''' </summary>
    Private Sub mnuSave() Handles Menu_Save.Click

        'call localization:       
        SetCulture(AppCulture)

        'get and declare the dialog box:
        Dim dialog As New Microsoft.Win32.SaveFileDialog

        Try

            'set properties:
            With dialog
                .Filter = "InStep Binary Files(*.ibf)|*.ibf|All Files(*.*)|*.*"
                .FilterIndex = 1
                .OverwritePrompt = True
            End With

            'show dialog box:
            If dialog.ShowDialog Then

                SaveIBF(dialog.FileName)

                'report to user:
                Dim oWrite As New System.IO.StreamReader(dialog.FileName)
                StatusUpdate(LANG.Translate("Saved File to", " ") & dialog.FileName & " (" & oWrite.BaseStream.Length.ToString & " bytes)", True)
                oWrite.Close()

            End If
        Catch ex As Exception
            ErrorHandling(ex.Message, "MenuSave", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the Demo menu from the index fetched by DemoFiles; no Handles clause, so it runs
    ''' only where it is wired up elsewhere.
    ''' </summary>
    Private Sub mnuDemo_Populate(ByVal sender As Object, ByVal s As RoutedEventArgs)

        Try

            'get and adjust UI to user-selected language:
            'also needed for error handling, since errors are added to the language code file...
            SetCulture(AppCulture)

            'initialize:
            FnName = "mainDemoPopulate"

            'get the index from the web server:
            Dim provider As New DemoFiles("index.txt")
            FnPt = 1
            Dim IndexData As List(Of Tuple(Of String, String, String)) = provider.GetIndexData
            FnPt = 2

            'clear the menu:
            mnu_Demo.Items.Clear()
            ' FnPt is 3 before the loop and goes up by one per item, so a failure at zero-based
            ' item k leaves FnPt at 4 + k; 999 marks a finished build.
            FnPt = 3

            'build the Demo menu:
            Dim i As Integer
            For i = 0 To IndexData.Count - 1
                Dim mnu As New MenuItem
                FnPt += 1
                ' Item2 is the visible header. The Tag joins Item1 (file name) and Item3 (option
                ' letters) with a comma, e.g. "part.stl,ws", which mnuDemo_Selected splits again.
                mnu.Header = IndexData(i).Item2
                mnu.Tag = IndexData(i).Item1.ToString & "," & IndexData(i).Item3.ToString
                AddHandler mnu.Click, AddressOf mnuDemo_Selected
                mnu_Demo.Items.Add(mnu)
            Next

            FnPt = 999

        Catch ex As Exception
            ' The exception is put in the shared ErrEx before the asynchronous submission, then
            ' reported locally under "MenuDemos_Loading".
            ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "MenuDemos_Loading", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Downloads and loads the demo named in the clicked item's Tag. id1 starts as "none", so a
    ''' failure before the URL is built is reported as "MenuDemos_none".
    ''' </summary>
    Private Sub mnuDemo_Selected(ByVal sender As Object, ByVal s As RoutedEventArgs)

        FnName = "mainDemoMenuSelected"
        Dim mnu As MenuItem
        Dim id1 As String = "none"

        Try

            'get and adjust UI to user-selected language:
            SetCulture(AppCulture)
            FnName = "MainDemoMenuSelected"
            FnPt = 1

            'typecast sender to an object that allows access like a menu item
            mnu = DirectCast(sender, MenuItem)
            FnPt = 2

            'save user-step:
            Dim StepNm As String = AppErrs.UserStepName("MainMenuSelDemo" & mnu.Header.ToString)
            AppErrs.UserSteps.Add(StepNm)

            'get the selected demo file:
            Dim KeyVals() As String = mnu.Tag.ToString.Split(New Char() {","C}, StringSplitOptions.RemoveEmptyEntries)
            FnPt = 3

            'build full web path:
            Dim inURI As String = "http://downloads.example/instep/_demo/" & KeyVals(0)
            FnPt = 4
            id1 = inURI
            FnPt = 5

            'Declare the actual source file:
            UseFileName = KeyVals(0)
            FnPt = 6

            'set title-bar:
            CurrentTitleBase = AppName + "   - " + UseFileName
            FnPt = 7
            Me.Title = CurrentTitleBase
            FnPt = 8

            'reset default settings for functions:
            _SurfaceMeshLoaded = False
            _VolMeshLoaded = False
            _FacetsConsolidated = False

            'reset FileNames:
            UseFileBaseName = Nothing

            'reinitialize:
            VolMesh = Nothing
            Bodies = Nothing
            FnPt = 9

            'start timer:
            Dim oTimer As New System.Diagnostics.Stopwatch
            oTimer.Start()

            'download file:
            StatusUpdate(LANG.Translate("Downloading Demo File", "..."), True)
            Dim provider As New DemoFiles(inURI)
            Dim DemoData As Byte() = provider.GetStreamData

            'stop the timer:
            oTimer.Stop()

            'show statistics of download to user:
            FnPt = 10
            ' Elapsed time is truncated to tenths, not rounded: 2345 ms gives 2345 \ 1000 = 2 and
            ' (2345 Mod 1000) \ 100 = 3, shown as "2.3 seconds".
            StatusUpdate(LANG.Translate("Download Complete", ":") & vbCrLf &
                DemoData.Length & " " & LANG.Translate("bytes in", " ") &
                (oTimer.ElapsedMilliseconds \ 1000).ToString & "." &
                ((oTimer.ElapsedMilliseconds Mod 1000) \ 100).ToString & " " &
                LANG.Translate("seconds"), True)

            'load GEO data:
            FnPt = 11

            ' Only the last three characters of the URL choose the loader: "x.stl" goes to the STL
            ' path and anything else is treated as GEO. Both loaders get an empty name and the
            ' downloaded bytes.
            If Right(inURI, 3).ToUpper = "STL" Then

                'load STL file:
                FnPt = 12
                LoadBinSTL("", DemoData)

            Else

                'load GEO file:
                FnPt = 22

                'reinitialize the volume mesh data:
                VolMesh = Nothing

                LoadGEO("", DemoData)
            End If

            'free memory:
            DemoData = Nothing

            'enable options depending on the web name:
            FnPt = 30
            ' Option letters: "w" shows the export menu and button and its absence hides them; "s"
            ' sets the surface flag; "v" sets the volume flag. Because "v" is checked after "s",
            ' "sv" ends with only the volume flag set; "ws" gives export visible and a surface
            ' mesh.
            If KeyVals.Length >= 2 Then
                If InStr(KeyVals(1).ToLower, "w") = 0 Then
                    Me.Menu_Export.Visibility = System.Windows.Visibility.Collapsed
                    Me.BtnExport.Visibility = System.Windows.Visibility.Collapsed
                Else
                    Me.Menu_Export.Visibility = System.Windows.Visibility.Visible
                    Me.BtnExport.Visibility = System.Windows.Visibility.Visible
                End If

                If InStr(KeyVals(1).ToLower, "s") > 0 Then
                    _SurfaceMeshLoaded = True
                    _VolMeshLoaded = False
                End If

                If InStr(KeyVals(1).ToLower, "v") > 0 Then
                    _SurfaceMeshLoaded = False
                    _VolMeshLoaded = True
                End If
            End If

            FnPt = 40
            Try
                ' The wizard runs only when the config says "auto" and a surface mesh was flagged.
                ' Its own Try reports a wizard failure under "ErrorWiz" without treating the demo
                ' load as failed.
                If CFG.StartupErrorWiz.ToLower = "auto" And _SurfaceMeshLoaded Then
                    'run the importer:
                    RunImportAnalysisWizard(Me, Nothing)
                End If
            Catch ex As Exception
                ErrorHandling(ex.Message, "ErrorWiz", ex)
            End Try

        Catch ex As Exception
            ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "MenuDemos_" & id1, ex)
        End Try

        ' Reached both after success and after a handled failure.
        FnPt = 50

    End Sub

    ''' <summary>
    ''' Uses AppInfo.UsrCulture, not AppCulture, records the step, then closes the window.
    ''' </summary>
    Private Sub mnuExit() Handles Menu_Exit.Click

        'set culture:
        SetCulture(AppInfo.UsrCulture)

        'prepare error module:
        FnName = "mainExit"
        UserSteps.Add("MainExitClick")

        Me.Close()

    End Sub

    ''' <summary>
    ''' Reads the chosen file twice. The first pass finds the smallest positive GRID id and the
    ''' smallest positive CQUA/CTRI element id, so ids become zero-based array offsets: GRID ids
    ''' 1001–1500 give NodeMinIndx 1001, and node 1001 lands at index 0.
    ''' </summary>
    Private Sub mnuExtractPressures() Handles Tools_ExtractPressure.Click
        'Extract pressure-section from Dat / Nastran File

        'set culture:
        SetCulture(AppCulture)

        'prepare log:
        FnName = "MainExtractPressures"
        UserSteps.Add("MainExtractPressuresClick")

        'prompt the user to open a data file:
        Dim dialog As New Microsoft.Win32.OpenFileDialog
        With dialog
            .Filter = "Nastran Files(*.dat;*.bdf;*.nas)|*.dat;*.bdf;*.nas|All Files(*.*)|*.*"
            .Title = "Load Pressure Data-File"
        End With

        'show the dialog and get the selected option:
        If dialog.ShowDialog Then

            'define the reader:
            Dim oRead As New System.IO.StreamReader(dialog.FileName)

            'Variables:
            Dim inStr As String
            Dim arlStr As String
            ' Starts with room for 100001 nodes; an offset past the end grows the array to that
            ' offset plus 10000.
            Dim iNodes(100000) As Windows.Media.Media3D.Point3D

            Dim iPls As New ArrayList
            ' Each element slot holds a list of node-id arrays, one per connectivity line read for
            ' that id.
            Dim iElms(100000) As IntegerArrayList

            Dim i As Integer, j As Integer

            Dim NodeCount As Integer = 0
            Dim ElmCount As Integer = 0

            'get the lowest-indexes to ensure arrays are not excessively large:
            Dim NodeMinIndx As Integer = Integer.MaxValue
            Dim ElmMinIndx As Integer = Integer.MaxValue
            Dim tempindx As Integer

            StatusUpdate(LANG.Translate("Reading Data", "..."), False)
            Try
            Do
                inStr = oRead.ReadLine

                ' Fixed-width fields: the id sits in columns 9–16. Lines starting with any other
                ' keyword are ignored in both passes.
                If Mid(inStr, 1, 4).ToLower = "grid" Then
                    'grid-point:
                    tempindx = CInt(Mid(inStr, 9, 8))
                    If tempindx < NodeMinIndx AndAlso tempindx > 0 Then
                        NodeMinIndx = tempindx
                    End If
                ElseIf Mid(inStr, 1, 4).ToLower = "cqua" Then
                    tempindx = CInt(Mid(inStr, 9, 8))
                    If tempindx < ElmMinIndx AndAlso tempindx > 0 Then
                        ElmMinIndx = tempindx
                    End If
                ElseIf Mid(inStr, 1, 4).ToLower = "ctri" Then
                    tempindx = CInt(Mid(inStr, 9, 8))
                    If tempindx < ElmMinIndx AndAlso tempindx > 0 Then
                        ElmMinIndx = tempindx
                    End If
                End If
            Loop Until oRead.EndOfStream
            oRead.Close()

            'prepare for reading:
            oRead = New System.IO.StreamReader(dialog.FileName)

            StatusUpdate(" " & LANG.Translate("Done"), True)
            StatusUpdate(LANG.Translate("Extracting Information", "..."), False)
            Do
                inStr = oRead.ReadLine

                Select Case Mid(inStr, 1, 4).ToLower
                    Case "grid"
                        ' GRID coordinates come from columns 25–32, 33–40 and 41–48. NodeCount
                        ' holds the highest offset, not a count of nodes.
                        Dim gId As Integer = CInt(Mid(inStr, 9, 8))
                        Dim t As Integer = gId - NodeMinIndx
                        If t > iNodes.Length - 1 Then
                            ReDim Preserve iNodes(t + 10000)
                        End If
                        iNodes(t) = New Point3D(CDbl(Mid(inStr, 25, 8)), CDbl(Mid(inStr, 33, 8)), CDbl(Mid(inStr, 41, 8)))
                        If t > NodeCount Then NodeCount = t

                    ' For a "pload4*" line the next line is read as its continuation. The element
                    ' id comes from columns 33–40; the pressures come from 41–56 and 57–72, plus
                    ' 9–24 and 25–40 of the continuation.
                    Case "ploa"
                        If Mid(inStr, 1, 7).ToLower = "pload4*" Then
                            arlStr = oRead.ReadLine
                        Else
                            arlStr = ""
                        End If
                        ' Each record is {element offset, pressures...}: five values when the
                        ' continuation is at least 40 characters long, otherwise four.
                        Dim t As Integer = CInt(Mid(inStr, 33, 8)) - ElmMinIndx
                        If arlStr.Length >= 40 Then
                            iPls.Add(New Double() {t, CDbl(Mid(inStr, 41, 16)), CDbl(Mid(inStr, 57, 16)), CDbl(Mid(arlStr, 9, 16)), CDbl(Mid(arlStr, 25, 16))})
                        Else
                            iPls.Add(New Double() {t, CDbl(Mid(inStr, 41, 16)), CDbl(Mid(inStr, 57, 16)), CDbl(Mid(arlStr, 9, 16))})
                        End If

                    Case "cqua"
                        ' Quad lines give four node ids (columns 25–56) and triangle lines give
                        ' three; columns 17–24 are skipped.
                        Dim gId As Integer = CInt(Mid(inStr, 9, 8))
                        Dim t As Integer = gId - ElmMinIndx
                        If t > iElms.Length - 1 Then
                            ReDim Preserve iElms(t + 10000)
                        End If
                        If iElms(t) Is Nothing Then iElms(t) = New IntegerArrayList
                        iElms(t).AL.Add(New Integer() {CInt(Mid(inStr, 25, 8)), CInt(Mid(inStr, 33, 8)), CInt(Mid(inStr, 41, 8)), CInt(Mid(inStr, 49, 8))})
                        If t > ElmCount Then ElmCount = t

                    Case "ctri"
                        Dim gId As Integer = CInt(Mid(inStr, 9, 8))
                        Dim t As Integer = gId - ElmMinIndx
                        If t > iElms.Length - 1 Then
                            ReDim Preserve iElms(t + 10000)
                        End If
                        If iElms(t) Is Nothing Then iElms(t) = New IntegerArrayList
                        iElms(t).AL.Add(New Integer() {CInt(Mid(inStr, 25, 8)), CInt(Mid(inStr, 33, 8)), CInt(Mid(inStr, 41, 8))})
                        If t > ElmCount Then ElmCount = t

                End Select
            Loop Until oRead.EndOfStream
            oRead.Close()
            Catch ex As Exception
                ErrorHandling(ex.Message, "ExtractPressures", ex)
                Exit Sub
            Finally
                oRead.Close()
            End Try

            ' Trims both arrays to the highest offset seen plus one.
            ReDim Preserve iNodes(NodeCount)
            ReDim Preserve iElms(ElmCount)

            ' Indexed by node offset; each entry collects every pressure applied to that node by
            ' any element.
            Dim oNodesCont(NodeCount) As IntegerArrayList
            Dim PresNode As Double

            '---------------------------------------------------------------------
            '---------------------------------------------------------------------
            ' Calculate the Pressure-Node Values:

            'Loop through each Pressure Value:
            For i = 0 To iPls.Count - 1
                Dim ElmDat() As Double = CType(iPls.Item(i), Double())
                Dim ElmNodes() As Integer = DirectCast(iElms(CInt(ElmDat(0))).AL.Item(0), Integer())

                'Loop through each node defined by the Pressure Data:
                For j = 1 To ElmDat.Length - 1

                    'Node for this Pressure Node:
                    Dim TNd As Integer = ElmNodes(j - 1) - NodeMinIndx

                    'Ensure the array of nodes is large enough:
                    If TNd > oNodesCont.Length - 1 Then ReDim Preserve oNodesCont(TNd + 10000)

                    'Open the contour:
                    If oNodesCont(TNd) Is Nothing Then
                        oNodesCont(TNd) = New IntegerArrayList
                    End If

                    'Add Value to Contour:
                    oNodesCont(TNd).AL.Add(ElmDat.GetValue(j))

                Next
            Next

            'Average the Nodes in the ArrayList:
            For i = 0 To oNodesCont.Length - 1
                If oNodesCont(i) Is Nothing = False Then
                    PresNode = 0
                    For j = 0 To oNodesCont(i).AL.Count - 1
                        PresNode += CDbl(oNodesCont(i).AL.Item(j))
                    Next
                    PresNode /= oNodesCont(i).AL.Count
                    oNodesCont(i).AL.Clear()
                    oNodesCont(i).AL.Add(PresNode)
                End If
            Next
            '---------------------------------------------------------------------
            '---------------------------------------------------------------------

            Dim oSV As New Microsoft.Win32.SaveFileDialog
            Try
                With oSV
                    .Filter = "CSV Files(*.csv)|*.csv|All Files(*.*)|*.*"
                    .Title = "Save Pressure Data"
                End With

                'show the dialog and get the selected option:
                If oSV.ShowDialog Then

                    ' Writes a fixed header, then one "x,y,z,p" line per pressured node. Values
                    ' are written as read, with no unit conversion; numbers are formatted by the
                    ' current culture when concatenated.
                    Using oWrite As New System.IO.StreamWriter(oSV.FileName)
                    oWrite.WriteLine("# Name of the Boundary that will be modified by the data :")
                    oWrite.WriteLine("[Name]")
                    oWrite.WriteLine("PressureData")
                    oWrite.WriteLine("[Spatial Fields]")
                    oWrite.WriteLine("x,y,z")
                    oWrite.WriteLine("# Data defining the new Pressure values:")
                    oWrite.WriteLine("[Data]")
                    oWrite.WriteLine("x [mm],y [mm], z[mm], p [psi]")

                    For i = 0 To oNodesCont.Length - 1
                        If oNodesCont(i) Is Nothing = False Then
                            oWrite.WriteLine(iNodes(i).X & "," & iNodes(i).Y & "," & iNodes(i).Z & "," & oNodesCont(i).AL.Item(0).ToString)
                        End If
                    Next

                    oWrite.Close()
                    End Using
                End If
            Catch ex As Exception
                ErrEx = ex
                AppErrs.SubmitCurrentErrAsync()
                ErrorHandling(ex.Message, "ExtractPressures", ex)
                Exit Sub
            End Try

            ' Shown whether or not a CSV was saved.
            StatusUpdate(" " & LANG.Translate("Done"), True)
        End If

    End Sub

    ''' <summary>
    ''' Returns silently, before any culture or logging step, when _FELicenseOK is False.
    ''' </summary>
    Private Sub mnuRunVolMeshCheck() Handles mnu_RunVolMeshCheck.Click

        'RunVolumeMeshWarningWizard:

        'does the user have a license?
        If _FELicenseOK = False Then Exit Sub

        'get and adjust UI to user-selected language:
        SetCulture(AppCulture)
        FnName = "MainRunVolCheck"
        UserSteps.Add("MainRunVolCheckClick")

        'load the wizard:
        FindAndFixVolMeshIssues()

    End Sub

    ''' <summary>
    ''' Records the step and opens the 3D configuration tool.
    ''' </summary>
    Private Sub mnuSettings() Handles mnu_Settings.Click

        'get and adjust UI to user-selected language:
        SetCulture(AppCulture)
        UserSteps.Add("MainMenuSettingsClick")

        'load the 3D-config tool:
        tlbConfig3D()

    End Sub

    ''' <summary>
    ''' Opens the language window owned by this one, with handlers wired for export, import, XML
    ''' loading and auto-translation. Close does not end this method, so the UpdateLang check still
    ''' runs after a restart request.
    ''' </summary>
    Private Sub mnuLanguage() Handles mnu_Language.Click

        Dim langSel As New windowLang(AppInfo.UsrCulture)
        SetCulture(AppCulture)
        UserSteps.Add("MainMenuLanguageClick")

        With langSel
            .Owner = Me
            .SetLanguage = LANG
            AddHandler .ExportLanguageTXT, AddressOf ExportLanguageTXT
            AddHandler .ImportLanguageTXT, AddressOf ImportLanguageTXT
            AddHandler .LoadLanguageXML, AddressOf LoadLanguageXML
            AddHandler .AutoTranslate, AddressOf AutoConvert
            .ShowDialog()
            If .RestartApplication = True Then Me.Close()
            If .UpdateLang = True Then

                Try
                    ' Rebuilds LANG from AppPath joined to LangFileName by plain concatenation,
                    ' with no separator added. If that fails the application shows a critical
                    ' message and closes.
                    LANG = New LanguageData(AppPath & LangFileName)
                Catch ex As Exception
                    ErrEx = ex
                    AppErrs.SubmitCurrentErrAsync()
                    MsgBox("Unable to load Language file (Error: " & ex.Message &
                           "). Please make sure that there is a file named " & vbCrLf &
                           """" & LangFileName & """" & vbCrLf &
                           "located in """ & AppPath &
                           """. Please report if this error continues." & vbCrLf &
                           "Exiting...", MsgBoxStyle.Critical, "Unable to continue")
                    Me.Close()
                    Exit Sub
                End Try

                Try
                    ' LANG has already been replaced here, so a failure in updating the UI only
                    ' shows an information message.
                    UpdateLanguageItems()
                Catch ex As Exception
                    ErrEx = ex
                    AppErrs.SubmitCurrentErrAsync()
                    MsgBox("Unable to Load Language for GUI", MsgBoxStyle.Information, "Error updating language")
                End Try

            End If
        End With

    End Sub

#End Region

End Class

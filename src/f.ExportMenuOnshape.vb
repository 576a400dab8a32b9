' Exports the loaded bodies or volume mesh to files, and moves models to and from Onshape. The
' export handler gets one or more target names from a save dialog or from a macro tuple. It then
' changes the per-body representations in BodiesDisplay to choose which bodies get written, and
' picks a save routine by each name's extension. A Finally block puts the saved representations
' back. The Onshape handlers build an extension list with GetFileExtensions, show an onshape
' dialog and pass its result to the load or save routine. All handlers record progress in the
' shared FnName and FnPt values for error reporting; the export handler also keeps isInProcess set
' while it runs.
Option Compare Text

Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.IO
Imports System.IO.Path
Imports System.Globalization.CultureInfo
Imports System.Threading

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Holds the 1-based filter position chosen in the last export. Zero means nothing has been
    ''' exported yet in this window. The value is a position in the filter string, so on the next
    ''' call it selects whatever entry sits at that position in the newly built list.
    ''' </summary>
    Private _LastExportIndex As Integer

    ''' <summary>
    ''' MacroCommands is either Nothing, for an interactive export through the save dialog, or a
    ''' Tuple(Of List(Of String), Boolean). The list holds the target file names and the Boolean
    ''' asks for one file per body.
    ''' </summary>
    Private Sub mnuExport(sender As System.Object, e As System.Windows.RoutedEventArgs, Optional MacroCommands As Object = Nothing) Handles Menu_Export.Click
        Dim NName() As String
        Dim sX() As String
        Dim i, j As Integer

        ' The application culture is set first, and the thread culture is then switched to en-US
        ' inside the Try. Numbers written by the save routines therefore use en-US formatting. The
        ' culture is not switched back here.
        SetCulture(AppInfo.AppCulture)
        ' Every early Return below clears isInProcess first, and both the normal path and the
        ' error path reach the reset after the Try.
        isInProcess = True
        FnName = "mainExport"

        Dim sfd As New Microsoft.Win32.SaveFileDialog()

        ' Export needs either a Bodies array or a VolMesh that has elements. Without them the user
        ' is asked to import data first.
        If Bodies Is Nothing Then
            If VolMesh Is Nothing Then
                MsgBox(LANG.Translate("Please import data first", "."), , )
                isInProcess = False
                Return
            ElseIf VolMesh.Element Is Nothing Then
                MsgBox(LANG.Translate("Please import data first", "."), , )
                isInProcess = False
                Return
            End If
        End If

        ' This array receives one representation per body. The Finally block copies it back into
        ' BodiesDisplay, so its length must match Bodies.
        Dim BodiesOrigDisplay(0) As String
        ' The Finally block restores representations only once this is True. It is set after the
        ' naming and validity steps, so aborts before that point restore the display themselves.
        Dim RestoreDisplay As Boolean = False
        If Bodies IsNot Nothing Then
            ReDim BodiesOrigDisplay(Bodies.Length - 1)
        End If
        ' Starts as a one-element array so the Catch block always has a last element to use in its
        ' error tag, even if no file name was split yet.
        Dim Uf() As String = {"NIL"}

        ' The export is refused when the export button is collapsed or the menu item is collapsed
        ' or hidden.
        If BtnExport.Visibility = Windows.Visibility.Collapsed Then
            isInProcess = False
            Return
        ElseIf Menu_Export.Visibility = Windows.Visibility.Collapsed Then
            isInProcess = False
            Return
        ElseIf Menu_Export.Visibility = Windows.Visibility.Hidden Then
            isInProcess = False
            Return
        End If

        ' FnPt is a progress checkpoint that is updated before each step.
        FnPt = 2001

        Try
            Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US", True)

            If MacroCommands Is Nothing Then

                Dim NasSt As String
                ' The licensed finite-element filters are Nastran, Patran, Ensight, CFE, Gmsh and
                ' Fluent, in that order. Each is a description/pattern pair, and the Gmsh/Fluent
                ' branch further down relies on this order.
                If _FELicenseOK Then
                    NasSt = "Nastran Mesh Files(*." & CFG.NastranExtension.ToLower & ")|*." & CFG.NastranExtension.ToLower & "|Patran Neutral File (*.out)|*.out|Ensight Gold Binary Files(*.geo)|*.geo|CFE Mesh Surface Data(*.cfe)|*.cfe|Gmsh Mesh (*.msh)|*.msh|Fluent R13 Mesh (*.msh)|*.msh|"
                Else
                    NasSt = ""
                End If

                Dim SirfSt As String
                If _SurfaceMeshLoaded Then
                    ' These eight surface formats come first in the filter string. STL is position
                    ' 1 and STEP is position 4.
                    SirfSt = "Stereolithography Files(*.stl)|*.stl|" &
                               "Wavefront Object Files(*.obj)|*.obj|" &
                               "Collada Files(*.dae)|*.dae|" &
                               "Step Files(*.stp)|*.stp|" &
                               "GDML Files(*.gdml)|*.gdml|" &
                               "VRML Files(*.vrml)|*.vrml|" &
                               "X3D Files(*.x3d)|*.x3d|" &
                               "Compact Wavefront Files(*.cwf)|*.cwf|"
                Else
                    SirfSt = ""
                End If

                ' Without a volume mesh the finite-element formats are dropped. A surface-only
                ' model gets just one Nastran surface entry instead.
                If Not _VolMeshLoaded Then
                    NasSt = ""
                End If

                If _SurfaceMeshLoaded And Not _VolMeshLoaded Then
                    NasSt = "Nastran Surface Mesh(*." & CFG.NastranExtension.ToLower & ")|*." & CFG.NastranExtension.ToLower & "|"
                End If

                FnPt = 2002

                ' set filename to match imported name
                Dim FileSt As String
                Try
                    ' The imported name loses its last dot segment. For example, "part.v2.stl"
                    ' splits into three pieces and the loop rejoins "part" and "v2" to give
                    ' "part.v2". A name with no dot is kept whole.
                    sX = Split(UseFileName, ".")
                    FileSt = sX(0)
                    For i = 1 To sX.Length - 2
                        FileSt = FileSt & "." & sX(i)
                    Next i
                Catch ex As Exception
                    Try
                        FileSt = UseFileName
                    Catch ex2 As Exception
                        FileSt = "file"
                    End Try
                End Try

                FnPt = 2003

                With sfd
                    'use the filter that has been last used...
                    .Filter = SirfSt & NasSt & "All Files(*.*)|*.*"
                    If _SurfaceMeshLoaded Then
                        If _LastExportIndex > 0 Then
                            .FilterIndex = _LastExportIndex
                        Else
                            ' With a surface mesh loaded, index 4 is the STEP entry, which is the
                            ' default when no earlier choice exists.
                            .FilterIndex = 4
                        End If
                    Else
                        If _LastExportIndex > 0 Then
                            .FilterIndex = _LastExportIndex
                        Else
                            .FilterIndex = 1
                        End If
                    End If
                    .OverwritePrompt = True
                    .FileName = FileSt

                End With

                ' A cancelled dialog ends the export before any display state is touched.
                If Not sfd.ShowDialog Then
                    isInProcess = False
                    Return
                End If

                ReDim NName(0)
                NName(0) = sfd.FileName
                _fileExportName = NName(0)

                FnPt = 2005

            Else

                'otherwise, we are loading from a macro file - get the file names
                '--- LoadSaveMacro command returns  a tuple that was passed
                Dim MC As Tuple(Of List(Of String), Boolean) = DirectCast(MacroCommands, Tuple(Of List(Of String), Boolean))

                ' The macro names are copied into an array. CheckFileNameExtension may return
                ' fewer names, so only the length is trusted afterwards.
                ReDim NName(MC.Item1.Count - 1)
                MC.Item1.CopyTo(NName)

                If NName.Length > 0 Then NName = CheckFileNameExtension(False, _FELicenseOK, NName, True)
                FnPt = 2011
                If NName.Length > 0 Then
                    _fileExportName = NName(0)

                    If MC.Item2 Then
                        'need to append the number if multiple writes.... 
                        Dim nam As String = ChangeExtension(NName(0), Nothing)
                        Dim ext() As String = NName(0).Split("."c)
                        ReDim NName(Bodies.Length - 1)
                        For i = 0 To NName.Length - 1
                            NName(i) = nam & "_" & i & "." & ext(ext.Length - 1)
                        Next
                    Else
                        'just use the first one as its only one file...
                        NName(0) = NName(0)
                    End If

                Else
                    MsgBox("Error: no files defined")
                    isInProcess = False
                    Return
                End If
                FnPt = 2012

                ' Multi-write saves each body's current representation so it can be shown again on
                ' its own pass. Single-write records FULL for every body, so the Finally block
                ' leaves all bodies FULL after export.
                If MC.Item2 Then
                    'For multiple writes, set a bunch of body representations
                    ReDim BodiesOrigDisplay(Bodies.Length - 1)
                    For i = 0 To Bodies.Length - 1
                        BodiesOrigDisplay(i) = BodiesDisplay(i).Representation
                    Next
                Else
                    'for a single file, set all the bodies to full
                    If Bodies IsNot Nothing Then
                        ReDim BodiesOrigDisplay(Bodies.Length - 1)
                        For i = 0 To Bodies.Length - 1
                            BodiesOrigDisplay(i) = "FULL"
                        Next
                    End If
                    ' A single macro write uses only the first name.
                    ReDim Preserve NName(0)
                End If
                FnPt = 2013

            End If

            FnPt = 2020

            'if ExportGoodDataOnly is set or not
            If CFG.ExportGoodDataOnly <> "all" Then
                If _SurfaceMeshLoaded Then
                    If Bodies IsNot Nothing Then
                        If MacroCommands Is Nothing Then

                            'ok - only do this if data is a surface mesh

                            'figure out the original setting for body display...FULL, WIREFRAME, TRANSPARENT, etc
                            For i = 0 To Bodies.Length - 1
                                ' A missing representation is treated as FULL, both for display
                                ' and for the saved copy that is restored later.
                                If BodiesDisplay(i).Representation Is Nothing Then
                                    BodiesDisplay(i).Representation = "FULL"
                                End If
                                BodiesOrigDisplay(i) = BodiesDisplay(i).Representation
                            Next

                            FnPt = 2021

                            'count the bodies that are shown in full
                            Dim suppressedbodies As Integer = 0
                            For i = 0 To Bodies.Length - 1
                                If BodiesDisplay(i).Representation.ToUpper = "FULL" Then
                                    suppressedbodies += 1
                                End If
                            Next

                            FnPt = 2022

                            'now check to see if any Parts have a error, or
                            Dim BodiesFullAndValid() As Boolean
                            ' BodyContainsValidDataOnly returns one flag per body, indexed the
                            ' same way as BodiesDisplay.
                            BodiesFullAndValid = BodyContainsValidDataOnly()

                            Dim ValidParts As Integer = 0
                            ' ValidParts counts valid bodies whatever their representation. Zero
                            ' means no body at all can be exported under the current setting.
                            For i = 0 To BodiesFullAndValid.Length - 1
                                If BodiesFullAndValid(i) Then
                                    ValidParts += 1
                                End If
                            Next

                            FnPt = 2023

                            'count the bodies that are shown in full and valid
                            Dim InvalidParts As Integer = 0
                            For i = 0 To BodiesFullAndValid.Length - 1
                                If BodiesDisplay(i).Representation.ToUpper = "FULL" Then
                                    If BodiesFullAndValid(i) Then
                                        InvalidParts += 1
                                    End If
                                End If
                            Next

                            FnPt = 2024

                            'now adjust the values so that only valid bodies are enabled.
                            For i = 0 To BodiesDisplay.Length - 1
                                If BodiesFullAndValid(i) = False Then
                                    BodiesDisplay(i).Representation = "SUPPRESSED"
                                End If
                            Next

                            FnPt = 2025

                            Dim ext() As String = {"stp"}
                            Try
                                ' Only the last name is checked. For example, "C:\out\Model.STEP"
                                ' becomes lowercase, splits on dots and ends in "step". If
                                ' anything fails, STEP is assumed.
                                ext = NName(NName.Length - 1).ToLower.Split({"."c}, StringSplitOptions.RemoveEmptyEntries)
                            Catch ex As Exception
                                'fails if no dot
                                ext = {"stp"}
                            End Try

                            FnPt = 2026

                            ' Only STEP targets get the warning and override prompts. Other
                            ' formats are written with the invalid bodies silently suppressed.
                            If ext(ext.Length - 1) = "stp" OrElse ext(ext.Length - 1) = "step" Then
                                'Only if exporting as a STEP file... alert the user to any issues

                                If ValidParts > 0 Then
                                    ' With 5 bodies shown FULL of which 3 are valid, the status
                                    ' reads "3 of 5" and a notice says only part of the data will
                                    ' be written.
                                    If suppressedbodies <> InvalidParts Then
                                        StatusUpdate(InvalidParts.ToString & " " & LANG.Translate("of", " ") & suppressedbodies.ToString & " " & LANG.Translate("Bodies contain valid data for export", ".") & vbNewLine & LANG.Translate("Only valid bodies are exported under the current settings"), True)
                                        MsgBox(LANG.Translate("Note that only some of the bodies are valid for export. Check settings and quality of data if necessary. Will attempt to export remaining data", "."), vbInformation + vbOKOnly, LANG.Translate("Partial Data Export"))
                                    End If
                                Else

                                    Dim result As MsgBoxResult = MsgBox(LANG.Translate("All loaded bodies have uncorrected faults", ".") & vbNewLine & LANG.Translate("Do you wish to override the setting and export all bodies anyway (problems may occur during import of the data)", "?"), MsgBoxStyle.YesNo, LANG.Translate("No valid bodies found"))
                                    ' Both answers put the original representations back. No
                                    ' aborts before RestoreDisplay is set, so nothing else is
                                    ' restored. Yes exports with the display as the user had it,
                                    ' skipping the filter.
                                    If result.Equals(MsgBoxResult.Cancel) OrElse result.Equals(MsgBoxResult.No) Then
                                        For i = 0 To Bodies.Length - 1
                                            BodiesDisplay(i).Representation = BodiesOrigDisplay(i)
                                        Next
                                        StatusUpdate(LANG.Translate("Export aborted by user"), True)
                                        isInProcess = False
                                        Return
                                    Else
                                        For i = 0 To Bodies.Length - 1
                                            BodiesDisplay(i).Representation = BodiesOrigDisplay(i)
                                        Next
                                        StatusUpdate("(" & LANG.Translate("Export Check bypassed", ")"), True)
                                    End If
                                End If
                            End If

                            FnPt = 2027

                        End If
                    End If
                End If
            End If

            FnPt = 2030
            ' From here on the Finally block restores the saved representations on any exit.
            RestoreDisplay = True

            ' Each pass writes one target name. Interactive exports and single macro writes have
            ' one name, so the loop runs once.
            For i = 0 To NName.Length - 1
                If MacroCommands Is Nothing Then
                Else
                    If CType(MacroCommands, Tuple(Of List(Of String), Boolean)).Item2 Then
                        FnPt = 2031
                        ' On multi-write pass i, every body is suppressed and then body i alone is
                        ' given its saved representation, or FULL if none was saved. Each file
                        ' therefore holds exactly one body.
                        For j = 0 To Bodies.Length - 1 'ENTRY FOR MULTIPLE WRITES - do all the other bodies first
                            BodiesDisplay(j).Representation = "SUPPRESSED"
                        Next
                        FnPt = 2032
                        If BodiesOrigDisplay(i) IsNot Nothing Then
                            BodiesDisplay(i).Representation = BodiesOrigDisplay(i) 'then the one we are wanting...
                        Else
                            BodiesDisplay(i).Representation = "FULL"
                        End If
                        FnPt = 2033
                    Else
                        FnPt = 2041
                        If Bodies IsNot Nothing Then
                            For j = 0 To Bodies.Length - 1 'ENTRY FOR SINGLE WRITE - do all the other bodies first
                                BodiesDisplay(j).Representation = "FULL"
                            Next
                        End If
                        ' For a single write the names are cut to one and the counter is set to 0,
                        ' so the loop ends after this pass.
                        ReDim Preserve NName(0)
                        i = NName.Length - 1
                        FnPt = 2042
                    End If
                End If

                FnName = "STPExport"
                FnPt = 2051
                ' The extension is the text after the last dot. Option Compare Text and ToLower
                ' make the Select Case match case-insensitive.
                Uf = NName(i).Split("."c)

                ' The dialog's filter position is saved so the next interactive export opens on
                ' the same entry.
                _LastExportIndex = sfd.FilterIndex

                'name validity is checked already so need to do this in the SAVE functions
                Select Case Uf(Uf.Length - 1).ToLower()
                    Case "stl"
                        FnPt = 2100
                        ' Only the setting value "ascii" chooses text STL; any other value writes
                        ' binary.
                        If CFG.SaveSTLasBinary.ToLower = "ascii" Then
                            SaveASTL(NName(i), Nothing)
                        Else
                            SaveBSTL(NName(i), Nothing)
                        End If
                    Case "txt"
                        FnPt = 2101
                        SaveASTL(NName(i), Nothing)
                    Case "obj"
                        FnPt = 2102
                        SaveOBJ(NName(i), False, Nothing)
                    Case "dae"
                        FnPt = 2103
                        SaveDAE(NName(i), Nothing)
                    Case "gdml"
                        FnPt = 2104
                        SaveGDML(NName(i), Nothing)
                    Case "stp"
                        FnPt = 2105
                        ' The second argument is True only for an interactive export.
                        SaveSTP(NName(i), MacroCommands Is Nothing, Nothing, "body") 'when exporting to a macro file, or batch mode - stronger export
                        FnPt = 21050
                    Case "x3d"
                        FnPt = 2106
                        SaveX3D(NName(i), Nothing)
                    Case "cwf"
                        FnPt = 2107
                        SaveCompressedOBJ(NName(i), Nothing)
                    Case "vrml", "wrl"
                        FnPt = 2108
                        SaveVRML(NName(i), Nothing)
                    Case "nas", "bdf", "dat"
                        FnPt = 2109
                        ' For a surface-only model, Nastran export first asks to build a surface
                        ' mesh from the facets. Cancel returns at once, and the Finally block
                        ' still restores the display.
                        If _SurfaceMeshLoaded AndAlso Not _VolMeshLoaded Then
                            Dim result As MsgBoxResult = MsgBox(LANG.Translate("Export facets to surface mesh", "?"), MsgBoxStyle.OkCancel, LANG.Translate("Extract Facets"))
                            If result = MsgBoxResult.Ok Then
                                SurfMeshFromFacets()
                                StatusUpdate(LANG.Translate("Created", " ") & VolMesh.Element.Length.ToString & " " & LANG.Translate("facets"), True)
                            Else
                                isInProcess = False
                                Return
                            End If
                            SaveNAS(NName(i), Nothing)
                        ElseIf _FELicenseOK Then
                            SaveNAS(NName(i), Nothing)
                        End If
                    Case "out", "neu"
                        FnPt = 2110
                        If _FELicenseOK Then
                            SaveOUT(NName(i), -1)
                        End If
                    Case "geo", "case"
                        FnPt = 2111
                        If _FELicenseOK Then
                            SaveGEO(NName(i))
                        End If
                    Case "msh", "gmsh"     'old, new
                        FnPt = 2112
                        'distinguish between msh (old), msh (Gmsh) and msh (Fluent)
                        Dim ExtFluent As Boolean = True
                        ' The Gmsh filter sits at position 5 in the licensed list without surface
                        ' formats, or at 5 + 8 = 13 with them. Any other position with a .msh name
                        ' selects Fluent, while a .gmsh name always takes the Gmsh route.
                        If sfd.FilterIndex = 5 Or sfd.FilterIndex = 13 Then
                            ExtFluent = False
                        End If
                        If ExtFluent AndAlso Uf(Uf.Length - 1).ToLower <> "gmsh" Then
                            FnPt = 2120
                            If _FELicenseOK Then
                                SaveMSH(NName(i))
                            End If
                        Else
                            FnPt = 2121
                            ' Gmsh version "1.0" uses the version-1 ASCII writer. Other versions
                            ' use the binary writer unless the type setting is "ascii".
                            If CFG.GmshVersion <> "1.0" Then
                                If CFG.GmshType <> "ascii" Then
                                    FnPt = 2122
                                    If _FELicenseOK Then
                                        SaveGmshBin(NName(i))
                                    End If
                                Else
                                    FnPt = 2123
                                    If _FELicenseOK Then
                                        SaveGmshAscii(NName(i))
                                    End If
                                End If
                            Else
                                FnPt = 2124
                                If _FELicenseOK Then
                                    SaveGmshAsciiV1(NName(i))
                                End If
                            End If
                        End If
                    Case "cfe"
                        FnPt = 2113
                        If _FELicenseOK Then
                            SaveCFE(NName(i))
                        End If
                    Case Else
                        FnPt = 2119
                        ' An unknown extension aborts an interactive export. In a macro the name
                        ' is skipped and the loop moves on to the next one.
                        If MacroCommands Is Nothing Then
                            MsgBox(LANG.Translate("Unknown File Extension found. Please enter valid file extensions only"), MsgBoxStyle.Critical, LANG.Translate("Format not supported"))
                            isInProcess = False
                            Return
                        End If
                End Select
            Next

            FnPt = 2200

            FnPt = 2201

        Catch ex As Exception
            ' The error is tagged with the last extension, or "nil" if no name was split yet. If
            ' that report itself throws, a generic unknown-extension tag is used.
            Try
                ErrorHandling(ex.Message, "MenuExport_" & Uf(Uf.Length - 1).ToLower, ex)
            Catch
                ErrorHandling(ex.Message, "MenuExport_UnknExt".ToLower, ex)
            End Try
        Finally
            ' The saved representations are put back only when the validity filter or a macro
            ' could have changed them.
            If RestoreDisplay AndAlso Bodies IsNot Nothing AndAlso BodiesDisplay IsNot Nothing Then
                If CFG.ExportGoodDataOnly <> "all" OrElse MacroCommands IsNot Nothing Then
                    For i = 0 To BodiesDisplay.Length - 1
                        BodiesDisplay(i).Representation = BodiesOrigDisplay(i)
                    Next
                End If
            End If
        End Try

        isInProcess = False

        FnPt = 2202

    End Sub

    ''' <summary>
    ''' Shows the Onshape open dialog with the import extension list and the OAuth access from
    ''' GetOAuthAccess, then loads the downloaded stream. Errors are submitted asynchronously and
    ''' shown with code 31a.
    ''' </summary>
    Private Sub mnuImportOnshape() Handles Menu_ImportOnshape.Click
        FnName = "mainOnshapeImport"
        Try
            Dim Dialog As New onshape(onshape.DialogType.Open, GetOAuthAccess, GetFileExtensions(False))
            Dialog.ShowDialog()
            FnPt = 1
            If Dialog.DataIsAvailable Then
                ' FileName receives the dialog's selected extension and ExportFileName the
                ' selected name. They are passed to LoadOnshapeFile in that order, together with
                ' the stream.
                Dim FileName As String = Dialog.SelectedExtension
                Dim ExportFileName As String = Dialog.SelectedFileName
                FnPt = 2
                LoadOnshapeFile(Dialog.StreamData, FileName, ExportFileName)
            End If
        Catch ex As Exception
            ErrEx = ex
            SubmitCurrentErrAsync()
            MsgBox("Error [31a]: " & ex.Message & "Please report to " & AppInfo.SupportEmail)
        End Try
    End Sub
    Private Sub mnuExportOnshape() Handles Menu_ExportOnshape.Click
        FnName = "mainOnshapeExport"
        If Bodies IsNot Nothing Then
            'See if we should allow export of large data
            Dim PartCnt As Integer = 0
            ' Counts the features of bodies shown FULL, the data that will be uploaded. For
            ' example, two FULL bodies with 20,000 features each give 40,000 and trigger the
            ' prompt.
            For i = 0 To Bodies.Length - 1
                If Bodies(i).Feature IsNot Nothing Then
                    If BodiesDisplay(i).Representation.ToLower = "full" Then
                        PartCnt += Bodies(i).Feature.Length
                    End If
                End If
            Next i

            Dim LargeDataSettingResponse As MsgBoxResult = MsgBoxResult.Yes
            ' Above 30,000 the user must confirm. Any answer other than Yes ends the method
            ' without opening the dialog.
            If PartCnt > 30000 Then
                LargeDataSettingResponse = MsgBox("Data Contains more than 30,000 Facets and may not upload/convert. Attempt anyway?", MsgBoxStyle.YesNo, "Large Data detected")
            End If

            If LargeDataSettingResponse = MsgBoxResult.Yes Then
                Try
                    Dim ExportFileName As String
                    Dim SelectedExtension As String
                    Dim SelDocID As String
                    Dim SelElemID As String
                    Dim SelWorkspaceID As String
                    Dim UpdateElementBlob As Boolean
                    Dim CreateNewDocument As Boolean
                    Dim DocumentInfo As OnshapeData.Document
                    ' The access token is fetched once and handed to the dialog.
                    Dim OAuthAccess As String = GetOAuthAccess()
                    FnPt = 1
                    Dim ExtensionData = GetFileExtensions(True)
                    FnPt = 2
                    'Open up the exporter
                    Dim Dialog As New onshape(onshape.DialogType.Save, OAuthAccess, ExtensionData)
                    FnPt = 3
                    Dialog.ShowDialog()
                    FnPt = 4
                    'Retrieve Saved Data
                    DocumentInfo = Dialog.SelectedDocument
                    ' A dialog closed without a selection ends the export here.
                    If Not Dialog.DataIsAvailable Then
                        Exit Sub
                    End If

                    FnPt = 5
                    UpdateElementBlob = Dialog.UpdateElementBlob
                    CreateNewDocument = Dialog.CreateNewDocument
                    ExportFileName = Dialog.SelectedName
                    SelectedExtension = Dialog.OutputExtension
                    SelDocID = Dialog.SelectedDocumentID
                    SelElemID = Dialog.SelectedElementID
                    SelWorkspaceID = Dialog.SelectedWorkspaceID
                    'Export the Document
                    FnPt = 6
                    ' The dialog's choices decide whether a new document is created or an existing
                    ' element's data is updated, and which document, element and workspace IDs are
                    ' used.
                    SaveToOnshape(DocumentInfo, CreateNewDocument, UpdateElementBlob, ExportFileName, SelectedExtension, SelDocID, SelElemID, SelWorkspaceID)
                    FnPt = 7
                Catch ex As Exception
                    ErrEx = ex
                    SubmitCurrentErrAsync()
                    ' The message includes FnPt, so the report shows which step failed.
                    MsgBox("Error [41a," & FnPt & "]: " & ex.Message & "Please report to " & AppInfo.SupportEmail)
                End Try
                ' The cursor is reset after either success or a handled error.
                Me.Cursor = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the description/extension pairs offered by the Onshape dialogs. Export uses only the
    ''' formats the loaded data and license allow; import uses a fixed list. An exception shows
    ''' error 51a and returns whatever pairs were added before it.
    ''' </summary>
    Private Function GetFileExtensions(Export As Boolean) As List(Of Tuple(Of String, String))
        Dim Extensions As New List(Of Tuple(Of String, String))
        FnPt = 100
        Try
            If Export Then
                FnPt = 101
                'Retrieve a list of the available extensions in the dialog
                If _SurfaceMeshLoaded Then
                    ' These are the same eight surface formats as the local export filter, with
                    ' STEP listed first.
                    Extensions.Add(New Tuple(Of String, String)("Step Files", "stp"))
                    Extensions.Add(New Tuple(Of String, String)("Stereolithography Files", "stl"))
                    Extensions.Add(New Tuple(Of String, String)("Wavefront Object Files", "obj"))
                    Extensions.Add(New Tuple(Of String, String)("Collada Files", "dae"))
                    Extensions.Add(New Tuple(Of String, String)("GDML Files", "gdml"))
                    Extensions.Add(New Tuple(Of String, String)("VRML Files", "vrml"))
                    Extensions.Add(New Tuple(Of String, String)("X3D Files", "x3d"))
                    Extensions.Add(New Tuple(Of String, String)("Compact Wavefront Files", "cwf"))
                End If
                FnPt = 102
                If _FELicenseOK Then
                    If _VolMeshLoaded Then
                        ' The Nastran entry uses the configured extension and is labelled as a
                        ' mesh or a shell depending on whether a volume mesh is loaded.
                        Extensions.Add(New Tuple(Of String, String)("Nastran Mesh Files", CFG.NastranExtension.ToLower))
                    Else
                        Extensions.Add(New Tuple(Of String, String)("Nastran Shell Files", CFG.NastranExtension.ToLower))
                    End If
                End If
                FnPt = 103
                ' The export list has no All Files entry, so it stays empty when there is neither
                ' a surface mesh nor a license.
                If Extensions.Count < 1 Then
                    FnPt = 119
                End If
            Else
                'Retrieve a list of the extensions available in the open dialog
                Extensions.Add(New Tuple(Of String, String)("Stereolithography Files", "stl"))
                Extensions.Add(New Tuple(Of String, String)("Wavefront Object Files", "obj"))
                Extensions.Add(New Tuple(Of String, String)("GDML Files", "gdml"))
                Extensions.Add(New Tuple(Of String, String)("Compact Wavefront Files", "cwf"))
                Extensions.Add(New Tuple(Of String, String)("Collada Files", "dae"))
                FnPt = 201
                If _FELicenseOK Then
                    Extensions.Add(New Tuple(Of String, String)("Nastran Mesh Files", CFG.NastranExtension.ToLower))
                    Extensions.Add(New Tuple(Of String, String)("Ensight Gold Binary Files", "geo"))
                End If
                FnPt = 202
                Extensions.Add(New Tuple(Of String, String)("All Files", "*"))
            End If

            ' An empty list is reported with error 51b, and a single All Files entry is added so
            ' the dialog still has an option.
            If Extensions.Count = 0 Then
                FnPt = 219
                SubmitCurrentErrAsync()
                MsgBox("Error [51b]: No Extension Data Available. Please report error to " & AppInfo.SupportEmail)
                Try
                    Extensions.Add(New Tuple(Of String, String)("All Files", "*"))
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
            FnPt = 299
            SubmitCurrentErrAsync()
            MsgBox("Error [51a]: " & ex.Message)
        End Try
        Return Extensions
    End Function

End Class

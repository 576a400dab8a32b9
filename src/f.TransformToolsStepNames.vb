' Handlers for the main window's toolbox buttons. The first group moves, scales or rotates the
' selected entry of Bodies using values typed into input boxes, or opens a transform window that
' stays open. The second group rewrites a STEP file line by line into a new file, converting
' entity names between short and long forms. The third group scales, translates or rotates the
' loaded volume mesh. Each handler logs its click and FnName/FnPt checkpoints in AppErrs, applies
' the app culture, and checks that data is loaded and the matching license flag is set before
' prompting. The body tools set _ShowSelected and redraw before prompting, so the selection is
' highlighted, and clear it after the change.
Option Compare Text

Imports System.IO
Imports System.Windows.Media.Imaging
Imports System.Runtime.InteropServices.Marshal
Imports System.Net.Mail
Imports System.Windows

Imports System.Windows.Media.Media3D

Imports Microsoft.Win32
Imports System.Windows.Media.Converters
Imports Forms = System.Windows.Forms

Partial Public Class f
    Inherits Window

#Region "Toolbox"
#Region "Transform"
    ''' <summary>
    ''' Translates the selected body by a vector the user types. A missing selection stops with a
    ''' message; cancelling the input box leaves the body unchanged. If _DesignLicenseOK is false,
    ''' nothing happens after the data check.
    ''' </summary>
    Private Sub tlbToolTranslate() Handles Tool_TransformTranslate.Click
        AppErrs.UserSteps.Add("tlbToolTranslateClick")
        SetCulture(AppInfo.AppCulture)

        AppErrs.FnName = "MainToolTranslate"
        AppErrs.FnPt = 1
        If Bodies Is Nothing Then
            MsgBox(LANG.Translate("Please load data first"))
            Exit Sub
        End If

        If _DesignLicenseOK = True Then
            ' _SelBody must be a valid index into Bodies, because Bodies(_SelBody) is read
            ' directly below; a negative value is treated as no selection.
            If _SelBody < 0 OrElse _SelBody >= Bodies.Length Then
                MsgBox(LANG.Translate("Please select a body to translate first"), MsgBoxStyle.Critical, LANG.Translate("Nothing Selected"))
                Exit Sub
            End If

            AppErrs.FnPt = 2
            ' Highlight the selected body before the prompt appears, so the user can see which
            ' body will move.
            _ShowSelected = True
            RefreshDisplayData()
            AppErrs.FnPt = 3
            Dim input As String = InputBox(LANG.Translate("Please enter VECTOR by which to move body", ": "), LANG.Translate("Translate", " ") & Bodies(_SelBody).Name.ToString, New Vector3D(0, 0, 1).ToString)
            ' InputBox returns an empty string when the user cancels or clears the box, so an
            ' empty string means "do nothing". With Option Compare Text this comparison is
            ' case-insensitive, which does not matter for an empty check.
            If input <> "" Then
                Dim TransV As New Vector3D(0, 0, 0)
                AppErrs.FnPt = 4
                Try
                    ' Vector3D.Parse needs exactly three components (for example "0,0,1"); any
                    ' other text throws and is reported as a parse error before anything changes.
                    TransV = Vector3D.Parse(input)
                Catch ex As Exception
                    MsgBox(LANG.Translate("Input not understood"), MsgBoxStyle.Critical, LANG.Translate("Error Parsing Vector Information"))
                    Exit Sub
                End Try
                AppErrs.FnPt = 5
                ' The last argument True is passed to TranslateBody alongside the body index and
                ' vector.
                TranslateBody(_SelBody, TransV, True)
                AppErrs.FnPt = 6
                StatusUpdate(LANG.Translate("Translated Body", " ") & _SelBody & "(" & Bodies(_SelBody).Name & ") " & LANG.Translate("by", " ") & TransV.ToString, True)
                AppErrs.FnPt = 7
                ' Clear the highlight only after a successful translation; the early exits above
                ' leave _ShowSelected set.
                _ShowSelected = False
                RefreshDisplayData()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Scales the selected body about a user-chosen center. It asks for the center first and then
    ''' for the scale, and cancelling either prompt aborts the operation.
    ''' </summary>
    Private Sub tlbToolScale() Handles Tool_TransformScale.Click
        AppErrs.UserSteps.Add("tlbToolScaleClick")
        SetCulture(AppInfo.AppCulture)
        If Bodies Is Nothing Then
            MsgBox(LANG.Translate("Please load data first"))
            Exit Sub
        End If

        If _DesignLicenseOK = True Then
            If _SelBody < 0 OrElse _SelBody >= Bodies.Length Then
                MsgBox(LANG.Translate("Please select a body to scale first"), MsgBoxStyle.Critical, LANG.Translate("Nothing Selected"))
                Exit Sub
            End If
            AppErrs.FnName = "MainToolScale"
            AppErrs.FnPt = 1
            _ShowSelected = True
            RefreshDisplayData()

            AppErrs.FnPt = 2
            With Bodies(_SelBody)
                ' The default center is the midpoint of the body's bounding extents; for ExtentMin
                ' (0,0,0) and ExtentMax (10,4,2) it is (5,2,1).
                Dim defcenter As New Point3D(((.ExtentMax.X + .ExtentMin.X) / 2.0), ((.ExtentMax.Y + .ExtentMin.Y) / 2.0), ((.ExtentMax.Z + .ExtentMin.Z) / 2.0))

                AppErrs.FnPt = 3
                Dim inputc As String = InputBox(LANG.Translate("Please enter center of scaling [default=center of body]", " :"), LANG.Translate("Enter center of scaling"), defcenter.ToString.ToString)
                Dim scalecen As New Point3D
                ' An empty center entry (cancel) skips the scale prompt and the whole operation.
                If inputc <> "" Then
                    Try
                        scalecen = Point3D.Parse(inputc)
                    Catch ex As Exception
                        MsgBox(LANG.Translate("Input not understood"), MsgBoxStyle.Critical, LANG.Translate("Error Parsing Point Information"))
                        Exit Sub
                    End Try

                    AppErrs.FnPt = 4
                    Dim inputs As String = InputBox(LANG.Translate("Please enter scale (x,y,z or uniform scale) by which to modify body", ": "), LANG.Translate("Scale", " ") & Bodies(_SelBody).Name.ToString, New Vector3D(1, 1, 1).ToString)
                    If inputs <> "" Then
                        Dim ScaleV As New Vector3D(0, 0, 0)
                        Dim ScaleS As Double
                        ' The scale text is first read as a three-component vector; if that fails
                        ' it is read as one number meaning a uniform scale. Text that fits neither
                        ' aborts with a message.
                        Try
                            ScaleV = Vector3D.Parse(inputs)
                        Catch ex As Exception
                            Try
                                ScaleS = Double.Parse(inputs)
                            Catch ex2 As Exception
                                MsgBox(LANG.Translate("Input not understood"), MsgBoxStyle.Critical, LANG.Translate("Error Parsing Scale Information"))
                                Exit Sub
                            End Try
                        End Try
                        ' Nothing for a Double is 0, so this fires only when a single non-zero
                        ' number was entered. For input "2", Vector3D.Parse fails, ScaleS becomes
                        ' 2 and ScaleV becomes (2,2,2). When a vector was parsed, ScaleS stays 0
                        ' and ScaleV is kept. For input "0", ScaleV keeps its initial (0,0,0).
                        If ScaleS <> Nothing Then
                            ScaleV = New Vector3D(ScaleS, ScaleS, ScaleS)
                        End If
                        AppErrs.FnPt = 5
                        ' scalecen is the parsed center, which defaults to the bounding-box
                        ' midpoint only because that value was prefilled in the prompt.
                        ScaleBody(_SelBody, ScaleV, scalecen, True)
                        AppErrs.FnPt = 6
                        StatusUpdate(LANG.Translate("Scaled Body", " ") & _SelBody & "(" & Bodies(_SelBody).Name & ") " & LANG.Translate("by", " ") & ScaleV.ToString, True)
                        AppErrs.FnPt = 7
                        _ShowSelected = False
                        RefreshDisplayData()
                    End If
                End If
            End With
        End If

    End Sub
    ''' <summary>
    ''' Rotates the selected body about a chosen center by three angles in degrees, one for each of
    ''' the x, y and z axes. The center and the angles come from two prompts, and cancelling either
    ''' aborts.
    ''' </summary>
    Private Sub tlbToolRotate() Handles Tool_TransformRotate.Click
        AppErrs.UserSteps.Add("tlbToolRotateClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainToolRotate"
        If Bodies Is Nothing Then
            MsgBox(LANG.Translate("Please load data first"))
            Exit Sub
        End If
        If _DesignLicenseOK = True Then
            If _SelBody < 0 OrElse _SelBody >= Bodies.Length Then
                MsgBox(LANG.Translate("Please select a body to scale first"), MsgBoxStyle.Critical, LANG.Translate("Nothing Selected"))
                Exit Sub
            End If
            AppErrs.FnPt = 1
            _ShowSelected = True
            RefreshDisplayData()

            AppErrs.FnPt = 2
            With Bodies(_SelBody)
                ' The bounding-box midpoint is offered as the default pivot, computed the same way
                ' as for scaling.
                Dim defcenter As New Point3D(((.ExtentMax.X + .ExtentMin.X) / 2.0), ((.ExtentMax.Y + .ExtentMin.Y) / 2.0), ((.ExtentMax.Z + .ExtentMin.Z) / 2.0))
                Dim inputc As String = InputBox(LANG.Translate("Please enter center of rotation [default=center of body]", " :"), LANG.Translate("Enter center of rotation"), defcenter.ToString)
                Dim rotcen As New Point3D
                ' Cancelling the center prompt returns an empty string, and the rotation is
                ' skipped entirely.
                If inputc <> "" Then
                    AppErrs.FnPt = 3
                    Try
                        rotcen = Point3D.Parse(inputc)
                    Catch ex As Exception
                        MsgBox(LANG.Translate("Input not understood"), MsgBoxStyle.Critical, LANG.Translate("Error Parsing Point Information"))
                        Exit Sub
                    End Try
                    AppErrs.FnPt = 4
                    Dim inputa As String = InputBox(LANG.Translate("Please enter angles (around x,y,z axis) by which to rotate body [degrees]", ": "), LANG.Translate("Rotate", " ") & Bodies(_SelBody).Name.ToString, New Vector3D(1, 1, 1).ToString)
                    If inputa <> "" Then

                        Dim RotateV As New Vector3D(0, 0, 0)
                        Try
                            ' Only a three-component vector is accepted here; unlike scaling,
                            ' there is no single-number fallback.
                            RotateV = Vector3D.Parse(inputa)
                        Catch ex As Exception
                            MsgBox(LANG.Translate("Input not understood"), MsgBoxStyle.Critical, LANG.Translate("Error Parsing Rotation Information"))
                            Exit Sub
                        End Try
                        AppErrs.FnPt = 5
                        ' RotateBody receives the body index, the angle vector and the pivot
                        ' point, in that order.
                        RotateBody(_SelBody, RotateV, rotcen, True)
                        AppErrs.FnPt = 6
                        StatusUpdate(LANG.Translate("Rotated Body", " ") & _SelBody & "(" & Bodies(_SelBody).Name & ") " & LANG.Translate("by", " ") & RotateV.ToString, True)
                        AppErrs.FnPt = 7
                        _ShowSelected = False
                        RefreshDisplayData()
                    End If
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Opens the interactive transform window modelessly. Unlike the other handlers, the license
    ''' check comes before the data check, so an unlicensed click shows no message at all.
    ''' </summary>
    Private Sub tlbDynamicTransform() Handles Tool_TransformDynamic.Click
        AppErrs.UserSteps.Add("tlbDynTransClick")
        If _DesignLicenseOK Then
            SetCulture(AppInfo.AppCulture)

            If IsNothing(Bodies) = True Then
                MsgBox(LANG.Translate("Please load data first"))
                Exit Sub
            End If

            AppErrs.FnName = "MainDynTrans"
            AppErrs.FnPt = 1
            ' The window is built with two zeroed three-element arrays, a factor of 1.0, seven
            ' flags and the language object used to translate its text.
            _childTransforms = New windowTransforms(New Double() {0.0, 0.0, 0.0}, _
                                New Double() {0.0, 0.0, 0.0}, _
                                1.0, _
                                New Boolean() {False, False, False, True, True, True, True}, _
                                LANG)
            AppErrs.FnPt = 2
            With _childTransforms
                ' Setting Owner keeps the child window tied to the main window.
                .Owner = CType(Me, Window)
                ' The Closed event is routed to WindowTransform_Closed.
                AddHandler .Closed, AddressOf WindowTransform_Closed
                ' _ShowSelected is set here but not cleared in this method, because Show returns
                ' at once while the window stays open.
                _ShowSelected = True
                AppErrs.FnPt = 3
                RefreshDisplayData()
                AppErrs.FnPt = 4
                ' Show is non-modal, so this handler ends while the transform window is still in
                ' use.
                .Show()
                AppErrs.FnPt = 5
            End With
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Converts a STEP file's short entity names to long ones. It reads the chosen file line by
    ''' line and writes each line, changed or not, to a new file. Both dialogs must be confirmed;
    ''' cancelling either does nothing.
    ''' </summary>
    Private Sub tlbToolShortToLongNames() Handles tool_S2L.Click, Tools_STPtoLong.Click
        AppErrs.UserSteps.Add("tlbToolShortToLongClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainToolShortLong"
        Dim OpenStepFile As New OpenFileDialog
        Dim SaveStepFile As New SaveFileDialog
        AppErrs.FnPt = 1

        Try
            With OpenStepFile
                .AddExtension = True
                .CheckFileExists = True
                .DefaultExt = ".stp"
                .Filter = "Step Files(*.stp;*.step)|*.stp;*.step|All Files(*.*)|*.*"
                .Multiselect = False
                .FilterIndex = 1
                .Title = "Open Step File"
            End With

            AppErrs.FnPt = 2
            If OpenStepFile.ShowDialog.GetValueOrDefault Then
                ' The output name is built from the input path minus its last dot-separated part.
                ' For "C:\a.b\part.v2.stp" the parts are rejoined to "C:\a.b\part.v2", and
                ' "_L.stp" is added to give "part.v2_L.stp".
                Dim pts() As String = OpenStepFile.FileName.Split(".")
                Dim stpfile As String = ""
                For i As Integer = 0 To pts.Length - 2
                    stpfile &= pts(i) & "."
                Next
                ' Trims the trailing dot added by the loop above.
                stpfile = Mid(stpfile, 1, Len(stpfile) - 1)

                With SaveStepFile
                    .AddExtension = True
                    .OverwritePrompt = True
                    .DefaultExt = ".stp"
                    .Filter = "Step Files(*.stp;*.step)|*.stp;*.step|All Files(*.*)|*.*"
                    .FilterIndex = 1
                    .Title = "Save Step File"
                    .FileName = stpfile & "_L.stp"
                End With

                If SaveStepFile.ShowDialog.GetValueOrDefault Then
                    AppErrs.FnPt = 3
                    ' True lets the reader detect the encoding from a byte order mark. False on
                    ' the writer overwrites the target instead of appending to it.
                    Using srShortStep As New StreamReader(OpenStepFile.FileName, True)
                    Using swLongStep As New StreamWriter(SaveStepFile.FileName, False)
                    Dim LineText As String
                    Dim newText As String
                    ' The name table is loaded once and reused for every line, rather than rebuilt
                    ' per entity.
                    Dim entityList As List(Of Tuple(Of String, String)) = Entities()
                    Dim newEntity As String
                    Dim ExpandCount As Integer = 0
                    Dim pts2() As String

                    AppErrs.FnPt = 4
                    While Not srShortStep.EndOfStream
                        LineText = srShortStep.ReadLine
                        ' Only lines containing "#" are treated as entity instance lines; header
                        ' and other lines are copied unchanged.
                        If InStr(LineText, "#", CompareMethod.Text) > 0 Then
                            ' Splitting on '=' and '(' and dropping empty pieces puts the entity
                            ' name in slot 1. "#12=CARTESIAN_POINT('',(0.,0.,0.));" gives "#12",
                            ' "CARTESIAN_POINT", "'',", "0.,0.,0.));".
                            pts2 = LineText.Split("=(".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                            If pts2.Length > 1 Then
                                newEntity = EntityNameConversion(pts2(1), True, entityList)
                                ' Replace changes every occurrence of the name text on the line,
                                ' not just the one after '='.
                                newText = LineText.Replace(pts2(1), newEntity)
                                ' The count includes only lines whose name actually changed.
                                ' Because of Option Compare Text, a result that differs only in
                                ' letter case is not counted.
                                If pts2(1) <> newEntity Then ExpandCount += 1
                            Else
                                newText = LineText
                            End If
                        Else
                            newText = LineText
                        End If
                        swLongStep.WriteLine(newText)
                    End While
                    AppErrs.FnPt = 5
                    ' Flush before reading the writer's stream length; otherwise buffered text
                    ' would not be counted in the output size.
                    swLongStep.Flush()
                    Dim ShortLen As Long = srShortStep.BaseStream.Length
                    Dim longlen As Long = swLongStep.BaseStream.Length
                    ' Both lengths are captured before Close, because the underlying streams are
                    ' no longer usable after closing. The Using blocks then dispose the
                    ' already-closed objects.
                    srShortStep.Close()
                    swLongStep.Close()
                    AppErrs.FnPt = 6
                    ' Growth is given as a percentage of the input size. An input of 1000 bytes
                    ' and an output of 1250 bytes gives (250/1000)*100, shown as "25.0%". The
                    ' division is floating-point, so a zero-length input does not throw.
                    MsgBox(LANG.Translate("Expanded", " ") & ExpandCount.ToString & " " & LANG.Translate("occurances. De-Compression of", " ") & Format((longlen - ShortLen) / ShortLen * 100, "00.0") & "%", MsgBoxStyle.Information, LANG.Translate("Conversion Complete"))
                    End Using
                    End Using
                End If
            End If
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "ToolBoxShortToLong", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Converts a STEP file's long entity names back to short ones. It works like the short-to-long
    ''' tool, but passes False to EntityNameConversion and defaults the output name to a "_S.stp"
    ''' suffix.
    ''' </summary>
    Private Sub tlbToolLongToShortNames() Handles tool_L2S.Click, Tools_STPtoShort.Click
        AppErrs.UserSteps.Add("tlbToolLongToShortClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainToolLongShort"
        AppErrs.FnPt = 1
        Dim OpenStepFile As New OpenFileDialog
        Dim SaveStepFile As New SaveFileDialog
        AppErrs.FnPt = 2
        Try
            With OpenStepFile
                .AddExtension = True
                .CheckFileExists = True
                .DefaultExt = ".stp"
                .Filter = "Step Files(*.stp;*.step)|*.stp;*.step|All Files(*.*)|*.*"
                .Multiselect = False
                .FilterIndex = 1
                .Title = "Open Step File"
            End With
            AppErrs.FnPt = 3
            If OpenStepFile.ShowDialog.GetValueOrDefault Then
                Dim pts() As String = OpenStepFile.FileName.Split(".")
                Dim stpfile As String = ""
                For i As Integer = 0 To pts.Length - 2
                    stpfile &= pts(i) & "."
                Next
                stpfile = Mid(stpfile, 1, Len(stpfile) - 1)

                With SaveStepFile
                    .AddExtension = True
                    .OverwritePrompt = True
                    .DefaultExt = ".stp"
                    .Filter = "Step Files(*.stp;*.step)|*.stp;*.step|All Files(*.*)|*.*"
                    .FilterIndex = 1
                    .Title = "Save Step File"
                    .FileName = stpfile & "_S.stp"
                End With

                If SaveStepFile.ShowDialog.GetValueOrDefault Then
                    AppErrs.FnPt = 4
                    Using srLongStep As New StreamReader(OpenStepFile.FileName, True)
                    Using swShortStep As New StreamWriter(SaveStepFile.FileName, False)
                    Dim LineText As String
                    Dim newText As String
                    Dim entityList As List(Of Tuple(Of String, String)) = Entities()
                    Dim newEntity As String
                    Dim CompCount As Integer = 0
                    Dim pts2() As String

                    AppErrs.FnPt = 5
                    While Not srLongStep.EndOfStream
                        LineText = srLongStep.ReadLine
                        If InStr(LineText, "#", CompareMethod.Text) > 0 Then
                            pts2 = LineText.Split("=(".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                            If pts2.Length > 1 Then
                                newEntity = EntityNameConversion(pts2(1), False, entityList)
                                newText = LineText.Replace(pts2(1), newEntity)
                                ' As above, only lines whose name changed under text comparison
                                ' are counted.
                                If pts2(1) <> newEntity Then CompCount += 1
                            Else
                                newText = LineText
                            End If
                        Else
                            newText = LineText
                        End If
                        swShortStep.WriteLine(newText)
                    End While
                    AppErrs.FnPt = 6
                    swShortStep.Flush()
                    ' Here ShortLen holds the input (long-name) file size and longlen holds the
                    ' output size.
                    Dim ShortLen As Long = srLongStep.BaseStream.Length
                    Dim longlen As Long = swShortStep.BaseStream.Length
                    srLongStep.Close()
                    swShortStep.Close()
                    AppErrs.FnPt = 7
                    ' Reduction is given as a percentage of the input size. 1000 bytes shrunk to
                    ' 800 gives (200/1000)*100, shown as "20.0%".
                    MsgBox(LANG.Translate("Shrunk", " ") & CompCount.ToString & " " & LANG.Translate("occurances. Compression of", " ") & Format((ShortLen - longlen) / ShortLen * 100, "00.0") & "%", MsgBoxStyle.Information, LANG.Translate("Conversion Complete"))
                    End Using
                    End Using
                End If
            End If
        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()
            ErrorHandling(ex.Message, "ToolBoxShortToLong", ex)
        End Try
    End Sub
#Region "FEA"
    ''' <summary>
    ''' Scales every volume mesh by one factor about a chosen center. The check is on
    ''' VolMesh.Element, and the prompts appear only when _FELicenseOK is set.
    ''' </summary>
    Private Sub tlbScaleVolMesh() Handles BtnScaleVolVerts.Click
        AppErrs.UserSteps.Add("tlbScaleVolClick")
        SetCulture(AppInfo.AppCulture)
        If VolMesh.Element Is Nothing Then
            MsgBox(LANG.Translate("Please load a volume mesh first"), MsgBoxStyle.Critical, LANG.Translate("No data loaded"))
            Exit Sub
        End If
        If _FELicenseOK Then
            AppErrs.FnName = "MainScaleVol"
            AppErrs.FnPt = 1
            AppErrs.FnPt = 2
            ' The default factor shown is 1, meaning no change in size.
            Dim scaleinput As String = InputBox("Scale Factor to apply to all volume meshes :", "Volume Mesh Scaling", (1.0!).ToString)
            Dim scalefac As Double
            Try
                ' A cancelled prompt returns an empty string, which Double.Parse rejects.
                ' Cancelling therefore shows the "not understood" message instead of exiting
                ' silently.
                scalefac = Double.Parse(scaleinput)
            Catch ex As Exception
                MsgBox(LANG.Translate("Input not understood", "."), MsgBoxStyle.Critical, LANG.Translate("Unable to parse data"))
                Exit Sub
            End Try
            AppErrs.FnPt = 3
            Dim cenpointinput As String = InputBox("Center point for scaling :", "Volume Mesh Scaling", New Point3D(0, 0, 0).ToString)
            Dim cenpoint As Point3D
            Try
                ' The center defaults to the origin, so a factor of 2 doubles every coordinate
                ' unless the user enters another center.
                cenpoint = Point3D.Parse(cenpointinput)
            Catch ex As Exception
                MsgBox(LANG.Translate("Input not understood", "."), MsgBoxStyle.Critical, LANG.Translate("Unable to parse data"))
                Exit Sub
            End Try

            AppErrs.FnPt = 4
            ' The change is made by ScaleVolMesh; this handler only gathers and validates its two
            ' inputs.
            ScaleVolMesh(scalefac, cenpoint)
            AppErrs.FnPt = 5
            StatusUpdate(LANG.Translate("Volume Mesh scaled by factor", " ") & scalefac.ToString, True)

        End If
    End Sub
    ''' <summary>
    ''' Moves all volume meshes by one vector. The default (0,0,0) prompt leaves the mesh unchanged
    ''' if it is accepted as is.
    ''' </summary>
    Private Sub tlbTranslateVolMesh() Handles BtnTransVolVerts.Click
        AppErrs.UserSteps.Add("tlbTransVolClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainTransVol"
        If VolMesh.Element Is Nothing Then
            MsgBox(LANG.Translate("Please load a volume mesh first"), MsgBoxStyle.Critical, LANG.Translate("No data loaded"))
            Exit Sub
        End If
        AppErrs.FnPt = 1
        If _FELicenseOK Then
            Dim transinput As String = InputBox("Translation Vector to apply to all volume meshes :", "Volume Mesh Translation", New Vector3D(0, 0, 0).ToString)
            Dim transv As Vector3D
            AppErrs.FnPt = 2
            Try
                ' As with the other volume prompts, cancelling gives an empty string, which fails
                ' to parse and shows an error message.
                transv = Vector3D.Parse(transinput)
            Catch ex As Exception
                MsgBox(LANG.Translate("Input not understood", "."), MsgBoxStyle.Critical, LANG.Translate("Unable to parse data"))
                Exit Sub
            End Try
            AppErrs.FnPt = 3
            TranslateVolMesh(transv)
            AppErrs.FnPt = 4
            StatusUpdate(LANG.Translate("Volume Mesh translated by", " ") & transv.ToString, True)
        End If
    End Sub
    ''' <summary>
    ''' Rotates all volume meshes by x, y and z angles in degrees about a chosen point. This is the
    ''' only volume tool that also checks the _VolMeshLoaded flag and whether VolMesh is Nothing.
    ''' </summary>
    Private Sub tlbRotateVolMesh() Handles BtnRotateVolVerts.Click
        AppErrs.UserSteps.Add("tlbRotVolClick")
        SetCulture(AppInfo.AppCulture)
        ' OrElse short-circuits, so VolMesh.Element is read only when VolMesh is not Nothing.
        If _VolMeshLoaded = False OrElse IsNothing(VolMesh) OrElse IsNothing(VolMesh.Element) Then
            MsgBox(AppLang.Trans("This function requires a finite element mesh to be loaded", "..."))
            Exit Sub
        End If
        If _FELicenseOK Then
            AppErrs.FnName = "MainRotVol"
            AppErrs.FnPt = 1
            Dim rotinput As String = InputBox("Rotation Angles to apply to all volume meshes [Degrees] :", "Volume Mesh Rotation", New Vector3D(0, 0, 0).ToString)
            Dim rot As Vector3D
            AppErrs.FnPt = 1
            Try
                rot = Vector3D.Parse(rotinput)
            Catch ex As Exception
                MsgBox(LANG.Translate("Input not understood", "."), MsgBoxStyle.Critical, LANG.Translate("Unable to parse data"))
                Exit Sub
            End Try
            AppErrs.FnPt = 2
            ' The pivot is asked for after the angles and defaults to the origin, not to the mesh
            ' center.
            Dim cenpointinput As String = InputBox("Center point for rotation :", "Volume Mesh Rotation", New Point3D(0, 0, 0).ToString)
            Dim cenpoint As Point3D
            Try
                cenpoint = Point3D.Parse(cenpointinput)
            Catch ex As Exception
                MsgBox(LANG.Translate("Input not understood", "."), MsgBoxStyle.Critical, LANG.Translate("Unable to parse data"))
                Exit Sub
            End Try
            AppErrs.FnPt = 3
            ' RotateVolMesh receives the angle vector first and the pivot second.
            RotateVolMesh(rot, cenpoint)
            AppErrs.FnPt = 4
            StatusUpdate(LANG.Translate("Volume Mesh rotated by", " ") & rot.ToString, True)

        End If

    End Sub


#End Region
#End Region

#Region "Fields"
    ''' <summary>
    ''' Holds the modeless transform window opened by tlbDynamicTransform; each click replaces it
    ''' with a new instance.
    ''' </summary>
    Private _childTransforms As windowTransforms

#End Region

End Class

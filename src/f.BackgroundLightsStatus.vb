' Gives window class f its background, its 3D lighting and its status output. SetLights builds WPF
' lights into Group3D and Group3D_Stereo and never removes any, so callers clear old lights with
' RemoveAllDirectionalLights or RemoveAllAmbientLights before adding a fresh set. The two
' StatusUpdate overloads choose one sink per call from the shared fields VerboseOutput, NoGUI and
' _CLcmd: the status box, the command-line object, a log file or the console. Option Compare Text
' makes the string = and Select Case tests here case-insensitive, and an unset VerboseOutput
' (Nothing) compares equal to an empty string.
Option Compare Text

Imports System.Math
Imports System.Windows
Imports System.Windows.Media
Imports System.Web.Script.Serialization
Imports System.Web.HttpUtility

Partial Public Class f
    Inherits System.Windows.Window

#Region "Background Color and Lights"

    ''' <summary>
    ''' Builds a two-stop vertical gradient. In the brush's relative coordinates, (0,0) to (0,1)
    ''' spans the full height, so TopColor sits at the top edge, BottomColor at the bottom, and the
    ''' colours blend linearly between them.
    ''' </summary>
    Private Sub SetBackground(ByVal TopColor As Media.Color, ByVal BottomColor As Media.Color)
        '================================================================================
        Dim b As New Media.LinearGradientBrush 'Makes the gradient
        Dim Gr1 As New Media.GradientStop 'sets the colors
        Dim Gr2 As New Media.GradientStop
        Gr1.Color = TopColor
        Gr1.Offset = 0.0
        Gr2.Color = BottomColor
        Gr2.Offset = 1.0
        b.StartPoint = New Point(0, 0) 'Makes it vertical(change start and end points to change orientation)
        b.EndPoint = New Point(0, 1)
        b.GradientStops.Add(Gr1) 'Adds the colors
        b.GradientStops.Add(Gr2)
        BackGroundFill.Fill = b 'Applys the colors
        '================================================================================
    End Sub

    ''' <summary>
    ''' Replaces whatever brush BackGroundFill had with one flat colour, so whichever SetBackground
    ''' overload runs last decides the look.
    ''' </summary>
    Private Sub SetBackground(ByVal SolidColor As Media.Color)
        '================================================================================
        Dim b As New Media.SolidColorBrush
        b.Color = SolidColor
        BackGroundFill.Fill = b
        '================================================================================
    End Sub

    ''' <summary>
    ''' For Custom, Definition is read as comma-separated fields: a kind code, a colour, then
    ''' numbers. The preset types ignore Definition and always fill both groups, LColor into Group3D
    ''' and RColor into Group3D_Stereo, whatever _3DEnabled says. A Type that is none of the listed
    ''' values adds nothing.
    ''' </summary>
    Private Sub SetLights(ByVal Type As LightType, ByVal LColor As Color, ByVal RColor As Color, Optional ByVal Definition As String = "")
        '================================================================================
        If Type = LightType.Custom Then
            ' Splitting is on commas only, so no number field can contain a comma. A decimal dot
            ' is handled below in any culture.
            Dim DefParts = Definition.Split(",")
            Dim ThisColor As Color
            Dim P1 As New Media3D.Vector3D
            Dim P2 As New Media3D.Point3D
            ' If reading field 1 throws, because it is absent or because ColorFromString throws,
            ' the colour falls back to _2DAmbientLight. With an empty Definition, Split gives one
            ' empty field, so the fallback applies and the empty kind code then matches no case,
            ' so nothing is added.
            Try
                ThisColor = ColorFromString(DefParts(1))
            Catch e As Exception
                ThisColor = _2DAmbientLight
            End Try

            ' Each kind accepts three spellings, for example D, DL or LD.
            Select Case DefParts(0).ToUpper
                Case "AL", "A", "LA"
                    ' ThisColor is used only when _3DEnabled is off. With it on, the definition's
                    ' colour is ignored and one light goes to each group, in LColor and RColor.
                    If _3DEnabled = False Then
                        Group3D.Children.Add(New Media3D.AmbientLight(ThisColor))
                    Else
                        Group3D.Children.Add(New Media3D.AmbientLight(LColor))
                        Group3D_Stereo.Children.Add(New Media3D.AmbientLight(RColor))
                    End If

                Case "DL", "D", "LD"
                    ' Each number is tried first with the current culture. If that fails, dots
                    ' become commas and it is tried again, so "0.5" still reads as 0.5 under a
                    ' culture whose decimal mark is a comma. Anything still unreadable becomes 0.
                    ' Fields 2 to 4 form the direction, so fewer than five fields raises an index
                    ' error that is not caught here.
                    If Not Double.TryParse(DefParts(2), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P1.X) Then
                        If Not Double.TryParse(DefParts(2).Replace(".", ","), P1.X) Then
                            P1.X = 0
                        End If
                    End If
                    If Not Double.TryParse(DefParts(3), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P1.Y) Then
                        If Not Double.TryParse(DefParts(3).Replace(".", ","), P1.Y) Then
                            P1.Y = 0
                        End If
                    End If
                    If Not Double.TryParse(DefParts(4), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P1.Z) Then
                        If Not Double.TryParse(DefParts(4).Replace(".", ","), P1.Z) Then
                            P1.Z = 0
                        End If
                    End If
                    If _3DEnabled = False Then
                        Group3D.Children.Add(New Media3D.DirectionalLight(ThisColor, P1))
                    Else
                        Group3D.Children.Add(New Media3D.DirectionalLight(LColor, P1))
                        Group3D_Stereo.Children.Add(New Media3D.DirectionalLight(RColor, P1))
                    End If

                ' Point light layout: fields 2 to 4 give the position, optional field 5 the range,
                ' and optional fields 6 and 7 the attenuation kind and its value. Fields 6 and 7
                ' are only used together, once there are at least eight fields.
                Case "PL", "P", "LP"
                    If Not Double.TryParse(DefParts(2), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P2.X) Then
                        If Not Double.TryParse(DefParts(2).Replace(".", ","), P2.X) Then
                            P2.X = 0
                        End If
                    End If
                    If Not Double.TryParse(DefParts(3), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P2.Y) Then
                        If Not Double.TryParse(DefParts(3).Replace(".", ","), P2.Y) Then
                            P2.Y = 0
                        End If
                    End If
                    If Not Double.TryParse(DefParts(4), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P2.Z) Then
                        If Not Double.TryParse(DefParts(4).Replace(".", ","), P2.Z) Then
                            P2.Z = 0
                        End If
                    End If
                    ' The light starts in ThisColor. The stereo branch below overwrites this with
                    ' LColor and RColor.
                    Dim pl As New Media3D.PointLight(ThisColor, P2)
                    ' Range is read only when a sixth field exists; otherwise the light keeps the
                    ' range it was constructed with. An unreadable range becomes 1.
                    If DefParts.Length >= 6 Then
                        If Not Double.TryParse(DefParts(5), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, pl.Range) Then
                            If Not Double.TryParse(DefParts(5).Replace(".", ","), pl.Range) Then
                                pl.Range = 1
                            End If
                        End If
                    End If
                    If DefParts.Length >= 8 Then
                        Dim dVal As Double
                        If Not Double.TryParse(DefParts(7), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, dVal) Then
                            If Not Double.TryParse(DefParts(7).Replace(".", ","), dVal) Then
                                dVal = 1
                            End If
                        End If
                        ' Field 6 names the attenuation term by letter, tested in the order c, l,
                        ' q, and the first letter found wins. For example,
                        ' "P,<colour>,0,2,0,5,q,0.5" gives position (0,2,0), range 5 and
                        ' QuadraticAttenuation 0.5. A field 6 with none of these letters sets
                        ' nothing.
                        If InStr(DefParts(6).ToLower, "c") > 0 Then
                            pl.ConstantAttenuation = dVal
                        ElseIf InStr(DefParts(6).ToLower, "l") > 0 Then
                            pl.LinearAttenuation = dVal
                        ElseIf InStr(DefParts(6).ToLower, "q") > 0 Then
                            pl.QuadraticAttenuation = dVal
                        End If
                    End If
                    ' With stereo on, the left group gets the light in LColor and the stereo
                    ' group gets a copy in RColor.
                    If _3DEnabled = False Then
                        Group3D.Children.Add(pl)
                    Else
                        pl.Color = LColor
                        Group3D.Children.Add(pl)
                        ' Clone gives the stereo group its own light. Without it, setting RColor
                        ' would also recolour the light just added to Group3D, because both would
                        ' be the same object.
                        pl = pl.Clone()
                        pl.Color = RColor
                        Group3D_Stereo.Children.Add(pl)
                    End If

                ' A spot light needs at least 13 fields, and all are read without length checks: 2
                ' to 4 position, 5 range, 6 attenuation kind, 7 attenuation value, 8 to 10
                ' direction, 11 inner cone, 12 outer cone. An unreadable coordinate becomes 0; an
                ' unreadable range, attenuation or angle becomes 1.
                Case "SL", "S", "LS"
                    If Not Double.TryParse(DefParts(2), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P2.X) Then
                        If Not Double.TryParse(DefParts(2).Replace(".", ","), P2.X) Then
                            P2.X = 0
                        End If
                    End If
                    If Not Double.TryParse(DefParts(3), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P2.Y) Then
                        If Not Double.TryParse(DefParts(3).Replace(".", ","), P2.Y) Then
                            P2.Y = 0
                        End If
                    End If
                    If Not Double.TryParse(DefParts(4), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P2.Z) Then
                        If Not Double.TryParse(DefParts(4).Replace(".", ","), P2.Z) Then
                            P2.Z = 0
                        End If
                    End If
                    If Not Double.TryParse(DefParts(8), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P1.X) Then
                        If Not Double.TryParse(DefParts(8).Replace(".", ","), P1.X) Then
                            P1.X = 0
                        End If
                    End If
                    If Not Double.TryParse(DefParts(9), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P1.Y) Then
                        If Not Double.TryParse(DefParts(9).Replace(".", ","), P1.Y) Then
                            P1.Y = 0
                        End If
                    End If
                    If Not Double.TryParse(DefParts(10), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, P1.Z) Then
                        If Not Double.TryParse(DefParts(10).Replace(".", ","), P1.Z) Then
                            P1.Z = 0
                        End If
                    End If
                    ' Cone angles are in degrees, as SpotLight expects.
                    Dim InnerCone As Double
                    If Not Double.TryParse(DefParts(11), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, InnerCone) Then
                        If Not Double.TryParse(DefParts(11).Replace(".", ","), InnerCone) Then
                            InnerCone = 1
                        End If
                    End If
                    Dim OuterCone As Double
                    If Not Double.TryParse(DefParts(12), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, OuterCone) Then
                        If Not Double.TryParse(DefParts(12).Replace(".", ","), OuterCone) Then
                            OuterCone = 1
                        End If
                    End If
                    ' SpotLight's constructor takes the outer cone before the inner one, which is
                    ' why field 12's value is passed ahead of field 11's.
                    Dim sl As New Media3D.SpotLight(ThisColor, P2, P1, OuterCone, InnerCone)
                    Dim dRange As Double
                    If Not Double.TryParse(DefParts(5), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, dRange) Then
                        If Not Double.TryParse(DefParts(5).Replace(".", ","), dRange) Then
                            dRange = 1
                        End If
                    End If
                    Dim dAttenuationValue As Double
                    If Not Double.TryParse(DefParts(7), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, dAttenuationValue) Then
                        If Not Double.TryParse(DefParts(7).Replace(".", ","), dAttenuationValue) Then
                            dAttenuationValue = 1
                        End If
                    End If
                    If DefParts.Length >= 5 Then
                        sl.Range = dRange
                    End If
                    If InStr(DefParts(6).ToLower, "c") > 0 Then
                        sl.ConstantAttenuation = dAttenuationValue
                    ElseIf InStr(DefParts(6).ToLower, "l") > 0 Then
                        sl.LinearAttenuation = dAttenuationValue
                    ElseIf InStr(DefParts(6).ToLower, "q") > 0 Then
                        sl.QuadraticAttenuation = dAttenuationValue
                    End If
                    If _3DEnabled = False Then
                        Group3D.Children.Add(sl)
                    Else
                        sl.Color = LColor
                        Group3D.Children.Add(sl)
                        ' Same cloning as for point lights, so that the RColor copy does not
                        ' recolour the light already in Group3D.
                        sl = sl.Clone()
                        sl.Color = RColor
                        Group3D_Stereo.Children.Add(sl)
                    End If

            End Select

        ElseIf Type = LightType.Ambient Then
            ' Preset ambient light: one per group, added even when _3DEnabled is off.
            Group3D.Children.Add(New Media3D.AmbientLight(LColor))
            Group3D_Stereo.Children.Add(New Media3D.AmbientLight(RColor))
        Else
            ' As New gives each of the eight variables its own light. Each preset below replaces
            ' them with fresh lights, building the set in LColor for Group3D and the same
            ' directions in RColor for Group3D_Stereo.
            Dim DL1, DL2, DL3, DL4, DL5, DL6, DL7, DL8 As New Media3D.DirectionalLight
            If Type = LightType.Simple Then
                ' Vector3D is a structure, so the direction is copied from the camera at this
                ' moment. The light does not follow later camera moves until SetLights runs again.
                DL1 = New Media3D.DirectionalLight(LColor, Camera3D.LookDirection)
                Group3D.Children.Add(DL1)
                DL1 = New Media3D.DirectionalLight(RColor, Camera3D.LookDirection)
                Group3D_Stereo.Children.Add(DL1)
            ElseIf Type = LightType.Tri Then
                DL1 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(-1, -1, -1))
                DL2 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(1, -1, -1))
                DL3 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(0, 0, 1))
                Group3D.Children.Add(DL1)
                Group3D.Children.Add(DL2)
                Group3D.Children.Add(DL3)
                DL1 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(-1, -1, -1))
                DL2 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(1, -1, -1))
                DL3 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(0, 0, 1))
                Group3D_Stereo.Children.Add(DL1)
                Group3D_Stereo.Children.Add(DL2)
                Group3D_Stereo.Children.Add(DL3)
            ElseIf Type = LightType.Hex Then
                ' Eight lights along every sign combination of (±1,±1,±1), the same eight
                ' directions in both groups.
                DL1 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(1, 1, 1))
                DL2 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(1, -1, 1))
                DL3 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(-1, 1, 1))
                DL4 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(-1, -1, 1))
                DL5 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(1, 1, -1))
                DL6 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(1, -1, -1))
                DL7 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(-1, 1, -1))
                DL8 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(-1, -1, -1))
                Group3D.Children.Add(DL1)
                Group3D.Children.Add(DL2)
                Group3D.Children.Add(DL3)
                Group3D.Children.Add(DL4)
                Group3D.Children.Add(DL5)
                Group3D.Children.Add(DL6)
                Group3D.Children.Add(DL7)
                Group3D.Children.Add(DL8)
                DL1 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(1, 1, 1))
                DL2 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(1, -1, 1))
                DL3 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(-1, 1, 1))
                DL4 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(-1, -1, 1))
                DL5 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(1, 1, -1))
                DL6 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(1, -1, -1))
                DL7 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(-1, 1, -1))
                DL8 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(-1, -1, -1))
                Group3D_Stereo.Children.Add(DL1)
                Group3D_Stereo.Children.Add(DL2)
                Group3D_Stereo.Children.Add(DL3)
                Group3D_Stereo.Children.Add(DL4)
                Group3D_Stereo.Children.Add(DL5)
                Group3D_Stereo.Children.Add(DL6)
                Group3D_Stereo.Children.Add(DL7)
                Group3D_Stereo.Children.Add(DL8)
            ElseIf Type = LightType.Tet Then
                DL1.Color = LColor
                DL2.Color = LColor
                DL3.Color = LColor
                DL4.Color = LColor
                ' The -0.3F literals are Single values widened to Double, so those components are
                ' very close to -0.3 but not exactly -0.3.
                DL1 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(0, 0, -1))
                DL2 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(-0.3F, 0.3F, 0.3F))
                DL3 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(-0.3F, -0.3F, 0.3F))
                DL4 = New Media3D.DirectionalLight(LColor, New Media3D.Vector3D(1, 0, 0))
                Group3D.Children.Add(DL1)
                Group3D.Children.Add(DL2)
                Group3D.Children.Add(DL3)
                Group3D.Children.Add(DL4)
                DL1 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(0, 0, -1))
                DL2 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(-0.3F, 0.3F, 0.3F))
                DL3 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(-0.3F, -0.3F, 0.3F))
                DL4 = New Media3D.DirectionalLight(RColor, New Media3D.Vector3D(1, 0, 0))
                Group3D_Stereo.Children.Add(DL1)
                Group3D_Stereo.Children.Add(DL2)
                Group3D_Stereo.Children.Add(DL3)
                Group3D_Stereo.Children.Add(DL4)
            End If
        End If
        '================================================================================
    End Sub

    ''' <summary>
    ''' A light is recognised when its upper-cased ToString text contains DIRECTIONALLIGHT. After
    ''' each removal, Counter is set to -1 so that Next restarts the scan at 0. The For bound was
    ''' fixed from the starting count, so the inner check ends the loop once Counter passes the
    ''' shrunken list. Trace: [Ambient, Dir, Dir] with bound 2 removes index 1, restarts, removes
    ''' index 1 again, restarts, keeps index 0, then finds 1 &gt; 0 and exits, leaving [Ambient].
    ''' </summary>
    Private Sub RemoveAllDirectionalLights()

        ' Each group has its own Try, so a failure on Group3D still lets Group3D_Stereo be
        ' cleared. Exceptions are dropped without any report.
        Try
            Dim Counter As Integer
            For Counter = 0 To Group3D.Children.Count - 1
                If Counter <= Group3D.Children.Count - 1 Then
                    If Group3D.Children.Item(Counter).ToString.ToUpper.Contains("DirectionalLight".ToUpper) Then
                        Group3D.Children.RemoveAt(Counter)
                        Counter = -1
                    End If
                Else
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

        Try
            Dim Counter As Integer
            For Counter = 0 To Group3D_Stereo.Children.Count - 1
                If Counter <= Group3D_Stereo.Children.Count - 1 Then
                    If Group3D_Stereo.Children.Item(Counter).ToString.ToUpper.Contains("DirectionalLight".ToUpper) Then
                        Group3D_Stereo.Children.RemoveAt(Counter)
                        Counter = -1
                    End If
                Else
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses the same restart-after-removal scan, but with no bounds check. After a removal the scan
    ''' reaches an index equal to the new count, Item throws, and the empty Catch ends the loop. By
    ''' then every remaining item has been checked since the last restart, so all matches are gone.
    ''' Trace: [Ambient, Dir] removes index 0, keeps Dir, then Item(1) throws, leaving [Dir]. An
    ''' empty group runs no iterations.
    ''' </summary>
    Private Sub RemoveAllAmbientLights()
        Try
            Dim Counter As Integer
            For Counter = 0 To Group3D.Children.Count - 1
                If Group3D.Children.Item(Counter).ToString.ToUpper.Contains("AmbientLight".ToUpper) Then
                    Group3D.Children.Remove(Group3D.Children.Item(Counter))
                    Counter = -1
                End If
            Next
        Catch ex As Exception

        End Try

        Try
            Dim Counter As Integer
            For Counter = 0 To Group3D_Stereo.Children.Count - 1
                If Group3D_Stereo.Children.Item(Counter).ToString.ToUpper.Contains("AmbientLight".ToUpper) Then
                    Group3D_Stereo.Children.Remove(Group3D_Stereo.Children.Item(Counter))
                    Counter = -1
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Picks one output per call. With no log file, GUI on and no command line, text goes to the
    ''' window. With no log file and a command line, it goes there. With a log file and GUI on, it
    ''' is appended to the file. With NoGUI, it always goes to the system console, even if a file is
    ''' named. With no arguments it only ends the current line; with Text alone the line is ended.
    ''' </summary>
    Private Sub StatusUpdate(Optional ByVal Text As String = "", Optional ByVal LineFeed As Boolean = True)
        '================================================================================
        If VerboseOutput = "" And NoGUI = False And _CLcmd Is Nothing Then

            ' Text is appended and the box is scrolled to the bottom. The synchronous
            ' Dispatcher.Invoke at Background priority then lets queued higher-priority work, such
            ' as rendering and input, run first, so the new text can be drawn before the caller
            ' continues.
            If LineFeed Then
                StatusWindow.Text &= Text & vbNewLine
            Else
                StatusWindow.Text &= Text
            End If
            StatusWindowScrollBar.ScrollToEnd()

            Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, _
            New Action(AddressOf GUIEx._DoEvents))

            Return
        End If

        ' Used only when no log file is set: _CLcmd gets the text unchanged, with or without a
        ' line end.
        If VerboseOutput = "" And NoGUI = False And Not _CLcmd Is Nothing Then
            If LineFeed Then
                _CLcmd.WriteLine(Text)
            Else
                _CLcmd.Write(Text)
            End If
            Return
        End If

        ' Reaching here means that a log file is set or that NoGUI is on. The file is opened in
        ' append mode, created if missing, and closed on every call, so each message is written
        ' out before the call returns.
        If NoGUI = False Then
            Dim SWB As New IO.StreamWriter(VerboseOutput, True)
            If LineFeed Then
                SWB.WriteLine(Text)
            Else
                SWB.Write(Text)
            End If
            SWB.Close()
        Else
            If LineFeed Then
                Console.WriteLine(Text)
            Else
                Console.Write(Text)
            End If
        End If
        '================================================================================
    End Sub

    ''' <summary>
    ''' Trims the last numRemoveLastChars characters of earlier output, then adds Text, so that a
    ''' value can be updated in place. Unlike the overload above, this one never checks NoGUI, so
    ''' with no log file and no _CLcmd it writes to the status box. The count must not exceed the
    ''' current length, or Mid gets a negative length and throws.
    ''' </summary>
    Private Sub StatusUpdate(ByVal Text As String, ByVal LineFeed As Boolean, ByVal numRemoveLastChars As Integer)
        '================================================================================
        If VerboseOutput = "" And _CLcmd Is Nothing Then

            ' Example: the box ends with "Reading 40%" (11 characters), numRemoveLastChars is 3
            ' and Text is "55%". Mid keeps the first 8 characters, "Reading ", giving "Reading
            ' 55%". An earlier vbNewLine counts as two characters.
            If numRemoveLastChars > 0 Then
                If LineFeed Then
                    StatusWindow.Text = _
                        Mid(StatusWindow.Text, 1, Len(StatusWindow.Text) - numRemoveLastChars) & Text & vbNewLine
                Else
                    StatusWindow.Text = _
                        Mid(StatusWindow.Text, 1, Len(StatusWindow.Text) - numRemoveLastChars) & Text
                End If
            Else
                ' A count of 0 or less skips the trimming and simply appends.
                If LineFeed Then
                    StatusWindow.Text &= Text & vbNewLine
                Else
                    StatusWindow.Text &= Text
                End If
            End If
            StatusWindowScrollBar.ScrollToEnd()
            Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, _
            New Action(AddressOf GUIEx._DoEvents))
            Return
        End If

        If VerboseOutput = "" And Not _CLcmd Is Nothing Then
            If LineFeed Then
                ' _CLcmd receives a run of numRemoveLastChars spaces as the first argument. With a
                ' line feed, vbNewLine is added to Text rather than calling a separate WriteLine.
                _CLcmd.WriteStatusValue(Space(numRemoveLastChars), Text & vbNewLine)
            Else
                _CLcmd.WriteStatusValue(Space(numRemoveLastChars), Text)
            End If
            Return
        End If

        '''from here, it means VerboseOutput file has been defined
        Dim SWB As New IO.StreamReader(VerboseOutput)
        ' Runs whenever VerboseOutput is set, whatever NoGUI says. The whole log is read, then
        ' rewritten from scratch (append False) with its last numRemoveLastChars characters
        ' replaced by Text. The file must already exist for StreamReader to open it, and each call
        ' costs time in proportion to the log's size.
        Dim content As String = SWB.ReadToEnd
        SWB.Close()
        Dim SW As New IO.StreamWriter(VerboseOutput, False)
        If LineFeed Then
            ' Example: content "Step 1/5" with a count of 3 and Text "2/5" becomes "Step 2/5".
            ' WriteLine then ends the line, and that line end counts toward the next call's
            ' trimming.
            SW.WriteLine(Mid(content, 1, Len(content) - numRemoveLastChars) & Text)
        Else
            SW.Write(Mid(content, 1, Len(content) - numRemoveLastChars) & Text)
        End If
        SW.Close()
        '================================================================================
    End Sub

End Class

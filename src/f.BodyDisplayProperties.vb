Option Compare Text
Option Explicit On
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Controls

Partial Public Class f
    Inherits System.Windows.Window

#Region "Class Members"

#End Region


#Region "BODY INIT/LOADER"

    ''' <summary>
    ''' Initializes the displayproperties for the bodies in the BodiesDisplay array
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitDisplayProperties()
        'Description
        'A random color is assigned to every body of the array.  Material properties
        'are setup consistently.
        Dim IterLow As Integer = 0
        ' With no bodies the range is 0 to -1, so the loops do nothing and BodiesDisplay ends up
        ' empty.
        Dim IterHigh As Integer = Bodies.Length - 1
        ' ReDim without Preserve discards every earlier display setting, so all bodies return to
        ' the defaults set below.
        ReDim BodiesDisplay(Bodies.Length - 1)
        Dim i As Integer

        Dim DMat As System.Windows.Media.SolidColorBrush
        Dim SMat As System.Windows.Media.SolidColorBrush
        Dim EMat As System.Windows.Media.SolidColorBrush
        Dim PMat As Double = 150
        Dim PColor As Color

        For i = IterLow To IterHigh
            BodiesDisplay(i) = New BodyDisplay
            With BodiesDisplay(i)
                .MaterialOnBothSides = True
                .DiffuseIsEnabled = True
                .SpecularIsEnabled = True
                .EmissiveIsEnabled = True
                PColor = RandomColor()

                DMat = New SolidColorBrush(PColor)
                .DiffuseMat = New DiffuseMaterial(DMat)

                SMat = New SolidColorBrush(PColor)
                .SpecularMat = New SpecularMaterial(SMat, PMat)

                EMat = New SolidColorBrush(PColor)
                .EmissiveMat = New EmissiveMaterial(EMat)

                .SpecularPwr = PMat
                .Color = PColor
                .Opacity = 1
                .Representation = "FULL"
            End With
        Next

        ' This pass must run after the loop above so each body's fallback random colour already
        ' exists in BodiesDisplay. A body with its own colour keeps it and the display copies it,
        ' so only uncoloured bodies get the random one.
        For i = 0 To Bodies.Length - 1
            'setup different color for every body that doesn't have a color
            If (Bodies(i).Color.A = 0) Then
                'A=0 gets returned if there is no attribute value - should reset to be consistent with a color
                Bodies(i).Color = BodiesDisplay(i).Color
            ElseIf (Bodies(i).Color.ToString = "#FFFFFFF0") Then
                'there is a transparent attribute on the body
                Bodies(i).Color = BodiesDisplay(i).Color
            Else
                'leave color as is
                BodiesDisplay(i).Color = Bodies(i).Color
            End If
        Next
    End Sub

    Private Sub InitDisplayProperties(ByVal BodyNumLower As Integer, ByVal BodyNumUpper As Integer)
        'Description
        'A random color is assigned to every body in the given index range.  Material properties
        'are setup consistently.
        Dim IterLow As Integer = BodyNumLower
        Dim IterHigh As Integer = BodyNumUpper
        Dim i As Integer
        ' Preserve keeps the entries below BodyNumLower, so only the given range is reset. Bodies
        ' must already reach BodyNumUpper, because the last loop writes into it.
        ReDim Preserve BodiesDisplay(BodyNumUpper)

        Dim DMat As System.Windows.Media.SolidColorBrush
        Dim SMat As System.Windows.Media.SolidColorBrush
        Dim EMat As System.Windows.Media.SolidColorBrush
        Dim PMat As Double = 150
        Dim PColor As Color

        For i = IterLow To IterHigh
            BodiesDisplay(i) = New BodyDisplay
            With BodiesDisplay(i)
                .MaterialOnBothSides = True
                .DiffuseIsEnabled = True
                .SpecularIsEnabled = True
                .EmissiveIsEnabled = True
                PColor = RandomColor()

                DMat = New SolidColorBrush(PColor)
                .DiffuseMat = New DiffuseMaterial(DMat)

                SMat = New SolidColorBrush(PColor)
                .SpecularMat = New SpecularMaterial(SMat, PMat)

                EMat = New SolidColorBrush(PColor)
                .EmissiveMat = New EmissiveMaterial(EMat)

                .SpecularPwr = PMat
                .Color = PColor
                .Opacity = 1
                .Representation = "FULL"
            End With
        Next

        ' Unlike the full initialiser, every body in the range gets the random colour, replacing
        ' any colour it already had.
        For i = IterLow To IterHigh
            Bodies(i).Color = BodiesDisplay(i).Color
        Next

    End Sub

    ''' <summary>
    ''' Updates the display properties of the BodiesDisplay array
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateDisplayProperties()
        'Description
        'This method takes care of creating the materials AND the lights
        'This code DOES NOT modify the "color" attribute of the "bodies" array
        Dim i As Integer
        Dim DMat As System.Windows.Media.SolidColorBrush
        Dim SMat As System.Windows.Media.SolidColorBrush
        Dim EMat As System.Windows.Media.SolidColorBrush
        Dim WhiteColor As System.Windows.Media.Color = Colors.White
        Dim bd As BodyDisplay
        Dim LightList() As String
        ' BodiesDisplay must have at least as many entries as Bodies.
        For i = 0 To Bodies.Length - 1
            bd = BodiesDisplay(i)
            ' This overrides the True set during initialisation each time materials are rebuilt.
            bd.MaterialOnBothSides = False
            ' In 3D mode every brush is white whatever bd.Color holds. The stored colour is kept,
            ' so it returns when 3D mode is off.
            If _3DEnabled Then
                'override colors with white
                DMat = New SolidColorBrush(WhiteColor)
                DMat.Opacity = bd.Opacity
                bd.DiffuseMat = New DiffuseMaterial(DMat)

                SMat = New SolidColorBrush(WhiteColor)
                SMat.Opacity = bd.Opacity
                bd.SpecularMat = New SpecularMaterial(SMat, bd.SpecularPwr)

                EMat = New SolidColorBrush(WhiteColor)
                EMat.Opacity = bd.Opacity
                bd.EmissiveMat = New EmissiveMaterial(EMat)
            Else
                'otherwise use the colors back
                DMat = New SolidColorBrush(bd.Color)
                DMat.Opacity = bd.Opacity
                bd.DiffuseMat = New DiffuseMaterial(DMat)

                SMat = New SolidColorBrush(bd.Color)
                SMat.Opacity = bd.Opacity
                bd.SpecularMat = New SpecularMaterial(SMat, bd.SpecularPwr)

                EMat = New SolidColorBrush(bd.Color)
                EMat.Opacity = bd.Opacity
                bd.EmissiveMat = New EmissiveMaterial(EMat)
            End If
            bd = Nothing
        Next

        'always treat the lh and rh colors as the same color
        LightList = CFG.Lights
        Dim LHColor As Color = CFG.LH3DViewColor
        Dim RHColor As Color = CFG.RH3DViewColor
        ' Every configured light receives the same LH and RH colours.
        For i = 0 To LightList.Length - 1
            SetLights(LightType.Custom, LHColor, RHColor, LightList(i))
        Next
    End Sub

    ''' <summary>
    ''' Updates the meshes so they match BodiesDisplay
    ''' </summary>
    Private Sub UpdateRepresentation()

        'Description
        'This method creates the meshes used as the actual mesh geometry for rendering.
        'For the box representation the triangles are defined based on simple calculations
        'from the box that encloses the body.
        Dim MeshCounter As Integer
        ' Bodies, BodiesDisplay and BodyMeshes are indexed in parallel, so this loop assumes
        ' BodyMeshes is at least as long as BodiesDisplay.
        Dim IterLow As Integer = 0
        Dim IterHigh As Integer = BodiesDisplay.Length - 1
        Dim TempPoint3d As Point3D
        Dim NullVec3d As System.Windows.Media.Media3D.Vector3D

        For MeshCounter = IterLow To IterHigh
            If BodiesDisplay(MeshCounter).Representation IsNot Nothing Then
                If Not BodiesDisplay(MeshCounter).Representation.ToUpper = "FULL" Then
                    'only do mods to the mesh geom if not full size
                    If BodiesDisplay(MeshCounter).Representation.ToUpper = "BOX" Then
                        'Build the points geometry for each on a clear template
                        With BodyMeshes(MeshCounter)
                            .Positions.Clear()
                            .TriangleIndices.Clear()
                            .Normals.Clear()
                            'back left corner
                            Dim BMax As Point3D = Bodies(MeshCounter).ExtentMax
                            Dim BMin As Point3D = Bodies(MeshCounter).ExtentMin
                            TempPoint3d = New Point3D(BMax.X, BMin.Y, BMax.Z)
                            .Positions.Add(TempPoint3d)
                            'back upper left corner
                            TempPoint3d = New Point3D(BMax.X, BMax.Y, BMax.Z)
                            .Positions.Add(TempPoint3d)
                            'back upper right corner
                            TempPoint3d = New Point3D(BMin.X, BMax.Y, BMax.Z)
                            .Positions.Add(TempPoint3d)
                            'back lower right corner
                            TempPoint3d = New Point3D(BMin.X, BMin.Y, BMax.Z)
                            .Positions.Add(TempPoint3d)
                            'forward lower left corner
                            TempPoint3d = New Point3D(BMax.X, BMin.Y, BMin.Z)
                            .Positions.Add(TempPoint3d)
                            'forward upper left corner
                            TempPoint3d = New Point3D(BMax.X, BMax.Y, BMin.Z)
                            .Positions.Add(TempPoint3d)
                            'forward upper right corner
                            TempPoint3d = New Point3D(BMin.X, BMax.Y, BMin.Z)
                            .Positions.Add(TempPoint3d)
                            'forward lower right corner
                            TempPoint3d = New Point3D(BMin.X, BMin.Y, BMin.Z)
                            .Positions.Add(TempPoint3d)

                            'Add the triangle indices to the list
                            'back
                            .TriangleIndices.Add(0)
                            .TriangleIndices.Add(1)
                            .TriangleIndices.Add(2)
                            .TriangleIndices.Add(2)
                            .TriangleIndices.Add(3)
                            .TriangleIndices.Add(0)
                            'left
                            .TriangleIndices.Add(0)
                            .TriangleIndices.Add(4)
                            .TriangleIndices.Add(5)
                            .TriangleIndices.Add(0)
                            .TriangleIndices.Add(5)
                            .TriangleIndices.Add(1)
                            'top
                            .TriangleIndices.Add(1)
                            .TriangleIndices.Add(5)
                            .TriangleIndices.Add(6)
                            .TriangleIndices.Add(1)
                            .TriangleIndices.Add(6)
                            .TriangleIndices.Add(2)
                            'right
                            .TriangleIndices.Add(2)
                            .TriangleIndices.Add(6)
                            .TriangleIndices.Add(7)
                            .TriangleIndices.Add(2)
                            .TriangleIndices.Add(7)
                            .TriangleIndices.Add(3)
                            'bottom
                            .TriangleIndices.Add(3)
                            .TriangleIndices.Add(7)
                            .TriangleIndices.Add(4)
                            .TriangleIndices.Add(3)
                            .TriangleIndices.Add(4)
                            .TriangleIndices.Add(0)
                            'forward
                            .TriangleIndices.Add(4)
                            .TriangleIndices.Add(7)
                            .TriangleIndices.Add(6)
                            .TriangleIndices.Add(4)
                            .TriangleIndices.Add(6)
                            .TriangleIndices.Add(5)

                            'now add the normals, two for each face
                            'back normal
                            NullVec3d = New System.Windows.Media.Media3D.Vector3D(0, 0, 1)
                            .Normals.Add(NullVec3d)
                            .Normals.Add(NullVec3d)
                            'left normal
                            NullVec3d = New System.Windows.Media.Media3D.Vector3D(1, 0, 0)
                            .Normals.Add(NullVec3d)
                            .Normals.Add(NullVec3d)
                            'top normal
                            NullVec3d = New System.Windows.Media.Media3D.Vector3D(0, 1, 0)
                            .Normals.Add(NullVec3d)
                            .Normals.Add(NullVec3d)
                            'right normal
                            NullVec3d = New System.Windows.Media.Media3D.Vector3D(-1, 0, 0)
                            .Normals.Add(NullVec3d)
                            .Normals.Add(NullVec3d)
                            'bottom normal
                            NullVec3d = New System.Windows.Media.Media3D.Vector3D(0, -1, 0)
                            .Normals.Add(NullVec3d)
                            .Normals.Add(NullVec3d)
                            'forward normal
                            NullVec3d = New System.Windows.Media.Media3D.Vector3D(0, 0, -1)
                            .Normals.Add(NullVec3d)
                            .Normals.Add(NullVec3d)
                        End With

                    ElseIf BodiesDisplay(MeshCounter).Representation.ToUpper = "SUPPRESSED" Then
                        'Build an empty mesh by clearing everything on a clear template
                        With BodyMeshes(MeshCounter)
                            .Positions.Clear()
                            .Normals.Clear()
                            .TriangleIndices.Clear()
                        End With
                    End If
                ElseIf BodyMeshes(MeshCounter).Positions.Count = 8 Then
                    'need to create the mesh from the gstl file
                    SaveGSTL()
                End If
            Else
                'no representation is forced, set the default which is the full size
                BodiesDisplay(MeshCounter).Representation = "FULL"
            End If
        Next
        ' This runs after every body has been processed, whatever representations were found.
        SaveGSTL()

    End Sub

    ''' <summary>
    ''' Returns an opaque color with each channel between 100 and 250
    ''' </summary>
    Private Function RandomColor() As Color
        Dim MaxVal As Integer = 250
        Dim MinVal As Integer = 100
        Dim AlphaVal As Byte = 255
        ' Rnd is in [0,1), so Floor(151 * Rnd) is 0 to 150 and each channel lands in 100 to 250,
        ' which always fits a Byte. Rnd = 0.5 gives 75 + 100 = 175.
        Dim RedVal As Byte = CByte(CInt(Math.Floor((MaxVal - MinVal + 1) * Rnd())) + MinVal)
        Dim GreenVal As Byte = CByte(CInt(Math.Floor((MaxVal - MinVal + 1) * Rnd())) + MinVal)
        Dim BlueVal As Byte = CByte(CInt(Math.Floor((MaxVal - MinVal + 1) * Rnd())) + MinVal)
        Return Color.FromArgb(AlphaVal, RedVal, GreenVal, BlueVal)
    End Function

#End Region

#Region "PROPERTIES"

    Private Sub UpdateDisplayProperty_Color() Handles txtBodyColor.TextChanged
        ' this is a private handler called when a UI control for display attributes
        ' of a body is changed... BodiesDisplay() is updated w/ the new value
        If Not _SelUpdate Then Exit Sub
        If _SelBody >= 0 Then
            SetCulture(AppInfo.AppCulture)
            Try
                With BodiesDisplay(_SelBody)
                    'pull from text field not color interface
                    Dim ColorText As String = txtBodyColor.Text

                    Try
                        'strip color values from text-field
                        'accepts: #AARRGGBB #FFAABBCC #00FFFFFF 00FFFFFF #FF00FF00 #FF00AA00 #00000000
                        ColorText = ColorText.Replace(" ", "")
                        ColorText = ColorText.Replace("#", "")
                        ColorText = ColorText.Replace("{", "")
                        ColorText = ColorText.Replace("}", "")

                        ' After stripping, the first eight characters are read as hex pairs in A,
                        ' R, G, B order, so "FF6496C8" gives A 255, R 100, G 150, B 200.
                        ' Characters beyond eight are ignored. Fewer than eight is rejected,
                        ' which drops to the decimal form below.
                        If Len(ColorText) < 8 Then Throw New FormatException()
                        .Color = Color.FromArgb(CByte("&h" & Mid(ColorText, 1, 2)), _
                                                CByte("&h" & Mid(ColorText, 3, 2)), _
                                                CByte("&h" & Mid(ColorText, 5, 2)), _
                                                CByte("&h" & Mid(ColorText, 7, 2)))

                    Catch ex As Exception
                        Try
                            ' Spaces were already removed, so only commas can split here. With
                            ' exactly four comma parts no parse is done and the current colour is
                            ' kept.
                            If ColorText.Split(","c, " "c).Length <> 4 Then
                                'style 2
                                If Len(ColorText) <> 12 Then
                                    ' Leaving here skips the copy into Bodies and the redraw, so a
                                    ' partly typed value changes nothing.
                                    Exit Sub
                                End If
                                'Accepts: #AAARRRGGGBBB OR AAARRRGGGBBB
                                .Color = Color.FromArgb(CByte(Mid(ColorText, 1, 3)), _
                                                        CByte(Mid(ColorText, 4, 3)), _
                                                        CByte(Mid(ColorText, 7, 3)), _
                                                        CByte(Mid(ColorText, 10, 3)))
                            End If
                        Catch ex2 As Exception
                            Exit Sub
                        End Try
                    End Try
                End With
            Catch ex As Exception
                Exit Sub
            End Try

            ' Bodies and BodiesDisplay each hold the colour and must agree. BodySelected fills the
            ' text field from Bodies, while the materials are built from BodiesDisplay.
            Bodies(_SelBody).Color = BodiesDisplay(_SelBody).Color

            btnBodyColor.Background = New SolidColorBrush(BodiesDisplay(_SelBody).Color)
            btnBodyColor.Foreground = New SolidColorBrush(BodiesDisplay(_SelBody).Color)

            CreateDisplayFromArrays(0.01)
        End If

    End Sub

    Private Sub UpdateDisplayProperty_Oppacity() Handles txtBodyOpacity.TextChanged

        ' this is a private handler called when a UI control for display attributes
        ' of a body is changed... BodiesDisplay() is updated w/ the new value
        If Not _SelUpdate Then Exit Sub
        If _SelBody <= -1 Then Exit Sub
        ' CDbl reads the text under the current culture, so the decimal separator accepted depends
        ' on AppInfo.AppCulture.
        SetCulture(AppInfo.AppCulture)
        Try
            BodiesDisplay(_SelBody).Opacity = CDbl(txtBodyOpacity.Text)
        Catch ex As Exception
            Exit Sub
        End Try
        CreateDisplayFromArrays(0.01)

    End Sub

    Private Sub UpdateDisplayProperty_EdgeView() Handles lstBodyView.SelectionChanged

        ' this is a private handler called when a UI control for display attributes
        ' of a body is changed... BodiesDisplay() is updated w/ the new value
        If Not _SelUpdate Then Exit Sub
        If _SelBody <= -1 Then Exit Sub
        SetCulture(AppInfo.AppCulture)

        Try
            ' Option Compare Text makes these cases match regardless of letter case, so the item
            ' text must read Faces, Faces & Edges or Edges in any case.
            Select Case (DirectCast(lstBodyView.SelectedItem, ListBoxItem).Content).ToString.ToLower
                Case "faces"
                    BodiesDisplay(_SelBody).ShowEdges = False
                    ' Assigning the text fires the opacity handler, which stores the value, so a
                    ' body left see-through by the edges view becomes opaque again. Only the exact
                    ' text "0" is matched.
                    If txtBodyOpacity.Text = "0" Then txtBodyOpacity.Text = "1"
                Case "faces & edges"
                    BodiesDisplay(_SelBody).ShowEdges = True
                    If txtBodyOpacity.Text = "0" Then txtBodyOpacity.Text = "1"
                Case "edges"
                    BodiesDisplay(_SelBody).ShowEdges = True
                    ' The text assignment on the next line fires the opacity handler, which stores
                    ' the same 0 again.
                    BodiesDisplay(_SelBody).Opacity = 0
                    txtBodyOpacity.Text = "0"
            End Select
        Catch ex As Exception
            Exit Sub
        End Try
        CreateDisplayFromArrays(0.01)

    End Sub

    Private Sub UpdateDisplayProperty_SpecularPwr() Handles txtBodySpecular.TextChanged

        ' this is a private handler called when a UI control for display attributes
        ' of a body is changed... BodiesDisplay() is updated w/ the new value
        If Not _SelUpdate Then Exit Sub
        If _SelBody <= -1 Then Exit Sub
        SetCulture(AppInfo.AppCulture)
        Try
            BodiesDisplay(_SelBody).SpecularPwr = CDbl(txtBodySpecular.Text)
        Catch ex As Exception
            Exit Sub
        End Try
        CreateDisplayFromArrays(0.01)

    End Sub

    ' The sliders hand their value to their text boxes, whose handlers above apply it.
    Private Sub sldBodyOppacity_ValueChanged() Handles sldBodyOppacity.ValueChanged
        txtBodyOpacity.Text = sldBodyOppacity.Value.ToString
    End Sub

    Private Sub sldBodySpecular_ValueChanged() Handles sldBodySpecular.ValueChanged
        txtBodySpecular.Text = sldBodySpecular.Value.ToString
    End Sub

    Private Sub UpdateDisplayProperty_Diffuse() Handles chkBodyDiffuse.Click

        ' this is a private handler called when a UI control for display attributes
        ' of a body is changed... BodiesDisplay() is updated w/ the new value
        If Not _SelUpdate Then Exit Sub
        If _SelBody <= -1 Then Exit Sub
        SetCulture(AppInfo.AppCulture)
        Try
            ' The Try also covers a box with no value, where IsChecked.Value throws. The same
            ' click also reaches UpdateDisplayProperty_MaterialChange, which sets all three flags
            ' from their boxes and redraws again.
            BodiesDisplay(_SelBody).DiffuseIsEnabled = chkBodyDiffuse.IsChecked.Value
        Catch ex As Exception
            Exit Sub
        End Try
        CreateDisplayFromArrays(0.01)

    End Sub

    Private Sub UpdateDisplayProperty_Emissive() Handles chkBodyEmissive.Click

        ' this is a private handler called when a UI control for display attributes
        ' of a body is changed... BodiesDisplay() is updated w/ the new value
        If Not _SelUpdate Then Exit Sub
        If _SelBody <= -1 Then Exit Sub
        SetCulture(AppInfo.AppCulture)
        Try
            BodiesDisplay(_SelBody).EmissiveIsEnabled = chkBodyEmissive.IsChecked.Value
        Catch ex As Exception
            Exit Sub
        End Try
        CreateDisplayFromArrays(0.01)

    End Sub

    Private Sub UpdateDisplayProperty_Specular() Handles chkBodySpecular.Click

        ' this is a private handler called when a UI control for display attributes
        ' of a body is changed... BodiesDisplay() is updated w/ the new value
        If Not _SelUpdate Then Exit Sub
        If _SelBody <= -1 Then Exit Sub
        SetCulture(AppInfo.AppCulture)
        Try
            BodiesDisplay(_SelBody).SpecularIsEnabled = chkBodySpecular.IsChecked.Value
        Catch ex As Exception
            Exit Sub
        End Try
        CreateDisplayFromArrays(0.01)

    End Sub

    Private Sub UpdateDisplayProperty_Representation() Handles lstBodyRepresentation.SelectionChanged
        ' this is a private handler called when a UI control for display attributes
        ' of a body is changed... BodiesDisplay() is updated w/ the new value
        If Not _SelUpdate OrElse _SelBody <= -1 Then Exit Sub
        SetCulture(AppInfo.AppCulture)
        Try
            ' The upper-cased item text must be FULL, BOX or SUPPRESSED, the names
            ' UpdateRepresentation and BodySelected compare against.
            Dim RepName As String = (DirectCast(lstBodyRepresentation.SelectedItem, ListBoxItem).Content).ToString.ToUpper
            BodiesDisplay(_SelBody).Representation = RepName
        Catch ex As Exception
            Exit Sub
        End Try
        CreateDisplayFromArrays(0.01)
        CreateTreeFromArrays()
    End Sub

    ''' <summary>
    ''' This shares the Click events of the three material boxes with their own handlers, so each
    ''' click runs both.
    ''' </summary>
    Private Sub UpdateDisplayProperty_MaterialChange() Handles chkBodySpecular.Click, chkBodyEmissive.Click, chkBodyDiffuse.Click
        'this is used to react to a change in spec/diff/emiss
        If Not _SelUpdate OrElse _SelBody <= -1 Then Exit Sub
        SetCulture(AppInfo.AppCulture)
        With BodiesDisplay(_SelBody)
            .DiffuseIsEnabled = chkBodyDiffuse.IsChecked.Value
            .EmissiveIsEnabled = chkBodyEmissive.IsChecked.Value
            .SpecularIsEnabled = chkBodySpecular.IsChecked.Value
        End With
        CreateDisplayFromArrays(0.01)
    End Sub

    ''' <summary>
    ''' There is no _SelUpdate check here. The change is applied by the colour text handler, which
    ''' does check it.
    ''' </summary>
    Private Sub BodyColorButton_Clicked() Handles btnBodyColor.Click

        ' this is a private handler called when a UI control for display attributes
        ' of a body is changed... BodiesDisplay() is updated w/ the new value
        SetCulture(AppInfo.AppCulture)

        Dim SelColor As Color
        Dim newColor As String
        Try
            Using cdObj As New System.Windows.Forms.ColorDialog
                If cdObj.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    SelColor = Color.FromArgb(cdObj.Color.A, cdObj.Color.R, cdObj.Color.G, cdObj.Color.B)
                End If
            End Using
        Catch ex As Exception
            MsgBox("Unable to load color palette")
            Exit Sub
        End Try
        ' A cancelled dialog leaves SelColor at its default with alpha 0, so nothing changes.
        ' Otherwise the colour reaches the body only through txtBodyColor, whose TextChanged
        ' handler parses it and redraws.
        If SelColor.A <> 0 Then
            ' Color.ToString gives "#AARRGGBB". Stripping the braces and "#" leaves the eight hex
            ' digits the colour handler reads first.
            newColor = SelColor.ToString
            newColor = newColor.Replace("{", ""): newColor = newColor.Replace("}", "")
            newColor = newColor.Replace("#", "")

            txtBodyColor.Text = newColor
            btnBodyColor.Foreground = New SolidColorBrush(SelColor)
            btnBodyColor.Background = New SolidColorBrush(SelColor)
        End If

    End Sub

    Private Sub BodyNameChanged() Handles txtBodyName.TextChanged
        ' this is a private handler called when a UI control for display attributes
        ' of a body is changed... BodiesDisplay() is updated w/ the new value
        If Not _SelUpdate OrElse _SelBody <= -1 Then Exit Sub
        SetCulture(AppInfo.AppCulture)
        Bodies(_SelBody).Name = txtBodyName.Text
        CreateTreeFromArrays()
    End Sub

    Private Sub BodySelected(Optional ByVal BodyNum As Integer = -1)
        ' provides the UI w/ body display data based on a selected body in
        ' the tree-view... we want to put try/catch for robustness, however the
        ' error that is thrown if the item is in-of-range in error itself and
        ' recalls this event causing a deadlock
        Try
            SetCulture(AppInfo.AppCulture)
            If BodyNum > -1 Then _SelBody = BodyNum
            If _SelBody >= 0 Then
                ' While this is False, every property handler returns at once, so filling the
                ' controls below does not write back into the arrays. If anything below throws,
                ' the outer Catch swallows it and the flag stays False, so all property edits are
                ' ignored until a later selection completes.
                _SelUpdate = False
                'show the required dimension properties in the same units as the original document
                With Bodies(_SelBody)
                    txtBodyName.Text = .Name
                    txtBodyName.ToolTip = "Name: " & .Name & vbCrLf & "Index: " & _SelBody.ToString
                    ' Each channel is padded to two hex digits so the text reads back through the
                    ' eight-character parse in the colour handler. A 255, R 10, G 0, B 200 gives
                    ' "FF0A00C8".
                    txtBodyColor.Text = Hex(.Color.A).PadLeft(2, "0"c) & Hex(.Color.R).PadLeft(2, "0"c) & Hex(.Color.G).PadLeft(2, "0"c) & Hex(.Color.B).PadLeft(2, "0"c)
                    btnBodyColor.Background = New SolidColorBrush(.Color)
                    btnBodyColor.Foreground = New SolidColorBrush(.Color)

                    txtBodyFeatures.Text = .Feature.Length.ToString
                    ' With ExtentMax (10, 5, 2) and ExtentMin (0, 0, 0) this shows "{10/5/2}"
                    ' followed by the work units, each side rounded to four decimals.
                    txtBodyBox.Text = "{" & CStr(Math.Round(.ExtentMax.X - .ExtentMin.X, 4)) & "/" & _
                                      CStr(Math.Round(.ExtentMax.Y - .ExtentMin.Y, 4)) & "/" & _
                                      CStr(Math.Round(.ExtentMax.Z - .ExtentMin.Z, 4)) & "} [" & CFG.WorkUnits & "]"
                    txtBodyBox.ToolTip = "Max Point: " & .ExtentMax.ToString & vbCrLf & _
                                         "Min Point: " & .ExtentMin.ToString

                    txtBodyArea.Text = Math.Round(.SurfaceArea, 4).ToString & " [" & CFG.WorkUnits & "^2]"
                    txtBodyType.Text = CStr(IIf(.IsSolid, "Solid", "Shell"))
                    ' BodyVolCalculate stores -1 instead when the calculation fails.
                    If .Volume = -2 Then 'flag for not calculated yet
                        txtBodyVol.Foreground = New SolidColorBrush(Colors.Gray)
                        txtBodyVol.FontStyle = FontStyles.Italic
                        txtBodyVol.Text = LANG.Translate("Click to Calculate")
                    Else
                        txtBodyVol.Foreground = New SolidColorBrush(Colors.Black)
                        txtBodyVol.FontStyle = FontStyles.Normal
                        txtBodyVol.Text = Math.Round(.Volume, 4).ToString & " [" & CFG.WorkUnits & "^3]"
                    End If

                    txtBodyEdges.Text = .NumEdges.ToString
                    txtBodyVertices.Text = .NumVertices.ToString
                End With

                'Show the display properties of the selected body
                Dim bd As BodyDisplay = BodiesDisplay(_SelBody)
                txtBodyOpacity.Text = bd.Opacity.ToString
                sldBodyOppacity.Value = bd.Opacity
                txtBodySpecular.Text = bd.SpecularPwr.ToString
                sldBodySpecular.Value = bd.SpecularPwr
                chkBodySpecular.IsChecked = bd.SpecularIsEnabled
                chkBodyDiffuse.IsChecked = bd.DiffuseIsEnabled
                chkBodyEmissive.IsChecked = bd.EmissiveIsEnabled
                ' Indexes 0, 1 and 2 must follow the item order of lstBodyRepresentation. Any
                ' other representation leaves the previous selection shown.
                If bd.Representation.ToUpper = "FULL" Then
                    lstBodyRepresentation.SelectedIndex = 0
                ElseIf bd.Representation.ToUpper = "BOX" Then
                    lstBodyRepresentation.SelectedIndex = 1
                ElseIf bd.Representation.ToUpper = "SUPPRESSED" Then
                    lstBodyRepresentation.SelectedIndex = 2
                End If
                bd = Nothing

                Try
                    Dim TempSelUpdate As Boolean = _SelUpdate
                    Dim TempTreeNeedUpdate As Boolean = _TreeNeedsUpdating
                    _SelUpdate = False
                    _TreeNeedsUpdating = True
                    _SelUpdate = TempSelUpdate
                    _TreeNeedsUpdating = TempTreeNeedUpdate
                Catch ex As Exception

                End Try
                ' The property handlers are re-enabled only after every control shows the selected
                ' body's values.
                _SelUpdate = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BodyVolCalculate() Handles txtBodyVol.PreviewMouseDown
        ' this subroutine calculates the volume for the selected body
        If IsNothing(Bodies) OrElse Bodies.Length - 1 < _SelBody Then Exit Sub
        Dim CrossSecBod As Integer

        If _SelBody < 0 Then
            CrossSecBod = 0
        Else
            CrossSecBod = _SelBody
        End If

        SetCulture(AppInfo.AppCulture)
        Try
            Bodies(CrossSecBod).Volume = BodyVolumeCalc(CrossSecBod)
            txtBodyVol.Foreground = New SolidColorBrush(Colors.Black)
            txtBodyVol.FontStyle = FontStyles.Normal
            ' Scientific format with four decimals, so 1234.5678 shows as "1.2346E3".
            txtBodyVol.Text = Format(Bodies(CrossSecBod).Volume, "0.0000E0") & " [" & CFG.WorkUnits & "^3]"
        Catch ex As Exception
            ' -1 marks a failed calculation, distinct from the -2 "not calculated" flag.
            Bodies(CrossSecBod).Volume = -1
            txtBodyVol.Text = "Err"
        End Try

    End Sub


#End Region

End Class

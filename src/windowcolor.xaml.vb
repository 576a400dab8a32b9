' A WPF color-picker dialog that lets the user build one ARGB color from four sources: sampling a
' palette image under the mouse, eight preset buttons, eight custom swatch buttons, or typing
' values into four text boxes. The text boxes act as the hub, because TxtInput reacts to every
' change in them by moving the sliders, redrawing colDisplay and writing the hex text. Custom
' swatches live in an eight-slot array in which Color.FromArgb(0,0,0,0) marks an empty slot, and
' nextBtn picks which slot gets overwritten. After the dialog closes, the caller reads
' SelectedColor and OkPressed.
Option Compare Text

Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Windows.Input


Partial Public Class windowColor
    Private pixels() As Byte
    Private SelectedCol As Color
    ''' <summary>
    ''' A new array holds default Colors whose components are all zero, so every slot starts out
    ''' matching the empty marker.
    ''' </summary>
    Private _CustomColors() As Color = New Color(7) {}
    ''' <summary>
    ''' Index 0 to 7 of the slot that CustomColClick writes, and that ColSelect writes once every
    ''' slot is full.
    ''' </summary>
    Private nextBtn As Integer = 0
    Private _OkPressed As Boolean


    'functie om kleur te kunnen herladen

    Public Property CustomColors As Color()
        Get
            ' Returns the dialog's own array, so changes the caller makes to its elements reach
            ' the slots directly.
            Return _CustomColors
        End Get
        Set(ByVal value As Color())
            ' Copies element by element. If value is shorter than eight or Nothing, the exception
            ' fills the remaining slots with the empty marker; a three-color array fills slots 0
            ' to 2 and empties slots 3 to 7.
            For i As Integer = 0 To 7
                Try
                    _CustomColors(i) = value(i)
                Catch ex As Exception
                    _CustomColors(i) = Color.FromArgb(0, 0, 0, 0)
                End Try
            Next
        End Set
    End Property

    ' get kleur

    Public ReadOnly Property SelectedColor As Color
        Get
            Return SelectedCol
        End Get
    End Property

    Public ReadOnly Property OkPressed As Boolean
        Get
            Return _OkPressed
        End Get
    End Property

    ' constructor

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ' color preview functie

    Private Sub PreviewColor(ByVal sender As Object, ByVal e As MouseEventArgs) Handles col_palette.MouseMove
        ' On mouse move, samples the single palette pixel under the pointer. If Source is not a
        ' BitmapSource, or the point lies outside the image, the outer Try swallows the error and
        ' the display stays as it was.
        Try
            Dim _bitmap As BitmapSource = TryCast(TryCast(col_palette.Source, BitmapSource), BitmapSource)
            Dim _rectangle As New Int32Rect(CInt(Mouse.GetPosition(col_palette).X), CInt(Mouse.GetPosition(col_palette).Y), 1, 1)
            Dim _croppedBmp As New CroppedBitmap(_bitmap, _rectangle)
            ' ReDim clears the buffer, so a failed CopyPixels leaves all four values at 0. The
            ' stride of 4 bytes covers exactly one pixel.
            ReDim pixels(3)
            Try
                _croppedBmp.CopyPixels(pixels, 4, 0)
            Catch ex As Exception

            End Try
            ' Bytes are read as blue, green, red, alpha. Each Text assignment raises TextChanged,
            ' so TxtInput then redraws colDisplay with the alpha as well.
            colDisplay.Fill = New SolidColorBrush(Color.FromRgb(pixels(2), pixels(1), pixels(0)))
            txtA.Text = pixels(3).ToString
            txtR.Text = pixels(2).ToString
            txtG.Text = pixels(1).ToString
            txtB.Text = pixels(0).ToString
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A left click stores the color last previewed in the text boxes. If a box won't parse, the
    ''' first-empty-slot path falls back to alpha 255 and channel 0.
    ''' </summary>
    Private Sub ColSelect(ByVal sender As Object, ByVal e As MouseEventArgs) Handles col_palette.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then
            For i As Integer = 0 To 7
                If _CustomColors(i) = Color.FromArgb(0, 0, 0, 0) Then
                    Dim a As Byte
                    Dim r As Byte
                    Dim g As Byte
                    Dim b As Byte
                    Try
                        a = CByte(txtA.Text)
                    Catch ex As Exception
                        a = 255
                    End Try
                    Try
                        r = CByte(txtR.Text)
                    Catch ex As Exception
                        r = 0
                    End Try
                    Try
                        g = CByte(txtG.Text)
                    Catch ex As Exception
                        g = 0
                    End Try
                    Try
                        b = CByte(txtB.Text)
                    Catch ex As Exception
                        b = 0
                    End Try
                    _CustomColors(i) = Color.FromArgb(a, r, g, b)
                    UpdateCustomColors()
                    SelectedCol = _CustomColors(i)
                    Exit Sub
                End If
            Next
            '  alle vakjes zijn vol, kleur toevoegen op volgende manier
            Try
                ' Once all slots are full, a box that won't parse cancels the click. Otherwise
                ' slots are overwritten in rotation: with nextBtn at 7, slot 7 is written and
                ' nextBtn wraps to 0.
                _CustomColors(nextBtn) = Color.FromArgb(CByte(txtA.Text), CByte(txtR.Text), CByte(txtG.Text), CByte(txtB.Text))
            Catch ex As Exception
                Exit Sub
            End Try
            SelectedCol = _CustomColors(nextBtn)
            nextBtn += 1
            If nextBtn = 8 Then
                nextBtn = 0
            End If
            UpdateCustomColors()
        End If
    End Sub

    ' alle eerste 8 predefined kleuren selecteerbaar, puur voor nostalgie

    Private Sub PreDefClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCol01.Click, btnCol02.Click, btnCol03.Click, btnCol04.Click, btnCol05.Click, btnCol06.Click, btnCol07.Click, btnCol08.Click
        ' If sender is not a Button with a SolidColorBrush background, the error is swallowed and
        ' col stays all zero.
        Dim col As Color
        Try : col = DirectCast(TryCast(sender, Button).Background, SolidColorBrush).Color : Catch : End Try
        Dim a As Byte = col.A
        Dim r As Byte = col.R
        Dim g As Byte = col.G
        Dim b As Byte = col.B
        txtA.Text = a.ToString
        txtB.Text = b.ToString
        txtR.Text = r.ToString
        txtG.Text = g.ToString
        colDisplay.Fill = New SolidColorBrush(Color.FromArgb(a, r, g, b))
        SelectedCol = Color.FromArgb(a, r, g, b)
    End Sub

    ' dit zijn de custom kleuren, eerste rij wordt overschreven als alle vakjes vol zijn

    Private Sub CustomClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCol11.Click, btnCol12.Click, btnCol13.Click, btnCol14.Click, btnCol15.Click, btnCol16.Click, btnCol17.Click, btnCol18.Click
        ' The parse only checks that all four boxes hold bytes and ignores the click if any box
        ' fails. The parsed color is then replaced by the clicked swatch's background. If no
        ' button matches, nr stays 0.
        Dim a As Byte
        Dim r As Byte
        Dim g As Byte
        Dim b As Byte
        Dim col As Color
        Dim nr As Integer

        ' texte to kleur roeien

        Try
            a = CByte(txtA.Text)

            r = CByte(txtR.Text)

            g = CByte(txtG.Text)

            b = CByte(txtB.Text)

            col = Color.FromArgb(a, r, g, b)
        Catch ex As Exception
            Exit Sub
        End Try

        ' custom kleuren updates

        If sender.Equals(btnCol11) Then
            col = DirectCast(btnCol11.Background, SolidColorBrush).Color
            nr = 0
            ' Setting the foreground to the background brush draws the button's content in the
            ' same color as its fill.
            btnCol11.Foreground = btnCol11.Background
        ElseIf sender.Equals(btnCol12) Then
            col = DirectCast(btnCol12.Background, SolidColorBrush).Color
            nr = 1
            btnCol12.Foreground = btnCol12.Background
        ElseIf sender.Equals(btnCol13) Then
            col = DirectCast(btnCol13.Background, SolidColorBrush).Color
            nr = 2
            btnCol13.Foreground = btnCol13.Background
        ElseIf sender.Equals(btnCol14) Then
            col = DirectCast(btnCol14.Background, SolidColorBrush).Color
            nr = 3
            btnCol14.Foreground = btnCol14.Background
        ElseIf sender.Equals(btnCol15) Then
            col = DirectCast(btnCol15.Background, SolidColorBrush).Color
            nr = 4
            btnCol15.Foreground = btnCol15.Background
        ElseIf sender.Equals(btnCol16) Then
            col = DirectCast(btnCol16.Background, SolidColorBrush).Color
            nr = 5
            btnCol16.Foreground = btnCol16.Background
        ElseIf sender.Equals(btnCol17) Then
            col = DirectCast(btnCol17.Background, SolidColorBrush).Color
            nr = 6
            btnCol17.Foreground = btnCol17.Background
        ElseIf sender.Equals(btnCol18) Then
            col = DirectCast(btnCol18.Background, SolidColorBrush).Color
            nr = 7
            btnCol18.Foreground = btnCol18.Background
        End If


        colDisplay.Fill = New SolidColorBrush(col)
        SelectedCol = col
        _CustomColors(nr) = col
        ' Points nextBtn at the clicked slot, so the next CustomColClick overwrites that same
        ' swatch.
        nextBtn = nr
        txtA.Text = col.A.ToString
        txtR.Text = col.R.ToString
        txtG.Text = col.G.ToString
        txtB.Text = col.B.ToString
    End Sub


    ' custom kleur Setten
    Private Sub CustomColClick() Handles colDisplay.MouseUp
        ' A mouse-up on colDisplay stores the text-box color into slot nextBtn without advancing
        ' it, so repeated clicks keep replacing the same slot.
        Dim a As Byte
        Dim r As Byte
        Dim g As Byte
        Dim b As Byte
        Dim col As Color

        Try
            a = CByte(txtA.Text)
            r = CByte(txtR.Text)
            g = CByte(txtG.Text)
            b = CByte(txtB.Text)
            col = Color.FromArgb(a, r, g, b)
        Catch ex As Exception
            Exit Sub
        End Try

        SelectedCol = col
        _CustomColors(nextBtn) = col
        UpdateCustomColors()
    End Sub

    Private Sub UpdateCustomColors()
        ' Empty slots are skipped, so their buttons keep their current background; emptying a slot
        ' does not reset its button.
        If _CustomColors(0) <> Color.FromArgb(0, 0, 0, 0) Then
            btnCol11.Background = New SolidColorBrush(_CustomColors(0))
        End If
        If _CustomColors(1) <> Color.FromArgb(0, 0, 0, 0) Then
            btnCol12.Background = New SolidColorBrush(_CustomColors(1))
        End If
        If _CustomColors(2) <> Color.FromArgb(0, 0, 0, 0) Then
            btnCol13.Background = New SolidColorBrush(_CustomColors(2))
        End If
        If _CustomColors(3) <> Color.FromArgb(0, 0, 0, 0) Then
            btnCol14.Background = New SolidColorBrush(_CustomColors(3))
        End If
        If _CustomColors(4) <> Color.FromArgb(0, 0, 0, 0) Then
            btnCol15.Background = New SolidColorBrush(_CustomColors(4))
        End If
        If _CustomColors(5) <> Color.FromArgb(0, 0, 0, 0) Then
            btnCol16.Background = New SolidColorBrush(_CustomColors(5))
        End If
        If _CustomColors(6) <> Color.FromArgb(0, 0, 0, 0) Then
            btnCol17.Background = New SolidColorBrush(_CustomColors(6))
        End If
        If _CustomColors(7) <> Color.FromArgb(0, 0, 0, 0) Then
            btnCol18.Background = New SolidColorBrush(_CustomColors(7))
        End If
    End Sub


    ''' <summary>
    ''' For each non-empty box: values above 255 become "255", CInt normalizes the text ("007"
    ''' becomes "7"), and the slider follows. Negative or non-numeric text becomes "0" through the
    ''' failed CByte. Rewriting Text raises TextChanged again, so "300" triggers a second pass that
    ''' reads "255". Empty boxes leave their byte at 0.
    ''' </summary>
    Private Sub TxtInput() Handles txtA.TextChanged, txtR.TextChanged, txtG.TextChanged, txtB.TextChanged
        Dim a As Byte
        Dim r As Byte
        Dim g As Byte
        Dim b As Byte


        ' The IsNothing checks cover the handler running before a box field has been assigned.
        If Not IsNothing(txtA) Then
            If txtA.Text <> "" Then
                Try
                    If CInt(txtA.Text) > 255 Then txtA.Text = "255"
                    txtA.Text = CInt(txtA.Text).ToString
                    a = CByte(txtA.Text)
                    aSlider.Value = a
                Catch
                    txtA.Text = "0"
                End Try
            End If
        End If

        If Not IsNothing(txtR) Then
            If txtR.Text <> "" Then
                Try
                    If CInt(txtR.Text) > 255 Then txtR.Text = "255"
                    txtR.Text = CInt(txtR.Text).ToString
                    r = CByte(txtR.Text)
                    rSlider.Value = r
                Catch
                    txtR.Text = "0"
                End Try
            End If
        End If


        If Not IsNothing(txtG) Then
            If txtG.Text <> "" Then
                Try
                    If CInt(txtG.Text) > 255 Then txtG.Text = "255"
                    txtG.Text = CInt(txtG.Text).ToString
                    g = CByte(txtG.Text)
                    gSlider.Value = g
                Catch
                    txtG.Text = "0"
                End Try
            End If
        End If

        If Not IsNothing(txtB) Then
            If txtB.Text <> "" Then
                Try
                    If CInt(txtB.Text) > 255 Then txtB.Text = "255"
                    txtB.Text = CInt(txtB.Text).ToString
                    b = CByte(txtB.Text)

                    bSlider.Value = b
                Catch
                    txtB.Text = "0"
                End Try
            End If
        End If

        Try
            colDisplay.Fill = New SolidColorBrush(Color.FromArgb(a, r, g, b))
            ' Hex gives uppercase digits without a leading zero, so ToLower and PadLeft turn
            ' r=255, g=16, b=0 into "ff1000".
            txtHTML.Text = Hex(r).ToLower.PadLeft(2, "0"c) & Hex(g).ToLower.PadLeft(2, "0"c) & Hex(b).ToLower.PadLeft(2, "0"c)
        Catch : End Try
    End Sub

    Private Sub HtmlInput()
        ' Splits six hex digits into RR, GG and BB using the "&h" prefix for CByte. The sliders
        ' change only after all three pairs parse, so one bad pair leaves everything untouched.
        If Len(txtHTML.Text) = 6 Then
            Try
                Dim r As Byte = CByte("&h" & Mid(txtHTML.Text, 1, 2))
                Dim g As Byte = CByte("&h" & Mid(txtHTML.Text, 3, 2))
                Dim b As Byte = CByte("&h" & Mid(txtHTML.Text, 5, 2))
                rSlider.Value = r
                gSlider.Value = g
                bSlider.Value = b
            Catch : End Try
        End If
    End Sub

    Private Sub okClicked() Handles btnOK.Click
        ' Only this path sets OkPressed to True before closing.
        _OkPressed = True
        Me.Close()
    End Sub

    Private Sub cancelClicked() Handles btnCancel.Click
        ' Cancel hands the caller a default Color, with all components zero, and OkPressed set to
        ' False.
        SelectedCol = New Color
        _OkPressed = False
        Me.Close()
    End Sub


End Class

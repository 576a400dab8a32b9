' Lets the user choose a two-color vertical gradient background and shows it in a preview
' rectangle and on two color buttons. Each change goes through SetBackground, which stores both
' colors, rebuilds the gradient and repaints the buttons, so Colors returns the pair last applied.
' The click handlers either open the Windows Forms color picker seeded with the current color, or
' swap the pair.
Imports System.Windows
Imports System.Windows.Media


Public Class windowBG

    Dim _bgTop As Color
    Dim _bgBottom As Color
    ReadOnly Property Colors As Color()
        Get
            Return New Color() {_bgTop, _bgBottom}
        End Get
    End Property
    Sub SetBackground(TopColor As Color, BottomColor As Color)
        _bgTop = TopColor
        _bgBottom = BottomColor
        ' Points (0,0) to (0,1) are relative to the filled area, so the gradient runs top to
        ' bottom at any rectangle size.
        Dim g As New LinearGradientBrush(TopColor, BottomColor, New Point(0, 0), New Point(0, 1))
        rectBGCol.Fill = g
        btnTopCol.Background = New SolidColorBrush(TopColor)
        btnBttomCol.Background = New SolidColorBrush(BottomColor)
    End Sub

    Private Sub SelTopCol_OLD()
        Dim wc As New windowColor
        wc.btnCol11.Background = New SolidColorBrush(_bgTop)
        wc.ShowDialog()
        If wc.OkPressed Then
            SetBackground(wc.SelectedColor, _bgBottom)
        End If
    End Sub
    Private Sub SelBottomCol_OLD()
        Dim wc As New windowColor
        wc.btnCol11.Background = New SolidColorBrush(_bgBottom)
        wc.ShowDialog()
        If wc.OkPressed Then
            SetBackground(_bgTop, wc.SelectedColor)
        End If
    End Sub

    Private Sub SelTopCol() Handles btnTopCol.Click
        Try
            Using windowsColor As New System.Windows.Forms.ColorDialog
                ' The Windows Forms dialog uses System.Drawing colors, so the channels are copied
                ' one by one, here and back again after OK.
                windowsColor.Color = System.Drawing.Color.FromArgb(_bgTop.A, _bgTop.R, _bgTop.G, _bgTop.B)
                If windowsColor.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    Dim c = windowsColor.Color
                    SetBackground(Color.FromArgb(c.A, c.R, c.G, c.B), _bgBottom)
                End If
            End Using
        Catch ex As Exception
            ' Any exception while creating or showing the dialog ends here, and the colors stay
            ' unchanged.
            MsgBox("Unable to load color palette")
        End Try
    End Sub
    Private Sub SelBottomCol() Handles btnBttomCol.Click
        Try
            Using windowsColor As New System.Windows.Forms.ColorDialog
                windowsColor.Color = System.Drawing.Color.FromArgb(_bgBottom.A, _bgBottom.R, _bgBottom.G, _bgBottom.B)
                If windowsColor.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    Dim c = windowsColor.Color
                    SetBackground(_bgTop, Color.FromArgb(c.A, c.R, c.G, c.B))
                End If
            End Using
        Catch ex As Exception
            MsgBox("Unable to load color palette")
        End Try
    End Sub
    Private Sub SwitchColors() Handles btnSwitch.Click
        ' For example, a red top and a blue bottom become a blue top and a red bottom, and both
        ' buttons are repainted.
        Dim bg As Color = _bgBottom
        Dim btm As Color = _bgTop
        SetBackground(bg, btm)
    End Sub
End Class

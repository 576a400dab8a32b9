' Dialog for editing a text item. Each property setter stores its value and mirrors it onto the
' TextField preview, so callers set properties before ShowDialog and read them afterwards.
' OkClicked reports whether the dialog closed through OK. The colour button opens a windowColor
' dialog and applies its choice.
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class windowText
    Private _text As String
    Private _font As String
    Private _color As Color
    Private _size As Double
    Private _okPressed As Boolean = False

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            _text = value
            ' The getter returns the stored value, not whatever TextField currently contains.
            Me.TextField.Text = value
        End Set
    End Property


    Public Property Font As String
        Get
            Return _font
        End Get
        Set(value As String)
            _font = value
            Me.TextField.FontFamily = New FontFamily(_font)
        End Set
    End Property


    Public Property Color As Color
        Get
            Return _color
        End Get
        Set(value As Color)
            _color = value
            Me.TextField.Foreground = New SolidColorBrush(value)
        End Set
    End Property


    Public Property Size As Double
        Get
            Return _size
        End Get
        Set(value As Double)
            _size = value
            Me.TextField.FontSize = value
        End Set
    End Property

    Public ReadOnly Property OkClicked As Boolean
        Get
            Return _okPressed
        End Get
    End Property

    Private Sub OkPressed() Handles btnOk.Click
        ' The flag is set before Close, so it reads True once ShowDialog returns. Any other way of
        ' closing leaves it False.
        _okPressed = True
        Me.Close()
    End Sub

    Private Sub ColorSelected() Handles btnColor.Click
        Dim f_chooseColor As New windowColor
        f_chooseColor.ShowDialog()
        ' Any exception while reading SelectedColor or building the brushes is discarded, keeping
        ' the previous colour.
        Try
            _color = f_chooseColor.SelectedColor
            Me.btnColor.Background = New SolidColorBrush(_color)
            ' _color is assigned directly, so the button background and the preview are updated
            ' here rather than by the Color setter.
            Me.TextField.Foreground = New SolidColorBrush(_color)
        Catch ex As Exception

        End Try

    End Sub

End Class

' Dialog that collects an axis side (above or below X, Y or Z) and a number. Clicking a radio
' button sets the side code and the label. Each text edit is checked, coloured coral when empty or
' not a number, and stored when it parses. OK parses the text again and closes the window only
' when it parses. After the window closes, the caller reads OkPressed and then Selection.
Option Compare Text

Imports System.Windows
Imports System.Windows.Media

Public Class windowPlaneSelection
    Private _Ok As Boolean
    Private _Sel As String
    Private _D As Double

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _D = 0
        ' The default "x" is the value used if no radio button is ever clicked.
        _Sel = "x"
        _Ok = False
    End Sub

    ReadOnly Property OkPressed As Boolean
        Get
            Return _Ok
        End Get
    End Property
    ReadOnly Property Selection As Tuple(Of String, Double)
        Get
            ' A leading underscore marks the below side, so choosing "Below Y" with 2.5 returns
            ' ("_y", 2.5).
            Return New Tuple(Of String, Double)(_Sel, _D)
        End Get
    End Property

    Private Sub RadioBtnClick(sender As Object, e As RoutedEventArgs) Handles px.Click, nx.Click, py.Click, ny.Click, pz.Click, nz.Click
        Dim rb As Controls.RadioButton = CType(sender, Controls.RadioButton)
        If rb IsNot Nothing Then
            Select Case rb.Name.ToLower
                Case "px"
                    lblVal.Content = "Above X:"
                    _Sel = "x"
                Case "nx"
                    lblVal.Content = "Below X:"
                    _Sel = "_x"
                Case "py"
                    lblVal.Content = "Above Y:"
                    _Sel = "y"
                Case "ny"
                    lblVal.Content = "Below Y:"
                    _Sel = "_y"
                Case "pz"
                    lblVal.Content = "Above Z:"
                    _Sel = "z"
                Case "nz"
                    lblVal.Content = "Below Z:"
                    _Sel = "_z"
            End Select


        End If

    End Sub

    Private Sub ValChanged(sender As Object, e As RoutedEventArgs) Handles txtVal.TextChanged
        If txtVal Is Nothing OrElse txtVal.Text = "" Then
            txtVal.Background = New SolidColorBrush(Colors.Coral)
            Return
        End If

        Dim d As Double
        If Not Double.TryParse(txtVal.Text, d) Then
            txtVal.Background = New SolidColorBrush(Colors.Coral)
        Else
            txtVal.Background = Nothing
            ' Only a parsed number is stored; empty or unparsable text keeps _D at the last valid
            ' value, and OK is refused until the text parses.
            _D = d
        End If

    End Sub

    Private Sub OkClick() Handles btnOk.Click
        Dim d As Double
        ' An invalid entry makes OK do nothing, so the dialog stays open with _Ok still False.
        If txtVal Is Nothing OrElse Not Double.TryParse(txtVal.Text, d) Then Return
        _D = d
        _Ok = True
        Me.Close()
    End Sub

    Private Sub CancelClick() Handles btnCancel.Click
        ' Closing the window any other way also leaves _Ok False, since only OkClick sets it to
        ' True.
        _Ok = False
        Me.Close()
    End Sub



End Class

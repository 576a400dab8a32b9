' Shows a window holding four toolbar trays whose geometry is set from a (top, left, height,
' width) tuple, and reports every move or resize back through WindowChanged in the same field
' order. Callers can switch all trays between vertical and horizontal layout, swap window chrome,
' and reposition the window through overloads of UpdatePosition.
Imports System.Windows
Imports System.Windows.Controls.Primitives

Public Class windowToolTray
    Public ToolbarIsVisible As Boolean = True

    ''' <summary>
    ''' Arguments arrive in tuple order, so a listener can rebuild the same tuple and pass it back
    ''' to the constructor or UpdatePosition.
    ''' </summary>
    Public Event WindowChanged(ByVal Top As Integer, ByVal Left As Integer, ByVal Height As Integer, ByVal Width As Integer)

    ''' <summary>
    ''' Item1 is Top, Item2 Left, Item3 Height, Item4 Width; for example (100, 50, 300, 40) places
    ''' the top edge at 100 and makes the window 40 wide.
    ''' </summary>
    Public Sub New(ByRef PosHeight As Tuple(Of Integer, Integer, Integer, Integer), ByRef Language As LanguageData)
        InitializeComponent()

        Top = PosHeight.Item1
        Left = PosHeight.Item2
        Height = PosHeight.Item3
        Width = PosHeight.Item4
    End Sub

    ''' <summary>
    ''' Called with no argument it goes vertical; passing False restores horizontal, and all four
    ''' trays always change together.
    ''' </summary>
    Public Sub OrientVertically(Optional IsVertical As Boolean = True)
        If IsVertical Then
            tbTray.Orientation = Controls.Orientation.Vertical
            tbTray2.Orientation = Controls.Orientation.Vertical
            tbTray3.Orientation = Controls.Orientation.Vertical
            tbTray4.Orientation = Controls.Orientation.Vertical
        Else
            tbTray.Orientation = Controls.Orientation.Horizontal
            tbTray2.Orientation = Controls.Orientation.Horizontal
            tbTray3.Orientation = Controls.Orientation.Horizontal
            tbTray4.Orientation = Controls.Orientation.Horizontal
        End If
    End Sub

    Public Sub SetTitle(ByVal Title As String)
        Me.Title = Title
    End Sub

    Public Sub ShowBorderless(ByVal Borderless As Boolean)
        If Borderless Then
            Me.WindowStyle = Windows.WindowStyle.None
        Else
            Me.WindowStyle = Windows.WindowStyle.ToolWindow
        End If
    End Sub

    Public Sub UpdatePosition(ByRef PosLocation As Tuple(Of Integer, Integer, Integer, Integer))
        Top = PosLocation.Item1
        Left = PosLocation.Item2
        Height = PosLocation.Item3
        Width = PosLocation.Item4
    End Sub

    ''' <summary>
    ''' These overloads move the window without touching its size; once the window is shown, the
    ''' move raises LocationChanged and so WindowChanged.
    ''' </summary>
    Public Sub UpdatePosition(ByRef Left As Integer)
        Me.Left = Left
    End Sub
    Public Sub UpdatePosition(ByRef Left As Integer, ByRef Top As Integer)
        Me.Left = Left
        Me.Top = Top
    End Sub

    ''' <summary>
    ''' Both handlers send the full current geometry, so listeners need not tell a move from a
    ''' resize.
    ''' </summary>
    Private Sub windowToolTray_LocationChanged(sender As Object, e As System.EventArgs) Handles Me.LocationChanged
        RaiseEvent WindowChanged(Me.Top, Me.Left, Me.Height, Me.Width)
    End Sub

    Private Sub windowToolTray_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        RaiseEvent WindowChanged(Me.Top, Me.Left, Me.Height, Me.Width)
    End Sub

End Class

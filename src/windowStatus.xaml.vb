' Code-behind for a status window that exposes its top and centre text boxes, two optional buttons
' and the window size as properties. AddCtrText appends a line to the centre box, scrolls to the
' end and then forces the UI to catch up, so progress appears even when called from work running
' on the UI thread.
Option Compare Text
Imports System.Windows
Public Class windowStatus

    Public Sub AddCtrText(ByVal Text As String)
        ctrTextBox.Text = ctrTextBox.Text & Text & vbNewLine
        ctrScroll.ScrollToEnd()
        ' The delegate changes nothing. Invoking it at Background priority blocks until queued
        ' layout and render work has run, which makes the new line paint before the caller
        ' continues.
        Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Function() ctrTextBox.Text = ctrTextBox.Text))
    End Sub


    Public Property LeftButtonText As String
        Get
            Return btnLeft.Content.ToString
        End Get
        Set(value As String)
            btnLeft.Content = value
        End Set
    End Property

    Public Property RightButtonText As String
        Get
            Return btnRight.Content.ToString
        End Get
        Set(value As String)
            btnRight.Content = value
        End Set
    End Property

    ''' <summary>
    ''' The getter reads IsVisible rather than Visibility, so it returns False while the window is
    ''' not displayed, even after setting True.
    ''' </summary>
    Public Property ShowButtons As Boolean
        Get
            Return btnLeft.IsVisible
        End Get
        Set(value As Boolean)
            If value = True Then
                btnLeft.Visibility = Windows.Visibility.Visible
                btnRight.Visibility = Windows.Visibility.Visible
                ' The bottom grid row gets 25 pixels for the buttons, or collapses to 0 so the
                ' text area fills the window.
                BottomRow.Height = New Windows.GridLength(25)
            Else
                btnLeft.Visibility = Windows.Visibility.Collapsed
                btnRight.Visibility = Windows.Visibility.Collapsed
                BottomRow.Height = New Windows.GridLength(0)
            End If
        End Set
    End Property


    Public Property TopText As String
        Get
            Return topTextBox.Text
        End Get
        Set(value As String)
            topTextBox.Text = value
        End Set
    End Property

    Public Property CenterText As String
        Get
            Return ctrTextBox.Text
        End Get
        Set(value As String)
            ctrTextBox.Text = value
        End Set
    End Property

    Public Property WindowHeight As Double
        Get
            Return Height
        End Get
        Set(value As Double)
            Height = value
        End Set
    End Property

    Public Property WindowWidth As Double
        Get
            Return Width
        End Get
        Set(value As Double)
            Width = value
        End Set
    End Property


End Class

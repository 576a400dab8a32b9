' Shows a scrolling status text window that callers fill by replacing or appending text, with
' every write scrolling to the end so the newest text stays visible, plus thin wrappers for title
' and size. The Closed handler records closure so callers can check IsClosed before writing, since
' a closed WPF window cannot be shown again.
Imports System.Windows
Imports System.Windows.Threading
Imports System

Public Class wndStatusText
    Private _isClosed As Boolean = False
    Public Property StatusText As String
        Set(value As String)
            txtStatus.Text = value
            scrollStatus.ScrollToEnd()
        End Set
        Get
            Return txtStatus.Text
        End Get
    End Property

    ''' <summary>
    ''' Append True adds value after the existing text, False replaces it; both scroll to the end so
    ''' the newest text stays visible. Default member: statWnd(Append) = text.
    ''' </summary>
    Default Public Property Item(Append As Boolean) As String
        Get
            Return txtStatus.Text
        End Get
        Set(value As String)
            If Append Then
                txtStatus.Text = txtStatus.Text & value
            Else
                txtStatus.Text = value
            End If

            scrollStatus.ScrollToEnd()
        End Set
    End Property

    Public Property WindowTitle As String
        Set(value As String)
            Title = value
        End Set
        Get
            Return Title
        End Get
    End Property

    ''' <summary>
    ''' The getter reads ActualHeight, so right after a set it returns the old size until layout has
    ''' run; WindowWidth behaves the same way.
    ''' </summary>
    Public Property WindowHeight As Double
        Set(value As Double)
            Height = value
        End Set
        Get
            Return ActualHeight
        End Get
    End Property

    Public Property WindowWidth As Double
        Set(value As Double)
            Width = value
        End Set
        Get
            Return ActualWidth
        End Get
    End Property


    Private Sub wndStatusText_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        _isClosed = True
    End Sub

    ''' <summary>
    ''' Becomes True only once the Closed event has fired, and never resets.
    ''' </summary>
    Public ReadOnly Property IsClosed As Boolean
        Get
            Return _isClosed
        End Get
    End Property
End Class

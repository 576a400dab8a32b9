Imports System.Windows.Threading

''' <summary>
''' GUI helpers for long work that runs on the UI thread.
''' </summary>
Public Class GUIEx

    ''' <summary>
    ''' Lets the dispatcher process all queued work down to Background priority (layout, render,
    ''' input) before returning, so windows repaint during long work on the UI thread.
    ''' </summary>
    Public Shared Sub _DoEvents()
        Dim frame As New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf ExitFrame), frame)
        Dispatcher.PushFrame(frame)
    End Sub

    Private Shared Function ExitFrame(ByVal frame As Object) As Object
        DirectCast(frame, DispatcherFrame).Continue = False
        Return Nothing
    End Function

End Class

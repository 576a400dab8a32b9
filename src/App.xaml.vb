Imports System.Threading
Imports System.Windows.Threading

Public Class App
    Inherits Application


    ''' <summary>
    ''' The splash runs on its own STA thread with its own Dispatcher, so it keeps drawing while the
    ''' main thread starts up. As a background thread it does not keep the process alive on exit.
    ''' </summary>
    Protected Overrides Sub OnStartup(ByVal e As System.Windows.StartupEventArgs)
        MyBase.OnStartup(e)

        ' Create a new thread
        Dim splashScreenThread As New Thread(New ThreadStart(AddressOf ThreadStartingPoint))
        ' Make the thread STA
        splashScreenThread.SetApartmentState(ApartmentState.STA)
        ' Make the thread a background thread
        splashScreenThread.IsBackground = True
        ' Start the thread
        splashScreenThread.Start()
    End Sub


    Private Sub ThreadStartingPoint()
        ' Create our Splash Screen window and show it.
        Dim splashScreen As New windowSplash()
        splashScreen.Show()

        ' Start the Dispatcher Processing
        System.Windows.Threading.Dispatcher.Run()
    End Sub

End Class

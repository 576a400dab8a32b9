' Stand-in for the 3Dconnexion device library TDx.TDxInput (a COM device driver), which can't be
' had here. No device is ever connected.
Namespace Global.TDx.TDxInput
    Public Class Device
    End Class
    Public Class Sensor
    End Class
    Public Class Keyboard
    End Class
End Namespace

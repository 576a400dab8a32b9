' Stand-in for the 3Dconnexion device library TDx.TDxInput (a COM device driver), which can't be
' had here. It holds only the members the program calls. No device is ever connected: Connect
' leaves IsConnected False, so the callers' Init3DMouse returns False.
Namespace Global.TDx.TDxInput
    ''' <summary>The 3D mouse device; its Sensor and Keyboard raise no events.</summary>
    Public Class Device
        Private ReadOnly _sensor As New Sensor
        Private ReadOnly _keyboard As New Keyboard
        Private _connected As Boolean

        ''' <summary>The motion sensor of the device.</summary>
        Public ReadOnly Property Sensor As Sensor
            Get
                Return _sensor
            End Get
        End Property
        ''' <summary>The buttons of the device.</summary>
        Public ReadOnly Property Keyboard As Keyboard
            Get
                Return _keyboard
            End Get
        End Property
        ''' <summary>Always False: there is no driver to connect to.</summary>
        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _connected
            End Get
        End Property
        ''' <summary>Tries to reach the driver; there is none, so nothing is connected.</summary>
        Public Sub Connect()
            _connected = False
        End Sub
        ''' <summary>Releases the device.</summary>
        Public Sub Disconnect()
            _connected = False
        End Sub
    End Class

    ''' <summary>The motion sensor: last translation and rotation read.</summary>
    Public Class Sensor
        ''' <summary>Raised on device motion (never, without a device).</summary>
        Public Event SensorInput As _ISensorEvents_SensorInputEventHandler
        ''' <summary>The last translation (zero without a device).</summary>
        Public ReadOnly Property Translation As New Vector3D
        ''' <summary>The last rotation (none without a device).</summary>
        Public ReadOnly Property Rotation As New AngleAxis
    End Class

    ''' <summary>The buttons of the device.</summary>
    Public Class Keyboard
        ''' <summary>Raised when a device button is pressed (never, without a device).</summary>
        Public Event KeyDown As _IKeyboardEvents_KeyDownEventHandler
    End Class

    ''' <summary>A translation read from the sensor.</summary>
    Public Class Vector3D
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Class

    ''' <summary>A rotation read from the sensor: axis X, Y, Z and Angle.</summary>
    Public Class AngleAxis
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Property Angle As Double
    End Class
End Namespace

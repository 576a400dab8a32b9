' Declares only private per-window fields (WPF 3D geometry, a point, TDx input objects, Double
' values, a timer), with Option Strict Off allowing late-bound calls on the Object field.
Option Strict Off
Imports System
Imports System.Threading
Imports SW = InStep.lordetec.SW.Interop
Imports LogicNP.CryptoLicensing
Imports System.Security.Cryptography
Imports InStep.eStep.Licensing
Imports InStep.eStep.Licensing.Session
Imports System.IO
Imports System.Windows.Media.Animation
Imports LinAlgLib = InStep.eStep.Modeler.LinearAlgebraLib
Imports System.Drawing
Imports Microsoft.Win32
Imports System.Windows.Interop
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Effects
Imports HelixToolkit.Wpf
Imports TDx.TDxInput

Partial Public Class f
    Inherits System.Windows.Window

    'CHILD WINDOW FORWARDING VARIABLES


    Dim ErrorArrow As System.Windows.Media.Media3D.MeshGeometry3D       'Visual error indicator

    Dim _LoadScale As Double
    Dim _TreeNeedsUpdating As Boolean

    Dim mTriad As System.Windows.Media.Media3D.GeometryModel3D
    Dim mDown As Integer
    Dim mLastPos As System.Windows.Point
    ''' <summary>
    ''' WithEvents lets class methods handle this object's events via Handles clauses, and assigning
    ''' Nothing detaches them.
    ''' </summary>
    Private WithEvents TDXSensor As TDx.TDxInput.Sensor
    Private WithEvents TDXKeyboard As TDx.TDxInput.Keyboard
    Private WithEvents TDXDevice As TDx.TDxInput.Device
    Dim _PerspectiveDisplay As Double

    Dim _primOpacity As Double
    Dim _auxOpacity As Double

    Dim _objs2 As Object

    ''' <summary>
    ''' A DispatcherTimer raises Tick on the window's dispatcher thread, so its handler can touch
    ''' WPF elements directly.
    ''' </summary>
    Dim updateTimer As System.Windows.Threading.DispatcherTimer


End Class

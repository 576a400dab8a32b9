' Declares the handler delegate for a device change event, which passes one reserved integer
' argument.
Option Strict Off
Option Explicit On

Imports InStep
Imports System
Imports System.Runtime.InteropServices

Namespace Global.TDx.TDxInput
Public Delegate Sub _ISimpleDeviceEvents_DeviceChangeEventHandler(<System.Runtime.InteropServices.InAttribute()> ByVal reserved As Integer)
End Namespace

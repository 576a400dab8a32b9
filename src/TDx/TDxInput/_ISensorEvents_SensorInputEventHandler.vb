' Declares a parameterless handler delegate for a sensor input event.
Option Strict Off
Option Explicit On

Imports InStep
Imports System

Namespace Global.TDx.TDxInput
Public Delegate Sub _ISensorEvents_SensorInputEventHandler()
End Namespace

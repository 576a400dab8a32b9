' Declares the handler delegate for a keyboard key-down event, which receives the key code as an
' integer.
Option Strict Off
Option Explicit On

Imports InStep
Imports System
Imports System.Runtime.InteropServices

Namespace Global.TDx.TDxInput
Public Delegate Sub _IKeyboardEvents_KeyDownEventHandler(<System.Runtime.InteropServices.InAttribute()> ByVal keyCode As Integer)
End Namespace

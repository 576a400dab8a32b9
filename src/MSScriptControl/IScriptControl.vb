' Declares the COM interface of a script control, bound by its GUID. Callers can set the script
' language, timeout, UI and safe-subset options, register host objects by name, and evaluate
' expressions. Each member is matched to the COM object by its DispId rather than by its name.
Option Strict Off
Option Explicit On

Imports InStep
Imports System
Imports System.Runtime.InteropServices

Namespace Global.MSScriptControl
<ComImport(), Guid("0E59F1D3-1FBE-11D0-8FF2-00A0D10038BC")> _
Public Interface IScriptControl
    <DispId(1500)> Property Language() As <MarshalAs(UnmanagedType.BStr)> String
    <DispId(1503)> Property Timeout() As Integer
    <DispId(1504)> Property AllowUI() As Boolean
    <DispId(1505)> Property UseSafeSubset() As Boolean
    ''' <summary>
    ''' The object is marshalled as IDispatch so script code can reach it late-bound. AddMembers
    ''' defaults to False.
    ''' </summary>
    <DispId(2500)> Sub AddObject(<System.Runtime.InteropServices.InAttribute(), MarshalAs(UnmanagedType.BStr)> ByVal Name As String, <System.Runtime.InteropServices.InAttribute(), MarshalAs(UnmanagedType.IDispatch)> ByVal [Object] As Object, <System.Runtime.InteropServices.InAttribute()> Optional ByVal AddMembers As Boolean = False)
    ''' <summary>
    ''' The result is marshalled as a VARIANT, so the returned Object's runtime type depends on what
    ''' the expression produces.
    ''' </summary>
    <DispId(2001)> Function Eval(<System.Runtime.InteropServices.InAttribute(), MarshalAs(UnmanagedType.BStr)> ByVal Expression As String) As <MarshalAs(UnmanagedType.Struct)> Object
End Interface
End Namespace

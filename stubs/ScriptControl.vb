' Stand-in for the ScriptControl class of MSScriptControl (a COM script host), which can't be
' had here. It keeps its settings and the added objects, but there is no script engine behind
' it: Eval and Run raise an error, which the caller's own error path reports.
Namespace Global.MSScriptControl
    ''' <summary>Script host without an engine.</summary>
    Public Class ScriptControl
        Implements IScriptControl

        ''' <summary>The objects added by name for scripts to use.</summary>
        Public ReadOnly Property Objects As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Script language, such as VBScript or JScript.</summary>
        Public Property Language As String Implements IScriptControl.Language
        ''' <summary>Time limit of a script call in milliseconds.</summary>
        Public Property Timeout As Integer Implements IScriptControl.Timeout
        ''' <summary>Whether scripts may show user interface.</summary>
        Public Property AllowUI As Boolean Implements IScriptControl.AllowUI
        ''' <summary>Whether scripts are kept to the safe subset.</summary>
        Public Property UseSafeSubset As Boolean Implements IScriptControl.UseSafeSubset

        ''' <summary>Adds an object under a name for scripts to use.</summary>
        Public Sub AddObject(Name As String, [Object] As Object, Optional AddMembers As Boolean = False) Implements IScriptControl.AddObject
            Objects(Name) = [Object]
        End Sub

        ''' <summary>Always fails: there is no script engine.</summary>
        Public Function Eval(Expression As String) As Object Implements IScriptControl.Eval
            Throw New NotSupportedException("No " & Language & " script engine is available.")
        End Function

        ' The code added for Run to call into.
        Private ReadOnly _code As New Text.StringBuilder

        ''' <summary>Adds script code, such as procedure definitions.</summary>
        Public Sub AddCode(Code As String)
            _code.AppendLine(Code)
        End Sub

        ''' <summary>Always fails: there is no script engine.</summary>
        Public Function Run(ProcedureName As String, ParamArray Parameters() As Object) As Object
            Throw New NotSupportedException("No " & Language & " script engine is available.")
        End Function
    End Class
End Namespace

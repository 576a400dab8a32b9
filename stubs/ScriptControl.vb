' Stand-in for the ScriptControl class of MSScriptControl (a COM script host), which can't be
' had here. There is no script engine behind it.
Namespace Global.MSScriptControl
    Public Class ScriptControl
    End Class
End Namespace

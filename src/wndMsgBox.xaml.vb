' Code-behind class for a message box window, with no members of its own.
Imports System.Security

Public Class wndMsgBox
End Class

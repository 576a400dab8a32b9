' Declares the window class with an empty body, adding no members or behavior.
Imports System.Windows
Imports System.Windows.Media.Animation

Public Class windowSplash


End Class

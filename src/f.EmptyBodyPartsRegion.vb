Imports Microsoft.Win32
Imports System.Windows.Media.Media3D

Partial Public Class f
    Inherits System.Windows.Window

#Region "3D Body Parts"

#End Region
End Class

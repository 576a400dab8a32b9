#Region " Imports "


#End Region ' Imports

Partial Public Class f
    Inherits System.Windows.Window

#Region " Private Data "

#Region " Form Objects "

#End Region ' Form Objects


#End Region ' Private Data

End Class

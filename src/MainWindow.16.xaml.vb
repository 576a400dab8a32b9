Partial Public Class f
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector


End Class

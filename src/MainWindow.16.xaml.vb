Partial Public Class f
    Inherits System.Windows.Window


End Class

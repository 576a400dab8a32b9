Partial Public Class privView

End Class

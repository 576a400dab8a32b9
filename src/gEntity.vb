' Base flags for every drawable item: new entities start visible and unselected.
Partial Public Class windowFixer2

#Region " Entities "
    Private Class gEntity
        Public isVisible As Boolean
        Public isSelected As Boolean

        Public Sub New()
            isVisible = True
            isSelected = False
        End Sub
    End Class
#End Region
End Class

' Inverse of BooleanToHiddenVisibility: a value whose text parses as True collapses the bound
' element, while False keeps it Visible.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization


Namespace Converters
Public Class NegativeBooleanToHiddenVisibility
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim ret As Visibility = Visibility.Visible
        ' Null or unparseable input makes Boolean.Parse or ToString throw; the exception is
        ' swallowed, so the element falls back to Visible.
        Try
            If (Boolean.Parse(value.ToString())) Then
                ret = Visibility.Collapsed
            Else
                ret = Visibility.Visible
            End If
        Catch ex As Exception

        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Returns the incoming value unchanged instead of converting Visibility back to Boolean.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
End Namespace

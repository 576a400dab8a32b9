' Binding converter that maps a value whose text parses as a Boolean to Visibility, showing the
' element for True and collapsing it for False.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Namespace Converters
Public Class BooleanToHiddenVisibility
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim ret As Visibility = Visibility.Visible
        ' A null value, or text other than True or False, throws here and is ignored, so the
        ' result stays Visible.
        Try
            If (Boolean.Parse(value.ToString())) Then
                ret = Visibility.Visible
            Else
                ret = Visibility.Collapsed
            End If
        Catch ex As Exception

        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Passes the value back unchanged, with no Visibility-to-Boolean mapping.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
End Namespace

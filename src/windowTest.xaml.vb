' Test window that, once loaded, adds a red double-sided 3D label to its scene to exercise
' Text3D_TEMP.CreateTextLabel3D.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Public Class windowTest

    Private Sub windowTest_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim MyMaterial As SolidColorBrush = New SolidColorBrush(Colors.Red)

        ' This yields a 4-by-1 quad centred on the origin in the XZ plane, readable from both
        ' sides.
        Dim myLabel As ModelVisual3D = Text3D_TEMP.CreateTextLabel3D("TeSt", MyMaterial, True, 1, New Point3D(0, 0, 0), New Vector3D(1, 0, 0), New Vector3D(0, 0, 1))
        Model3D_TEST.Children.Add(myLabel)


    End Sub

End Class

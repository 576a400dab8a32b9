Imports System.Windows.Media
Imports System.Windows.Media.Media3D

''' <summary>
''' Builds a textured rectangle. The text is the texture, and the flat quad is laid out from center,
''' over and up.
''' </summary>
Public Class Text3D
    ''' <summary>
    ''' Create a piece of 2D text to display in the 3D world
    ''' </summary>
    ''' <param name="text">Text content to show (leave space for padding)</param>
    ''' <param name="textColor">Color of text</param>
    ''' <param name="font">Font name (default is Arial)</param>
    ''' <param name="bDoubleSided">If true the visual is on both sides of the plain</param>
    ''' <param name="height">Height (in "world" units) of the text</param>
    ''' <param name="center">Pos of the visual (at center)</param>
    ''' <param name="over">Normal vector of the visual (direction that text appears to face)</param>
    ''' <param name="up">Vector that gives the direction of "up" for the text.</param>
    ''' <returns>Model3D consisting of a plane with the specified string on it, face parallel to over</returns>
    Public Shared Function CreateTextLabel3D(ByVal text As String, ByVal textColor As Brush, ByVal font As String, _
    ByVal bDoubleSided As Boolean, ByVal height As Double, _
    ByVal center As Point3D, ByVal over As Vector3D, ByVal up As Vector3D) As ModelVisual3D


        'Create new two dimensional text block
        Dim label As New System.Windows.Controls.TextBlock(New System.Windows.Documents.Run(text))

        'Set text block attributes
        label.Foreground = textColor
        label.FontFamily = New System.Windows.Media.FontFamily(font)

        ' A DiffuseMaterial only shows under scene lights, so the label stays dark if the viewport
        ' has no light.
        Dim material As New DiffuseMaterial()
        material.Brush = New VisualBrush(label)

        'The width is determined by the length of the string
        Dim width As Double = text.Length * height

        'Find the origin point, at the lower left corner of the plane
        Dim origin As Point3D = center - (width / 2) * over _
        - (height / 2) * up

        'Find the upper left corner of the plane
        Dim upperleft As Point3D = origin + up * 1 * height

        'Find the lower right corner of the plane
        Dim lowerright As Point3D = origin + over * width

        'Find the upper right corner of the plane
        Dim upperright As Point3D = origin + up * 1 * height + over * width

        ' The quad is text.Length * height wide, one square cell per character, laid out along
        ' over. For "Hello" at height 2 it is 10 by 2, and its lower left corner sits 5 along
        ' -over and 1 along -up from center.
        Dim mg As New MeshGeometry3D()
        mg.Positions = New Point3DCollection()
        mg.Positions.Add(origin)
        mg.Positions.Add(upperleft)
        mg.Positions.Add(lowerright)
        mg.Positions.Add(upperright)

        ' The back repeats the same corners because each vertex holds one texture coordinate, and
        ' the back needs different ones.
        If bDoubleSided Then
            'Add a second set of points
            mg.Positions.Add(origin)
            mg.Positions.Add(upperleft)
            mg.Positions.Add(lowerright)
            mg.Positions.Add(upperright)
        End If

        'Front
        mg.TriangleIndices.Add(0)
        ' Triangles (0,3,1) and (0,2,3) wind counterclockwise seen from the side that over × up
        ' points to, so that is the side they render on.
        mg.TriangleIndices.Add(3)
        mg.TriangleIndices.Add(1)
        mg.TriangleIndices.Add(0)
        mg.TriangleIndices.Add(2)
        mg.TriangleIndices.Add(3)

        If bDoubleSided Then
            'Back
            mg.TriangleIndices.Add(4)
            ' The reverse winding makes these triangles render from the opposite side.
            mg.TriangleIndices.Add(5)
            mg.TriangleIndices.Add(7)
            mg.TriangleIndices.Add(4)
            mg.TriangleIndices.Add(7)
            mg.TriangleIndices.Add(6)
        End If

        ' V runs downward in texture space, so the lower corners take V=1 and the upper corners
        ' take V=0.
        mg.TextureCoordinates.Add(New System.Windows.Point(0, 1))
        mg.TextureCoordinates.Add(New System.Windows.Point(0, 0))
        mg.TextureCoordinates.Add(New System.Windows.Point(1, 1))
        mg.TextureCoordinates.Add(New System.Windows.Point(1, 0))

        ' U is swapped for the back copies so the text reads left to right from behind instead of
        ' mirrored.
        If bDoubleSided Then
            'Back
            mg.TextureCoordinates.Add(New System.Windows.Point(1, 1))
            mg.TextureCoordinates.Add(New System.Windows.Point(1, 0))
            mg.TextureCoordinates.Add(New System.Windows.Point(0, 1))
            mg.TextureCoordinates.Add(New System.Windows.Point(0, 0))
        End If

        'Construct 3D object
        Dim model As GeometryModel3D = New GeometryModel3D(mg, material)
        Dim labelVisual As New ModelVisual3D()
        labelVisual.Content = model
        Return labelVisual

    End Function

End Class

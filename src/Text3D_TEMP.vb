' Builds a flat, text-bearing rectangle in 3D space. A WPF TextBlock is painted through a
' VisualBrush onto a quad made of two triangles. The quad is centred on the given point and
' spanned by the over and up vectors, then wrapped in a GeometryModel3D inside a ModelVisual3D.
' When double-sided, the four corners are added again with reversed winding and mirrored texture
' coordinates, so the back face also shows the text reading left to right.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Controls

Public Class Text3D_TEMP

    Public Shared Function CreateTextLabel3D(ByVal text As String, ByVal textColor As Brush, ByVal bDoubleSided As Boolean, ByVal height As Double, ByVal center As Point3D, ByVal over As Vector3D, ByVal up As Vector3D) As ModelVisual3D
        ' Create the text label

        ' Create a 2D Label
        Dim text2D As New TextBlock(New Documents.Run(text))
        text2D.Foreground = textColor
        text2D.FontFamily = New FontFamily("Arial")

        ' Create a material brush containing the 2D text label
        Dim material As New DiffuseMaterial()
        ' The VisualBrush stretches the rendered TextBlock to fill the whole quad, so the quad's
        ' width-to-height ratio decides how wide the glyphs look.
        material.Brush = New VisualBrush(text2D)

        ' Create the mesh geometry
        Dim width As Double = text.Length * height
        ' Each character is given a cell one height wide, so "TeSt" at height 1 gives width 4.
        ' With over (1,0,0) and up (0,0,1) the lower-left origin is (-2,0,-0.5). Over and up are
        ' not normalised, so non-unit vectors scale the label.
        Dim orgin As Point3D = center - (width / 2 * over) - (height / 2 * up)

        ' p0 is lower-left, p1 upper-left, p2 lower-right and p3 upper-right.
        Dim p0 = orgin
        Dim p1 = orgin + up * 1.0 * height
        Dim p2 = orgin + over * width
        Dim p3 = orgin + up * 1.0 * height + over * width
        Dim textMesh As New MeshGeometry3D()
        textMesh.Positions = New Point3DCollection()
        textMesh.Positions.Add(p0)
        textMesh.Positions.Add(p1)
        textMesh.Positions.Add(p2)
        textMesh.Positions.Add(p3)
        If bDoubleSided Then
            textMesh.Positions.Add(p0)
            textMesh.Positions.Add(p1)
            textMesh.Positions.Add(p2)
            textMesh.Positions.Add(p3)
        End If

        ' The front triangles (0,3,1) and (0,2,3) share one winding. The copies at 4..7 list their
        ' corners in the opposite order, so they face the other way.
        textMesh.TriangleIndices.Add(0)
        textMesh.TriangleIndices.Add(3)
        textMesh.TriangleIndices.Add(1)
        textMesh.TriangleIndices.Add(0)
        textMesh.TriangleIndices.Add(2)
        textMesh.TriangleIndices.Add(3)
        If bDoubleSided Then
            textMesh.TriangleIndices.Add(4 + 0)
            textMesh.TriangleIndices.Add(4 + 1)
            textMesh.TriangleIndices.Add(4 + 3)
            textMesh.TriangleIndices.Add(4 + 0)
            textMesh.TriangleIndices.Add(4 + 3)
            textMesh.TriangleIndices.Add(4 + 2)
        End If

        ' Texture V grows downward, so bottom corners get V=1 and top corners V=0, keeping the
        ' text upright. The back copy swaps U to undo the left-right flip seen from behind.
        textMesh.TextureCoordinates.Add(New Point(0, 1))
        textMesh.TextureCoordinates.Add(New Point(0, 0))
        textMesh.TextureCoordinates.Add(New Point(1, 1))
        textMesh.TextureCoordinates.Add(New Point(1, 0))
        If bDoubleSided Then
            textMesh.TextureCoordinates.Add(New Point(1, 1))
            textMesh.TextureCoordinates.Add(New Point(1, 0))
            textMesh.TextureCoordinates.Add(New Point(0, 1))
            textMesh.TextureCoordinates.Add(New Point(0, 0))
        End If

        ' A GeometryModel3D contains a geometry and material for 3D rendering
        Dim model As New GeometryModel3D(textMesh, material)

        ' A ModelVisual3D contains a Model3D
        Dim textLabel As New ModelVisual3D()
        textLabel.Content = model

        Return textLabel
    End Function
End Class

Imports System.Collections.Generic
Imports System.Windows.Media.Media3D

Namespace Decimate
Public Class Decimate
  ' separate module for the decimation algorithm stuff...

  Private _useStdDev As Boolean

  Public Sub GenerateAllVertexCostData_DEL(ByRef Vertices() As Vertex, ByRef Facets() As FeatureGeom)
    For i As Integer = 0 To Vertices.Length - 1
      Vertices(i).Tag = GenerateVertexCost_DEL(Vertices, Facets, i)
    Next

  End Sub

  ''' <summary>
  ''' Generate vertex cost using a pseudo-std dev algorithm
  ''' </summary>
  Public Function GenerateVertexCost_DEL(ByRef Vertices() As Vertex, ByRef Facets() As FeatureGeom, _
                                     ByVal VertexIndex As Integer) As Object
    ' Figure out the cost based on the normals of the facets which use this vertex
    ' The VertexIndex is the number of the vertex being tested
    ' iterate through the facets using this vertex, and calc the cost by comparing the current normal to the
    ' noraml of the next facet using this vertex. Basically creates a cost for pulling this vertex based on it's formation
    ' in relation to the way the facets are laid round it...
    Dim Norms As New List(Of Vector3D)
    Dim i As Integer
    Dim centerP As Vector3D

    With Vertices(VertexIndex)
      For i = 0 To .UsedBy.Count - 1
        Dim tempV As Vector3D = Facets(CInt(.UsedBy(i))).Normal
        tempV.Normalize()
        Norms.Add(tempV)
      Next
    End With
    ' at this point we have a list of vertex normals
    ' find the centre point
    centerP = New Vector3D(Norms(0).X, Norms(0).Y, Norms(0).Z)
    For i = 1 To Norms.Count - 1
      centerP.X += Norms(i).X
      centerP.Y += Norms(i).Y
      centerP.Z += Norms(i).Z
    Next
    centerP = New Vector3D(centerP.X / Norms.Count, centerP.Y / Norms.Count, centerP.Z / Norms.Count)

    Return 0R
  End Function


  ''' <summary>
  ''' Generate vertex cost from the deviation of the facet normals around the vertex
  ''' </summary>
  ''' <param name="AngleRangeFactor">Used to adjust the cost value to a useful range</param>
  ''' <returns>Cost</returns>
  Public Function GenerateVertexCost_OLD(ByRef Vertices() As Vertex, ByRef Facets() As FeatureGeom, _
        ByVal VertexIndex As Integer, _
        Optional ByVal AngleRangeFactor As Double = 1) As Object
    ' Figure out the cost based on the normals of the facets which use this vertex
    ' The VertexIndex is the number of the vertex being tested
    ' iterate through the facets using this vertex, and calc the cost by comparing the current normal to the
    ' noraml of the next facet using this vertex. Basically creates a cost for pulling this vertex based on it's formation
    ' in relation to the way the facets are laid round it...
    Dim Norms As New List(Of Vector3D)
    Dim i As Integer
    Dim centerP As Vector3D
    Dim cost As Double

    With Vertices(VertexIndex)
      For i = 0 To .UsedBy.Count - 1
        Dim tempV As Vector3D = Facets(CInt(.UsedBy(i))).Normal
        tempV.Normalize()
        Norms.Add(tempV)
      Next
    End With
    ' at this point we have a list of vertex normals
    ' find the centre point
    centerP = New Vector3D(Norms(0).X, Norms(0).Y, Norms(0).Z)
    For i = 1 To Norms.Count - 1
      centerP.X += Norms(i).X
      centerP.Y += Norms(i).Y
      centerP.Z += Norms(i).Z
    Next
    centerP = New Vector3D(centerP.X / Norms.Count, centerP.Y / Norms.Count, centerP.Z / Norms.Count)

    cost = 0
    If _useStdDev Then
      Dim avgPD As Double = 0
      ' Now we have the average normal, run through the individual normals and calc the deviation from the average normal
      ' try overkill!! to get the difference between the normals..
      ' plug it into a function similar to StdDev
      For i = 0 To Norms.Count - 1
        ' Compare current vector to the average
        avgPD += Math.Pow(Norms(i).X - centerP.X, 2) + Math.Pow(Norms(i).Y - centerP.Y, 2) + Math.Pow(Norms(i).Z - centerP.Z, 2)
      Next
      avgPD /= Norms.Count
      cost = Math.Pow(avgPD, 0.5) * AngleRangeFactor
    Else
      ' V3 - change to get the max variance in angles
      For i = 0 To Norms.Count - 1
        ' Compare current vector to the average
        Dim Ang As Double = Vector3D.AngleBetween(centerP, Norms(i))
        If Ang > cost Then cost = Ang
      Next
      cost *= AngleRangeFactor
    End If
    Return cost
  End Function

End Class
End Namespace

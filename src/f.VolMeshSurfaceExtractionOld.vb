' Extracts the boundary faces of the volume mesh and, for the Replace action, turns them into a
' new surface OBJ model. MeshFaceSeparator supplies parallel arrays of 1-based corner indices,
' where a fourth corner of -1 marks a triangle. Only the vertices some face uses are renumbered
' compactly and copied into OBJ, and each face becomes one facet of a single body. The model then
' goes through the shared post-processing and import steps in a fixed order.
Option Compare Text
Imports System.Windows
Partial Public Class f

  Inherits Window

  '
  Private Sub GetSurfacesFromMesh(ByVal Action As MeshAction)
    '
    Dim MFS As New MeshFaceSeparator(VolMesh.Vertex, VolMesh.Element, False, True)

    ' Only the GetFaces call is timed, and the elapsed seconds are floored to whole numbers.
    Dim StartFaceTime As System.DateTime = Now
    Dim Faces As Tuple(Of Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()), Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()))

    Faces = MFS.GetFaces
    '
    Dim ElapsedTime As Double = Math.Floor((Now - StartFaceTime).TotalSeconds)
    ' The reported count is the number of faces, taken from the length of the first corner array.
    StatusUpdate(LANG.Translate("Done", ", ") & LANG.Translate("found", " ").ToLower & Format(Faces.Item1.Item1.Length(), "###,###,###,###,###,###") & " in " & Format(ElapsedTime, "###,###,###,###.0") & "s", True)
    '
    Dim f, v As Integer
    ' Maps a 0-based volume-mesh vertex index to its compact new index, and VertexNum is the next
    ' free index.
    Dim VertexList As New Dictionary(Of Integer, Integer)
    Dim VertexNum As Integer
    '
    With Faces.Item1
      Select Case Action
        Case MeshAction.Add
        Case MeshAction.Replace
          ' The corner arrays are scanned one after another, so numbering follows the arrays and
          ' not face order. For example, faces (5,9,2) and (7,5,3) give keys 4→0, 6→1, 8→2, 1→3
          ' and 2→4.
          For f = 0 To .Item1.Length - 1
            If Not VertexList.ContainsKey(.Item1(f) - 1) Then VertexList.Add(.Item1(f) - 1, VertexNum) : VertexNum += 1
          Next
          For f = 0 To .Item2.Length - 1
            If Not VertexList.ContainsKey(.Item2(f) - 1) Then VertexList.Add(.Item2(f) - 1, VertexNum) : VertexNum += 1
          Next
          For f = 0 To .Item3.Length - 1
            If Not VertexList.ContainsKey(.Item3(f) - 1) Then VertexList.Add(.Item3(f) - 1, VertexNum) : VertexNum += 1
          Next
          For f = 0 To .Item4.Length - 1
            ' This check keeps the triangle marker from ever becoming a dictionary key.
            If .Item4(f) > -1 Then
              If Not VertexList.ContainsKey(.Item4(f) - 1) Then VertexList.Add(.Item4(f) - 1, VertexNum) : VertexNum += 1
            End If
          Next
          OBJ = New OBJBody
          ' The array is sized from the dictionary, so vertices that no face references are
          ' dropped.
          ReDim OBJ.Vertex(VertexList.Count - 1)
          For Each Entry In VertexList
            OBJ.Vertex(Entry.Value) = Point3Ds.CPt3D(VolMesh.Vertex(Entry.Key).Loc)
          Next
          ReDim OBJ.Body(0)
          OBJ.Body(0) = New OBJFacet
          ReDim OBJ.Body(0).Facet(.Item1.Length - 1)
          ReDim OBJ.Color(VertexList.Count - 1)
          For f = 0 To .Item1.Length - 1
            OBJ.Body(0).Facet(f) = New FacetGroup
            ' A fourth corner of -1 builds a triangle facet, and any other value builds a quad.
            If .Item4(f) = -1 Then
              OBJ.Body(0).Facet(f).Vertices = {VertexList(.Item1(f) - 1), VertexList(.Item2(f) - 1), VertexList(.Item3(f) - 1)}
            Else
              OBJ.Body(0).Facet(f).Vertices = {VertexList(.Item1(f) - 1), VertexList(.Item2(f) - 1), VertexList(.Item3(f) - 1), VertexList(.Item4(f) - 1)}
            End If
          Next
          _SurfaceMeshLoaded = True
          '
          Dim v0 As Integer = OBJ.Vertex.Length    'intended to add to the referenced vertices
          For f = 0 To OBJ.Body(0).Facet.Length - 1
            With OBJ.Body(0).Facet(f)
              For v = 0 To .Vertices.Length - 1
                If .Vertices(v) < 0 Then .Vertices(v) = v0 + .Vertices(v) + 1
              Next
            End With
          Next
          QuadOBJtoTris()
          ' Option Compare Text makes the "no" test ignore case.
          If CFG.CheckOverlaps <> "no" Then RemoveDuplicateOBJVertices()
          ModifyUnits(CFG.OBJImportUnit, CFG.WorkUnits, MeshSource.OBJ)
          '
          If CFG.CheckOverlaps <> "no" Then RemoveMultiFacets()
          FindOBJBodies(Nothing)
          If Bodies IsNot Nothing Then InitLoadedData()
          '
          Try
            ' The wizard runs only when set to auto and bodies exist, and its errors are reported
            ' rather than rethrown.
            If CFG.StartupErrorWiz.ToLower = "auto" And _SurfaceMeshLoaded AndAlso Bodies IsNot Nothing Then RunImportAnalysisWizard(Me, Nothing)
          Catch ex As Exception
            ErrorHandling(ex.Message, "ErrorWizInit", ex)
          End Try
          '
          FileImportPost(UseFileBaseName)

      End Select

    End With
    '
  End Sub

End Class

Imports System.Windows.Media.Media3D
Imports System.Threading.Tasks
Imports CybeDex.Decimate

Namespace Decimate

''' <summary>
''' The decimation methods the program offers: Cubefy snaps vertices to a grid (GridCollapse),
''' EdgeCollapse collapses the cheapest edges (ParallelVertexCostCollapse) and FacetCollapse the
''' cheapest facets (FacetCostCollapse).
''' </summary>
Public Enum DecimationAlgorithms
    Cubefy
    EdgeCollapse
    FacetCollapse
End Enum

''' <summary>
''' Reduces one body to a target facet count. Shown, the user picks the method and target, runs it,
''' sees the facet count it reached and applies it; through DecimateData it runs without being
''' shown. The body is copied into a compact triangle set first, so the caller's arrays are never
''' changed; the result comes back as OutputSTL.
''' </summary>
Partial Public Class windowDecimate

    ''' <summary>
    ''' The method passed to DecimateData; same values as DecimationAlgorithms.
    ''' </summary>
    Public Enum DecimateMode
        Cubefy = DecimationAlgorithms.Cubefy
        EdgeCollapse = DecimationAlgorithms.EdgeCollapse
        FacetCollapse = DecimationAlgorithms.FacetCollapse
    End Enum

    Private _facets() As FeatureGeom
    Private _edges() As EdgeGeom
    Private _verts() As Vertex
    Private _out() As STLData
    Private _applied As Boolean
    Private _cancelled As Boolean
    Private _consolidated As Boolean
    Private _reportProgress As Boolean

    ''' <summary>
    ''' Triangles of the last run; Nothing before a run, and when the shown window is closed without
    ''' Apply.
    ''' </summary>
    Public ReadOnly Property OutputSTL As STLData()
        Get
            Return If(_cancelled, Nothing, _out)
        End Get
    End Property

    ''' <summary>
    ''' True when the body held merged (consolidated) features that were split into triangles for
    ''' the run, so the caller can merge the result again.
    ''' </summary>
    Public ReadOnly Property BodyWasConsolidated As Boolean
        Get
            Return _consolidated
        End Get
    End Property

    ''' <summary>
    ''' When set, status messages of a run are written to this console.
    ''' </summary>
    Public Property CommandLineAccess As commandLine

    ''' <summary>
    ''' Takes one body's features with the model's edge and vertex arrays. The window shows no
    ''' preview, so DisplayColor is not used.
    ''' </summary>
    Public Sub New(ByVal Features() As FeatureGeom, ByVal Edges() As EdgeGeom, ByVal Vertices() As Vertex, ByVal DisplayColor As Color)
        InitializeComponent()
        BuildLocalMesh(Features, Edges, Vertices)
        txtTarget.Text = Math.Max(_facets.Length \ 2, 4).ToString
        lblInfo.Content = "Facets: " & _facets.Length
    End Sub

    ''' <summary>
    ''' Runs the chosen method down to Target facets and stores the result in OutputSTL. With
    ''' ReportProgress the window's progress bar follows the run (it may run off the UI thread).
    ''' </summary>
    Public Sub DecimateData(ByVal Mode As DecimateMode, ByVal Target As Integer, ByVal ReportProgress As Boolean)
        _reportProgress = ReportProgress
        OnStatus("Decimating " & _facets.Length & " facets to " & Target)
        If _facets.Length <= Target Then
            _out = MakeOutput(_facets, _verts)
        Else
            Select Case Mode
                Case DecimateMode.Cubefy
                    _out = RunCubefy(Target)
                Case DecimateMode.EdgeCollapse
                    Dim pvc As New ParallelVertexCostCollapse(_verts, _edges, _facets)
                    AddHandler pvc.IncrementStatus, AddressOf OnProgress
                    AddHandler pvc.UpdateStatus, AddressOf OnStatus
                    pvc.DefineFreeVertices(FreeVertices())
                    pvc.UpdateData()
                    pvc.CollapseByFinalSize(Target)
                    _out = MakeOutput(pvc.Facets, pvc.Vertices)
                Case DecimateMode.FacetCollapse
                    Dim fcc As New FacetCostCollapse(_verts, _edges, _facets, FreeVertices())
                    AddHandler fcc.IncrementStatus, AddressOf OnProgress
                    AddHandler fcc.UpdateStatus, AddressOf OnStatus
                    fcc.UpdateData()
                    fcc.IterateToFinalSize(Target)
                    _out = MakeOutput(fcc.GetFacets, fcc.GetVertices)
            End Select
        End If
        OnProgress(100)
        OnStatus("Facets: " & _facets.Length & " -> " & _out.Length)
    End Sub

    ''' <summary>
    ''' Grid spacing is searched by bisection (on a log scale) for the finest grid that brings the
    ''' facet count down to Target; each trial snaps fresh copies of the mesh.
    ''' </summary>
    Private Function RunCubefy(ByVal Target As Integer) As STLData()
        Dim free() As Boolean = FreeVertices()
        Dim box As Rect3D = Rect3D.Empty
        For Each v As Vertex In _verts
            box.Union(v.Location)
        Next
        Dim hi As Double = Math.Max(box.SizeX, Math.Max(box.SizeY, box.SizeZ))
        If Not hi > 0 Then Return MakeOutput(_facets, _verts)
        Dim lo As Double = hi / 100000.0
        Dim coarsest As Double = hi
        Dim best() As Vertex = Nothing
        Const steps As Integer = 24
        For i As Integer = 0 To steps
            ' The extra last trial uses the coarsest spacing, only when no finer one reached Target.
            Dim spacing As Double = If(i < steps, Math.Sqrt(lo * hi), coarsest)
            Dim gc As New GridCollapse(_verts, _edges, _facets, GridCollapse.Reallocation.None)
            gc.DefineFixedVertices(free)
            gc.Shrink(spacing)
            If i = steps OrElse gc.ValidFacets <= Target Then
                best = gc.Vertices
                hi = spacing
            Else
                lo = spacing
            End If
            OnProgress(CInt(i * 100 / steps))
            If i = steps - 1 AndAlso best IsNot Nothing Then Exit For
        Next
        Return MakeOutput(_facets, best)
    End Function

    ''' <summary>
    ''' Vertices on an open edge (not shared by two facets) stay fixed, so open outlines keep
    ''' their shape; all others may move.
    ''' </summary>
    Private Function FreeVertices() As Boolean()
        Dim free(_verts.Length - 1) As Boolean
        For i As Integer = 0 To free.Length - 1
            free(i) = True
        Next
        For Each e As EdgeGeom In _edges
            If e.AssocFeats.Count <> 2 Then
                free(e.P(0)) = False
                free(e.P(1)) = False
            End If
        Next
        Return free
    End Function

    ''' <summary>
    ''' Copies the body's used features into local triangles with their own edges and vertices,
    ''' numbered from 0. A merged feature is taken as runs of three edges, one triangle each; the
    ''' corner of edge k is P(0) when EdgeFlip(k) is set, else P(1), as in the body's VertexPoints.
    ''' </summary>
    Private Sub BuildLocalMesh(ByVal Features() As FeatureGeom, ByVal Edges() As EdgeGeom, ByVal Vertices() As Vertex)
        Dim vMap As New Dictionary(Of Integer, Integer)
        Dim eMap As New Dictionary(Of Tuple(Of Integer, Integer), Integer)
        Dim lVerts As New List(Of Vertex)
        Dim lEdges As New List(Of EdgeGeom)
        Dim lFacets As New List(Of FeatureGeom)
        For Each ft As FeatureGeom In Features
            If ft Is Nothing OrElse Not ft.UseFeature OrElse ft.Edge Is Nothing Then Continue For
            If ft.Edge.Length > 3 Then _consolidated = True
            For e As Integer = 0 To ft.Edge.Length - 3 Step 3
                Dim t(2) As Integer
                For k As Integer = 0 To 2
                    Dim ed As EdgeGeom = Edges(ft.Edge(e + k))
                    Dim g As Integer = If(ft.EdgeFlip(e + k), ed.P(0), ed.P(1))
                    If Not vMap.TryGetValue(g, t(k)) Then
                        t(k) = lVerts.Count
                        vMap.Add(g, t(k))
                        Dim nv As New Vertex(Vertices(g).Location, Vertices(g).Name, Vertices(g).Color)
                        nv.Tag = Vertices(g).Tag
                        nv.UsedBy = New ArrayList
                        nv.UsedByEdge = New List(Of Integer)
                        nv.VertUsed = True
                        lVerts.Add(nv)
                    End If
                Next
                If t(0) = t(1) OrElse t(1) = t(2) OrElse t(0) = t(2) Then Continue For
                Dim fIdx As Integer = lFacets.Count
                Dim tri As New FeatureGeom(True)
                For k As Integer = 0 To 2
                    Dim a As Integer = t(k), b As Integer = t((k + 1) Mod 3)
                    Dim key As New Tuple(Of Integer, Integer)(Math.Min(a, b), Math.Max(a, b))
                    Dim eIdx As Integer
                    If Not eMap.TryGetValue(key, eIdx) Then
                        eIdx = lEdges.Count
                        eMap.Add(key, eIdx)
                        Dim ne As New EdgeGeom
                        ne.P = {a, b}
                        ne.UseEdge = True
                        ne.Length = (lVerts(a).Location - lVerts(b).Location).Length
                        lEdges.Add(ne)
                        lVerts(a).UsedByEdge.Add(eIdx)
                        lVerts(b).UsedByEdge.Add(eIdx)
                    End If
                    lEdges(eIdx).AssocFeats.Add(fIdx)
                    tri.Edge(k) = eIdx
                    tri.EdgeFlip(k) = lEdges(eIdx).P(0) = a
                    tri.EdgeUse(k) = True
                    ' Stored as {body, feature}, the form the program's vertex lists use.
                    lVerts(a).UsedBy.Add(New Integer() {0, fIdx})
                Next
                tri.VertexPoints = t
                Dim p0 As Point3D = lVerts(t(0)).Location
                tri.Normal = Vector3D.CrossProduct(lVerts(t(1)).Location - p0, lVerts(t(2)).Location - p0)
                tri.Area = tri.Normal.Length / 2
                tri.Normal.Normalize()
                tri.Centroid = New Point3D((p0.X + lVerts(t(1)).Location.X + lVerts(t(2)).Location.X) / 3,
                                           (p0.Y + lVerts(t(1)).Location.Y + lVerts(t(2)).Location.Y) / 3,
                                           (p0.Z + lVerts(t(1)).Location.Z + lVerts(t(2)).Location.Z) / 3)
                tri.Color = ft.Color
                tri.Name = ft.Name
                lFacets.Add(tri)
            Next
        Next
        For Each v As Vertex In lVerts
            For Each u As Integer() In v.UsedBy
                v.VertNormal += lFacets(u(1)).Normal
            Next
            v.VertNormal.Normalize()
        Next
        _verts = lVerts.ToArray
        _edges = lEdges.ToArray
        _facets = lFacets.ToArray
    End Sub

    ''' <summary>
    ''' One STL triangle per used facet whose three corners are distinct, with its flat normal and
    ''' the facet's color.
    ''' </summary>
    Private Shared Function MakeOutput(ByVal Facets() As FeatureGeom, ByVal Verts() As Vertex) As STLData()
        Dim ls As New List(Of STLData)
        For Each ft As FeatureGeom In Facets
            If Not ft.UseFeature Then Continue For
            Dim p() As Point3D = {Verts(ft.VertexPoints(0)).Location, Verts(ft.VertexPoints(1)).Location, Verts(ft.VertexPoints(2)).Location}
            If p(0) = p(1) OrElse p(1) = p(2) OrElse p(0) = p(2) Then Continue For
            Dim n As Vector3D = Vector3D.CrossProduct(p(1) - p(0), p(2) - p(0))
            n.Normalize()
            ls.Add(New STLData(p, {n, n, n}, {ft.Color, ft.Color, ft.Color}, "0"))
        Next
        Return ls.ToArray
    End Function

    Private Sub OnProgress(ByVal Percentage As Integer)
        If _reportProgress Then Dispatcher.InvokeAsync(Sub() pbProgress.Value = Percentage)
    End Sub

    Private Sub OnStatus(ByVal Message As String)
        If CommandLineAccess IsNot Nothing Then CommandLineAccess.WriteLine(Message)
        If _reportProgress Then Dispatcher.InvokeAsync(Sub() lblStatus.Text = Message)
    End Sub

    Private Async Sub btnRun_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnRun.Click
        Dim target As Integer
        If Not Integer.TryParse(txtTarget.Text, target) OrElse target < 4 Then
            MsgBox("The target must be a whole number of at least 4 facets.")
            Exit Sub
        End If
        Dim mode As DecimateMode = CType(cmbMethod.SelectedIndex, DecimateMode)
        btnRun.IsEnabled = False
        btnApply.IsEnabled = False
        Cursor = System.Windows.Input.Cursors.Wait
        Try
            Await Task.Run(Sub() DecimateData(mode, target, True))
            lblInfo.Content = "Facets: " & _facets.Length & " -> " & _out.Length
            btnApply.IsEnabled = _out.Length > 0
        Catch ex As Exception
            _out = Nothing
            lblStatus.Text = ex.Message
        Finally
            btnRun.IsEnabled = True
            Cursor = Nothing
        End Try
    End Sub

    Private Sub btnApply_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnApply.Click
        _applied = True
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub windowDecimate_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' A run still going on when the window closes cannot bring its result back afterwards.
        _cancelled = Not _applied
    End Sub

End Class

End Namespace

Option Compare Text

Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Runtime
Imports System.Timers
Imports System.Threading
Imports System.Math
Imports System.Threading.Tasks
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Shapes
Imports System.Windows.Media.Media3D
Imports System.Windows.Controls.Primitives
Imports System.Diagnostics

Imports InStep.General_Tools.modUtilities
Imports InStep.eZColladaWrite
Imports InStep.eZstlWrite
Imports InStep.eZeDrawingWrite
Imports InStep.General_Tools

Partial Public Class f
    Inherits Window


    ' progress indicator window
    ''' <summary>
    ''' Checks every usable edge against the other facets of its own body and returns one
    ''' "B&lt;body&gt;F&lt;feature&gt;E&lt;edge&gt;" string per hit, for example "B0F12E345". The
    ''' edge ranges are split into segments and run as batches of tasks, with a progress window or
    ''' command-line percentages.
    ''' </summary>
    Private Function Overlaps_PAR() As String()
        Dim VertexIndexOffset As Integer
        Dim FeatureIndexOffset As Integer
        Dim EdgeIndexOffset As Integer
        Dim d As Double
        Dim T0 As Double, T1 As Double      ' Parameter values for edge segments that 
        Dim vert(2), edgs(2) As Integer         ' temporary holders
        Dim Overlaps As New List(Of String)
        Dim out As String()
        'Parallel variables
        Dim ParallelProcess As Boolean
        Dim MaxProcessors As Integer
        Dim EdgeSegments As Integer                 ' number of edge segments for parallel processing
        Dim StartEdge() As Integer                  ' Index of first edge for each parallel thread
        Dim EndEdge() As Integer                    ' index of last edge for each thread
        Dim OverlapsPAR As List(Of String())        ' List of arrays of the Overlaps found in each parallel thread
        Dim Looper As Integer                   'General purpose counter
        Dim EdgeIndex As Integer                ' index of the edge segment being started or collected
        Dim ParallelSegments As Integer         ' number of threads in each iteration
        Dim xMult As Integer                    ' used to temporarily store multiplications
        Dim SearchLast As Integer               ' last edge index searched
        Dim StepNumber As Integer
        Dim linearEdge As Integer               ' Used in the nearness selection of potential edge endpoints
        Dim DU, DV As Double
        Dim V0x, V0y, Vector As Double
        Dim ULineDots, UVLineDots, VLineDots, UPlaneDots, VPlaneDots As Double
        Dim UVDots, VVDots, UUDots As Double
        Dim V0Point As Point3D
        Dim UFeatVector, VFeatVector As Vector3D
        Dim dist As Double
        Dim FeatureCentroid As Vector3D
        Dim StatusWindow As windowStat          ' progress window used by this check

        AssociateEdges()

        StatusWindow = New windowStat(LANG, Me.Opacity <> 0)
        _statWindow = StatusWindow
        ' With no command line the progress window is owned by this window and shown; otherwise
        ' progress is written through _CLcmd and the window is never shown.
        If _CLcmd Is Nothing Then
            StatusWindow.Owner = Me
            StatusWindow.progressStatus.Maximum = 101
            StatusWindow.ResetValue()
            ' Cancel stays disabled while the per-feature data and the segment split are built; it
            ' is enabled once the search starts.
            StatusWindow.CancelButtonIsEnabled = False
            StatusWindow.WindowTitle = "Pierced Facets checking"
            StatusWindow.Show()
        Else
            StatusWindow.ResetValue()
            StatusWindow.CommandLineInterface = _CLcmd
        End If

        Dim sw As New Stopwatch
        sw.Start()

        ' pre-calculate values in the plane equation for each feature
        Dim Features(Bodies.Length - 1) As UVComponents
        ' One bounding sphere per feature, used in the search to drop edge and feature pairs that
        ' cannot meet before any plane math is done.
        Dim SphereData(Bodies.Length - 1) As SphereRep
        For BodyIndex As Integer = 0 To Bodies.Length - 1
            ' This is the last index, not the count, because ReDim takes an upper bound; each
            ' array gets Feature.Length entries.
            FeatureIndexOffset = Bodies(BodyIndex).Feature.Length - 1
            Features(BodyIndex) = New UVComponents
            With Features(BodyIndex)
                ReDim .U(FeatureIndexOffset)
                ReDim .UdotU(FeatureIndexOffset)
                ReDim .UdotV(FeatureIndexOffset)
                ReDim .UV2_UUVV(FeatureIndexOffset)
                ReDim .V(FeatureIndexOffset)
                ReDim .VdotV(FeatureIndexOffset)
                ReDim .V0(FeatureIndexOffset)
                ReDim ._D(FeatureIndexOffset)
                ReDim .Verts(FeatureIndexOffset)
            End With
            SphereData(BodyIndex) = New SphereRep
            With SphereData(BodyIndex)
                ReDim .Center(FeatureIndexOffset)
                ReDim .Radius(FeatureIndexOffset)
            End With
            For FeatureIndex As Integer = 0 To Bodies(BodyIndex).Feature.Length - 1
                With Bodies(BodyIndex).Feature(FeatureIndex)
                    ' EdgeFlip(0) picks which end of edge 0 becomes the origin V0. U runs from V0
                    ' to the other end of edge 0, and V runs from V0 to the end of edge 1 chosen
                    ' by EdgeFlip(2).
                    If .EdgeFlip(0) Then
                        vert(0) = Edges(.Edge(0)).P(0)          ' get vertex
                        V0Point = Vertices(vert(0)).Location
                        UFeatVector = Point3D.Subtract(Vertices(Edges(.Edge(0)).P(1)).Location, V0Point)
                    Else
                        vert(0) = Edges(.Edge(0)).P(1)          ' get vertex
                        V0Point = Vertices(vert(0)).Location
                        UFeatVector = Point3D.Subtract(Vertices(Edges(.Edge(0)).P(0)).Location, V0Point)
                    End If
                    If .EdgeFlip(2) Then
                        VFeatVector = Point3D.Subtract(Vertices(Edges(.Edge(1)).P(0)).Location, V0Point)
                    Else
                        VFeatVector = Point3D.Subtract(Vertices(Edges(.Edge(1)).P(1)).Location, V0Point)
                    End If
                    ' vert ends up as V0 plus both ends of edge 1. These three vertex indices are
                    ' used later to skip edges that share a vertex with the feature.
                    vert(1) = Edges(.Edge(1)).P(0)          ' get vertex
                    vert(2) = Edges(.Edge(1)).P(1)          ' get vertex
                    ' Plane constant n·V0, so a point P lies on the plane when n·P equals d.
                    d = .Normal.X * V0Point.X + .Normal.Y * V0Point.Y + .Normal.Z * V0Point.Z
                    'Calculate plane sphere intersection data for the feature
                    SphereData(BodyIndex).Center(FeatureIndex) = Bodies(BodyIndex).Feature(FeatureIndex).Centroid
                    ' The radius is the largest distance from the centroid to the ends of edges 0 and 1.
                    FeatureCentroid = Point3D.Subtract(Vertices(Edges(.Edge(0)).P(0)).Location, SphereData(BodyIndex).Center(FeatureIndex))
                    dist = FeatureCentroid.Length
                    dist = Math.Max(dist, Point3D.Subtract(Vertices(Edges(.Edge(0)).P(1)).Location, SphereData(BodyIndex).Center(FeatureIndex)).Length)
                    dist = Math.Max(dist, Point3D.Subtract(Vertices(Edges(.Edge(1)).P(0)).Location, SphereData(BodyIndex).Center(FeatureIndex)).Length)
                    dist = Math.Max(dist, Point3D.Subtract(Vertices(Edges(.Edge(1)).P(1)).Location, SphereData(BodyIndex).Center(FeatureIndex)).Length)
                    SphereData(BodyIndex).Radius(FeatureIndex) = dist
                End With
                With Features(BodyIndex)
                    .U(FeatureIndex) = UFeatVector
                    .V(FeatureIndex) = VFeatVector
                    .V0(FeatureIndex) = V0Point
                    .UdotU(FeatureIndex) = Vector3D.DotProduct(UFeatVector, UFeatVector)
                    .VdotV(FeatureIndex) = Vector3D.DotProduct(VFeatVector, VFeatVector)
                    .UdotV(FeatureIndex) = Vector3D.DotProduct(UFeatVector, VFeatVector)
                    ' Denominator of the barycentric solve, (u·v)² − (u·u)(v·v). For u=(1,0,0) and
                    ' v=(0,1,0) it is 0 − 1 = −1. It is zero when U and V are parallel.
                    .UV2_UUVV(FeatureIndex) = ((.UdotV(FeatureIndex)) ^ 2 - (.UdotU(FeatureIndex) * .VdotV(FeatureIndex)))
                    ._D(FeatureIndex) = d
                    .Verts(FeatureIndex) = New ArrayOfArrays
                    ' Clone gives each feature its own copy of the three indices, because vert is
                    ' reused on every pass.
                    .Verts(FeatureIndex).Ints = vert.Clone
                End With
            Next
        Next

        ' Invoking at Background priority lets the dispatcher handle pending render and input work
        ' first, so the window can repaint before the long run.
        If _CLcmd Is Nothing Then Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New Action(AddressOf StatusWindow.BackgroundPierceFacet))
        ' Determine the number of threads to use
        ParallelProcess = True
        ' MaxProcessors is read as text from the configuration. Any value that does not parse as
        ' an integer, or that is 1 or less, falls back to the serial search.
        If Not Integer.TryParse(CFG.MaxProcessors, MaxProcessors) Then
            MaxProcessors = 1
            ParallelProcess = False
        End If
        If MaxProcessors <= 1 Then      ' one or less Edge segments are non-parallel
            ParallelProcess = False
            MaxProcessors = 1
        End If

        ' Set up the parallel processing
        ParallelSegments = MaxProcessors * 100          ' Number of processes to be run at one time.
        ' There are MaxProcessors × 100 segments, for example 400 segments for 4 processors.
        OverlapsPAR = New List(Of String())
        ReDim StartEdge(ParallelSegments - 1)
        ReDim EndEdge(ParallelSegments - 1)

        ' Set up the parallel processing for each edge segment
        EdgeSegments = Edges.Length \ (ParallelSegments)         ' Number of edges per thread in each iteration
        ' The +1 is undone by the first pass of the loop, so the first size tried is Edges.Length
        ' \ ParallelSegments.
        EdgeSegments = EdgeSegments + 1
        ' Calculate the maximum number of edges that each thread will process in an attempt to equalize processing time
        Do
            EdgeSegments = EdgeSegments - 1
            SearchLast = 0
            ' In serial mode SearchLast stays 0, so the loop exits after one pass.
            If ParallelProcess Then
                For Looper = 0 To ParallelSegments - 1      ' get Edge segment to process
                    If Looper = 0 Then                      ' set next batch of edges to compare
                        StartEdge(0) = 0
                        EndEdge(0) = StartEdge(0) + EdgeSegments        ' get last edge index
                    Else
                        StartEdge(Looper) = EndEdge(Looper - 1) + 1
                        EndEdge(Looper) = StartEdge(Looper) + EdgeSegments

                        If EndEdge(Looper) > SearchLast Then SearchLast = EndEdge(Looper)
                        If StartEdge(Looper) > SearchLast Then SearchLast = StartEdge(Looper)
                    End If
                Next
                ' The last segment takes every leftover edge from the integer division, which is
                ' 798–999 in the example above. When there are fewer edges than segments, the size
                ' falls to −1: every other segment gets an empty range (end below start) and this
                ' one covers all the edges.
                EndEdge(ParallelSegments - 1) = Edges.Length - 1        ' make sure last edge is Edges.length-1
            End If
        Loop Until SearchLast <= (Edges.Length - 1)

        StatusWindow.CancelButtonIsEnabled = True
        StepNumber = 0

        ' Calculations
        If ParallelProcess Then
            ' One detector object is shared by all tasks.
            Dim Detector As New ParallelOverlapDetection(Bodies, Edges, Vertices, BodiesDisplay, Features, SphereData)
            ' Exactly 100 batches of MaxProcessors tasks are run, and each batch is awaited before
            ' the next. Progress and cancel are therefore handled between batches, and StepNumber
            ' counts to 100.
            For Looper = 0 To ParallelSegments - 1 Step MaxProcessors   ' run MaxProcessors threads at a time.
                ' Create the tasks to be run
                Dim EdgeTasks(MaxProcessors - 1) As Task(Of String())
                Dim Task_Index As Integer = 0
                For EdgeIndex = Looper To Looper + MaxProcessors - 1
                    ' Trims the array to the tasks actually started, because Task.WaitAll throws
                    ' on a Nothing element.
                    If EdgeIndex >= ParallelSegments Then       ' make sure we dont exceed the end
                        ReDim Preserve EdgeTasks(Task_Index - 1)
                        Exit For
                    End If
                    ' The lambda must capture this per-iteration copy. EdgeIndex is declared
                    ' outside the loop and would have moved on by the time the task reads it.
                    Dim SegmentIndex As Integer = EdgeIndex
                    ' The tasks read StartEdge and EndEdge directly, so those arrays must not
                    ' change while a batch runs.
                    EdgeTasks(Task_Index) = Task(Of String()).Factory.StartNew(Function() Detector.Overlaps_PARALLEL(StartEdge(SegmentIndex), EndEdge(SegmentIndex)))
                    Task_Index += 1
                Next
                ' An exception in any task is rethrown here as an AggregateException.
                Task.WaitAll(EdgeTasks)

                ' combine the results
                For EdgeIndex = 0 To EdgeTasks.Length - 1
                    out = EdgeTasks(EdgeIndex).Result
                    ' A Nothing result from a segment adds nothing to the output.
                    If out IsNot Nothing Then OverlapsPAR.Add(out)

                Next
                If _CLcmd Is Nothing Then   ' initiate update of this window window
                    Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New Action(AddressOf StatusWindow.BackgroundPierceFacet))
                Else                                    ' update the command line data
                    ' With 100 batches this prints 0%, 10% … 90%. The final 100% is written after
                    ' the loop.
                    If StepNumber Mod 10 = 0 Then _CLcmd.WriteLine(StepNumber.ToString + "%")
                    StepNumber += 1
                End If

                ' Cancel stops only further batches. The batch that just ran is already merged, so
                ' a cancelled run returns its partial results.
                If StatusWindow.Cancelled Then Exit For  ' check if done
            Next
        Else
            ' The serial search uses the same feature and sphere data as the tasks, covering every
            ' edge in one call.
            OverlapsPAR.Add(Overlaps_SERIAL(0, Edges.Length - 1, Features, SphereData))
        End If

        sw.Stop()
        Dim ElapsedTime As Long
        ElapsedTime = sw.ElapsedMilliseconds
        ' Features is gone after this point. SphereData is not released here.
        Erase Features                                          ' release the feature data

        StatusWindow.Close()                                    'close the stat window
        StatusWindow = Nothing
        ' Clears the shared reference that Overlaps_SERIAL relies on.
        _statWindow = Nothing

        Dim OverlapsList() As String

        Dim OverlapsArray As New List(Of String)            ' combine the overlap arrays in the list collection
        ' Results are merged in batch and segment order.
        If OverlapsPAR IsNot Nothing Then
            For Looper = 0 To OverlapsPAR.Count - 1
                For Looper0 As Integer = 0 To OverlapsPAR(Looper).Length - 1
                    OverlapsArray.Add(OverlapsPAR(Looper)(Looper0))
                Next
            Next
        End If

        ' create the array
        ReDim OverlapsList(OverlapsArray.Count - 1)         ' create the Overlaps array
        ' With no hits, ReDim to −1 leaves a zero-length array rather than Nothing.
        OverlapsArray.CopyTo(OverlapsList)

        ' 100% is printed only when StepNumber reached 91–100, that is, the run finished or was
        ' cancelled in its last tenth.
        If _CLcmd IsNot Nothing AndAlso StepNumber > 90 AndAlso StepNumber <= 100 Then
            _CLcmd.WriteLine("100%")
        End If
        Return OverlapsList

    End Function

    ''' <summary>
    ''' Tests each edge against every feature of the body the edge belongs to. It returns the same
    ''' "B…F…E…" strings as Overlaps_PAR. _statWindow must already be set, as Overlaps_PAR does
    ''' before calling this.
    ''' </summary>
    Public Function Overlaps_SERIAL(edgeStart As Integer, edgeEnd As Integer, UVData() As UVComponents, Spheres() As SphereRep) As String()
        Dim Ints(2) As Integer
        Dim OverlapsList As List(Of String)         ' list of pierced faces
        Dim Status As Boolean                                   ' True if points are on the opposite side of the edge
        Dim AssociatedBody As Integer                           ' Associated body of a given edge
        Dim AssociatedFeatures() As Integer
        Dim PointIndex As Integer
        Dim FeatIndex As Integer
        Dim VertIndex As Integer
        Dim ElementIndex As Integer
        Dim d As Double                         ' distance on plane from some arbitary point should be zero on the plane
        Dim T0 As Double, T1 As Double      ' Parameter values for edge segments that 
        Dim edgs(2) As Integer         ' temporary holders
        Dim OverlapsSerial As String()
        Dim StepNumber As Integer
        Dim linearEdge As Integer               ' Used in the nearness selection of potential edge endpoints
        Dim Vertex_A, Vertex_b As Point3D
        Dim V0Point As Point3D
        Dim LineNormalized As Double
        Dim DU, DV As Double
        Dim V0x, V0y, Vector As Double
        Dim ULineDots2, UVLineDots2, VLineDots2 As Double
        Dim Dx, Dy, UpperLimit As Double
        Dim V0, V1 As Point3D
        Dim LineComp As New Vector3D
        Dim FeatureCentroid As Point3D
        Dim LineVector As Vector3D
        Dim LineCentroid As Point3D
        Dim dist As Double
        Dim ListCount As Integer = 0

        OverlapsList = New List(Of String)
        ' index through all edges
        For EdgeIndex As Integer = 0 To MainWindow.Edges.Length - 1
            StepNumber += 1
            ' Every 100 edges the dispatcher is pumped so the progress window can update and
            ' register a cancel click.
            If StepNumber Mod 100 = 0 Then
                Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New Action(AddressOf _statWindow.BackgroundPierceFacet))
            End If
            ' Cancelling keeps the hits found so far and returns them.
            If _statWindow.Cancelled Then Exit For              ' look for stop

            ' get values for the line
            AssociatedFeatures = Edges(EdgeIndex).AssocFeats.ToArray
            ' The pair −1, −1 matches no feature index, so the own-feature skip below never fires
            ' for such an edge. A list of one is padded with −1.
            If AssociatedFeatures Is Nothing OrElse AssociatedFeatures.Length = 0 Then
                AssociatedFeatures = {-1, -1}
            ElseIf AssociatedFeatures.Length = 1 Then
                AssociatedFeatures = {AssociatedFeatures(0), -1}
            End If
            AssociatedBody = Edges(EdgeIndex).AssocBody
            If AssociatedBody >= Bodies.Length Then Continue For
            ' Only edges flagged UseEdge on bodies whose representation is "FULL" are tested.
            If Edges(EdgeIndex).UseEdge = False OrElse BodiesDisplay Is Nothing OrElse _
               Not BodiesDisplay(AssociatedBody).Representation = "FULL" Then Continue For

            ' Both end vertex indices are kept so that features touching the edge at a vertex can
            ' be skipped.
            PointIndex = Edges(EdgeIndex).P(0)
            VertIndex = Edges(EdgeIndex).P(1)
            V0 = Vertices(PointIndex).Location     ' starting index point (V0-ed1)
            V1 = Vertices(VertIndex).Location     ' end point of the edge

            ' used to select edge - feature combinations that have a chance of intersecting
            LineCentroid = New Point3D((V0.X + V1.X) / 2, (V0.Y + V1.Y) / 2, (V0.Z + V1.Z) / 2)      ' find center of edge line
            LineVector = Point3D.Subtract(V1, V0)
            ' Half the edge length is the radius of a sphere around the edge midpoint.
            Vector = LineVector.Length / 2

            ' progressive search of features for intersection
            For FeatIndex = 0 To Bodies(AssociatedBody).Feature.Length - 1  ' index through all faces

                ' calculate some stuff at the beginning
                LineComp = Point3D.Subtract(LineCentroid, Spheres(AssociatedBody).Center(FeatIndex))
                ' If the centres are further apart than the two radii combined, the edge cannot
                ' reach the feature. For example, with a feature radius of 1, a half-length of 0.5
                ' and a centre distance of 2, the pair is skipped.
                If LineComp.Length > (Spheres(AssociatedBody).Radius(FeatIndex) + Vector) Then Continue For
                ' The edge always lies on its own facets, so those are never reported.
                If AssociatedFeatures(0) = FeatIndex OrElse AssociatedFeatures(1) = FeatIndex Then Continue For ' if the feature is one that the edge is part of, skip

                With Bodies(AssociatedBody).Feature(FeatIndex)
                    ' n·(V1−V0) is zero exactly when the edge is parallel to the feature plane,
                    ' and those edges go to the Else branch.
                    d = Vector3D.DotProduct(.Normal, LineVector)
                    If d <> 0 Then              ' be sure they are not parallel
                        T0 = Vector3D.DotProduct(.Normal, _
                                                 Point3D.Subtract(UVData(AssociatedBody).V0(FeatIndex), V0))
                        ' T1 is where the edge line meets the plane, with 0 at V0 and 1 at V1. For
                        ' the plane z=0 and an edge from z=−1 to z=3, d=4, T0=1 and T1=0.25.
                        ' Bounds are strict, so touching at an endpoint is not a hit.
                        T1 = T0 / d         ' get intercept point
                        If T1 < 1 AndAlso T1 > 0 Then
                            With UVData(AssociatedBody)
                                'get associated vertices of the feature
                                Ints = .Verts(FeatIndex).Ints
                                ' A feature sharing either end vertex meets the edge at that
                                ' vertex, which is not counted as piercing.
                                If (Ints(0) = PointIndex OrElse Ints(1) = PointIndex OrElse Ints(2) = PointIndex) Then
                                    Continue For
                                ElseIf (Ints(0) = VertIndex OrElse Ints(1) = VertIndex OrElse Ints(2) = VertIndex) Then
                                    Continue For
                                End If

                                ' get distance to from the vertex to the intersect point
                                Dim IntersectVect As Vector3D = Point3D.Subtract(New Point3D(V0.X + T1 * LineVector.X, _
                                                                                 V0.Y + T1 * LineVector.Y, _
                                                                                 V0.Z + T1 * LineVector.Z), _
                                                                                 .V0(FeatIndex))
                                ' DU and DV are the dot products of the plane hit point, relative
                                ' to V0, with U and V. They feed the barycentric solve.
                                DU = Vector3D.DotProduct(IntersectVect, .U(FeatIndex))       ' get component of distance vector in the u direction
                                DV = Vector3D.DotProduct(IntersectVect, .V(FeatIndex))       ' get component of distance vector in the v direction

                                ' see if the point v0 is inside the triangle
                                V0x = (.UdotV(FeatIndex) * DV - .VdotV(FeatIndex) * DU) / .UV2_UUVV(FeatIndex)
                                ' V0x is the U weight s = (uv·wv − vv·wu)/D. For u=(1,0,0),
                                ' v=(0,1,0) and w=(0.2,0.3,0) it gives s=0.2, and V0y gives t=0.3.
                                ' The sum 0.5 is below 1, so the point is inside. All bounds are
                                ' strict, so a hit on the triangle's border is not reported.
                                If V0x > 0 AndAlso V0x < 1 Then
                                    ' check alignment of the edge
                                    V0y = (.UdotV(FeatIndex) * DU - .UdotU(FeatIndex) * DV) / .UV2_UUVV(FeatIndex)
                                    If ((V0y > 0) AndAlso (V0y < 1)) AndAlso (V0x + V0y < 1) Then
                                        OverlapsList.Add("B" & AssociatedBody.ToString & "F" & FeatIndex.ToString & "E" & EdgeIndex.ToString)
                                        ListCount += 1
                                    End If
                                End If
                            End With
                        End If
                    Else        ' the line and the edge are parallel
                        ' Parallel case: the edge is first skipped when it is one of the feature's
                        ' own three edges.
                        edgs = .Edge

                        If edgs(0) = EdgeIndex OrElse edgs(1) = EdgeIndex OrElse edgs(2) = EdgeIndex Then Continue For   ' if the edge is one of the 3 edges of the feature skip
                        'get associated vertices of the feature
                        Ints = UVData(AssociatedBody).Verts(FeatIndex).Ints
                        If (Ints(0) = PointIndex OrElse Ints(1) = PointIndex OrElse Ints(2) = PointIndex) Then
                            Continue For
                        ElseIf (Ints(0) = VertIndex OrElse Ints(1) = VertIndex OrElse Ints(2) = VertIndex) Then
                            Continue For
                        End If

                        ' Edge length, used to turn LineVector into a unit direction for the
                        ' comparison below.
                        dist = LineVector.Length

                        For EdgeElement As Integer = 0 To .Edge.Length - 1   ' index through all edges (3) in the feature
                            ' get value for the edge
                            Vertex_A = Vertices(Edges(.Edge(EdgeElement)).P(0)).Location
                            LineComp = Point3D.Subtract(Vertices(Edges(.Edge(EdgeElement)).P(1)).Location, Vertex_A)
                            ' Directions are compared after rounding to 7 decimals. Edges
                            ' pointing the same or the opposite way take the collinear branch;
                            ' other directions go to the crossing solve in the Else branch.
                            LineNormalized = LineComp.Length
                            ' if the vectors are parallel, find out it they are the same vector
                            If (Round(LineComp.X / LineNormalized, 7) = Round(LineVector.X / dist, 7) AndAlso _
                               Round(LineComp.Y / LineNormalized, 7) = Round(LineVector.Y / dist, 7) AndAlso _
                               Round(LineComp.Z / LineNormalized, 7) = Round(LineVector.Z / dist, 7)) OrElse _
                               (Round(-LineComp.X / LineNormalized, 7) = Round(LineVector.X / dist, 7) AndAlso _
                               Round(-LineComp.Y / LineNormalized, 7) = Round(LineVector.Y / dist, 7) AndAlso _
                               Round(-LineComp.Z / LineNormalized, 7) = Round(LineVector.Z / dist, 7)) Then
                                Vertex_b = Vertices(Edges(.Edge(EdgeElement)).P(1)).Location

                                ' see if the edge points intersect the feature
                                ' find the parametric value of the Dx, Dy, Dz components of the lines (one unknown compare)
                                ' edge embeded in triangle
                                If LineVector.X <> 0 Then            ' DX is not zero
                                    ' Parameters of both feature-edge ends along the tested edge
                                    ' are taken from the first nonzero component of LineVector.
                                    ' The other two coordinates must then match, after rounding,
                                    ' or the pair is skipped.
                                    Dy = Round((Vertex_A.X - V0.X) / LineVector.X, 7)                                            ' get the parameter value
                                    If Round(V0.Y + Dy * LineVector.Y, 7) <> Round(Vertex_A.Y, 7) OrElse _
                                       Round(V0.Z + Dy * LineVector.Z, 7) <> Round(Vertex_A.Z, 7) Then Continue For             ' this edge point is not on the line
                                    Dx = Round((Vertex_b.X - V0.X) / LineVector.X, 7)                                            ' get 2nd parameter value
                                    If Round(V0.Y + Dx * LineVector.Y, 7) <> Round(Vertex_b.Y, 7) Then Continue For
                                    If Round(V0.Z + Dx * LineVector.Z, 7) <> Round(Vertex_b.Z, 7) Then Continue For
                                ElseIf LineVector.Y <> 0 Then        ' DY is not zero
                                    Dy = Round((Vertex_A.Y - V0.Y) / LineVector.Y, 7)                                            ' get the parameter value
                                    If Round(V0.X + Dy * LineVector.X, 7) <> Round(Vertex_A.X, 7) OrElse _
                                       Round(V0.Z + Dy * LineVector.Z, 7) <> Round(Vertex_A.Z, 7) Then Continue For
                                    Dx = Round((Vertex_b.Y - V0.Y) / LineVector.Y, 7)                                            ' get 2nd parameter value
                                    If Round(V0.X + Dx * LineVector.X, 7) <> Round(Vertex_b.X, 7) Then Continue For
                                    If Round(V0.Z + Dx * LineVector.Z, 7) <> Round(Vertex_b.Z, 7) Then Continue For
                                Else                                 ' must be a vector along the z dim
                                    Dy = Round((Vertex_A.Z - V0.Z) / LineVector.Z, 7)
                                    If Round(V0.X + Dy * LineVector.X, 7) <> Round(Vertex_A.X, 7) OrElse _
                                   Round(V0.Y + Dy * LineVector.Y, 7) <> Round(Vertex_A.Y, 7) Then Continue For
                                    Dx = Round((Vertex_b.Z - V0.Z) / LineVector.Z, 7)                                            ' get 2nd parameter value
                                    If Round(V0.X + Dx * LineVector.X, 7) <> Round(Vertex_b.X, 7) OrElse _
                                       Round(V0.Y + Dx * LineVector.Y, 7) <> Round(Vertex_b.Y, 7) Then Continue For
                                End If
                                ' valid edge - check if the point is within a triangle edge
                                If (Dy > 0 AndAlso Dy < 1) OrElse (Dx > 0 AndAlso Dx < 1) Then       ' see if the point is on the line
                                    ' Reported when either feature-edge end lies strictly inside
                                    ' the tested edge. Exit For stops after the first hit, so a
                                    ' feature is listed once from this loop.
                                    OverlapsList.Add("B" & AssociatedBody.ToString & "F" & FeatIndex.ToString & "E" & EdgeIndex.ToString)
                                    ListCount += 1
                                    Exit For
                                End If
                            Else                    ' check if a point lies on the edge

                                ' Solves Vertex_A + Dx·LineComp = V0 + Dy·LineVector. Dx is the
                                ' position along the feature edge and Dy the position along the
                                ' tested edge; both must lie strictly between 0 and 1. x or y
                                ' records which parameter was solved directly, and UseX, UseY or
                                ' UseZ selects the equations used to get and check the other one.
                                Dim x As Boolean = False
                                Dim y As Boolean = False
                                Dim UseX As Boolean = False
                                Dim UseY As Boolean = False
                                Dim UseZ As Boolean = False
                                ' A zero LineVector component removes Dy from that coordinate's
                                ' equation, so Dx follows from it directly.
                                If LineVector.X = 0 Then              ' Vector X is parallel to the plane
                                    If LineComp.X <> 0 Then
                                        Dx = (V0.X - Vertex_A.X) / LineComp.X     ' only X is needed
                                        x = True
                                        UseZ = True
                                    Else                                ' if vector is parallel and the point is not in the plane, no intersect
                                        x = False
                                    End If
                                End If

                                If x = False AndAlso LineVector.Y = 0 Then              ' Vector Y is parallel to the plane
                                    If LineComp.Y <> 0 Then
                                        Dx = (V0.Y - Vertex_A.Y) / LineComp.Y     ' only Y is needed
                                        x = True
                                        UseY = True
                                    Else                                ' if vector is parallel and the point is not in the plane, no intersect
                                        x = False
                                    End If
                                End If
                                If x = False AndAlso LineVector.Z = 0 Then              ' Vector Z is parallel to the plane
                                    If LineComp.Z <> 0 Then
                                        Dx = (V0.Z - Vertex_A.Z) / LineComp.Z     ' only Z is needed
                                        x = True
                                        UseX = True
                                    Else                                ' if vector is parallel and the point is not in the plane, no intersect
                                        x = False
                                    End If
                                End If

                                ' do it for the Y component
                                If x = False Then
                                    ' Test for Y
                                    If LineComp.X = 0 Then
                                        If LineVector.X <> 0 Then
                                            Dy = (Vertex_A.X - V0.X) / LineVector.X     ' only X is needed
                                            y = True
                                            UseZ = True
                                        Else
                                            y = False
                                        End If
                                    End If
                                    If y = False AndAlso LineComp.Y = 0 Then
                                        If LineVector.Y <> 0 Then
                                            Dy = (Vertex_A.Y - V0.Y) / LineVector.Y     ' only Y is needed
                                            y = True
                                            UseY = True
                                        Else
                                            y = False
                                        End If
                                    End If
                                    If y = False AndAlso LineComp.Z = 0 Then
                                        If LineVector.Z <> 0 Then
                                            Dy = (Vertex_A.Z - V0.Z) / LineVector.Z     ' only Z is needed
                                            y = True
                                            UseX = True
                                        Else
                                            y = False
                                        End If
                                    End If
                                End If

                                ' Neither parameter is isolated by a zero component, so Dy is
                                ' eliminated from a pair of coordinates. The X/Y pair is tried
                                ' first, then X/Z, then Y/Z when a denominator is zero.
                                If (y = False AndAlso x = False) Then
                                    Dim Offset As Double

                                    ' −1 marks no hit. It stays −1 unless Dx falls inside 0–1 and
                                    ' the third coordinate agrees.
                                    Dy = -1
                                    'calculate y (the spare variable)
                                    Offset = V0.X - Vertex_A.X + ((Vertex_A.Y - V0.Y) * LineVector.X / LineVector.Y)
                                    LineNormalized = LineComp.X - LineVector.X * LineComp.Y / LineVector.Y
                                    If LineNormalized = 0 OrElse LineVector.Y = 0 Then
                                        Offset = V0.X - Vertex_A.X + ((Vertex_A.Z - V0.Z) * LineVector.X / LineVector.Z)
                                        LineNormalized = LineComp.X - LineVector.X * LineComp.Z / LineVector.Z
                                        If LineNormalized = 0 OrElse LineVector.Z = 0 Then ' check for non parallel edges
                                            Offset = V0.Y - Vertex_A.Y + ((Vertex_A.Z - V0.Z) * LineVector.Y / LineVector.Z)
                                            LineNormalized = LineComp.Y - LineVector.Y * LineComp.Z / LineVector.Z
                                            If LineNormalized = 0 Then  ' edges are parallel, no chance
                                                Continue For
                                            Else        ' caluclate for z
                                                Dx = Round(Offset / LineNormalized, 7)
                                                If Dx > 0 AndAlso Dx < 1 Then
                                                    Dy = (Vertex_A.Z + Dx * LineComp.Z - V0.Z) / LineVector.Z     ' this is the other parameter
                                                End If
                                                ' The unused coordinate must agree at both
                                                ' parameters; if it does not, the lines are skew and
                                                ' the hit is cancelled.
                                                If Round(Vertex_A.X + Dx * LineComp.X, 7) <> Round(V0.X + Dy * LineVector.X, 7) Then Dy = -1
                                            End If
                                        Else                            ' caluculate for y
                                            Dx = Round(Offset / LineNormalized, 7)
                                            If Dx > 0 AndAlso Dx < 1 Then
                                                Dy = (Vertex_A.Z + Dx * LineComp.Z - V0.Z) / LineVector.Z     ' this is the other parameter
                                            End If
                                            If Round(Vertex_A.Y + Dx * LineComp.Y, 7) <> Round(V0.Y + Dy * LineVector.Y, 7) Then Dy = -1
                                        End If
                                    Else                                ' calculate for x
                                        Dx = Round(Offset / LineNormalized, 7)
                                        If Dx > 0 AndAlso Dx < 1 Then
                                            Dy = (Vertex_A.Y + Dx * LineComp.Y - V0.Y) / LineVector.Y    ' this is the other parameter
                                        End If
                                        If Round(Vertex_A.Z + Dx * LineComp.Z, 7) <> Round(V0.Z + Dy * LineVector.Z, 7) Then Dy = -1
                                    End If
                                    ' Dy is rounded to 7 places before the range test, matching
                                    ' the rounding of Dx.
                                    Dy = Round(Dy, 7)
                                    If Dy > 0 AndAlso Dy < 1 Then                ' if dy is still between 0 and 1
                                        OverlapsList.Add("B" & AssociatedBody.ToString & "F" & FeatIndex.ToString & "E" & EdgeIndex.ToString)
                                        ListCount += 1
                                        Exit For
                                    End If
                                Else                    ' Calculate using x
                                    Dx = Round(Dx, 7)
                                    Dy = Round(Dy, 7)
                                    If x Then            ' if x is true, then it is solved for
                                        If Dx > 0 AndAlso Dx < 1 Then         ' if it is between 0 and 1, see in the distances comp to the line dist are the same
                                            If UseZ Then    ' solve for y and chaeck that  
                                                If LineVector.Y <> 0 Then
                                                    Dy = (Vertex_A.Y + Dx * LineComp.Y - V0.Y) / LineVector.Y
                                                    If Round(Vertex_A.Z + Dx * LineComp.Z, 7) <> Round(V0.Z + Dy * LineVector.Z, 7) Then Dy = -1
                                                Else
                                                    Dy = (Vertex_A.Z + Dx * LineComp.Z - V0.Z) / LineVector.Z
                                                    If Round(Vertex_A.Y + Dx * LineComp.Y, 7) <> Round(V0.Y + Dy * LineVector.Y, 7) Then Dy = -1
                                                End If
                                            ElseIf UseY Then
                                                If LineVector.X <> 0 Then
                                                    Dy = (Vertex_A.X + Dx * LineComp.X - V0.X) / LineVector.X
                                                    If Round(Vertex_A.Z + Dx * LineComp.Z, 7) <> Round(V0.Z + Dy * LineVector.Z, 7) Then Dy = -1
                                                Else
                                                    Dy = (Vertex_A.Z + Dx * LineComp.Z - V0.Z) / LineVector.Z
                                                    If Round(Vertex_A.X + Dx * LineComp.X, 7) <> Round(V0.X + Dy * LineVector.X, 7) Then Dy = -1
                                                End If
                                            ElseIf UseX Then
                                                If LineVector.X <> 0 Then
                                                    Dy = (Vertex_A.X + Dx * LineComp.X - V0.X) / LineVector.X
                                                    If Round(Vertex_A.Y + Dx * LineComp.Y, 7) <> Round(V0.Y + Dy * LineVector.Y, 7) Then Dy = -1
                                                Else
                                                    Dy = (Vertex_A.Y + Dx * LineComp.Y - V0.Y) / LineVector.Y
                                                    If Round(Vertex_A.X + Dx * LineComp.X, 7) <> Round(V0.X + Dy * LineVector.X, 7) Then Dy = -1
                                                End If
                                            End If
                                            If Dy > 0 AndAlso Dy < 1 Then           ' is Dy still between 0 and 1?
                                                OverlapsList.Add("B" & AssociatedBody.ToString & "F" & FeatIndex.ToString & "E" & EdgeIndex.ToString)
                                                ListCount += 1
                                                Exit For
                                            End If
                                        End If
                                    Else                    'y must be true solve for x
                                        ' Mirror of the x case: Dy is known, so Dx is solved from
                                        ' another coordinate and then checked.
                                        If Dy > 0 AndAlso Dy < 1 Then          ' if it is between 0 and 1, see in the distances comp to the line dist are the same
                                            If UseZ Then    ' solve for y and chaeck that  
                                                If LineComp.Y <> 0 Then
                                                    Dx = (V0.Y + Dy * LineVector.Y - Vertex_A.Y) / LineComp.Y
                                                    If Round(Vertex_A.Z + Dx * LineComp.Z, 7) <> Round(V0.Z + Dy * LineVector.Z, 7) Then Dx = -1
                                                Else
                                                    Dx = (V0.Z + Dy * LineVector.Z - Vertex_A.Z) / LineComp.Z
                                                    If Round(Vertex_A.Y + Dx * LineComp.Y, 7) <> Round(V0.Y + Dy * LineVector.Y, 7) Then Dx = -1
                                                End If
                                            ElseIf UseY Then
                                                If LineComp.X <> 0 Then
                                                    Dx = (V0.X + Dy * LineVector.X - Vertex_A.X) / LineComp.X
                                                    If Round(Vertex_A.Z + Dx * LineComp.Z, 7) <> Round(V0.Z + Dy * LineVector.Z, 7) Then Dx = -1
                                                Else
                                                    Dx = (V0.Z + Dy * LineVector.Z - Vertex_A.Z) / LineComp.Z
                                                    If Round(Vertex_A.X + Dx * LineComp.X, 7) <> Round(V0.X + Dy * LineVector.X, 7) Then Dx = -1
                                                End If
                                            ElseIf UseX Then
                                                If LineComp.X <> 0 Then
                                                    Dx = (V0.X + Dy * LineVector.X - Vertex_A.X) / LineComp.X
                                                    If Round(Vertex_A.Y + Dx * LineComp.Y, 7) <> Round(V0.Y + Dy * LineVector.Y, 7) Then Dx = -1
                                                Else
                                                    Dx = (V0.Y + Dy * LineVector.Y - Vertex_A.Y) / LineComp.Y
                                                    If Round(Vertex_A.X + Dx * LineComp.X, 7) <> Round(V0.X + Dy * LineVector.X, 7) Then Dx = -1
                                                End If
                                            End If
                                            If Dx > 0 AndAlso Dx < 1 Then           ' is Dx still between 0 and 1?
                                                OverlapsList.Add("B" & AssociatedBody.ToString & "F" & FeatIndex.ToString & "E" & EdgeIndex.ToString)
                                                ListCount += 1
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End With

            Next
        Next

        ' After this _statWindow is Nothing, so a second call reaches the Cancelled check with no
        ' window unless the reference is set again.
        _statWindow = Nothing
        ' create the array
        If OverlapsList IsNot Nothing Then
            ' An empty list gives a zero-length array.
            ReDim OverlapsSerial(OverlapsList.Count - 1)           ' create the Overlaps array
            OverlapsList.CopyTo(OverlapsSerial)			    ' copy the Overlaps to the array
        Else
            OverlapsSerial = Nothing
        End If
        Return OverlapsSerial

    End Function

    ''' <summary>
    ''' Returns True only when the values for all three triangle edges share a strict sign. Any
    ''' zero, such as a line touching an edge, gives False. For example, 1, 2 and 0.5 give True,
    ''' while 1 and −2 return False before the third value is computed.
    ''' </summary>
    Private Function TriangleLineIntersect(TriangleEdge1 As Pluecker, TriangleEdge2 As Pluecker, TriangleEdge3 As Pluecker, LineEdge As Pluecker) As Boolean
        Dim NN As Double
        Dim NT1 As Double
        Dim NT2 As Double
        NN = LineEdge.LinesIntersectValue(TriangleEdge1)
        NT1 = LineEdge.LinesIntersectValue(TriangleEdge2)

        If (NN > 0 AndAlso NT1 < 0) OrElse _
           (NN < 0 AndAlso NT1 > 0) Then Return False
        NT2 = LineEdge.LinesIntersectValue(TriangleEdge3)
        If (NN > 0 AndAlso NT1 > 0 AndAlso NT2 > 0) OrElse _
           (NN < 0 AndAlso NT1 < 0 AndAlso NT2 < 0) Then Return True

        Return False
    End Function
    Private Sub InflateSurface_ToolClosed(sender As Object, e As EventArgs)
        _childInflations = Nothing
        ' Selection-tool meshes are hidden once the tool closes.
        _ShowSelected = False
        SetCulture(AppCulture)
        RefreshDisplayData()
    End Sub

    Private Sub WindowTransform_Closed(sender As Object, e As System.EventArgs)
        _childTransforms = Nothing
        _ShowSelected = False
        SetCulture(AppCulture)
        RefreshDisplayData()
    End Sub

    Private Sub LoadLanguageXML()
        SetCulture(AppCulture)
        Dim Dialogist As New Microsoft.Win32.OpenFileDialog
        Dialogist.Filter = "Language Files(*.xml)|*.xml|All Files(*.*)|*.*"
        Dialogist.Multiselect = False
        Dialogist.Title = "Open Language File"
        Dialogist.CheckFileExists = True
        ' GetValueOrDefault turns a dismissed dialog (Nothing) into False.
        If Dialogist.ShowDialog.GetValueOrDefault Then

            Try
                ' The order matters. RenameFile and CopyFile without overwrite both throw when the
                ' target exists, so the old backup is deleted and the current file moved aside
                ' before the copy. "lang.xml" becomes "lang_OLD.xml"; the name is assumed to end
                ' in a four-character extension.
                If My.Computer.FileSystem.FileExists(AppPath & LangFileName) Then
                    If My.Computer.FileSystem.FileExists(AppPath & Mid(LangFileName, 1, Len(LangFileName) - 4) & "_OLD.xml") Then
                        My.Computer.FileSystem.DeleteFile(AppPath & Mid(LangFileName, 1, Len(LangFileName) - 4) & "_OLD.xml")
                    End If
                    ' RenameFile takes only the new file name, not a path, so the backup stays in
                    ' AppPath.
                    My.Computer.FileSystem.RenameFile(AppPath & LangFileName, Mid(LangFileName, 1, Len(LangFileName) - 4) & "_OLD.xml")
                End If
                My.Computer.FileSystem.CopyFile(Dialogist.FileName, AppPath & LangFileName)
                ' LANG is replaced only after a successful copy. If the copy fails, the previous
                ' data stays loaded and the old file remains only as the _OLD backup.
                LANG = New LanguageData(AppPath & LangFileName)
                MsgBox(LANG.Translate("Done"))
            Catch ex As Exception
                MsgBox(LANG.Translate("Error", ": ") + ex.Message)
            End Try
        End If

    End Sub

    Private Sub ImportLanguageTXT()
        SetCulture(AppCulture)
        Try
            ' Errors while reading are shown to the user, and LANG keeps its current object.
            LANG.ReadFromFile()
        Catch ex As Exception
            MsgBox(LANG.Translate("Error", ": ") + ex.Message)
        End Try
    End Sub

End Class

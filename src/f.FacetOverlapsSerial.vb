' Finds edges that pierce or overlap facets of their own body and returns one string per flagged
' facet–edge pair, written as B<body>F<facet>E<edge>. Overlaps_SER first builds per-facet data for
' each body: two edge vectors from a base vertex, their dot products, the plane constant, a vertex
' triple and a bounding sphere. It then walks every edge and tests it against the facets of the
' body it belongs to. A sphere test rejects distant facets. An edge crossing the facet plane gets
' a line–plane and barycentric test, while an edge exactly parallel to the plane is compared with
' each facet edge for collinear overlap or crossing. Progress goes to a windowStat, also exposed
' through _statWindow, and its cancel flag ends the edge walk early.
Option Compare Text
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class f
    Inherits Window

    ''' <summary>
    ''' Set to the progress window when Overlaps_SER starts and reset to Nothing before it returns;
    ''' being Public Shared, it lets code outside this instance reach the running window.
    ''' </summary>
    Public Shared _statWindow As windowStat

    ''' <summary>
    ''' Each facet–edge pair appears at most once. Each edge is visited once and each facet of its
    ''' body once, and every path that records an entry then moves on to the next facet. No flagged
    ''' pair yields a zero-length array, and a cancel during the edge walk returns the entries found
    ''' so far.
    ''' </summary>
    Private Function Overlaps_SER() As String()
        ' Filled by updateProgress from the progress window; once True, it ends the current facet
        ' loop of the build phase or the edge loop of the check phase.
        Dim stopProgressUpdate As Boolean = False
#Region "Declarations"
        Dim i, f, f0, F1, B1, EdgeID, V1, V2 As Integer
        Dim dist, tP As Double
        Dim vectorEdge As Media.Media3D.Vector3D
        Dim pointStart, point, pStop As Media.Media3D.Point3D
        Dim mag As Double
        Dim fVectors() As UVComponents
        Dim spheres() As SphereRep
        ' V123 is reused for every facet while building and later points at stored triples; Ints1
        ' holds the facet indices associated with the edge under test.
        Dim V123(2), Ints1() As Integer
        Dim FacetEdges(2) As Integer
        Dim f0Vector, Facet As FeatureGeom
        Dim P1, P0, P2 As Media.Media3D.Point3D
        Dim u, v As Media.Media3D.Vector3D
        Dim X As Double
        Dim sum, Den As Double
        Dim f1Vector As Double
        ' opCount is not reset between the two phases, so progress updates fall on every 100th
        ' facet or edge counted together.
        Dim TotalOps, opCount As Integer
        Dim Overlaps As New List(Of String)
        Dim Overlap_Count As Integer = 0
        Dim magHyp, magS, magS1 As Double
        Dim Uo, Vo As Double
        Dim statWindow As windowStat
#End Region

#Region "Compute Total Operation Count"
        ' Runs before any facet or edge data below is read.
        AssociateEdges()
        statWindow = New windowStat(LANG, CBool(Me.Opacity))
        _statWindow = statWindow
        ' Each call advances the progress bar and reads its cancel flag into stopProgressUpdate.
        Dim updateProgress As New Action(Sub() statWindow.IncrementValue(stopProgressUpdate))
        ' One unit for every facet of every body plus one for every edge, matching the items the
        ' two phases visit.
        TotalOps = 0
        For B1 = 0 To Bodies.Length - 1
            TotalOps += Bodies(B1).Feature.Length
        Next
        TotalOps += Edges.Length
#End Region

#Region "Initialize progress indicator"
        ' With no command-line object, the window is shown as a child of this form; otherwise it
        ' is only reset and handed _CLcmd. Cancel stays disabled while the per-facet data is
        ' built.
        If _CLcmd Is Nothing Then
            statWindow.Owner = Me
            statWindow.progressStatus.Maximum = 101
            statWindow.ResetValue()
            statWindow.CancelButtonIsEnabled = False
            statWindow.WindowTitle = "Pierced Facets checking"
            statWindow.Show()
        Else
            statWindow.ResetValue()
            statWindow.CommandLineInterface = _CLcmd
        End If

#End Region

        ' Times both phases; the elapsed milliseconds are read into AccessTime after the edge
        ' walk.
        Dim s1 As New Stopwatch
        s1.Start()

#Region "Build arrays of face normals and the other geoemtric parameters needed to evaluate the intersection of a line and a plane"
        ' Both arrays are indexed by body and then by facet, like Bodies(B1).Feature(f0), so the
        ' check phase finds precomputed data with the same two indices.
        ReDim fVectors(Bodies.Length - 1)
        ReDim spheres(Bodies.Length - 1)
        For B1 = 0 To Bodies.Length - 1
            ' ReDim takes an upper bound, so f is the last facet index and each array gets exactly
            ' one slot per facet; a body with no facets gives f = -1 and empty arrays.
            f = Bodies(B1).Feature.Length - 1
            fVectors(B1) = New UVComponents()
            With fVectors(B1)
                ReDim .U(f)
                ReDim .UdotU(f)
                ReDim .UdotV(f)
                ReDim .UV2_UUVV(f)
                ReDim .V(f)
                ReDim .VdotV(f)
                ReDim .V0(f)
                ReDim ._D(f)
                ReDim .Verts(f)
            End With

            spheres(B1) = New SphereRep()
            With spheres(B1)
                ReDim .Center(f)
                ReDim .Radius(f)
            End With

            For f0 = 0 To Bodies(B1).Feature.Length - 1
                f0Vector = Bodies(B1).Feature(f0)
                ' EdgeFlip(0) picks which end of edge 0 is the base vertex P0, and u runs from P0
                ' to the other end. Example: edge 0 from vertex 4 to vertex 9 with EdgeFlip(0)
                ' True gives P0 at vertex 4 and u = location(9) − location(4).
                If f0Vector.EdgeFlip(0) = True Then
                    V123(0) = Edges(f0Vector.Edge(0)).P(0)
                    P0 = Vertices(V123(0)).Location
                    u = Media.Media3D.Point3D.Subtract(Vertices(Edges(f0Vector.Edge(0)).P(1)).Location, P0)
                Else
                    V123(0) = Edges(f0Vector.Edge(0)).P(1)
                    P0 = Vertices(V123(0)).Location
                    u = Media.Media3D.Point3D.Subtract(Vertices(Edges(f0Vector.Edge(0)).P(0)).Location, P0)
                End If
                ' v also starts at P0 and ends at the end of edge 1 chosen by EdgeFlip(2), so u
                ' and v are two edge vectors sharing one base point.
                If f0Vector.EdgeFlip(2) = True Then
                    v = Media.Media3D.Point3D.Subtract(Vertices(Edges(f0Vector.Edge(1)).P(0)).Location, P0)
                Else
                    v = Media.Media3D.Point3D.Subtract(Vertices(Edges(f0Vector.Edge(1)).P(1)).Location, P0)
                End If

                ' The stored triple is the base vertex plus both ends of edge 1; the check phase
                ' uses it to skip facets that share a vertex with the tested edge.
                V123(1) = Edges(f0Vector.Edge(1)).P(0)
                V123(2) = Edges(f0Vector.Edge(1)).P(1)
                ' X is the plane constant: any point p on the facet plane satisfies Normal·p = X,
                ' and it is kept as _D.
                X = f0Vector.Normal.X * P0.X + f0Vector.Normal.Y * P0.Y + f0Vector.Normal.Z * P0.Z

                spheres(B1).Center(f0) = Bodies(B1).Feature(f0).Centroid
                Dim Sp1 As Media.Media3D.Vector3D
                ' The radius is the largest distance from the centroid to the ends of edges 0 and
                ' 1. It stands for the facet's size in the sphere test.
                Sp1 = Media.Media3D.Point3D.Subtract(Vertices(Edges(f0Vector.Edge(0)).P(0)).Location, spheres(B1).Center(f0))
                mag = Sp1.Length
                mag = Math.Max(mag, Media.Media3D.Point3D.Subtract(Vertices(Edges(f0Vector.Edge(0)).P(1)).Location, spheres(B1).Center(f0)).Length)
                mag = Math.Max(mag, Media.Media3D.Point3D.Subtract(Vertices(Edges(f0Vector.Edge(1)).P(0)).Location, spheres(B1).Center(f0)).Length)
                mag = Math.Max(mag, Media.Media3D.Point3D.Subtract(Vertices(Edges(f0Vector.Edge(1)).P(1)).Location, spheres(B1).Center(f0)).Length)
                spheres(B1).Radius(f0) = mag
                f0Vector = Nothing
                With fVectors(B1)
                    .U(f0) = u
                    .V(f0) = v
                    .V0(f0) = P0
                    .UdotU(f0) = Media.Media3D.Vector3D.DotProduct(u, u)
                    .VdotV(f0) = Media.Media3D.Vector3D.DotProduct(v, v)
                    .UdotV(f0) = Media.Media3D.Vector3D.DotProduct(u, v)
                    ' UV2_UUVV is the shared denominator (u·v)² − (u·u)(v·v) of the barycentric
                    ' solve. It is negative when u and v are not parallel and zero when they are.
                    ' Example: u = (1,0,0), v = (0,1,0) gives 0 − 1·1 = −1.
                    .UV2_UUVV(f0) = Math.Pow(.UdotV(f0), 2) - .UdotU(f0) * .VdotV(f0)
                    ._D(f0) = X
                    .Verts(f0) = New ArrayOfArrays
                    ' Clone gives each facet its own triple; storing V123 itself would make every
                    ' facet share the one array that the next facet overwrites.
                    .Verts(f0).Ints = CType(V123.Clone, Integer())
                End With

                ' On every 100th item the update is dispatched; Invoke waits until it has run, so
                ' the cancel flag checked just after is current.
                opCount += 1
                If opCount Mod 100 = 0 Then
                    Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, updateProgress)
                End If

                If stopProgressUpdate = True Then
                    Exit For
                End If
            Next
        Next
#End Region

#Region "Perform interference checks"
        statWindow.CancelButtonIsEnabled = True
        ' Each edge is tested only against facets of its own AssocBody. Edges whose body index is
        ' out of range, whose UseEdge is False, or whose body is not displayed as FULL are
        ' skipped.
        For EdgeID = 0 To Edges.Length - 1

#Region "Update Progress Indicator"
            opCount += 1
            If opCount Mod 100 = 0 Then
                Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, updateProgress)
            End If
#End Region
            If stopProgressUpdate = True Then
                Exit For
            End If
            ' Ints1(1) is read below, so a shorter list is padded with -1.
            ' Only its first two facets are excluded from the check.
            Ints1 = Edges(EdgeID).AssocFeats.ToArray

            ' -1 can never equal F1, which starts at 0, so padding excludes no facet.
            If Ints1 Is Nothing OrElse Ints1.Length = 0 Then
                Ints1 = {-1, -1} 'This will ensure that edges with no associated facets can still get checked.
            ElseIf Ints1.Length = 1 Then
                Ints1 = {Ints1(0), -1}
            End If
            B1 = Edges(EdgeID).AssocBody
            If B1 < Bodies.Length Then
                If Edges(EdgeID).UseEdge = True Then
                    If BodiesDisplay IsNot Nothing Then
                        ' Option Compare Text makes this comparison case-insensitive, so "full" or
                        ' "Full" also pass.
                        If BodiesDisplay(B1).Representation = "FULL" Then
                            V1 = Edges(EdgeID).P(0)
                            V2 = Edges(EdgeID).P(1)
                            P1 = Vertices(V1).Location
                            P2 = Vertices(V2).Location
                            ' The edge is wrapped in its own sphere, centred at its midpoint with
                            ' radius mag, half its length.
                            pointStart = New Media.Media3D.Point3D((P1.X + P2.X) / 2, (P1.Y + P2.Y) / 2, (P1.Z + P2.Z) / 2)
                            vectorEdge = Media.Media3D.Point3D.Subtract(P2, P1)
                            mag = vectorEdge.Length / 2
                            For F1 = 0 To Bodies(B1).Feature.Length - 1
                                Dim Sc As Media.Media3D.Vector3D
                                ' If the centres are farther apart than the two radii added, the
                                ' edge cannot reach the facet and the facet is skipped. Example:
                                ' facet radius 2, half-length 1 and centres 3.5 apart gives 3.5 >
                                ' 3, so it is skipped.
                                Sc = Media.Media3D.Point3D.Subtract(pointStart, spheres(B1).Center(F1))
                                If Sc.Length <= (spheres(B1).Radius(F1) + mag) Then 'FirstCheck 
                                    'First check if the edge is on the same plane as the face.
                                    'To decide on the same plane and # of intersections we need to check the angle between two faces first.

                                    If Ints1(0) <> F1 AndAlso Ints1(1) <> F1 Then 'The edge is not connected to the facet.

#Region "Finite Edge checks PLANAR/NONPLANAR"
                                        ' f1Vector is Normal·edge. Exactly zero means the edge is
                                        ' parallel to the facet plane and goes to the Else branch;
                                        ' any other value goes to the line–plane test.
                                        f1Vector = Media.Media3D.Vector3D.DotProduct(Bodies(B1).Feature(F1).Normal, vectorEdge)
                                        If f1Vector <> 0 Then
                                            ' dist puts P1 + dist·edge on the plane: dist =
                                            ' Normal·(V0 − P1) / Normal·edge, with tP holding the
                                            ' numerator. Example: normal (0,0,1), V0.z = 0, P1.z =
                                            ' −1, P2.z = 3 gives 1/4 = 0.25, a crossing a quarter
                                            ' of the way along. The strict range test drops
                                            ' crossings at either end of the edge.
                                            tP = Media.Media3D.Vector3D.DotProduct(Bodies(B1).Feature(F1).Normal, Media.Media3D.Point3D.Subtract(fVectors(B1).V0(F1), P1))
                                            dist = tP / f1Vector
                                            'Line intersect with plane
                                            If dist < 1 AndAlso dist > 0 Then 'Check that the edge is near the face 
                                                'Check to see if the edge insersects the face at the vertex 
                                                With fVectors(B1)
                                                    V123 = .Verts(F1).Ints

                                                    ' A facet holding either end vertex of the edge is
                                                    ' skipped, so an edge meeting a facet at a shared
                                                    ' corner is not reported.
                                                    If V123(0) = V1 OrElse V123(1) = V1 OrElse V123(2) = V1 OrElse V123(0) = V2 OrElse V123(1) = V2 OrElse V123(2) = V2 Then
                                                        Continue For
                                                    End If

                                                    ' point is the crossing on the plane; vecPoint =
                                                    ' point − V0 is then written as Uo·u + Vo·v by
                                                    ' solving the 2×2 system got from dotting it with u
                                                    ' and with v.
                                                    point = New Media.Media3D.Point3D(P1.X + dist * vectorEdge.X, P1.Y + dist * vectorEdge.Y, P1.Z + dist * vectorEdge.Z)
                                                    Dim vecPoint As Media.Media3D.Vector3D = Media.Media3D.Point3D.Subtract(point, .V0(F1))
                                                    magHyp = Media.Media3D.Vector3D.DotProduct(vecPoint, .U(F1))
                                                    magS = Media.Media3D.Vector3D.DotProduct(vecPoint, .V(F1))
                                                    ' Uo and Vo are the weights along u and v. The
                                                    ' crossing lies inside the triangle only when both
                                                    ' are strictly between 0 and 1 and their sum is
                                                    ' below 1, so a crossing exactly on a facet edge is
                                                    ' not counted. Example: u = (1,0,0), v = (0,1,0),
                                                    ' vecPoint = (0.25,0.25,0) gives magHyp = magS =
                                                    ' 0.25, Uo = (0 − 0.25)/−1 = 0.25, Vo = 0.25 and a
                                                    ' sum of 0.5, so it is recorded. A zero UV2_UUVV
                                                    ' gives infinity or NaN in Double division, which
                                                    ' fails these tests.
                                                    Uo = (.UdotV(F1) * magS - .VdotV(F1) * magHyp) / .UV2_UUVV(F1)
                                                    If Uo > 0 AndAlso Uo < 1 Then
                                                        Vo = (.UdotV(F1) * magHyp - .UdotU(F1) * magS) / .UV2_UUVV(F1)
                                                        If Vo > 0 AndAlso Vo < 1 AndAlso (Uo + Vo) < 1 Then
                                                            Overlap_Count += 1
                                                            Overlaps.Add("B" & B1.ToString & "F" & F1.ToString & "E" & EdgeID.ToString)
                                                        End If
                                                    End If
                                                End With
                                            End If
                                        Else
                                            'vectors are perpendicular
                                            Facet = Bodies(B1).Feature(F1)
                                            ' An edge parallel to the plane is skipped when it is
                                            ' one of the facet's own edges or shares a vertex with
                                            ' the facet.
                                            FacetEdges = Facet.Edge
                                            If FacetEdges(0) = EdgeID OrElse FacetEdges(1) = EdgeID OrElse FacetEdges(2) = EdgeID Then
                                                Continue For
                                            End If
#Region "Retrieve Face Vertices"
                                            V123 = fVectors(B1).Verts(F1).Ints
#End Region
                                            If V123(0) = V1 OrElse V123(1) = V1 OrElse V123(2) = V1 OrElse V123(0) = V2 OrElse V123(1) = V2 OrElse V123(2) = V2 Then
                                                Continue For
                                            End If
                                            Dim LengthOfEdge As Double
                                            LengthOfEdge = vectorEdge.Length
                                            'Check that the edge is perpendicular to the face normal vector - can simplify by checking the edges of the facet to find a parallel
                                            For I = 0 To Facet.Edge.Length - 1
                                                P0 = Vertices(Edges(Facet.Edge(I)).P(0)).Location
                                                u = Media.Media3D.Point3D.Subtract(Vertices(Edges(Facet.Edge(I)).P(1)).Location, P0)
                                                ' magS1 scales u to a unit vector for the direction
                                                ' match; a zero-length facet edge gives NaN
                                                ' components, which match no direction.
                                                magS1 = u.Length
                                                ' Directions are compared as unit vectors rounded to
                                                ' 7 decimals. Edges pointing the same or the opposite
                                                ' way match; other directions go to the crossing
                                                ' test below.
                                                If (Math.Round(u.X / magS1, 7) = Math.Round(vectorEdge.X / LengthOfEdge, 7) AndAlso Math.Round(u.Y / magS1, 7) = Math.Round(vectorEdge.Y / LengthOfEdge, 7) AndAlso Math.Round(u.Z / magS1, 7) = Math.Round(vectorEdge.Z / LengthOfEdge, 7)) OrElse (Math.Round(-u.X / magS1, 7) = Math.Round(vectorEdge.X / LengthOfEdge, 7) AndAlso Math.Round(-u.Y / magS1, 7) = Math.Round(vectorEdge.Y / LengthOfEdge, 7) AndAlso Math.Round(-u.Z / magS1, 7) = Math.Round(vectorEdge.Z / LengthOfEdge, 7)) Then

                                                    ' For a facet edge on the same line direction, dist
                                                    ' and tP are the positions of its start P0 and end
                                                    ' pStop along the tested edge, 0 at P1 and 1 at P2.
                                                    ' They are taken from the first axis where the edge
                                                    ' has a nonzero component. Each point must also fit
                                                    ' the line in the other coordinates after rounding
                                                    ' to 7 decimals; otherwise the facet edge lies on a
                                                    ' parallel line and is skipped.
                                                    pStop = Vertices(Edges(Facet.Edge(I)).P(1)).Location
                                                    If vectorEdge.X <> 0 Then
                                                        dist = Math.Round((P0.X - P1.X) / vectorEdge.X, 7)
                                                        If Math.Round(P1.Y + dist * vectorEdge.Y, 7) <> Math.Round(P0.Y, 7) OrElse Math.Round(P1.Z + dist * vectorEdge.Z, 7) <> Math.Round(P0.Z, 7) Then
                                                            Continue For
                                                        End If
                                                        tP = Math.Round((pStop.X - P1.X) / vectorEdge.X, 7)
                                                        If Math.Round(P1.Y + tP * vectorEdge.Y, 7) <> Math.Round(pStop.Y, 7) Then
                                                            Continue For
                                                        End If
                                                        If Math.Round(P1.Z + tP * vectorEdge.Z, 7) = Math.Round(pStop.Z, 7) Then
                                                            GoTo VertOnEdge
                                                        Else
                                                            Continue For
                                                        End If
                                                    ElseIf vectorEdge.Y <> 0 Then
                                                        dist = Math.Round((P0.Y - P1.Y) / vectorEdge.Y, 7)
                                                        If Math.Round(P1.X + dist * vectorEdge.X, 7) <> Math.Round(P0.X, 7) OrElse Math.Round(P1.Z + dist * vectorEdge.Z, 7) <> Math.Round(P0.Z, 7) Then
                                                            Continue For
                                                        End If
                                                        tP = Math.Round((pStop.Y - P1.Y) / vectorEdge.Y, 7)
                                                        If Math.Round(P1.X + tP * vectorEdge.X, 7) <> Math.Round(pStop.X, 7) Then
                                                            Continue For
                                                        End If
                                                        If Math.Round(P1.Z + tP * vectorEdge.Z, 7) = Math.Round(pStop.Z, 7) Then
                                                            GoTo VertOnEdge
                                                        Else
                                                            Continue For
                                                        End If
                                                    Else
                                                        dist = Math.Round((P0.Z - P1.Z) / vectorEdge.Z, 7)
                                                        If Math.Round(P1.X + dist * vectorEdge.X, 7) <> Math.Round(P0.X, 7) OrElse Math.Round(P1.Y + dist * vectorEdge.Y, 7) <> Math.Round(P0.Y, 7) Then
                                                            Continue For
                                                        End If
                                                        tP = Math.Round((pStop.Z - P1.Z) / vectorEdge.Z, 7)
                                                        If Math.Round(P1.X + tP * vectorEdge.X, 7) <> Math.Round(pStop.X, 7) OrElse Math.Round(P1.Y + tP * vectorEdge.Y, 7) <> Math.Round(pStop.Y, 7) Then
                                                            Continue For
                                                        End If
' The pair is flagged when either end of the facet edge lies strictly inside the tested edge.
' Example: edge (0,0,0)–(2,0,0) and facet edge (1,0,0)–(3,0,0) give dist 0.5 and tP 1.5, so it is
' recorded; a facet edge starting exactly at (2,0,0) gives dist 1 and is not. Exit For leaves the
' facet-edge loop.
VertOnEdge:
                                                        If (dist > 0 AndAlso dist < 1) OrElse (tP > 0 AndAlso tP < 1) Then
                                                            Overlap_Count += 1
                                                            Overlaps.Add("B" & B1.ToString & "F" & F1.ToString & "E" & EdgeID.ToString)
                                                            Exit For 'This only needs to be done once
                                                        End If
                                                        ' An unflagged collinear facet edge moves on to the
                                                        ' next facet edge without reaching the crossing
                                                        ' test.
                                                        Continue For
                                                    End If
                                                End If

                                                ' Every path in the matching block above ends
                                                ' in GoTo, Continue For or Exit For. The code from
                                                ' here runs only for facet edges whose direction did
                                                ' not match.
                                                Dim FacetParamSet As Boolean = False
                                                Dim EdgeParamSet As Boolean = False
                                                Dim ByX As Boolean = False
                                                Dim ByY As Boolean = False
                                                Dim ByZ As Boolean = False
                                                ' A crossing must satisfy P0 + tP·u = P1 +
                                                ' dist·edge. When the edge has no X component but
                                                ' the facet edge has one, the crossing's X equals
                                                ' P1.X, so tP follows from X alone; Y and then Z are
                                                ' tried the same way. ByX, ByY and ByZ record the
                                                ' axis used, so the other two supply the remaining
                                                ' parameter.
                                                If vectorEdge.X = 0 Then
                                                    If u.X <> 0 Then
                                                        tP = (P1.X - P0.X) / u.X
                                                        FacetParamSet = True
                                                        ByX = True
                                                    Else
                                                        FacetParamSet = False
                                                    End If
                                                End If
                                                If Not FacetParamSet AndAlso vectorEdge.Y = 0 Then
                                                    If u.Y <> 0 Then
                                                        tP = (P1.Y - P0.Y) / u.Y
                                                        FacetParamSet = True
                                                        ByY = True
                                                    Else
                                                        FacetParamSet = False
                                                    End If
                                                End If
                                                If Not FacetParamSet AndAlso vectorEdge.Z = 0 Then
                                                    If u.Z <> 0 Then
                                                        tP = (P1.Z - P0.Z) / u.Z
                                                        FacetParamSet = True
                                                        ByZ = True
                                                    Else
                                                        FacetParamSet = False
                                                    End If
                                                End If
                                                ' Failing that, an axis where the facet edge has no
                                                ' component but the tested edge has one gives dist,
                                                ' the position along the tested edge, directly.
                                                If Not FacetParamSet Then
                                                    If u.X = 0 Then
                                                        If vectorEdge.X <> 0 Then
                                                            dist = (P0.X - P1.X) / vectorEdge.X
                                                            EdgeParamSet = True
                                                            ByX = True
                                                        Else
                                                            EdgeParamSet = False
                                                        End If
                                                    End If
                                                    If Not EdgeParamSet AndAlso u.Y = 0 Then
                                                        If vectorEdge.Y <> 0 Then
                                                            dist = (P0.Y - P1.Y) / vectorEdge.Y
                                                            EdgeParamSet = True
                                                            ByY = True
                                                        Else
                                                            EdgeParamSet = False
                                                        End If
                                                    End If
                                                    If Not EdgeParamSet AndAlso u.Z = 0 Then
                                                        If vectorEdge.Z <> 0 Then
                                                            dist = (P0.Z - P1.Z) / vectorEdge.Z
                                                            EdgeParamSet = True
                                                            ByZ = True
                                                        Else
                                                            EdgeParamSet = False
                                                        End If
                                                    End If
                                                End If
                                                ' With no such axis, tP comes from eliminating dist
                                                ' between the X and Y rows: tP = (P1.X − P0.X +
                                                ' (P0.Y − P1.Y)·ex/ey) / (u.X − ex·u.Y/ey). If that
                                                ' denominator or ey is zero, the X and Z rows are
                                                ' used, then the Y and Z rows; a zero denominator
                                                ' there skips this facet edge. Double division by
                                                ' zero gives infinity or NaN instead of throwing, so
                                                ' each try is computed before its guard.
                                                If Not EdgeParamSet AndAlso Not FacetParamSet Then
                                                    ' -1 marks no crossing. It stays when tP falls
                                                    ' outside (0,1) or the third coordinate disagrees
                                                    ' after rounding, and the range test below then
                                                    ' rejects it.
                                                    dist = -1
                                                    ' Example: P1 = (0,0,0), edge (2,2,1), P0 = (2,0,0),
                                                    ' u = (−2,2,1) gives sum = −2, Den = −2 − 2·2/2 =
                                                    ' −4, tP = 0.5 and dist = (0 + 1 − 0)/2 = 0.5. Z
                                                    ' agrees at 0.5 on both lines, so the pair is
                                                    ' recorded.
                                                    sum = P1.X - P0.X + (P0.Y - P1.Y) * vectorEdge.X / vectorEdge.Y
                                                    Den = u.X - vectorEdge.X * u.Y / vectorEdge.Y
                                                    If Den = 0 OrElse vectorEdge.Y = 0 Then
                                                        sum = P1.X - P0.X + (P0.Z - P1.Z) * vectorEdge.X / vectorEdge.Z
                                                        Den = u.X - vectorEdge.X * u.Z / vectorEdge.Z
                                                        If Den = 0 OrElse vectorEdge.Z = 0 Then
                                                            sum = P1.Y - P0.Y + (P0.Z - P1.Z) * vectorEdge.Y / vectorEdge.Z
                                                            Den = u.Y - vectorEdge.Y * u.Z / vectorEdge.Z
                                                            If Den = 0 Then
                                                                Continue For
                                                            End If
                                                            tP = Math.Round(sum / Den, 7)
                                                            If tP > 0 AndAlso tP < 1 Then
                                                                dist = (P0.Z + tP * u.Z - P1.Z) / vectorEdge.Z
                                                            End If
                                                            If Math.Round(P0.X + tP * u.X, 7) <> Math.Round(P1.X + dist * vectorEdge.X, 7) Then
                                                                dist = -1
                                                            End If
                                                        Else
                                                            tP = Math.Round(sum / Den, 7)
                                                            If tP > 0 AndAlso tP < 1 Then
                                                                dist = (P0.Z + tP * u.Z - P1.Z) / vectorEdge.Z
                                                            End If
                                                            If Math.Round(P0.Y + tP * u.Y, 7) <> Math.Round(P1.Y + dist * vectorEdge.Y, 7) Then
                                                                dist = -1
                                                            End If
                                                        End If
                                                    Else
                                                        tP = Math.Round(sum / Den, 7)
                                                        If tP > 0 AndAlso tP < 1 Then
                                                            dist = (P0.Y + tP * u.Y - P1.Y) / vectorEdge.Y
                                                        End If
                                                        If Math.Round(P0.Z + tP * u.Z, 7) <> Math.Round(P1.Z + dist * vectorEdge.Z, 7) Then
                                                            dist = -1
                                                        End If
                                                    End If
                                                    dist = Math.Round(dist, 7)
                                                    If Not (dist > 0 AndAlso dist < 1) Then
                                                        Continue For
                                                    End If
                                                    Overlaps.Add("B" & B1.ToString & "F" & F1.ToString & "E" & EdgeID.ToString)
                                                    Overlap_Count += 1
                                                    Exit For
                                                End If
                                                ' Both parameters are rounded to 7 decimals before
                                                ' the range tests, so a value within rounding of 0
                                                ' or 1 counts as an end and is not flagged.
                                                tP = Math.Round(tP, 7)
                                                dist = Math.Round(dist, 7)
                                                ' tP came from one axis and must lie strictly inside
                                                ' the facet edge. dist is then solved from another
                                                ' axis where the edge is nonzero, and the third
                                                ' coordinate must agree exactly, or dist becomes -1.
                                                If FacetParamSet Then
                                                    If Not (tP > 0 AndAlso tP < 1) Then
                                                        Continue For
                                                    End If
                                                    If ByX Then
                                                        If vectorEdge.Y <> 0 Then
                                                            dist = (P0.Y + tP * u.Y - P1.Y) / vectorEdge.Y
                                                            If P0.Z + tP * u.Z <> P1.Z + dist * vectorEdge.Z Then
                                                                dist = -1
                                                            End If
                                                        Else
                                                            dist = (P0.Z + tP * u.Z - P1.Z) / vectorEdge.Z
                                                            If P0.Y + tP * u.Y <> P1.Y + dist * vectorEdge.Y Then
                                                                dist = -1
                                                            End If
                                                        End If
                                                    ElseIf ByY Then
                                                        If vectorEdge.X <> 0 Then
                                                            dist = (P0.X + tP * u.X - P1.X) / vectorEdge.X
                                                            If P0.Z + tP * u.Z <> P1.Z + dist * vectorEdge.Z Then
                                                                dist = -1
                                                            End If
                                                        Else
                                                            dist = (P0.Z + tP * u.Z - P1.Z) / vectorEdge.Z
                                                            If P0.X + tP * u.X <> P1.X + dist * vectorEdge.X Then
                                                                dist = -1
                                                            End If
                                                        End If
                                                    ElseIf ByZ Then
                                                        If vectorEdge.X <> 0 Then
                                                            dist = (P0.X + tP * u.X - P1.X) / vectorEdge.X
                                                            If P0.Y + tP * u.Y <> P1.Y + dist * vectorEdge.Y Then
                                                                dist = -1
                                                            End If
                                                        Else
                                                            dist = (P0.Y + tP * u.Y - P1.Y) / vectorEdge.Y
                                                            If P0.X + tP * u.X <> P1.X + dist * vectorEdge.X Then
                                                                dist = -1
                                                            End If
                                                        End If
                                                    End If
                                                    If Not (dist > 0 AndAlso dist < 1) Then
                                                        Continue For
                                                    End If
                                                    Overlaps.Add("B" & B1.ToString & "F" & F1.ToString & "E" & EdgeID.ToString)
                                                    Overlap_Count += 1
                                                    Exit For
                                                End If
                                                ' Only the EdgeParamSet case reaches here, because
                                                ' every path of the two blocks above ends in
                                                ' Continue For or Exit For. dist must lie strictly
                                                ' inside the edge; tP is then solved from another
                                                ' axis where the facet edge is nonzero and checked
                                                ' on the third, with -1 marking a mismatch.
                                                If dist > 0 AndAlso dist < 1 Then
                                                    If ByX Then
                                                        If u.Y <> 0 Then
                                                            tP = (P1.Y + dist * vectorEdge.Y - P0.Y) / u.Y
                                                            If P0.Z + tP * u.Z <> P1.Z + dist * vectorEdge.Z Then
                                                                tP = -1
                                                            End If
                                                        Else
                                                            tP = (P1.Z + dist * vectorEdge.Z - P0.Z) / u.Z
                                                            If P0.Y + tP * u.Y <> P1.Y + dist * vectorEdge.Y Then
                                                                tP = -1
                                                            End If
                                                        End If
                                                    ElseIf ByY Then
                                                        If u.X <> 0 Then
                                                            tP = (P1.X + dist * vectorEdge.X - P0.X) / u.X
                                                            If P0.Z + tP * u.Z <> P1.Z + dist * vectorEdge.Z Then
                                                                tP = -1
                                                            End If
                                                        Else
                                                            tP = (P1.Z + dist * vectorEdge.Z - P0.Z) / u.Z
                                                            If P0.X + tP * u.X <> P1.X + dist * vectorEdge.X Then
                                                                tP = -1
                                                            End If
                                                        End If
                                                    ElseIf ByZ Then
                                                        If u.X <> 0 Then
                                                            tP = (P1.X + dist * vectorEdge.X - P0.X) / u.X
                                                            If P0.Y + tP * u.Y <> P1.Y + dist * vectorEdge.Y Then
                                                                tP = -1
                                                            End If
                                                        Else
                                                            tP = (P1.Y + dist * vectorEdge.Y - P0.Y) / u.Y
                                                            If P0.X + tP * u.X <> P1.X + dist * vectorEdge.X Then
                                                                tP = -1
                                                            End If
                                                        End If
                                                    End If
                                                    If tP > 0 AndAlso tP < 1 Then
                                                        Overlaps.Add("B" & B1.ToString & "F" & F1.ToString & "E" & EdgeID.ToString)
                                                        Overlap_Count += 1
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                        End If
#End Region
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If

        Next
#End Region
        s1.Stop()
        Dim AccessTime As Double = s1.ElapsedMilliseconds
        ' After a normal finish or a cancel, the per-facet data is dropped, and the progress
        ' window is closed and cleared from _statWindow.
        fVectors = Nothing

        statWindow.Close()
        statWindow = Nothing
        _statWindow = Nothing

        ' O is declared with upper bound Count − 1, so an empty list gives a zero-length array
        ' rather than Nothing.
        Dim O(Overlaps.Count - 1) As String
        Overlaps.CopyTo(O)
        Return O
    End Function


End Class

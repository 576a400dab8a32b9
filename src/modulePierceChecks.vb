Imports System.Windows.Media.Media3D

Module modulePierceChecks

    ''' <summary>
    ''' Space is cut into a regular grid of bins, and a bin's index is w * _divs(0) * _divs(1) + v *
    ''' _divs(0) + u. CreateBins and FindBinBasedOnCoords both rely on this layout, so they must
    ''' change together.
    ''' </summary>
    Public Class IntersectionCheck

        Private _bodies() As BodyGeom
        Private _vertices() As Vertex
        Private _edges() As EdgeGeom
        Private _BoxMax As Point3D
        Private _BoxMin As Point3D
        ''' <summary>
        ''' Holds the X, Y and Z division counts. The constructor forces each one to be at least 1.
        ''' </summary>
        Private _divs() As Integer
        ''' <summary>
        ''' Cached stride of one W layer, in bins. For divisions 4, 3, 2 it is 12.
        ''' </summary>
        Private _div0div1 As Integer
        ''' <summary>
        ''' Bin edge length along each axis. For example, a box from X = 0 to X = 10 with 4
        ''' divisions gives dx = 2.5.
        ''' </summary>
        Private dx As Double
        Private dy As Double
        Private dz As Double

        ''' <summary>
        ''' FeatureIncluded and BodyIncluded are parallel arrays filled up to NumberOfItems. Slots
        ''' past that count are spare capacity and hold no data.
        ''' </summary>
        Private Structure Bin
            Dim CornerMin As Point3D        'Minimum and maximum XYZ coordinates of the bin
            Dim CornerMax As Point3D

            Dim FeatureIncluded() As Integer    'Lists of features (i.e. triangles) and their bodies
            Dim BodyIncluded() As Integer       '   that are included in the bin
            Dim NumberOfItems As Integer        'Number of items in the bin
        End Structure

        Private _Bins() As Bin
        Private _Intersections() As List(Of Integer())

        ''' <summary>
        ''' The arrays are stored as references, not copies. Changes made to Bodies, Vertices or
        ''' Edges before FindIntersectingPairs runs are seen when triangles are binned.
        ''' </summary>
        Public Sub New(ByRef Bodies() As BodyGeom, ByRef Vertices() As Vertex, ByRef Edges() As EdgeGeom, BoxMax As Point3D,
                       BoxMin As Point3D, DivisionsX As Integer, DivisionsY As Integer, DivisionsZ As Integer)

            'Store incoming variables
            _bodies = Bodies
            _vertices = Vertices
            _edges = Edges
            _BoxMax = BoxMax
            _BoxMin = BoxMin

            'Ensure all divisions are greater than 0
            If DivisionsX <= 0 Then DivisionsX = 1
            If DivisionsY <= 0 Then DivisionsY = 1
            If DivisionsZ <= 0 Then DivisionsZ = 1
            ReDim _divs(2)
            _divs(0) = DivisionsX
            _divs(1) = DivisionsY
            _divs(2) = DivisionsZ

            'Set up all of the bins
            CreateBins()

        End Sub

        ''' <summary>
        ''' Bins are filled here rather than in the constructor. NumberOfItems is never reset, so a
        ''' second call adds every triangle to its bins again.
        ''' </summary>
        Public Function FindIntersectingPairs() As List(Of Integer())

            'Step 1) assign all of the triangles (features) to the bins they are in
            '   Calculate the limiting values for all faces (analytical)
            '   Determine the range of bins each limit is in.
            '   Cycle through all bins in the range, adding the triangle to each bin
            AssignFeaturesToBins()

            Return Nothing
        End Function

        ''' <summary>
        ''' A thread count of 1 or less takes the single-threaded path.
        ''' </summary>
        Public Function FindIntersectingPairs_Parallel(NumberOfThreads As Integer) As List(Of Integer())
            If NumberOfThreads <= 1 Then
                FindIntersectingPairs_Parallel = FindIntersectingPairs()
            Else
                Return Nothing
            End If
        End Function

        Private Sub CreateBins()

            'Store array values that can be used by all subroutines
            _div0div1 = _divs(0) * _divs(1)

            'Declare the array
            ReDim _Bins(_divs(0) * _divs(1) * _divs(2) - 1)

            'Create discretization step values
            dx = (_BoxMax.X - _BoxMin.X) / _divs(0)
            dy = (_BoxMax.Y - _BoxMin.Y) / _divs(1)
            dz = (_BoxMax.Z - _BoxMin.Z) / _divs(2)

            'Now fill the array. UV coordinates translate to the number of steps in U, V and X
            Dim uBin As Integer = -1     'Tracks the u,v,w step values for the Bin
            Dim vBin As Integer = -1     'Tracks the u,v,w step values for the Bin
            Dim wBin As Integer = -1     'Tracks the u,v,w step values for the Bin
            For k = 0 To _Bins.Length - 1
                'Get U/V/W step number information
                '- First, set large bins, then small bins
                '- This way, there won't be a factor of bins to interate through when extracting bin index from U/V/W coordinates
                uBin = k Mod _divs(0)
                vBin = (k \ _divs(0)) Mod _divs(1)
                wBin = k \ _div0div1

                'Save values
                With _Bins(k)
                    ' Bin u covers BoxMin.X + u*dx to BoxMin.X + (u+1)*dx. Neighbouring bins share
                    ' their boundary faces.
                    .CornerMin = New Point3D(_BoxMin.X + uBin * dx, _BoxMin.Y + vBin * dy, _BoxMin.Z + wBin * dz)
                    .CornerMax = New Point3D(_BoxMin.X + (uBin + 1) * dx, _BoxMin.Y + (vBin + 1) * dy, _BoxMin.Z + (wBin + 1) * dz)

                    'Initialize the bin's assigned arrays. These arrays will be auto-extended as items are added.
                    ReDim .FeatureIncluded(10)
                    ReDim .BodyIncluded(10)
                    .NumberOfItems = 0
                End With
            Next k

        End Sub

        ''' <summary>
        ''' A triangle that spans several bins is added to every one of them, so the same triangle
        ''' can appear in many bins.
        ''' </summary>
        Private Sub AssignFeaturesToBins()
            'PURPOSE: Assign geometric features to bins
            '
            'Find the corners of the features. Everything should be linear since we are talking about triangles
            '   It won't be exact but the error introduced will be tiny
            '   Find the extremes, then find minimum and maximum spans

            'For each body...
            Dim b As Integer, f As Integer, k As Integer
            Dim BinList() As Integer
            Dim NumberOfItems As Integer
            For b = 0 To _bodies.Length - 1

                'For each feature on the body...
                For f = 0 To _bodies(b).Feature.Length - 1

                    'Find all of the bins included in the feature
                    BinList = FindBinBasedOnCoords(b, f)

                    'For each bin...
                    For k = 0 To BinList.Length - 1

                        'Save feature and body info in the bin
                        With _Bins(BinList(k))

                            'Determine if we need to increase the size of the arrays
                            NumberOfItems = .NumberOfItems
                            ' Both arrays are resized in one statement so they stay the same
                            ' length. With 11 items in 11 slots, the new upper bound is 111, which
                            ' gives 112 slots.
                            If .BodyIncluded.Length < NumberOfItems + 1 Then ReDim Preserve .BodyIncluded(NumberOfItems + 100), .FeatureIncluded(NumberOfItems + 100)

                            'Save info
                            .BodyIncluded(NumberOfItems) = b
                            .FeatureIncluded(NumberOfItems) = f
                            .NumberOfItems = NumberOfItems + 1

                        End With

                    Next k

                Next f

            Next b

        End Sub

        ''' <summary>
        ''' Returns every bin index inside the block of bins covered by the triangle's axis-aligned
        ''' extent. This can include bins the triangle itself never touches.
        ''' </summary>
        Private Function FindBinBasedOnCoords(ByRef Body As Integer, ByRef Feature As Integer) As Integer()
            'PURPOSE: Locate the bin indices for a given body, feature
            Dim U(1), V(1), W(1) As Integer
            Dim uCount, vCount, wCount As Integer
            Dim eCount As Integer
            Dim NumberOfSamples As Integer
            Dim cFeatureGeom As FeatureGeom = _bodies(Body).Feature(Feature)
            ' Each edge gives two endpoints, so a triangle gives 6 samples. Vertices shared by two
            ' edges are listed twice, which does not change the minimum or maximum.
            NumberOfSamples = (cFeatureGeom.Edge.Length * 2 - 1)
            Dim xList(NumberOfSamples), yList(NumberOfSamples), zList(NumberOfSamples) As Double
            NumberOfSamples = 0
            Dim c As Point3D

            'Cycle through all points and create lists that can be sorted
            For eCount = 0 To cFeatureGeom.Edge.Length - 1

                'Get the first point
                c = _vertices(_edges(cFeatureGeom.Edge(eCount)).P(0)).Location
                xList(NumberOfSamples) = c.X
                yList(NumberOfSamples) = c.Y
                zList(NumberOfSamples) = c.Z
                NumberOfSamples += 1

                'Get the second point
                c = _vertices(_edges(cFeatureGeom.Edge(eCount)).P(1)).Location
                xList(NumberOfSamples) = c.X
                yList(NumberOfSamples) = c.Y
                zList(NumberOfSamples) = c.Z
                NumberOfSamples += 1

            Next eCount

            'Sort the lists, find the corners of the feature
            Array.Sort(xList)
            Array.Sort(yList)
            Array.Sort(zList)
            Dim minCorner As New Point3D(xList(0), yList(0), zList(0))
            Dim maxCorner As New Point3D(xList(xList.Length - 1), yList(yList.Length - 1), zList(zList.Length - 1))
            cFeatureGeom = Nothing

            'Now find the U,V,W bins for the body's corners. A bin holds its lower face, and the
            ' box maximum belongs to the last bin.
            U(0) = Math.Min(CInt(Int((minCorner.X - _BoxMin.X) / dx)), _divs(0) - 1)
            U(1) = Math.Min(CInt(Int((maxCorner.X - _BoxMin.X) / dx)), _divs(0) - 1)
            V(0) = Math.Min(CInt(Int((minCorner.Y - _BoxMin.Y) / dy)), _divs(1) - 1)
            V(1) = Math.Min(CInt(Int((maxCorner.Y - _BoxMin.Y) / dy)), _divs(1) - 1)
            W(0) = Math.Min(CInt(Int((minCorner.Z - _BoxMin.Z) / dz)), _divs(2) - 1)
            W(1) = Math.Min(CInt(Int((maxCorner.Z - _BoxMin.Z) / dz)), _divs(2) - 1)

            'Assign the bins to the return array
            '   Preinitialize
            Dim ReturnArr((U(1) - U(0) + 1) * (V(1) - V(0) + 1) * (W(1) - W(0) + 1) - 1) As Integer

            'Add items
            NumberOfSamples = 0
            ' Looping W, then V, then U yields indices in ascending order, matching the layout
            ' built in CreateBins.
            For wCount = W(0) To W(1)
                For vCount = V(0) To V(1)
                    For uCount = U(0) To U(1)
                        ReturnArr(NumberOfSamples) = wCount * _div0div1 + vCount * _divs(0) + uCount
                        NumberOfSamples += 1
                    Next uCount
                Next vCount
            Next wCount

            Return ReturnArr

        End Function

        Private Sub RemoveEqualPairs(ByRef Pairs As List(Of Integer()))
        End Sub

        Private Sub CheckBinItems(StartBin As Integer, EndBin As Integer, ByRef IntersectionsInBin() As List(Of Integer()))
        End Sub

        ''' <summary>
        ''' Returns True only when the projection checks and LinesOverlap all pass. Item1 and Item2
        ''' of each tuple index _bodies and that body's Feature array.
        ''' </summary>
        Private Function TrianglesIntersect(ByRef Triangle1 As Tuple(Of Integer, Integer), ByRef Triangle2 As Tuple(Of Integer, Integer)) As Boolean
            'INPUTS ARE AS FOLLOWS:
            '   Item1 = body index
            '   Item2 = feature index
            'PURPOSE: To determine if two triangles may be intersecting

            'Triangle intersection methodology
            '   1) Create the plane for each triangle. Use the normal vector form if possible
            '   2) Check to see if the to planes are (anti-)parallel
            '       If the planes are separate and (anti-)parallel, RETURN AS NOT INTERSECTING
            '   3) Determine the intersection line of the two triangle's planes
            '       Use the permutations (x = 0, y = 0, z = 0) to find the algebraic reduction
            '       This greatly reuces the number of equations that need to be solved
            '   4) Project the triangles onto this vector
            '       Find the line between each point and each vertex
            '       Find where it intersects the line of intersection for the two planes
            '   5) Check the projections do or do not overlap
            '       If overlap, flag for intersection
            '       If not, return as non intersecting

            'Set reused variables
            Dim RefPoint, LinePoint, TriPoint As Point3D
            Dim TriangleVector, TriangleComponent, ReferenceDistance, TestDistance As Double
            Dim SharedEdge As Tuple(Of Boolean, Point3D)
            Dim IsZeroAtStart As Boolean        'True when the X-Y reduction is used
            Dim IsZeroAtOne As Boolean          'True when the X-Z reduction is used
            Dim Normal1, Normal2, LineOfIntersection As Vector3D
            Dim NormalVectorComponent1, NormalVectorComponent2, MatrixSolveConstant As Double
            Dim IntersectX1, IntersectY1 As Double
            Dim ProjectPoints() As Point3D
            Dim IntersectPoints() As Point3D
            Dim ProjectX() As Double
            Dim Intersect As Tuple(Of Point3D, Double)
            Dim NumberOfOutsides, NumberOfIntersect As Integer
            Dim NumberOfIntersections, ProjectionCounter1 As Integer

            'Create the triangle planes
            'Reference triangle's plane
            With _bodies(Triangle1.Item1).Feature(Triangle1.Item2)
                Normal1 = .Normal
                RefPoint = _vertices(_edges(.Edge(0)).P(0)).Location
            End With

            Normal2 = _bodies(Triangle2.Item1).Feature(Triangle2.Item2).Normal
            TriPoint = _vertices(_edges(_bodies(Triangle2.Item1).Feature(Triangle2.Item2).Edge(0)).P(0)).Location

            'Find the offset distances for each plane. Use point form for it, to accomodate all normals.
            CalculatePlaneOffsets(ReferenceDistance, TestDistance, Normal1, RefPoint, TriPoint)

            'Check if they planes are parallel
            If (ReferenceDistance = TestDistance) Then
                'Planes that are the same have no line of intersection to project onto
                If PlanesAreParallel(Normal1, Normal2) = True Then Return False
            Else
                'Separate planes that are (anti-)parallel cannot intersect
                If PlanesAreParallel(Normal1, Normal2) = True Then Return False
            End If

            'Check if triangles share an edge and if they do, do a tripple product check
            SharedEdge = TrianglesShareEdge(Triangle1, Triangle2)
            With SharedEdge
                If .Item1 = True Then
                    'Do tripple product test for shared edge
                    If TrippleProduct(Triangle1, .Item2) <> 0 Then Return False
                End If
            End With

            'Find the line of intersection between the two planes, with the second plane's offset taken along its own normal
            LineOfIntersection = Vector3D.CrossProduct(Normal1, Normal2)
            TestDistance = Vector3D.DotProduct(Normal2, CType(TriPoint, Vector3D))

            'Create reduction operations
            NormalVectorComponent1 = Normal1.X
            NormalVectorComponent2 = Normal1.Y
            TriangleComponent = Normal2.X
            TriangleVector = Normal2.Y

            'Use the y plane with all reductions to try and solve matricies
            MatrixSolveConstant = NormalVectorComponent1 * TriangleVector - NormalVectorComponent2 * TriangleComponent
            IsZeroAtStart = True

            'Check if determining matrix is zero. if zero, then try again with a different reduction plane
            If MatrixSolveConstant = 0 Then
                'Reduce normal vector again...
                IsZeroAtStart = False
                NormalVectorComponent2 = Normal1.Z
                TriangleVector = Normal2.Z
                MatrixSolveConstant = NormalVectorComponent1 * TriangleVector - NormalVectorComponent2 * TriangleComponent
                IsZeroAtOne = True

                'If the result is still zero, use the last reduction plane
                If (MatrixSolveConstant = 0) Then
                    IsZeroAtOne = False
                    NormalVectorComponent1 = Normal1.Y
                    TriangleComponent = Normal2.Y
                    MatrixSolveConstant = NormalVectorComponent1 * TriangleVector - NormalVectorComponent2 * TriangleComponent
                End If

                'This mess reduces the zero matrix challenge by removing components at zero
                '   This uses the assumptions made at declaration, i.e. anything with zero moves along an axis
                'It is here for debugging purposes, likely will be deleted upon use. Will not likely see zero matrix in reality
                MsgBox("Non invertible matrix solution...")

            End If

            'Solve the X and Y points for the line of intersection
            '   This gives a line relative to the plane defined by the line of intersection, which can then be used for overlap detection

            IntersectX1 = TriangleVector / MatrixSolveConstant * ReferenceDistance -
                   NormalVectorComponent2 / MatrixSolveConstant * TestDistance

            IntersectY1 = NormalVectorComponent1 / MatrixSolveConstant * TestDistance -
                   TriangleComponent / MatrixSolveConstant * ReferenceDistance

            'Create the common point for the intersection line. Since it is relative to the plane defined by the line of intersection,
            '   set it relative to the plane such that it would be at (0,0,0) in the X-Y plane
            '   By definition it will lie at a unique orientation, which can be solved for using a matrix
            If IsZeroAtStart = True Then
                'Create the common point that lies at (0,0,0) on the transformation plane
                LinePoint = New Point3D(IntersectX1, IntersectY1, 0)
            ElseIf IsZeroAtOne = True Then
                'Create the common point that lies at (0,0,0) on the transformation plane
                LinePoint = New Point3D(IntersectX1, 0, IntersectY1)
            Else
                'Create the common point that lies at (0,0,0) on the transformation plane
                LinePoint = New Point3D(0, IntersectX1, IntersectY1)
            End If

            'Find the intersection of all the points with the plane, then solve value using the arc distance algorithm
            ReDim ProjectX(5)
            ReDim ProjectPoints(5)
            ' Holds up to two crossing points from each triangle, so four points in all.
            ReDim IntersectPoints(3)

            'Project the X and Y points on the plane, calculate the intersection point and return the relative intersection point on the plane
            With _bodies(Triangle1.Item1).Feature(Triangle1.Item2)
                For ProjectionCounter1 = 0 To .Edge.Length - 1

                    'Get the intersection point
                    Intersect = LineSection_Intersect(LinePoint, LineOfIntersection, _vertices(_edges(.Edge(ProjectionCounter1)).P(0)).Location,
                                                      _vertices(_edges(.Edge(ProjectionCounter1)).P(1)).Location)

                    'Save values
                    ProjectX(ProjectionCounter1) = Intersect.Item2
                    ProjectPoints(ProjectionCounter1) = Intersect.Item1

                Next ProjectionCounter1

            End With

            'Project the second triangle's relevent edge points onto the plane
            With _bodies(Triangle2.Item1).Feature(Triangle2.Item2)
                For ProjectionCounter1 = 0 To .Edge.Length - 1
                    Intersect = LineSection_Intersect(LinePoint, LineOfIntersection, _vertices(_edges(.Edge(ProjectionCounter1)).P(0)).Location,
                                                      _vertices(_edges(.Edge(ProjectionCounter1)).P(1)).Location)

                    'Save values
                    ProjectX(ProjectionCounter1 + 3) = Intersect.Item2
                    ProjectPoints(ProjectionCounter1 + 3) = Intersect.Item1
                Next ProjectionCounter1

            End With

            'Reset the Intersection Checks
            NumberOfIntersect = 0
            NumberOfOutsides = 0
            NumberOfIntersections = 0

            'Find the triangles that have lines that project onto the new plane between 0 and 1 along the edge, i.e. anywhere on the triangle
            'Do not include any points that lay exactly on the vertex as there is no indisputable way to tell piercing without a conditional
            For ReducedProjectionCounter = 0 To 2
                'Check if the line would intersect the triangle
                NumberOfIntersect = BoundExcl(ProjectX(ReducedProjectionCounter), 1, 0)
                NumberOfIntersections += NumberOfIntersect

                'Save points
                If NumberOfIntersect = 1 Then
                    IntersectPoints(NumberOfOutsides) = ProjectPoints(ReducedProjectionCounter)
                    NumberOfOutsides += 1
                End If
            Next

            'If number of intersections is 2 then they must at least possibly intersect, check the second set of lines
            If (NumberOfIntersections = 2) Then
                'Reset
                NumberOfIntersections = 0

                'Find the triangles that have lines that project onto the new plane between 0 and 1 along the edge
                'Do not include any points that lay exactly on the vertex as there is no indisputable way to tell piercing without a conditional
                For ReducedProjectionCounter = 3 To 5
                    'Check if the line would intersect the triangle
                    NumberOfIntersect = BoundExcl(ProjectX(ReducedProjectionCounter), 1, 0)
                    NumberOfIntersections += NumberOfIntersect

                    'Save points
                    If NumberOfIntersect = 1 Then
                        ' NumberOfOutsides continues from the first loop, so triangle 2's points
                        ' land in slots 2 and 3 after triangle 1's points.
                        IntersectPoints(NumberOfOutsides) = ProjectPoints(ReducedProjectionCounter)
                        NumberOfOutsides += 1
                    End If
                Next

                'If number of intersections is 2 then they must intersect, double check and return true
                If (NumberOfIntersections = 2) Then
                    'Check if they intersect
                    If LinesOverlap(IntersectPoints(0), IntersectPoints(1), IntersectPoints(2), IntersectPoints(3)) = True Then
                        Return True
                    End If
                    Return False
                End If

                'If bott triangles do not intersect, then return false
                Return False
            End If

            'Number of intersections in less than 2, so return false
            Return False

        End Function

        ''' <summary>
        ''' Vector3D is a structure passed ByVal, so normalizing here leaves the caller's normals
        ''' unchanged. The comparison is exact, so normals that differ only by rounding count as not
        ''' parallel.
        ''' </summary>
        Private Function PlanesAreParallel(Normal1 As Vector3D, Normal2 As Vector3D) As Boolean
            'The normal vector formulaiton for a plane is:
            '   0 = Ax + By + Cz + D
            '       A, B, C are the coefficients of the normal vector.
            '       X, Y, Z are the arbitrary point on the plane
            '       D is a constant

            'PURPOSE: Check if the normals of the two planes are either parallel or antiparallel
            Normal1.Normalize()
            Normal2.Normalize()

            ' Antiparallel normals, for example (0,0,1) and (0,0,-1), count as parallel, because a
            ' plane's normal may point either way.
            If Normal1 = Normal2 OrElse Normal1 = Vector3D.Multiply(-1, Normal2) Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Both offsets use the same normal in the form n . p = D. D2 equals D1 only when TestPoint
        ''' lies on the plane. For example, n = (0,0,1) and PlanePoint (1,2,3) give D1 = 3.
        ''' </summary>
        Private Sub CalculatePlaneOffsets(ByRef D1 As Double, ByRef D2 As Double, PlaneNormal As Vector3D, PlanePoint As Point3D, TestPoint As Point3D)

            'Calculate the value of D, the translation component
            'INPUTS:
            '   Plane Normal = A, B, C  (defined in form normal vector form of plane)
            '   PlanePoint = a point lying on the plane
            '   Test Point = the point to test
            'OUTPUT:
            '   D1 = Value of D for the plane of the normal vector, solved using the plane point specified
            '   D2 = Value for the test point. 
            D1 = (PlaneNormal.X * PlanePoint.X) + (PlaneNormal.Y * PlanePoint.Y) + (PlaneNormal.Z * PlanePoint.Z)
            D2 = (PlaneNormal.X * TestPoint.X) + (PlaneNormal.Y * TestPoint.Y) + (PlaneNormal.Z * TestPoint.Z)

        End Sub

        ''' <summary>
        ''' Edges are matched by index into _edges, not by coordinates. Two triangles count as
        ''' sharing an edge only if they reference the same EdgeGeom entry.
        ''' </summary>
        Private Function TrianglesShareEdge(ByRef Tri1 As Tuple(Of Integer, Integer), ByRef Tri2 As Tuple(Of Integer, Integer)) As Tuple(Of Boolean, Point3D)
            'INPUTS ARE AS FOLLOWS:
            '   Item1 = body index
            '   Item2 = feature index
            'PURPOSE: To determine if two triangles share an edge (i.e. one edge points are the same)
            '   Also return the location of one of the two points, if true
            Dim i, j, k As Integer
            Dim Tri1Edge(2) As Integer      'Tri 1 edge list
            Dim Tri2Edge(2) As Integer      'Tri 2 edge list
            Dim Tri1SharedIndex() As Integer      'Edges of triangle 1 that are not shared with triangle 2
            Dim BreakVariable As Boolean = False          'True when an edge is shared
            Dim EdgeShared As Boolean

            'Grab the edge points for triangle 1
            With _bodies(Tri1.Item1).Feature(Tri1.Item2)

                'Assign the three edges to an array
                For i = 0 To 2
                    Tri1Edge(i) = .Edge(i)
                Next i

            End With

            'Grab the edge points for triangle 2
            With _bodies(Tri2.Item1).Feature(Tri2.Item2)

                'Assign the three edges to an array
                For i = 0 To 2
                    Tri2Edge(i) = .Edge(i)
                Next i

            End With


            'Do preliminary algorithm check to see if the two triangles share an edge
            '   There are three tests to do (Edge1/2/3 in tri2) for each triangle edge

            BreakVariable = False       'Initialize the break variable to false
            ' k starts at 0 from its declaration. This array collects the edges of triangle 1 that
            ' are not found in triangle 2, so with one shared edge, slots 0 and 1 hold the other
            ' two.
            ReDim Tri1SharedIndex(2)
            For i = 0 To Tri1Edge.Length - 1

                EdgeShared = False

                'Cycle through edge of second triangle
                For j = 0 To Tri2Edge.Length - 1

                    'Check if two edges are the same
                    If Tri1Edge(i) = Tri2Edge(j) Then
                        EdgeShared = True
                        BreakVariable = True
                    End If

                Next j

                'If no shared edge, add to list
                If EdgeShared = False Then
                    Tri1SharedIndex(k) = Tri1Edge(i)
                    k += 1
                End If

            Next i

            If BreakVariable = True Then
                'Return the shared edge for target body

                'Check if edge is 0 or 1 is not shared
                If _edges(Tri1SharedIndex(0)).P(0) = _edges(Tri1SharedIndex(1)).P(0) Then
                    'Edge 0 is shared, so return edge 0
                    TrianglesShareEdge = New Tuple(Of Boolean, Point3D)(BreakVariable, _vertices(_edges(Tri1SharedIndex(0)).P(0)).Location)
                Else
                    'Edge 1 is shared, so return edge 1
                    TrianglesShareEdge = New Tuple(Of Boolean, Point3D)(BreakVariable, _vertices(_edges(Tri1SharedIndex(0)).P(1)).Location)
                End If

                Return TrianglesShareEdge
            End If

            'If not shared, return an empty point
            Return New Tuple(Of Boolean, Point3D)(BreakVariable, Nothing)

        End Function

        ''' <summary>
        ''' The value returned is n . (vertex - Point), a signed distance scaled by the normal's
        ''' length. It is 0 when Point lies in the triangle's plane; for n = (0,0,1), a vertex at z
        ''' = 3 and a point at z = 3, it is 0.
        ''' </summary>
        Private Function TrippleProduct(ByRef Triangle As Tuple(Of Integer, Integer), ByRef Point As Point3D) As Double
            'INPUTS ARE AS FOLLOWS:
            '   Item1 = body index
            '   Item2 = feature index
            'PURPOSE: To determine if two triangles are coplanar (i.e. trippple product is zero)
            'NOTE: A tripple product evaluating as zero identifies where two items are coplanar, not that they necessarily intersect. 
            '   In practice, this should be used to find which triangles are "potentially" intersecting/coplanar

            'Determine the tripple product of the three points
            '   Construct 3 vectors
            '       Normal from first triangle
            '       Two adjacent points to triangle-vector intercept from the second triangle
            '   Use either equation (i.e. D products equal) to do solve
            '       TP = n_1 . (p_2 - p_1) x (p_2 - p_3)
            '       TP = n_1 . (p_2 - p_1) . [(p_2 - p_1) x (p_2 - p_3)]
            Dim TheNormal As Vector3D
            Dim TheVector As Vector3D
            With _bodies(Triangle.Item1).Feature(Triangle.Item2)
                'Assign arguements
                TheNormal = .Normal
                TheVector = Point3D.Subtract(_vertices(_edges(.Edge(0)).P(0)).Location, Point)
            End With

            'Return the tripple product
            Return Vector3D.DotProduct(TheNormal, TheVector)

        End Function

        Private Function PointInsideTriangle(ByRef Triangle As Tuple(Of Integer, Integer), ByRef Point As Point3D) As Boolean
            Return False
        End Function

        Private Function LinesOverlap(ByRef PointA1 As Point3D, ByRef PointA2 As Point3D, ByRef PointB1 As Point3D, ByRef PointB2 As Point3D) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Solves the line against the edge in a 2D projection, trying X-Y first, then X-Z, then
        ''' Y-Z, whichever has a nonzero determinant. Item1 is always SectionPoint1 + t2 *
        ''' (SectionPoint2 - SectionPoint1).
        ''' </summary>
        Private Function LineSection_Intersect(ByRef LinePoint As Point3D, ByRef LineVector As Vector3D, ByRef SectionPoint1 As Point3D, ByRef SectionPoint2 As Point3D) As Tuple(Of Point3D, Double)
            'PURPOSE: Find a line that lies between the two points and is coplanar to the point that only vertical movement is enabled
            'INPUTS: LinePoint = point that lies on the line
            '   LineVector = unit vector indicating the direction that the line points
            '   SectionPoint1, 2 = Two points fo set the section to check against. Vector is calculated as 2 - 1.
            'OUTPUTS: LineSection_Intersect, Item 1 = intersection point
            '   LineSection_Intersect, Item 2 = Value indicating where it lies on the [SectionPoint1, SectionPoint2] line
            Dim tx1, tx2, ty1, ty2, tmsc, t2 As Double

            'Find the change in value between the second and first points
            Dim SectionVector As Vector3D = Point3D.Subtract(SectionPoint2, SectionPoint1)

            'Create reduction operations
            tx1 = LineVector.X
            tx2 = SectionVector.X
            ty1 = LineVector.Y
            ty2 = SectionVector.Y
            tmsc = tx1 * ty2 - tx2 * ty1

            'Use the y plane with all reductions to try and solve matricies
            Dim IsNotZeroAtStart As Boolean = True
            Dim IsNotZeroAtOne As Boolean
            If (tmsc = 0) Then
                'Reduce normal vector again...
                IsNotZeroAtStart = False
                IsNotZeroAtOne = True
                ty1 = LineVector.Z
                ty2 = SectionVector.Z
                tmsc = tx1 * ty2 - tx2 * ty1

                'Make sure the line is now not flat along the z-x planes
                If (tmsc = 0) Then
                    'If not at y-z plane, go along the x-y plane
                    IsNotZeroAtOne = False
                    tx1 = LineVector.Y
                    tx2 = SectionVector.Y
                    tmsc = tx1 * ty2 - tx2 * ty1
                End If

            End If

            'Find the translation of the origin vector to the collision point
            If IsNotZeroAtStart = True Then
                t2 = ty1 * (SectionPoint1.X - LinePoint.X) / tmsc - tx1 * (SectionPoint1.Y - LinePoint.Y) / tmsc
            ElseIf IsNotZeroAtOne = True Then
                t2 = ty1 * (SectionPoint1.X - LinePoint.X) / tmsc - tx1 * (SectionPoint1.Z - LinePoint.Z) / tmsc
            Else
                t2 = ty1 * (SectionPoint1.Y - LinePoint.Y) / tmsc - tx1 * (SectionPoint1.Z - LinePoint.Z) / tmsc
            End If

            'Create the common point
            Return New Tuple(Of Point3D, Double)(New Point3D(SectionPoint1.X + (t2 * SectionVector.X), SectionPoint1.Y + (t2 * SectionVector.Y),
                                               SectionPoint1.Z + (t2 * SectionVector.Z)), t2)

        End Function

        ''' <summary>
        ''' Returns 1 only when Lower &lt; Value &lt; Upper. A value equal to either bound counts as
        ''' outside.
        ''' </summary>
        Private Function BoundExcl(ByRef Value As Double, Upper As Double, Lower As Double) As Integer
            'PURPOSE: Check if a value lies inside a bounded range or not, exclusive of the bounds
            '0 = outside, 1 = inside
            If (Value >= Upper) Then Return 0
            If (Value <= Lower) Then Return 0
            Return 1
        End Function

    End Class

End Module

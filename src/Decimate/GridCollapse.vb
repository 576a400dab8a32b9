' Snaps the movable vertices of a cloned triangle mesh onto a rectangular grid so that nearby
' vertices merge, then disables facets that the merge collapsed. A caller builds the object,
' optionally fixes vertices with DefineFixedVertices and marks a transition band with
' UseSmoothPerimeter, then calls Shrink. Afterwards, ReApplyVertexLocations can move each merged
' group from its grid point to an original position. The methods share a per-vertex move mask, the
' transition list, a grid-point-to-vertex map filled while snapping, and original locations
' captured when reallocation is on. Results are read through Vertices, ValidFacets and
' UniqueVerts.
Imports System.Windows.Media.Media3D
Namespace Decimate
Public Class GridCollapse
#Region " Fields "
    Dim _spacingX As Double = 0.001
    Dim _spacingY As Double = 0.001
    Dim _spacingZ As Double = 0.001
    ''' <summary>
    ''' Per-vertex move mask indexed like _verts. It stays Nothing until DefineFixedVertices
    ''' supplies it, or until UseSmoothPerimeter or Shrink fills it with True.
    ''' </summary>
    Dim _allowMove As Boolean()
    ''' <summary>
    ''' Per-axis mask in X, Y, Z order; an axis set to False keeps that coordinate unsnapped.
    ''' </summary>
    Dim _freeAxis As Boolean() = {True, True, True}
    Dim _useSmoothingStep As Boolean = False
    ''' <summary>
    ''' Vertex indices of the band chosen by UseSmoothPerimeter. They are held fixed while snapping
    ''' and nudged afterwards.
    ''' </summary>
    Dim _transitions As New List(Of Integer)
    ''' <summary>
    ''' Multiplier applied to each transition vertex's averaged normal when it is nudged.
    ''' </summary>
    Dim _transitionFactor As Double = 0.05
    Dim _reallocatePos As Reallocation
    Dim _verts() As Vertex
    Dim _edges() As EdgeGeom
    Dim _facets() As FeatureGeom
    ''' <summary>
    ''' Filled only while snapping with reallocation on. Each snapped point maps to the indices of
    ''' the movable vertices that landed on it, with keys compared by exact Point3D equality.
    ''' </summary>
    Dim _vertLocDict As _
        New Dictionary(Of Point3D, List(Of Integer))
    Dim _origLocs As Point3D()
#End Region
#Region " Properties "
    Public Enum Reallocation As Integer
        None
        ToClosest
        ToAverage
    End Enum
    ''' <summary>
    ''' Reading returns only the X spacing; writing sets all three.
    ''' </summary>
    Public Property GridSpacingUniform As Double
        Get
            Return _spacingX
        End Get
        Set(ByVal Value As Double)
            _spacingX = Value
            _spacingY = Value
            _spacingZ = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter reads elements 0 to 2, so it needs at least three values.
    ''' </summary>
    Public Property GridSpacingXYZ As Double()
        Get
            Return {_spacingX, _spacingY, _spacingZ}
        End Get
        Set(ByVal Value As Double())
            _spacingX = Value(0)
            _spacingY = Value(1)
            _spacingZ = Value(2)
        End Set
    End Property
    ''' <summary>
    ''' The setter ignores arrays whose length is not three; the getter returns the live mask array
    ''' itself.
    ''' </summary>
    Public Property FreeAxis As Boolean()
        Get
            Return _freeAxis
        End Get
        Set(ByVal value As Boolean())
            If value.Length = 3 Then
                _freeAxis = value.Clone
            End If
        End Set
    End Property
    Public Property SmoothingFactor As Double
        Get
            Return _transitionFactor
        End Get
        Set(ByVal value As Double)
            _transitionFactor = value
        End Set
    End Property
    ''' <summary>
    ''' Turning reallocation on captures the vertices' current locations as the originals. If this
    ''' is set after a Shrink, the snapped positions are recorded rather than the input ones.
    ''' </summary>
    Public Property ReApplyLocations As Reallocation
        Get
            Return _reallocatePos
        End Get
        Set(ByVal value As Reallocation)
            _reallocatePos = value
            If value <> Reallocation.None Then
                ReDim _origLocs(_verts.Length - 1)
                For vertC As Integer = 0 To _verts.Length - 1
                    _origLocs(vertC) = _verts(vertC).Location
                Next
            End If
        End Set
    End Property
    ''' <summary>
    ''' Counts the facets whose UseFeature is still True. MarkFacets and UpdateFacetNormals only
    ''' ever clear this flag.
    ''' </summary>
    Public ReadOnly Property ValidFacets As Integer
        Get
            Dim DecCt As Integer = 0
            Dim vertC As Integer
            Dim useVert As Boolean = False

            For vertC = 0 To _facets.Length - 1
                If _facets(vertC).UseFeature = True Then
                    DecCt += 1
                End If
            Next

            Return DecCt
        End Get
    End Property
    Public ReadOnly Property Vertices As Vertex()
        Get
            Return _verts
        End Get
    End Property
    ''' <summary>
    ''' Counts distinct exact locations. After snapping, merged vertices share one key, so the gap
    ''' to Vertices.Length shows how many collapsed.
    ''' </summary>
    Public ReadOnly Property UniqueVerts As Integer
        Get
            Dim dict As New Dictionary(Of Point3D, Byte)
            For vertC As Integer = 0 To _verts.Length - 1
                If dict.ContainsKey(_verts(vertC).Location) = False Then
                    dict.Add(_verts(vertC).Location, 0)
                End If
            Next
            Return dict.Count
        End Get
    End Property
#End Region
#Region " Base Classes "
    ''' <summary>
    ''' Every input array is copied element by element through Clone. The originals used for
    ''' reallocation are taken from the input vertices.
    ''' </summary>
    Public Sub New(ByVal Vertices As Vertex(),
                   ByVal Edges As EdgeGeom(),
                   ByVal Facets As FeatureGeom(),
                   ByVal ReApplyLocations As Reallocation)
        ReDim _facets(Facets.Length - 1)
        For featC As Integer = 0 To _facets.Length - 1
            _facets(featC) = Facets(featC).Clone
        Next

        ReDim _edges(Edges.Length - 1)
        For edgeC As Integer = 0 To _edges.Length - 1
            _edges(edgeC) = Edges(edgeC).Clone
        Next

        ReDim _verts(Vertices.Length - 1)
        For vertC As Integer = 0 To Vertices.Length - 1
            _verts(vertC) = Vertices(vertC).Clone
        Next

        _reallocatePos = ReApplyLocations

        If _reallocatePos <> Reallocation.None Then
            ReDim _origLocs(Vertices.Length - 1)
            For vertC As Integer = 0 To Vertices.Length - 1
                _origLocs(vertC) = Vertices(vertC).Location
            Next
        End If
    End Sub
    ''' <summary>
    ''' Grows a band outward from the fixed vertices, one ring per step. Ring vertices are made
    ''' fixed so that Shrink leaves them off the grid. Call this after DefineFixedVertices: without
    ''' a mask, everything becomes movable, the core stays empty and no band results.
    ''' </summary>
    Public Sub UseSmoothPerimeter(Optional ByVal Steps As Integer = 1)
        _useSmoothingStep = True
        Dim CoreVertices As New List(Of Integer)
        Dim OffsetVertices As New List(Of Integer)

        'get list of core vertices
        If _allowMove Is Nothing Then
            'build move list
            ReDim _allowMove(_verts.Length - 1)
            For centC As Integer = 0 To _allowMove.Length - 1
                _allowMove(centC) = True
            Next
        Else
            For centC As Integer = 0 To _allowMove.Length - 1
                If _allowMove(centC) = False Then
                    CoreVertices.Add(centC)
                End If
            Next
        End If

        'loop the cycle x times
        For loopC As Integer = 0 To Steps - 1
            ' OffsetVertices is never cleared, so it accumulates every ring. In each non-final
            ' step the whole accumulated list is added to the core again, and GetPerimeterVertices
            ' skips the repeats.
            Dim PerimeterVertices As List(Of Integer) = GetPerimeterVertices(CoreVertices)
            DefineOffsetVertices(PerimeterVertices, OffsetVertices)
            If loopC < Steps - 1 Then
                'not last step, add to core and repeat
                For centC As Integer = 0 To OffsetVertices.Count - 1
                    CoreVertices.Add(OffsetVertices(centC))
                Next
            End If
        Next

        'make a list of the transition vertices
        '=====================================================================
        _transitions = New List(Of Integer)(OffsetVertices)

    End Sub
    ''' <summary>
    ''' Runs after snapping and needs fresh vertex normals, which Shrink computes first. Each band
    ''' vertex is pushed along its averaged normal scaled by SmoothingFactor, and the band is then
    ''' made movable again, so a later Shrink would snap it too.
    ''' </summary>
    Private Sub SmoothTransitions()
        'run this step if smoothing method is applied
        If _transitions Is Nothing OrElse _transitions.Count = 0 Then
            Exit Sub
        End If

        'nudge verts
        '=====================================================================
        For vertC As Integer = 0 To _transitions.Count - 1
            With _verts(_transitions(vertC))

                ' A vertex left with no enabled facet has VertUsed False and a zero normal, so it
                ' is not moved.
                If .VertUsed = True Then
                    'apply a nudge
                    .Location = New Point3D(.Location.X + (.VertNormal.X * _transitionFactor),
                                          .Location.Y + (.VertNormal.Y * _transitionFactor),
                                          .Location.Z + (.VertNormal.Z * _transitionFactor))
                Else
                    vertC += 0
                End If

            End With
        Next

        'set vertex movable
        '=====================================================================
        For vertC As Integer = 0 To _transitions.Count - 1
            _allowMove(_transitions(vertC)) = True
        Next

    End Sub
    ''' <summary>
    ''' ToAverage moves each merged group to the mean of its members' original locations, and
    ''' ToClosest moves it to the original location nearest the grid point. None does nothing. The
    ''' groups come from the map filled by the most recent Shrink.
    ''' </summary>
    Public Sub ReApplyVertexLocations(ByVal ReallocateMethod As Reallocation)
        If ReallocateMethod = Reallocation.ToAverage Then
            ReAllocatePositions(True)
        ElseIf ReallocateMethod = Reallocation.ToClosest Then
            ReAllocatePositions(False)
        End If
    End Sub
    ''' <summary>
    ''' Snaps the vertices, then disables collapsed facets. When a band exists, it rebuilds facet
    ''' normals before vertex normals, because vertex normals average the facet normals, and only
    ''' then nudges the band. The default of -1 selects the X spacing for all three axes.
    ''' </summary>
    Public Overloads Sub Shrink(Optional ByVal RoundingDistance As Double = -1)
        If _allowMove Is Nothing Then
            'no movement defined, assume all 
            ReDim _allowMove(_verts.Length - 1)
            For vertC As Integer = 0 To _allowMove.Length - 1
                _allowMove(vertC) = True
            Next
        End If

        'force decimation of all possible verts
        If RoundingDistance = -1 Then
            ForceVertsToGrid(_spacingX)
        Else
            ForceVertsToGrid(RoundingDistance)
        End If
        MarkFacets()
        If _useSmoothingStep = True Then
            'update facets
            UpdateFacetNormals()
            UpdateVertexNormals()
            SmoothTransitions()
        End If

    End Sub
    ''' <summary>
    ''' Per-axis variant: -1 in element 0 selects the stored X, Y and Z spacings; otherwise the
    ''' array must hold three entries.
    ''' </summary>
    Public Overloads Sub Shrink(ByVal RoundingDistance As Double())
        If _allowMove Is Nothing Then
            'no movement defined, assume all 
            ReDim _allowMove(_verts.Length - 1)
            For vertC As Integer = 0 To _allowMove.Length - 1
                _allowMove(vertC) = True
            Next
        End If

        'force decimation of all possible verts
        If RoundingDistance(0) = -1 Then
            ForceVertsToGrid({_spacingX, _spacingY, _spacingZ})
        Else
            ForceVertsToGrid(RoundingDistance)
        End If
        MarkFacets()
        If _useSmoothingStep = True Then
            'update facets
            UpdateFacetNormals()
            UpdateVertexNormals()
            SmoothTransitions()
        End If

    End Sub
    ''' <summary>
    ''' ReDim Preserve pads a shorter array with False, so trailing vertices left unlisted become
    ''' fixed. The clone keeps later edits to the caller's array out of the mask.
    ''' </summary>
    Public Sub DefineFixedVertices(ByVal AllowVertexMove As Boolean())
        _allowMove = AllowVertexMove.Clone
        If _allowMove.Length < _verts.Length Then
            ReDim Preserve _allowMove(_verts.Length - 1)
        End If
    End Sub
#End Region
#Region " Translations "
    ''' <summary>
    ''' Rounds each free coordinate of every movable vertex to the nearest multiple of spacing, with
    ''' halves rounded away from zero. With spacing 0.5, X = 1.25 gives 2.5, which rounds to 3 and
    ''' becomes 1.5; X = -1.25 becomes -1.5.
    ''' </summary>
    Private Sub ForceVertsToGrid(ByVal spacing As Double)
        Dim IntOver As Long
        _vertLocDict.Clear()
        Dim RoundType As MidpointRounding = MidpointRounding.AwayFromZero

        For vertC As Integer = 0 To _verts.Length - 1
            If _allowMove(vertC) = True Then
                With _verts(vertC).Location

                    'mask by axis
                    '=================================================================
                    If _freeAxis(0) = True Then
                        ' The quotient passes through Long, so a quotient outside the Long range,
                        ' such as the infinity from a zero spacing, cannot be converted.
                        IntOver = Math.Round((.X / spacing), RoundType)
                        .X = spacing * IntOver
                    End If
                    If _freeAxis(1) = True Then
                        IntOver = Math.Round((.Y / spacing), RoundType)
                        .Y = spacing * IntOver
                    End If
                    If _freeAxis(2) = True Then
                        IntOver = Math.Round((.Z / spacing), RoundType)
                        .Z = spacing * IntOver
                    End If

                    'reallocate positions if desired
                    '=====================================================================
                    If _reallocatePos <> Reallocation.None Then
                        Dim newPt As New Point3D(.X, .Y, .Z)
                        If _vertLocDict.ContainsKey(newPt) = True Then
                            _vertLocDict(newPt).Add(vertC)
                        Else
                            Dim tmpList As New List(Of Integer)
                            tmpList.Add(vertC)
                            _vertLocDict.Add(newPt, tmpList)
                        End If
                    End If
                End With
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same as the scalar version, but element 0 gives the X spacing, element 1 the Y spacing and
    ''' element 2 the Z spacing.
    ''' </summary>
    Private Sub ForceVertsToGrid(ByVal spacing As Double())
        Dim IntOver As Long
        _vertLocDict.Clear()
        Dim RoundType As MidpointRounding = MidpointRounding.AwayFromZero

        For vertC As Integer = 0 To _verts.Length - 1
            If _allowMove(vertC) = True Then
                With _verts(vertC).Location

                    'mask by axis
                    '=================================================================
                    If _freeAxis(0) = True Then
                        IntOver = Math.Round((.X / spacing(0)), RoundType)
                        .X = spacing(0) * IntOver
                    End If
                    If _freeAxis(1) = True Then
                        IntOver = Math.Round((.Y / spacing(1)), RoundType)
                        .Y = spacing(1) * IntOver
                    End If
                    If _freeAxis(2) = True Then
                        IntOver = Math.Round((.Z / spacing(2)), RoundType)
                        .Z = spacing(2) * IntOver
                    End If

                    'reallocate positions if desired
                    '=====================================================================
                    If _reallocatePos <> Reallocation.None Then
                        Dim newPt As New Point3D(.X, .Y, .Z)
                        If _vertLocDict.ContainsKey(newPt) = True Then
                            _vertLocDict(newPt).Add(vertC)
                        Else
                            Dim tmpList As New List(Of Integer)
                            tmpList.Add(vertC)
                            _vertLocDict.Add(newPt, tmpList)
                        End If
                    End If
                End With
            End If
        Next
    End Sub
#End Region
#Region " Offset Vertices "
    ''' <summary>
    ''' Returns the core vertices that border movable geometry, each listed once.
    ''' </summary>
    Private Function GetPerimeterVertices(ByVal CoreVertices As List(Of Integer)) As List(Of Integer)
        Dim PerimeterVertices As New List(Of Integer)
        Dim vertC As Integer
        Dim edgeC As Integer

        'Add allowable Vertext to list of possible
        '=====================================================================
        Dim processList(_verts.Length - 1) As Boolean
        For vertC = 0 To CoreVertices.Count - 1
            With _verts(CoreVertices(vertC))
                For edgeC = 0 To .UsedByEdge.Count - 1
                    ' A core vertex qualifies when either endpoint of one of its edges is movable;
                    ' the first such edge is enough.
                    If _allowMove(_edges(.UsedByEdge(edgeC)).P(0)) = True _
                       OrElse _allowMove(_edges(.UsedByEdge(edgeC)).P(1)) = True Then
                        'add this vertext, it can move
                        If processList(CoreVertices(vertC)) = True Then
                            Exit For
                        End If
                        PerimeterVertices.Add(CoreVertices(vertC))
                        processList(CoreVertices(vertC)) = True
                        Exit For
                    End If
                Next
            End With
        Next
        processList = Nothing

        Return PerimeterVertices
    End Function
    ''' <summary>
    ''' For each edge touching a perimeter vertex, adds the first movable endpoint to TransitionList
    ''' and fixes it.
    ''' </summary>
    Private Sub DefineOffsetVertices(ByVal PerimeterVertices As List(Of Integer),
                                     ByRef TransitionList As List(Of Integer))
        For vertC As Integer = 0 To PerimeterVertices.Count - 1
            With _verts(PerimeterVertices(vertC))
                For edgeC As Integer = 0 To .UsedByEdge.Count - 1
                    For edgePointC As Integer = 0 To 1
                        ' P(0) is tried before P(1), and Exit For leaves only the endpoint loop,
                        ' so each edge adds at most one vertex. Clearing _allowMove stops the same
                        ' vertex being added again through another edge.
                        Dim WhichVert As Integer = _edges(.UsedByEdge(edgeC)).P(edgePointC)
                        If _allowMove(WhichVert) = True Then
                            'offset this vertex
                            TransitionList.Add(WhichVert)
                            _allowMove(WhichVert) = False
                            Exit For
                        End If
                    Next
                Next
            End With
        Next
    End Sub
    ''' <summary>
    ''' Rounds each coordinate to SigDigits decimal places before comparing. At the default of 8,
    ''' 1.000000004 and 1.0 match, so tiny floating differences after snapping don't keep merged
    ''' corners apart.
    ''' </summary>
    Private Function IsEqual(ByVal Vertex1 As Point3D,
                             ByVal Vertex2 As Point3D,
                             Optional ByVal SigDigits As Integer = 8) As Boolean
        If Math.Round(Vertex1.X, SigDigits) = Math.Round(Vertex2.X, SigDigits) Then
            If Math.Round(Vertex1.Y, SigDigits) = Math.Round(Vertex2.Y, SigDigits) Then
                If Math.Round(Vertex1.Z, SigDigits) = Math.Round(Vertex2.Z, SigDigits) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
#End Region
#Region " Facet Updates "
    ''' <summary>
    ''' Disables any facet whose first three vertex positions contain a coincident pair. It never
    ''' sets UseFeature back to True, so facets disabled earlier stay disabled.
    ''' </summary>
    Private Sub MarkFacets()
        For featC As Integer = 0 To _facets.Length - 1
            Dim eachFacet As FeatureGeom = _facets(featC)
            Dim vert1Pos As Point3D = _verts(eachFacet.VertexPoints(0)).Location
            Dim vert2Pos As Point3D = _verts(eachFacet.VertexPoints(1)).Location
            If IsEqual(vert1Pos, vert2Pos) = True Then
                eachFacet.UseFeature = False
            Else
                Dim vert3Pos As Point3D = _verts(eachFacet.VertexPoints(2)).Location
                If IsEqual(vert1Pos, vert3Pos) = True Then
                    eachFacet.UseFeature = False
                ElseIf IsEqual(vert2Pos, vert3Pos) = True Then
                    eachFacet.UseFeature = False
                Else
                    eachFacet = Nothing
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' The normal is the cross product of the edges from corner 0 to corners 1 and 2, normalized.
    ''' </summary>
    Private Sub UpdateFacetNormals()
        'update normals
        '=====================================================================
        For featC As Integer = 0 To _facets.Length - 1
            Dim eachFacet As FeatureGeom = _facets(featC)
            If eachFacet.UseFeature = True Then
                Dim vect1 As Vector3D = Point3D.Subtract(_verts(eachFacet.VertexPoints(1)).Location,
                                                         _verts(eachFacet.VertexPoints(0)).Location)
                Dim vect2 As Vector3D = Point3D.Subtract(_verts(eachFacet.VertexPoints(2)).Location,
                                                         _verts(eachFacet.VertexPoints(0)).Location)
                eachFacet.Normal = Vector3D.CrossProduct(vect1, vect2)
                eachFacet.Normal.Normalize()
                ' Collinear corners give a zero cross product, whose normalized components are
                ' NaN; such facets are disabled as well.
                If Double.IsNaN(eachFacet.Normal.X) = True Then
                    eachFacet.UseFeature = False
                End If
            End If
            eachFacet = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Averages the normals of the enabled facets that use each vertex.
    ''' </summary>
    Private Sub UpdateVertexNormals()
        'update vertex normals
        '=====================================================================
        For vertC As Integer = 0 To _verts.Length - 1
            Dim eachvert As Vertex = _verts(vertC)
            Dim RollerVect As New Vector3D(0, 0, 0)
            Dim FeatsUsed As Integer = 0
            For vertFeatC As Integer = 0 To eachvert.UsedBy.Count - 1
                ' Element 1 of each UsedBy entry is used as the facet index.
                Dim featurePtr As Integer = CType(eachvert.UsedBy(vertFeatC), Integer())(1)
                If _facets(featurePtr).UseFeature = True Then
                    'if feature is disabled, do not count it
                    RollerVect.X += _facets(featurePtr).Normal.X
                    RollerVect.Y += _facets(featurePtr).Normal.Y
                    RollerVect.Z += _facets(featurePtr).Normal.Z
                    FeatsUsed += 1
                End If
            Next
            If FeatsUsed > 0 Then
                'option 2- perturb verts
                RollerVect.X = RollerVect.X / FeatsUsed
                RollerVect.Y = RollerVect.Y / FeatsUsed
                RollerVect.Z = RollerVect.Z / FeatsUsed
            Else
                ' A vertex with no enabled facet keeps a zero normal and is flagged unused.
                eachvert.VertUsed = False
            End If
            eachvert.VertNormal = RollerVect
            eachvert = Nothing
        Next
    End Sub
#End Region
#Region " Reallocation "
    ''' <summary>
    ''' Moves every vertex group that shares a snapped point to a single position derived from the
    ''' members' original locations.
    ''' </summary>
    Private Sub ReAllocatePositions(ByVal UseAverage As Boolean)
        ' An empty map means no snap ran with reallocation on, so _origLocs may never have been
        ' filled; returning early avoids reading it.
        If _vertLocDict.Keys.Count < 1 Then
            Exit Sub
        End If

        'loop through all values
        Dim intC As Integer
        Dim closestMatch As Integer
        Dim processDict As New Dictionary(Of Integer, Byte)

        For vertC As Integer = 0 To _verts.Length - 1
            ' Each group is handled once, from its lowest-indexed member; processDict marks every
            ' member as done.
            If processDict.ContainsKey(vertC) = False Then
                Dim vertPt As Point3D = _verts(vertC).Location
                Dim targVerts As List(Of Integer) = Nothing
                ' A vertex whose current location is not a map key is left alone, such as a fixed
                ' vertex or one moved since snapping.
                If _vertLocDict.TryGetValue(vertPt, targVerts) = False Then
                    vertC += 0
                Else

                    'apply positions
                    '=============================================================
                    If UseAverage = True Then
                        'use average
                        Dim runningAvg As New Point3D(0, 0, 0)
                        ' Sums the members' original locations; dividing by the member count gives
                        ' the target.
                        For intC = 0 To targVerts.Count - 1
                            With _origLocs(targVerts(intC))
                                runningAvg.X += .X
                                runningAvg.Y += .Y
                                runningAvg.Z += .Z
                            End With
                        Next
                        If targVerts.Count > 0 Then
                            Dim targPt As New Point3D(runningAvg.X / targVerts.Count,
                                                      runningAvg.Y / targVerts.Count,
                                                      runningAvg.Z / targVerts.Count)
                            For intC = 0 To targVerts.Count - 1
                                _verts(targVerts(intC)).Location = New Point3D(targPt.X,
                                                                               targPt.Y,
                                                                               targPt.Z)
                                processDict.Add(targVerts(intC), 1)
                            Next
                        End If
                    Else
                        'use shortest
                        Dim leng As Double
                        Dim Lastleng As Double = Double.MaxValue
                        closestMatch = -1
                        ' The <= test lets a later entry win a tie. For example, with spacing 0.5,
                        ' members originally at X 0.8 and 1.1 both snap to 1.0. Their distances
                        ' are 0.2 and 0.1, so the group moves to 1.1, whereas ToAverage would give
                        ' 0.95.
                        For intC = 0 To targVerts.Count - 1
                            leng = Point3D.Subtract(vertPt, _origLocs(targVerts(intC))).Length
                            If leng <= Lastleng Then
                                closestMatch = targVerts(intC)
                                Lastleng = leng
                            End If
                        Next
                        If closestMatch > -1 Then
                            Dim targPt As Point3D = _origLocs(closestMatch)
                            For intC = 0 To targVerts.Count - 1
                                _verts(targVerts(intC)).Location = New Point3D(targPt.X,
                                                                               targPt.Y,
                                                                               targPt.Z)
                                ' Every member receives the same point, so the group stays merged
                                ' even though it now lies off the grid.
                                processDict.Add(targVerts(intC), 1)
                            Next
                        End If
                    End If

                End If
            End If
        Next

    End Sub
#End Region
End Class
End Namespace

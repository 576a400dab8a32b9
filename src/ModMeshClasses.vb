' Holds the data types for imported meshes and derived geometry: triangle facets, OBJ bodies,
' features, edges, vertices, volume-mesh elements, and single-precision points and vectors. It
' also turns a volume mesh into its faces through MeshFaceSeparator. That class keeps the caller's
' Verts and Elements arrays and fills six parallel Integer arrays, one row per face: up to four
' vertex indices (-1 in the fourth for a triangle), the owning element, and the element across the
' face or -1. One path registers every element face in per-vertex dictionaries keyed by sorted
' vertex indices. The other builds per-vertex lists of the elements that use each vertex, then
' lets ElementNeighborDetection fill each element's Neighbor slots, possibly in several tasks over
' disjoint index ranges, and reads the faces from those slots. Option Compare Text makes string
' comparisons in this file case-insensitive.
Option Compare Text

''' <summary>
''' Every type here is nested in a module, so it can be reached as modMeshClasses.Name or, where the
''' module is in scope, by its bare name.
''' </summary>
Public Module modMeshClasses

    ''' <summary>
    ''' One triangle facet: three corner points, three per-corner normals and three per-corner
    ''' colors, at index 0 to 2 in each array, plus a free text tag. The constructors leave each
    ''' array at three slots or at the length passed in.
    ''' </summary>
    Public Class STLData

        ''' <summary>
        ''' Declared with upper bound 2, so each new instance starts with three zeroed points before
        ''' any constructor body runs.
        ''' </summary>
        Public P(2) As Windows.Media.Media3D.Point3D
        Public Normal(2) As Windows.Media.Media3D.Vector3D
        Public Color(2) As Windows.Media.Color
        Public Tag As String


        Public Sub New()
        End Sub


        ''' <summary>
        ''' Every array argument must be set, because Clone is called on it without a check. The
        ''' arrays hold structures, so the clones carry independent values and the caller may reuse
        ''' its arrays afterwards.
        ''' </summary>
        Public Sub New(ByVal Points As Windows.Media.Media3D.Point3D(), ByVal Normals As Windows.Media.Media3D.Vector3D(), ByVal Colors As Windows.Media.Color(), ByVal TagString As String)
            P = Points.Clone
            Normal = Normals.Clone
            Color = Colors.Clone
            Tag = TagString
        End Sub

        Public Sub New(ByVal Points As Windows.Media.Media3D.Point3D(), ByVal Normals As Windows.Media.Media3D.Vector3D(), ByVal Colors As Windows.Media.Color())
            P = Points.Clone
            Normal = Normals.Clone
            Color = Colors.Clone
        End Sub

        ''' <summary>
        ''' Normals are copied and the colors are reset to three entries with every channel zero.
        ''' </summary>
        Public Sub New(ByVal Points As Windows.Media.Media3D.Point3D(), ByVal Normals As Windows.Media.Media3D.Vector3D())
            P = Points.Clone
            Normal = Normals.Clone
            ReDim Color(2)
        End Sub

        ''' <summary>
        ''' Only points are given; normals and colors become three zeroed entries each.
        ''' </summary>
        Public Sub New(ByVal Points As Windows.Media.Media3D.Point3D())
            P = Points.Clone
            ReDim Normal(2)
            ReDim Color(2)
        End Sub


        ''' <summary>
        ''' Copy constructor: any array that is Nothing on the source is replaced by a fresh
        ''' three-slot array instead of being copied as Nothing, so the copy always has usable P,
        ''' Normal and Color arrays. Tag is a string, which is immutable, so sharing it is harmless.
        ''' </summary>
        Public Sub New(ByVal ClonedSTL As STLData)
            With ClonedSTL
                If .P Is Nothing Then
                    ReDim Me.P(2)
                Else
                    Me.P = .P.Clone
                End If
                If .Normal Is Nothing Then
                    ReDim Me.Normal(2)
                Else
                    Me.Normal = .Normal.Clone
                End If
                If .Color Is Nothing Then
                    ReDim Me.Color(2)
                Else
                    Me.Color = .Color.Clone
                End If
                Me.Tag = .Tag
            End With
        End Sub

    End Class

    ''' <summary>
    ''' One OBJ body: an array of OBJFacet with vertex points and optional colors. The array-taking
    ''' constructors store clones of the arrays passed, so replacing entries in the caller's arrays
    ''' does not reach this body. Array cloning is shallow, though, so the OBJFacet objects
    ''' themselves stay shared with the caller.
    ''' </summary>
    Public Class OBJBody
        Public Body() As OBJFacet
        Public Vertex() As Windows.Media.Media3D.Point3D
        Public Color() As Windows.Media.Color

        ''' <summary>
        ''' ReDim Body(0) gives one empty slot, not an empty array; Vertex and Color stay Nothing
        ''' until they are set.
        ''' </summary>
        Sub New()
            ReDim Body(0)
        End Sub

        Sub New(ByVal ClonedBodies() As OBJFacet)
            Body = ClonedBodies.Clone
        End Sub

        Sub New(ByVal ClonedBodies() As OBJFacet, ByVal ClonedVertices() As Windows.Media.Media3D.Point3D)
            Body = ClonedBodies.Clone
            Vertex = ClonedVertices.Clone
        End Sub

        Sub New(ByVal ClonedBodies() As OBJFacet, ByVal ClonedVertices() As Windows.Media.Media3D.Point3D, ByVal ClonedColors() As Windows.Media.Color)
            Body = ClonedBodies.Clone
            Vertex = ClonedVertices.Clone
            Color = ClonedColors.Clone
        End Sub

        Sub CloneVertices(ByVal ClonedVertices() As Windows.Media.Media3D.Point3D)
            Vertex = ClonedVertices.Clone
        End Sub

        ''' <summary>
        ''' ColorSize is an upper bound, so SizeColor(9) makes ten entries. Any existing colors are
        ''' discarded, because Preserve is not used.
        ''' </summary>
        Sub SizeColor(ByVal ColorSize As Integer)
            ReDim Color(ColorSize)
        End Sub
    End Class

    ''' <summary>
    ''' Holds FacetGroup entries plus an integer tag array. Depending on the constructor, Facet is
    ''' left unset, sized, or sized and filled in every slot.
    ''' </summary>
    Public Class OBJFacet
        Public Facet() As FacetGroup
        Public Tag() As Integer

        Sub New()
        End Sub

        ''' <summary>
        ''' FacetLength is an upper bound: New OBJFacet(4) gives five slots, all Nothing.
        ''' </summary>
        Sub New(ByVal FacetLength As Integer)
            ReDim Facet(FacetLength)
        End Sub

        ''' <summary>
        ''' With SizeVertices True, every slot gets a FacetGroup whose Vertices array has
        ''' VertexNumber as its upper bound. The default of 2 gives three vertex slots, so New
        ''' OBJFacet(4, True) yields five groups of three slots each. With False the slots stay
        ''' Nothing.
        ''' </summary>
        Sub New(ByVal FacetLength As Integer, ByVal SizeVertices As Boolean, Optional ByVal VertexNumber As Integer = 2)
            ReDim Facet(FacetLength)
            If SizeVertices Then
                For i = 0 To Facet.Length - 1
                    Facet(i) = New FacetGroup(VertexNumber)
                Next
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Integer vertex references with optional per-entry tags and colors; the constructors size
    ''' only Vertices.
    ''' </summary>
    Public Class FacetGroup
        Public Vertices() As Integer
        Public Tag() As Integer
        Public Color() As Windows.Media.Color
        Sub New()
        End Sub

        Sub New(ByVal VertexSize As Integer)
            ReDim Vertices(VertexSize)
        End Sub

        ''' <summary>
        ''' Stores a clone of the array, so the caller may reuse ClonedVertices.
        ''' </summary>
        Sub New(ByVal ClonedVertices() As Integer)
            Vertices = ClonedVertices.Clone
        End Sub
    End Class

    ''' <summary>
    ''' Aggregate of one body: its FeatureGeom faces, display color, bounding extents and summary
    ''' figures. IsSolid is computed lazily from the features' edge indices and cached in _isSolid.
    ''' </summary>
    Public Class BodyGeom
        Public Feature() As FeatureGeom
        Public Color As Windows.Media.Color
        Public Name As String
        Public ExtentMax As Windows.Media.Media3D.Point3D
        Public ExtentMin As Windows.Media.Media3D.Point3D
        Public SurfaceArea As Double
        Public NumVertices As Integer
        Public NumEdges As Integer
        Public Volume As Double

        Sub New()
        End Sub

        ''' <summary>
        ''' Feature must not be Nothing here, since it is cloned without a check. Only the array is
        ''' cloned, so both bodies refer to the same FeatureGeom objects; call Clone on each feature
        ''' for separate copies. Points, color and the numeric totals are value types and are copied
        ''' outright.
        ''' </summary>
        Sub New(ByVal ClonedBody As BodyGeom)
            With ClonedBody
                Me.Feature = .Feature.Clone
                Me.Color = .Color
                Me.Name = .Name
                Me.ExtentMax = .ExtentMax
                Me.ExtentMin = .ExtentMin
                Me.SurfaceArea = .SurfaceArea
                Me.NumVertices = .NumVertices
                Me.NumEdges = .NumEdges
                Me.Volume = .Volume
            End With
        End Sub

        ''' <summary>
        ''' featureSize is an upper bound: SizeFeatures(11) makes twelve new, empty FeatureGeom
        ''' objects. Existing features are dropped, and a cached IsSolid result is not recomputed
        ''' until Refresh is called.
        ''' </summary>
        Sub SizeFeatures(ByVal featureSize As Integer)
            ReDim Feature(featureSize)
            For i = 0 To Feature.Length - 1
                Feature(i) = New FeatureGeom()
            Next
        End Sub

        ''' <summary>
        ''' Nothing means the test has not run yet; IsSolid fills it on first read and Refresh
        ''' overwrites it.
        ''' </summary>
        Private _isSolid As Boolean? = Nothing
        ''' <summary>
        ''' Reruns the solid test. Call it after Feature or any feature's Edge array changes,
        ''' because IsSolid otherwise keeps returning the cached value.
        ''' </summary>
        Public Sub Refresh()
            _isSolid = DetermineIfBodyIsSolid()
        End Sub

        ReadOnly Property IsSolid As Boolean
            Get
                If Not _isSolid.HasValue Then _isSolid = DetermineIfBodyIsSolid()
                Return _isSolid.Value
            End Get
        End Property

        ''' <summary>
        ''' Counts how often each edge index is used across all features and reports a closed solid
        ''' only when every edge is used exactly twice. A tetrahedron with four triangles over six
        ''' edges gives each edge a count of 2 and returns True. Drop one triangle and three edges
        ''' fall to 1, so the result is False. Fewer than four features cannot close a volume and
        ''' return False at once.
        ''' </summary>
        Private Function DetermineIfBodyIsSolid() As Boolean
            Dim edgeDic As New Dictionary(Of Integer, Integer)
            If Feature Is Nothing OrElse Feature.Length < 4 Then Return False
            'Create a list of all the edge sets
            For f = 0 To Feature.Length - 1
                ' Every feature must have an Edge array. An edge repeated inside one feature is
                ' counted once per repeat, like an edge shared with another feature.
                For e = 0 To Feature(f).Edge.Length - 1
                    Dim edgeCount As Integer
                    If edgeDic.TryGetValue(Feature(f).Edge(e), edgeCount) Then
                        edgeDic(Feature(f).Edge(e)) += 1
                    Else
                        edgeDic.Add(Feature(f).Edge(e), 1)
                    End If
                Next
            Next
            ' An edge used three times, where three faces meet, fails the test just as an open
            ' edge used once does.
            For Each value In edgeDic
                If value.Value <> 2 Then Return False
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' One face of a body: its edge indices with per-edge flip, use and hole flags, optional holes,
    ''' plane normal, area, centroid and vertex indices. Type holds an edge count, as FeatureType
    ''' describes.
    ''' </summary>
    Public Class FeatureGeom
        ''' <summary>
        ''' Edge, EdgeFlip, EdgeUse and IsHoleEdge are parallel arrays: entry i of each describes
        ''' the same edge. Resizing one without the others breaks that pairing.
        ''' </summary>
        Public Edge() As Integer
        Public EdgeFlip() As Boolean
        Public EdgeUse() As Boolean
        Public IsHoleEdge() As Boolean
        Public Holes() As HoleGeom
        Public FeatureHasVoids As Boolean
        Public Name As String
        Public Normal As Windows.Media.Media3D.Vector3D
        Public Type As Integer
        Public Color As Windows.Media.Color
        Public Area As Double
        Public Tag As Object
        Public Info As Object
        Public Centroid As Windows.Media.Media3D.Point3D
        Public VertexPoints() As Integer
        ''' <summary>
        ''' New features count as in use until this is cleared.
        ''' </summary>
        Public UseFeature As Boolean = True

        Sub New()

        End Sub

        ''' <summary>
        ''' The Boolean's value is not read. Any call to this overload yields a triangle with three
        ''' slots in every edge array and in VertexPoints.
        ''' </summary>
        Sub New(ByVal SetAsTriangleType As Boolean)
            ReDim Edge(2)
            ReDim EdgeFlip(2)
            ReDim EdgeUse(2)
            ReDim IsHoleEdge(2)
            Type = FeatureType.Triangle
            ReDim VertexPoints(2)
        End Sub

        ''' <summary>
        ''' Edge, EdgeFlip, EdgeUse and VertexPoints are cloned without a Nothing check, so the
        ''' source must have them set; Holes and IsHoleEdge may be Nothing. Holes is cloned as an
        ''' array only, so its HoleGeom objects stay shared. Tag is copied as a reference.
        ''' </summary>
        Sub New(ByVal ClonedFeatureGeom As FeatureGeom)
            With ClonedFeatureGeom
                Me.Area = .Area
                Me.Centroid = .Centroid
                Me.Color = .Color
                Me.Edge = .Edge.Clone
                Me.EdgeFlip = .EdgeFlip.Clone
                Me.EdgeUse = .EdgeUse.Clone
                Me.FeatureHasVoids = .FeatureHasVoids
                If .Holes IsNot Nothing Then
                    Me.Holes = .Holes.Clone
                Else
                    Me.Holes = Nothing
                End If
                If .IsHoleEdge IsNot Nothing Then
                    Me.IsHoleEdge = .IsHoleEdge.Clone
                Else
                    Me.IsHoleEdge = Nothing
                End If
                Me.Name = .Name
                Me.Normal = .Normal
                Me.Tag = .Tag
                Me.Type = .Type
                Me.VertexPoints = .VertexPoints.Clone
                Me.UseFeature = .UseFeature
            End With
        End Sub

        ''' <summary>
        ''' Sizes only Edge and EdgeFlip, to edgeSize + 1 entries. EdgeUse and IsHoleEdge are sized
        ''' separately by SetEdgeUse and SetAsHoleFeature, which should be given the same bound to
        ''' keep the arrays parallel.
        ''' </summary>
        Sub SizeEdges(ByVal edgeSize As Integer)
            ReDim Edge(edgeSize)
            ReDim EdgeFlip(edgeSize)
        End Sub

        ''' <summary>
        ''' length is an upper bound: SetEdgeUse(3) makes four flags, all True by default.
        ''' </summary>
        Sub SetEdgeUse(ByVal length As Integer, Optional ByVal SetValue As Boolean = True)
            ReDim EdgeUse(length)
            For i = 0 To EdgeUse.Length - 1
                EdgeUse(i) = SetValue
            Next
        End Sub

        ''' <summary>
        ''' Sized like SetEdgeUse, but the flags default to False, so no edge counts as a hole edge
        ''' until it is marked.
        ''' </summary>
        Sub SetAsHoleFeature(ByVal length As Integer, Optional ByVal SetValue As Boolean = False)
            'Default is set false as the bodies are assumed to not hole features
            ReDim IsHoleEdge(length)
            For i = 0 To IsHoleEdge.Length - 1
                IsHoleEdge(i) = SetValue
            Next
        End Sub

        ''' <summary>
        ''' Delegates to the copy constructor, so the same sharing applies: the arrays of value
        ''' types are independent, while Holes entries and Tag are shared.
        ''' </summary>
        Function Clone() As FeatureGeom
            Return New FeatureGeom(Me)
        End Function

        ''' <summary>
        ''' Type of a feature by its edge count; a polygon's Type is its edge count itself.
        ''' </summary>
        Public Enum FeatureType
            Triangle = 3
            Quadrilateral = 4
        End Enum

    End Class

    ''' <summary>
    ''' A hole loop inside a feature: edge indices with matching flip flags, and FeatureAssoc as an
    ''' integer link to a feature.
    ''' </summary>
    Public Class HoleGeom
        Public Edge() As Integer
        Public EdgeFlip() As Boolean
        Public FeatureAssoc As Integer

        Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' An edge between the two vertex indices held in P, with the features it borders listed in
    ''' AssocFeats; IsSheetEdge reads that list.
    ''' </summary>
    Public Class EdgeGeom
        Public P() As Integer
        Public Name As String

        Public Color As Windows.Media.Color

        ''' <summary>
        ''' The parameterless and copy constructors create it empty; the index-array constructor
        ''' leaves it Nothing.
        ''' </summary>
        Public UseBody As List(Of Tuple(Of Integer, Integer))
        ''' <summary>
        ''' Initialised at declaration, so every constructor gets a list even if nothing is ever
        ''' added.
        ''' </summary>
        Public AssocFeats As New List(Of Integer)
        Public AssocBody As Integer
        Public UseEdge As Boolean
        Public isInternalEdge As Boolean
        Public Length As Double
        Public Tag As Object

        ''' <summary>
        ''' P gets two slots, one per end vertex.
        ''' </summary>
        Sub New()
            ReDim P(1)
            UseBody = New List(Of Tuple(Of Integer, Integer))
        End Sub

        Sub New(ByVal ClonedEdgeIndices As Integer())
            P = ClonedEdgeIndices.Clone
        End Sub

        ''' <summary>
        ''' Both lists are copied into new List instances, so adding to one edge's lists does not
        ''' change the other's; the tuples inside are immutable. A source with Nothing lists yields
        ''' empty ones. P must be set on the source.
        ''' </summary>
        Sub New(ByVal ClonedEdge As EdgeGeom)
            With ClonedEdge
                Me.P = .P.Clone
                Me.Name = .Name
                Me.Color = .Color
                If .UseBody Is Nothing Then
                    Me.UseBody = New List(Of Tuple(Of Integer, Integer))
                Else
                    Me.UseBody = New List(Of Tuple(Of Integer, Integer))(.UseBody)
                End If
                If .AssocFeats IsNot Nothing Then
                    Me.AssocFeats = New List(Of Integer)(.AssocFeats)
                Else
                    Me.AssocFeats = New List(Of Integer)
                End If
                Me.AssocBody = .AssocBody
                Me.UseEdge = .UseEdge
                Me.Length = .Length
                Me.isInternalEdge = .isInternalEdge
                Me.Tag = .Tag
            End With
        End Sub
        ''' <summary>
        ''' True when the edge borders at most one distinct feature: fewer than two entries, a
        ''' second entry of -1, or the same feature listed twice. AssocFeats {4, 9} gives False;
        ''' {4}, {4, -1} and {4, 4} give True. Only the first two entries are read.
        ''' </summary>
        Public ReadOnly Property IsSheetEdge As Boolean
            Get
                Return AssocFeats.Count < 2 OrElse AssocFeats(1) = -1 OrElse AssocFeats(0) = AssocFeats(1)
            End Get
        End Property


        Public Function Clone() As EdgeGeom
            Return New EdgeGeom(Me)
        End Function
    End Class

    ''' <summary>
    ''' A named, colored point with a normal and optional links: UsedBy and UsedByEdge record what
    ''' uses the vertex, while Association and Tag are free references.
    ''' </summary>
    Public Class Vertex
        Public Location As Windows.Media.Media3D.Point3D
        Public Name As String
        Public Color As Windows.Media.Color
        Public VertNormal As Windows.Media.Media3D.Vector3D
        Public Tag As Object
        Public [Association] As Object
        Public VertUsed As Boolean
        Public UsedBy As ArrayList
        Public UsedByEdge As List(Of Integer)

        Sub New()
        End Sub

        ''' <summary>
        ''' UsedBy must be set on the source, since its Count is read without a check. Its entries
        ''' are copied one by one into a new ArrayList, so the two lists are separate but the items
        ''' are shared references. UsedByEdge is copied only when present; the ArrayList capacity
        ''' argument is only a size hint.
        ''' </summary>
        Sub New(ByVal ClonedVertex As Vertex)

            With ClonedVertex
                Me.Color = .Color
                Me.Location = .Location
                Me.Name = .Name
                Me.Tag = .Tag
                If .UsedBy.Count > 0 Then
                    Me.UsedBy = New ArrayList(.UsedBy.Count - 1)
                Else
                    Me.UsedBy = New ArrayList()
                End If
                For i = 0 To .UsedBy.Count - 1
                    Me.UsedBy.Add(.UsedBy(i))
                Next

                Me.VertNormal = .VertNormal
                Me.VertUsed = .VertUsed
                Me.Association = .Association
                If .UsedByEdge IsNot Nothing Then Me.UsedByEdge = New List(Of Integer)(.UsedByEdge)
            End With

        End Sub

        ''' <summary>
        ''' Sets only location, name and color. UsedBy stays Nothing, so a vertex made here needs
        ''' UsedBy set before it is passed to the copy constructor.
        ''' </summary>
        Sub New(ByVal NewLocation As Windows.Media.Media3D.Point3D, ByVal NewName As String, ByVal NewColor As Windows.Media.Color)
            Location = NewLocation
            Name = NewName
            Color = NewColor
        End Sub

        Function Clone() As Vertex
            Return New Vertex(Me)
        End Function


    End Class

    Public Class Nurbs
        Sub New()


        End Sub


    End Class


    ''' <summary>
    ''' A group of features of one body, identified by PatchID, with its boundary entries and those
    ''' entries grouped per neighboring patch in BoundarySets. The list properties expose private
    ''' fields directly and start as Nothing; endPoints and SplitBoundaries are the exceptions.
    ''' </summary>
    Public Class Patch
        Public SplitBoundaries As New List(Of Integer)
        Public Tag As Object
        Private _index As Integer
        Private _body As Integer

        Private _feats As List(Of Integer)
        Private _boundaries As List(Of Integer)
        Private _boundarySet As List(Of List(Of Integer))
        Private _boundaryNeighbor As List(Of Integer)
        Public endPoints As List(Of List(Of Integer))

        Property FeatureList As List(Of Integer)
            Get
                Return Me._feats
            End Get
            Set(value As List(Of Integer))
                Me._feats = value
            End Set
        End Property
        Property FeatureBoundary As List(Of Integer)
            Get
                Return Me._boundaries
            End Get
            Set(value As List(Of Integer))
                Me._boundaries = value
            End Set
        End Property
        Property BoundarySets As List(Of List(Of Integer))
            Get
                Return Me._boundarySet
            End Get
            Set(value As List(Of List(Of Integer)))
                Me._boundarySet = value
            End Set
        End Property
        Property BoundaryNeighbor As List(Of Integer)
            Get
                Return Me._boundaryNeighbor
            End Get
            Set(value As List(Of Integer))
                Me._boundaryNeighbor = value
            End Set
        End Property
        Property PatchID As Integer
            Get
                Return Me._index
            End Get
            Set(value As Integer)
                Me._index = value
            End Set
        End Property
        ''' <summary>
        ''' Read-only: the body index is fixed by the constructor.
        ''' </summary>
        ReadOnly Property BodyIndex As Integer
            Get
                Return Me._body
            End Get
        End Property
        Public Sub New(ByVal BodyID As Integer, ByVal PatchID As Integer)
            Me._index = PatchID
            Me._body = BodyID
            Me.endPoints = New List(Of List(Of Integer))()
        End Sub

        ''' <summary>
        ''' Groups the entries of FeatureBoundary by the patch on the other side. PatchDictionary
        ''' maps each boundary entry to the patches that touch it. The first listed patch that is
        ''' not this one becomes the group key, or -1 if every listed patch is this one. Groups keep
        ''' first-seen order: for patch 1 with boundaries 10, 11 and 12 mapping to {1,2}, {1,3} and
        ''' {2,1}, the result is [[10, 12], [11]].
        ''' </summary>
        Private Sub GenerateBoundarySets(ByVal PatchDictionary As Dictionary(Of Integer, List(Of Integer)))
            Dim arrays As List(Of Integer)() = New List(Of Integer)(3) {}
            Dim length As Integer = 0
            Dim keySet As New Dictionary(Of Integer, Integer)()
            For i = 0 To Me._boundaries.Count - 1
                ' Every boundary entry must be a key of PatchDictionary, or the lookup throws
                ' KeyNotFoundException.
                Dim item As List(Of Integer) = PatchDictionary(Me._boundaries(i))
                Dim key As Integer = -1
                For j = 0 To item.Count - 1
                    If item(j) <> Me._index Then
                        key = item(j)
                        Exit For
                    End If
                Next
                If key < 0 Then
                    key = key
                End If
                Dim value As Integer
                ' keySet maps each neighbor key to its slot in arrays, so later entries with the
                ' same neighbor join the existing group.
                If keySet.TryGetValue(key, value) Then
                    If arrays(value) Is Nothing Then arrays(value) = New List(Of Integer)()
                    arrays(value).Add(Me._boundaries(i))
                Else
                    ' length is the next unused slot. arrays starts with four slots and is
                    ' extended by exactly one whenever a fifth or later distinct neighbor appears.
                    If length > (arrays.Length - 1) Then
                        ReDim Preserve arrays(length)
                    End If
                    keySet.Add(key, length)
                    value = length
                    If arrays(value) Is Nothing Then arrays(value) = New List(Of Integer)()
                    arrays(value).Add(Me._boundaries(i))
                    length += 1
                End If
            Next
            ' Slots that never received a group stay Nothing and are skipped here.
            Dim list As New List(Of List(Of Integer))()
            For i = 0 To arrays.Length - 1
                If arrays(i) IsNot Nothing Then list.Add(arrays(i))
            Next
            Me._boundarySet = list
        End Sub

        ''' <summary>
        ''' BoundarySets must already hold a list, since Add is called on it directly.
        ''' </summary>
        Public Sub AddBoundarySet(ByVal AddedItem As List(Of Integer))
            Me._boundarySet.Add(AddedItem)
        End Sub

    End Class

    ''' <summary>
    ''' Settings for a text label placed in 3D space with an optional arrow; a plain field holder
    ''' whose constructor sets nothing.
    ''' </summary>
    Public Class Label3D
        Public Text As String
        Public Font As String
        Public Size As Single
        Public UseArrow As Boolean
        Public ArrowColor As Windows.Media.Color
        Public ArrowEnd As Windows.Media.Media3D.Point3D
        Public LabelCenter As Windows.Media.Media3D.Point3D
        Public LabelDirection As Windows.Media.Media3D.Vector3D
        Public LabelUp As Windows.Media.Media3D.Vector3D
        Public BrushColor As Windows.Media.Color
        Public BushOpacity As Single

        Sub New()

        End Sub

    End Class

    ''' <summary>
    ''' Rendering options for a body: WPF diffuse, specular and emissive materials with their enable
    ''' flags, opacity, color, specular power, representation text and edge display. The material
    ''' references start as Nothing and the rest at their type defaults.
    ''' </summary>
    Public Class BodyDisplay
        Public DiffuseMat As Windows.Media.Media3D.DiffuseMaterial
        Public SpecularMat As Windows.Media.Media3D.SpecularMaterial
        Public EmissiveMat As Windows.Media.Media3D.EmissiveMaterial
        Public DiffuseIsEnabled As Boolean
        Public SpecularIsEnabled As Boolean
        Public EmissiveIsEnabled As Boolean
        Public MaterialOnBothSides As Boolean
        Public Opacity As Double
        Public Color As Windows.Media.Color
        Public SpecularPwr As Double
        Public Representation As String
        Public ShowEdges As Boolean


        Sub New()

        End Sub

    End Class


    ''' <summary>
    ''' A string tag attached to a set of points; Loc starts as Nothing.
    ''' </summary>
    Public Class STag
        Public Loc() As Windows.Media.Media3D.Point3D
        Public Tag As String

        'Contains the Tag object that will provide the functionality for the STL
        Sub New()
        End Sub


    End Class

    ''' <summary>
    ''' An integer array for an edge's tag data; it starts as Nothing.
    ''' </summary>
    Public Class ETag
        Public UseFeature() As Integer

        'Contains the Tag objects for the Edge
        Sub New()

        End Sub

    End Class


    ''' <summary>
    ''' Feature indices with a Tag array that is either parallel to them or sized independently.
    ''' </summary>
    Public Class ParallelFeatures
        Public FeatureIndex() As Integer
        Public Tag() As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Both arrays get FeatureIndexSize + 1 entries, so Tag(i) pairs with FeatureIndex(i).
        ''' </summary>
        Public Sub New(ByVal FeatureIndexSize As Integer)
            ReDim FeatureIndex(FeatureIndexSize)
            ReDim Tag(FeatureIndexSize)
        End Sub

        ''' <summary>
        ''' Tag is sized separately here, so the two arrays need not have the same length.
        ''' </summary>
        Public Sub New(ByVal FeatureIndexSize As Integer, ByVal TagSize As Integer)
            ReDim FeatureIndex(FeatureIndexSize)
            ReDim Tag(TagSize)
        End Sub

        ''' <summary>
        ''' FeatureIndex must be set on the source. Tag is cloned only when present and is otherwise
        ''' left Nothing.
        ''' </summary>
        Public Sub New(ByVal ClonedParallelFeature As ParallelFeatures)
            With ClonedParallelFeature
                Me.FeatureIndex = .FeatureIndex.Clone
                If .Tag IsNot Nothing Then Me.Tag = .Tag.Clone
            End With
        End Sub
    End Class

    ''' <summary>
    ''' A mesh as an Elements array plus a Verts array. Sizes passed to the constructors and the
    ''' Size methods are upper bounds, and resizing discards the existing contents.
    ''' </summary>
    Public Class Mesh
        Public Element() As Elements
        Public Vertex() As Verts


        Public Sub New()
        End Sub

        Public Sub New(ByVal ElementSize As Integer)
            ReDim Element(ElementSize)
        End Sub

        Public Sub New(ByVal ElementSize As Integer, ByVal VertexSize As Integer)
            ReDim Element(ElementSize)
            ReDim Vertex(VertexSize)
        End Sub

        ''' <summary>
        ''' Only the arrays are cloned; the Elements and Verts objects inside are shared with the
        ''' caller.
        ''' </summary>
        Public Sub New(ByVal ClonedElements() As Elements, ByVal ClonedVertices() As Verts)
            Element = ClonedElements.Clone
            Vertex = ClonedVertices.Clone
        End Sub

        Public Sub SizeVertexArray(ByVal Size As Integer)
            ReDim Vertex(Size)
        End Sub

        Public Sub SizeElementArray(ByVal Size As Integer)
            ReDim Element(Size)
        End Sub
    End Class


    ''' <summary>
    ''' One mesh element: its vertex indices, a type code from eType, an ID, and working arrays that
    ''' the face extraction fills. Neighbor and FaceUse have one slot per face.
    ''' </summary>
    Public Class Elements
        Public VIndices() As Integer
        Public Type As Integer
        ''' <summary>
        ''' The dictionary path of MeshFaceSeparator records this ID as the owning element, whereas
        ''' the neighbor path records array positions.
        ''' </summary>
        Public ID As Integer
        Public Centroid As Point3Ds
        ''' <summary>
        ''' Filled with -1 per face before neighbor detection. Afterwards each slot holds the array
        ''' index of the element across that face, or stays -1 on the outer boundary.
        ''' </summary>
        Public Neighbor() As Integer
        ''' <summary>
        ''' Marks the faces already written by the interior pass, so a face shared by two elements
        ''' is emitted only once.
        ''' </summary>
        Public FaceUse() As Boolean
        ''' <summary>
        ''' TagNeighborIndices sets this to a Dictionary(Of Integer, Integer), replacing anything
        ''' stored earlier.
        ''' </summary>
        Public Tag As Object

        Sub New()
        End Sub

        ''' <summary>
        ''' Keeps a reference to Indices, unlike CloneVertexIndices, so later changes to the
        ''' caller's array show up in this element.
        ''' </summary>
        Sub New(ByVal ElementID As Integer, ByVal ElementType As Integer, ByVal Indices() As Integer)
            ID = ElementID
            Type = ElementType
            VIndices = Indices
        End Sub

        Sub New(ByVal VertexSize As Integer)
            ReDim VIndices(VertexSize)
        End Sub

        ''' <summary>
        ''' Copies only the vertex indices (cloned), the type and the ID; Centroid, Neighbor,
        ''' FaceUse and Tag start empty in the copy.
        ''' </summary>
        Sub New(ByVal ClonedElement As Elements)
            With ClonedElement
                Me.VIndices = .VIndices.Clone
                Me.Type = .Type
                Me.ID = .ID
            End With
        End Sub

        ''' <summary>
        ''' Vertexsize is an upper bound, so SizeVertices(3) makes four indices, all 0; previous
        ''' indices are dropped.
        ''' </summary>
        Sub SizeVertices(ByVal Vertexsize As Integer)
            ReDim VIndices(Vertexsize)
        End Sub

        Sub CloneVertexIndices(ByVal Indices() As Integer)
            VIndices = Indices.Clone
        End Sub

        ''' <summary>
        ''' Maps a type code to its text label; any code outside eType gives "N/A".
        ''' </summary>
        Shared Function GetTypeName(ByVal Element As Elements) As String
            Select Case Element.Type
                Case modMeshClasses.Elements.eType.Tri3
                    Return "TRI3"
                Case modMeshClasses.Elements.eType.Tri6
                    Return "TRI6"
                Case modMeshClasses.Elements.eType.Quad4
                    Return "QUAD4"
                Case modMeshClasses.Elements.eType.Quad8
                    Return "QUAD8"
                Case modMeshClasses.Elements.eType.Tetra4
                    Return "TETRA4"
                Case modMeshClasses.Elements.eType.Tetra10
                    Return "TETRA10"
                Case modMeshClasses.Elements.eType.Pyramid5
                    Return "PYRA5"
                Case modMeshClasses.Elements.eType.Pyramid13
                    Return "PYRA13"
                Case modMeshClasses.Elements.eType.Wedge6
                    Return "PENTA6"
                Case modMeshClasses.Elements.eType.Wedge15
                    Return "PENTA15"
                Case modMeshClasses.Elements.eType.Hex8
                    Return "HEXA8"
                Case modMeshClasses.Elements.eType.Hex20
                    Return "HEXA20"
                Case Else
                    Return "N/A"
            End Select
        End Function


        ''' <summary>
        ''' MemberwiseClone is shallow. Unlike the copy constructor it keeps every field, but
        ''' VIndices, Neighbor, FaceUse, Centroid and Tag are the same objects as in the original.
        ''' </summary>
        Public Function Clone() As Elements
            Return Me.MemberwiseClone
        End Function

        ''' <summary>
        ''' Element type codes stored in Type, the same codes GetTypeName reads.
        ''' </summary>
        Public Enum eType
            Tri3 = 23
            Quad4 = 24
            Tri6 = 26
            Quad8 = 28
            Tetra4 = 34
            Pyramid5 = 35
            Wedge6 = 36
            Hex8 = 38
            Tetra10 = 310
            Pyramid13 = 313
            Wedge15 = 315
            Hex20 = 320
        End Enum
    End Class

    ''' <summary>
    ''' Linear element type codes (the Elements.eType codes of the first-order types).
    ''' </summary>
    Public Enum ElementTypes
        linTri = 23
        linQuad = 24
        linWedg = 36
        linBric = 38
    End Enum

    ''' <summary>
    ''' A mesh vertex: a single-precision location, an integer tag, a used flag, and a UsedBy slot.
    ''' During neighbor detection MeshFaceSeparator fills UsedBy with a List(Of Integer) of element
    ''' positions and clears it afterwards.
    ''' </summary>
    Public Class Verts
        ''' <summary>
        ''' Every instance starts with a new point at the origin. The constructors that take a
        ''' Point3Ds replace it with that very object rather than a copy.
        ''' </summary>
        Public Loc As New Point3Ds
        Public Tag As Integer
        Public IsUsed As Boolean
        Public UsedBy As Object

        Public Sub New()

        End Sub

        Public Sub New(ByVal Location As Point3Ds)
            Loc = Location
        End Sub

        Public Sub New(ByVal Location As Windows.Media.Media3D.Point3D)
            Loc = New Point3Ds(Location)
        End Sub

        Public Sub New(ByVal Location As Point3Ds, ByVal Used As Boolean)
            Loc = Location
            IsUsed = Used
        End Sub

        Public Sub New(ByVal Location As Point3Ds, ByVal Used As Boolean, ByVal TagInteger As Integer)
            Loc = Location
            IsUsed = Used
            Tag = TagInteger
        End Sub

        ''' <summary>
        ''' Loc is copied as a reference, so both vertices share one Point3Ds object and moving one
        ''' moves the other. UsedBy is not carried over.
        ''' </summary>
        Public Sub New(ByVal ClonedVert As Verts)
            With ClonedVert
                Me.Loc = .Loc
                Me.Tag = .Tag
                Me.IsUsed = .IsUsed
            End With
        End Sub
    End Class


    ''' <summary>
    ''' An integer face vertex list with a CellItem of two integers, created with each instance.
    ''' </summary>
    Public Class MeshFace
        Public FaceMesh() As Integer
        Public Cells As New CellItem
    End Class

    Public Class CellItem
        Public Cell0 As Integer
        Public Cell1 As Integer
    End Class

    ''' <summary>
    ''' Extracts faces from a volume mesh held in the Verts and Elements arrays given to the
    ''' constructor. Results come back as a pair of six-array tuples: arrays 1 to 4 hold face vertex
    ''' indices (array 4 is -1 for triangles), array 5 the first element, and array 6 the element on
    ''' the other side or -1. The working arrays _mf1 to _mf6 and _meshIndex are instance state
    ''' shared by the helpers, so one instance runs one extraction at a time.
    ''' </summary>
    Public Class MeshFaceSeparator


        'Input will be an array of the Verts (done)
        'Input will also be a list of the volume elements (done)
        'Output will be a list of all of the pertinent information 

        'This needs to be thread-safe.

        Private _meshIndex As Integer = 0
        ''' <summary>
        ''' One dictionary per vertex index, selected by the smallest vertex index of a face. Each
        ''' maps the face's remaining sorted indices to the face's row in the _mf arrays.
        ''' </summary>
        Private _faceDictionary() As Dictionary(Of Tuple(Of Integer, Integer, Integer), Integer)
        Public MeshSize As Integer
        ''' <summary>
        ''' _mf1 to _mf6 are parallel arrays of equal length; row r across all six describes one
        ''' face. _meshIndex is the next free row in the dictionary path.
        ''' </summary>
        Private _mf1() As Integer
        Private _mf2() As Integer
        Private _mf3() As Integer
        Private _mf4() As Integer
        Private _mf5() As Integer
        Private _mf6() As Integer
        Private _verts() As Verts
        Private _elements() As Elements
        Private _getInteriors As Boolean
        Private _statWin As windowStatText
        Private _stat As System.Windows.Controls.TextBox
        Private _showStat As Boolean = True
        ''' <summary>
        ''' The face count that triggers the next progress line; it rises by one million each time a
        ''' line is shown.
        ''' </summary>
        Private _prevStat As Integer = 1000000
        Private _useDictionaryExtract As Boolean = True
        ''' <summary>
        ''' Milliseconds per stage of the neighbor path, added in stage order.
        ''' </summary>
        Private _dT As New List(Of Long)
        Private _inclSurf As Boolean = False

        ''' <summary>
        ''' Keeps the caller's arrays, not copies, so the neighbor path writes into those elements
        ''' and vertices. The dictionary overload of GetMeshFaces sets _meshIndex back to 0 on each
        ''' call.
        ''' </summary>
        Public Sub New(ByRef Vertices() As Verts, ByRef Elements() As Elements, Optional ByVal GetInteriorFaces As Boolean = True, Optional UseDirectDictionaryMethod As Boolean = True)
            'Instantiates the MeshFaceSeparator
            _verts = Vertices
            _elements = Elements
            _getInteriors = GetInteriorFaces
            _useDictionaryExtract = UseDirectDictionaryMethod

        End Sub

        ''' <summary>
        ''' When False, the dictionary path skips Tri3, Tri6, Quad4 and Quad8 elements, so only the
        ''' faces of volume elements are collected.
        ''' </summary>
        Public Property IncludeSurfaces As Boolean
            Get
                Return _inclSurf
            End Get
            Set(value As Boolean)
                _inclSurf = value
            End Set
        End Property

        ''' <summary>
        ''' Asks for the progress window, which is still suppressed for meshes under one million
        ''' elements.
        ''' </summary>
        Public Property ShowStatus As Boolean
            Get
                Return _showStat
            End Get
            Set(value As Boolean)
                _showStat = value
            End Set
        End Property

        ''' <summary>
        ''' Times the extraction and returns its result unchanged: Item1 holds the faces seen once,
        ''' and Item2 holds the shared faces when interior faces were requested.
        ''' </summary>
        Public Function GetFaces() As Tuple(Of Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()), Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()))
            Dim doDict As Boolean = False
            Dim watch As New Stopwatch
            watch.Start()
            Dim out As Tuple(Of Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()), Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()))
            If doDict Then
                out = GetMeshFaces(_getInteriors, True)
            Else
                out = GetMeshFaces(_getInteriors)
            End If
            watch.Stop()
            Dim length As Long = watch.ElapsedMilliseconds
            Return out
        End Function


        ''' <summary>
        ''' Dictionary path: PlaceMeshFaceDictionary registers every face of every element. The
        ''' first element to produce a face is recorded, and any later one overwrites the sixth
        ''' array, so faces seen once keep -1. The rows are then split: rows still at -1 go to the
        ''' _ms arrays (Item1) and the rest to the _me arrays (Item2), the latter only if
        ''' GetInteriorFaces is set. When interior faces are not requested, Item2 is a tuple of six
        ''' Nothing arrays. Any failure shows a message box and returns Nothing.
        ''' </summary>
        Private Function GetMeshFaces(ByVal GetInteriorFaces As Boolean) As Tuple(Of Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()), Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()))

            ' Progress output is shown only for a million elements or more.
            If _elements.Length < 1000000 Then _showStat = False
            Dim resizing As Boolean = True
            If _elements Is Nothing Then Return Nothing

            If _showStat Then
                _statWin = New windowStatText
                _stat = New System.Windows.Controls.TextBox
                _statWin.scrollViewer.Content = _stat
                _statWin.Left = 400
                _statWin.Top = 300
                _statWin.Show()
                UpdateStatus("Preparing Data Arrays" & vbCrLf)
            End If

            Dim myDictComp As New modCompare.DictPoint3DSComparer


            Dim errorI As Integer
            Try
                errorI = 1
                ' Vertex indices are used directly as positions in this array, so it must reach
                ' the largest index. With 1-based indices the largest is _verts.Length, which this
                ' upper bound covers with room to spare.
                ReDim _faceDictionary(_verts.Length + 100)
            Catch ex As Exception
                MsgBox("Failed to pre-size the dictionary array: " & ex.Message & vbCrLf & "i: " & errorI.ToString & " redim: " & (_elements.Length * 6).ToString)
            End Try

            Try
                _meshIndex = 0
                errorI = 2
                ' Initial room for 2.2 faces per element, converted to an Integer upper bound:
                ' 1,000 elements give 2,201 rows. ResizeFaceMeshes grows all six arrays together
                ' when this runs out.
                ReDim _mf1(_elements.Length * 2.2)
                errorI = 3
                ReDim _mf2(_elements.Length * 2.2)
                errorI = 4
                ReDim _mf3(_elements.Length * 2.2)
                errorI = 5
                ReDim _mf4(_elements.Length * 2.2)
                errorI = 6
                ReDim _mf5(_elements.Length * 2.2)
                errorI = 7
                ReDim _mf6(_elements.Length * 2.2)
                errorI = 8
                If _showStat Then UpdateStatus("Data Arrays successfully sized" & vbCrLf)
            Catch ex As Exception
                MsgBox("Failed to pre-size the mesh array: " & ex.Message & vbCrLf & "i: " & errorI.ToString & " redim: " & CInt(_elements.Length * 2.5).ToString)
            End Try

            Dim i As Integer
            Try
                For i = 0 To _elements.Length - 1
                    Dim el As Elements = _elements(i)
                    Dim id As Integer = el.ID
                    If el.VIndices IsNot Nothing Then
                        Select Case el.Type
                            Case modMeshClasses.Elements.eType.Tri3 'three node triangle
                                ' Surface elements add a single face each, and only when
                                ' IncludeSurfaces is set; GoTo jumps to the progress check for
                                ' this element.
                                If Not _inclSurf Then GoTo next_i
                                Dim Face() As Integer = {el.VIndices(0), el.VIndices(1), el.VIndices(2)}
                                PlaceMeshFaceDictionary(Face, id)
                            Case modMeshClasses.Elements.eType.Tri6 'six node triangle
                                If Not _inclSurf Then GoTo next_i
                                ' Only the three corner indices are used, so the extra nodes of
                                ' higher-order elements never take part in face matching.
                                Dim Face() As Integer = {el.VIndices(0), el.VIndices(1), el.VIndices(2)}
                                PlaceMeshFaceDictionary(Face, id)
                            Case modMeshClasses.Elements.eType.Quad4 'four node quadrilateral
                                If Not _inclSurf Then GoTo next_i
                                Dim Face() As Integer = {el.VIndices(0), el.VIndices(1), el.VIndices(2), el.VIndices(3)}
                                PlaceMeshFaceDictionary(Face, id)
                            Case modMeshClasses.Elements.eType.Quad8 'eight node quadrilateral
                                If Not _inclSurf Then GoTo next_i
                                Dim Face() As Integer = {el.VIndices(0), el.VIndices(1), el.VIndices(2), el.VIndices(3)}
                                PlaceMeshFaceDictionary(Face, id)
                            Case modMeshClasses.Elements.eType.Tetra4 '4-node Tetrahedral 
                                ' The vertex order within a face only sets the stored orientation
                                ' of the row. Matching in PlaceMeshFaceDictionary uses sorted
                                ' indices, so two elements list a shared face in opposite orders
                                ' and still pair up.
                                Dim Face1() As Integer = {el.VIndices(0), el.VIndices(2), el.VIndices(1)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(0), el.VIndices(1), el.VIndices(3)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(1), el.VIndices(2), el.VIndices(3)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(0), el.VIndices(3), el.VIndices(2)}
                                PlaceMeshFaceDictionary(Face1, id)
                            ' The ten-node tetrahedron uses the same four corner faces as Tetra4
                            ' and ignores its mid-side nodes.
                            Case modMeshClasses.Elements.eType.Tetra10 '10-Node Tetrahedral
                                Dim Face1() As Integer = {el.VIndices(0), el.VIndices(2), el.VIndices(1)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(0), el.VIndices(1), el.VIndices(3)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(1), el.VIndices(2), el.VIndices(3)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(0), el.VIndices(3), el.VIndices(2)}
                                PlaceMeshFaceDictionary(Face1, id)
                            ' Four triangles around the apex at index 4, then the quadrilateral
                            ' base; the 13-node form shares the five corner nodes.
                            Case modMeshClasses.Elements.eType.Pyramid5, modMeshClasses.Elements.eType.Pyramid13 'Pyramid: Five Vertices
                                Dim Face1() As Integer = {el.VIndices(0), el.VIndices(1), el.VIndices(4)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(1), el.VIndices(2), el.VIndices(4)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(2), el.VIndices(3), el.VIndices(4)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(0), el.VIndices(4), el.VIndices(3)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(0), el.VIndices(3), el.VIndices(2), el.VIndices(1)}
                                PlaceMeshFaceDictionary(Face1, id)
                            ' Three quadrilateral sides, then the two triangular ends; the 15-node
                            ' form reuses the six corners.
                            Case modMeshClasses.Elements.eType.Wedge6, modMeshClasses.Elements.eType.Wedge15 'Wedge: 6 Vertices
                                Dim Face1() As Integer = {el.VIndices(0), el.VIndices(1), el.VIndices(4), el.VIndices(3)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(1), el.VIndices(2), el.VIndices(5), el.VIndices(4)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(2), el.VIndices(0), el.VIndices(3), el.VIndices(5)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(3), el.VIndices(4), el.VIndices(5)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(0), el.VIndices(2), el.VIndices(1)}
                                PlaceMeshFaceDictionary(Face1, id)
                            ' Six quadrilateral faces from the eight corner nodes; Hex20 reuses
                            ' them.
                            Case modMeshClasses.Elements.eType.Hex8, modMeshClasses.Elements.eType.Hex20 'Hexahedral 8 Vertices
                                Dim Face1() As Integer = {el.VIndices(0), el.VIndices(1), el.VIndices(5), el.VIndices(4)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(1), el.VIndices(2), el.VIndices(6), el.VIndices(5)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(2), el.VIndices(3), el.VIndices(7), el.VIndices(6)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(0), el.VIndices(4), el.VIndices(7), el.VIndices(3)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(4), el.VIndices(5), el.VIndices(6), el.VIndices(7)}
                                PlaceMeshFaceDictionary(Face1, id)
                                Face1 = {el.VIndices(0), el.VIndices(3), el.VIndices(2), el.VIndices(1)}
                                PlaceMeshFaceDictionary(Face1, id)
                            ' Other type codes add no faces.
                            Case Else

                        End Select

                    End If

' Jump target for skipped surface elements, so they still reach the progress check.
next_i:
                    el = Nothing

                    ' Shows progress each time the face count passes another million; the
                    ' percentage is of elements processed.
                    If _showStat AndAlso _meshIndex > _prevStat Then
                        _prevStat += 1000000
                        UpdateStatus("Generated " & Format(_meshIndex, "0.00E0") & " Faces (" & Format((i / _elements.Length) * 100, "#0") & "%)" & vbCrLf)
                    End If

                Next
                If _showStat Then UpdateStatus("Shrinking Arrays" & vbCrLf)
                ' resizing stays True until every element is placed, so the error message can tell
                ' a failure in the placement loop from one in the trim that follows.
                resizing = False
                ' The dictionaries are not needed once all faces are placed. Releasing them before
                ' the trims frees memory for the copies that ReDim Preserve makes.
                _faceDictionary = Nothing
                GC.Collect()
                Try
                    ' Trims to exactly _meshIndex rows; with no faces, the upper bound -1 yields
                    ' empty arrays.
                    ReDim Preserve _mf1(_meshIndex - 1)
                    ReDim Preserve _mf2(_meshIndex - 1)
                    ReDim Preserve _mf3(_meshIndex - 1)
                    ReDim Preserve _mf4(_meshIndex - 1)
                    ReDim Preserve _mf5(_meshIndex - 1)
                    ReDim Preserve _mf6(_meshIndex - 1)
                Catch ex As Exception
                    MsgBox("Failed to resize from " & _mf6.Length & " to " & _meshIndex.ToString)
                    If _showStat Then
                        _statWin.Close()
                        _statWin = Nothing
                    End If
                    Return Nothing
                End Try

                If _showStat Then UpdateStatus("Splitting " & Format(_meshIndex, "###,###,###,###,###") & " faces" & vbCrLf)
            Catch ex As Exception
                ' Tries to put one more small dictionary into the last slot. If that fails, the
                ' message reports Dict Limit as True, which points to memory rather than the
                ' element data.
                Dim dictLimit As Boolean = True
                Try
                    Dim testDict As New Dictionary(Of Tuple(Of Integer, Integer, Integer), Integer)
                    testDict.Add(New Tuple(Of Integer, Integer, Integer)(1, 2, 3), -1)
                    _faceDictionary(_faceDictionary.Length - 1) = testDict
                    dictLimit = False
                Catch ex2 As Exception
                End Try
                MsgBox("Error: " & vbCrLf & ex.Message & vbCrLf & vbCrLf & "El Num=     " & i.ToString & vbCrLf & "fDict.Len=  " & _faceDictionary.Count & vbCrLf & "mshList.Len=" & _mf1.Count.ToString & vbCrLf & "Dictionary Use: " & resizing.ToString & vbCrLf & "Dict Limit: " & dictLimit)
                If _showStat Then
                    _statWin.Close()
                    _statWin = Nothing
                End If
                Return Nothing
            End Try


            '* '* '* '*
            'Now in another loop, split the figures into two groups.
            'scan the list until one with -1 is found.
            Dim _extI As Integer = 0
            Dim _intI As Integer = 0
            ' Sized _meshIndex + 1 so that either group can take every face; both are trimmed
            ' after the split.
            Dim _ms1(_meshIndex) As Integer
            Dim _ms2(_meshIndex) As Integer
            Dim _ms3(_meshIndex) As Integer
            Dim _ms4(_meshIndex) As Integer
            Dim _ms5(_meshIndex) As Integer
            Dim _ms6(_meshIndex) As Integer
            Dim _me1(_meshIndex) As Integer
            Dim _me2(_meshIndex) As Integer
            Dim _me3(_meshIndex) As Integer
            Dim _me4(_meshIndex) As Integer
            Dim _me5(_meshIndex) As Integer
            Dim _me6(_meshIndex) As Integer
            Try
                For i = 0 To _mf1.Length - 1
                    ' A sixth-array value of -1 means no second element produced this face. For
                    ' example, two hexahedra sharing one face produce 11 rows: 10 stay -1 and land
                    ' here, and 1 is shared.
                    If _mf6(i) = -1 Then
                        _ms1(_intI) = _mf1(i)
                        _ms2(_intI) = _mf2(i)
                        _ms3(_intI) = _mf3(i)
                        _ms4(_intI) = _mf4(i)
                        _ms5(_intI) = _mf5(i)
                        _ms6(_intI) = _mf6(i)
                        _intI += 1
                    ElseIf GetInteriorFaces Then
                        _me1(_extI) = _mf1(i)
                        _me2(_extI) = _mf2(i)
                        _me3(_extI) = _mf3(i)
                        _me4(_extI) = _mf4(i)
                        _me5(_extI) = _mf5(i)
                        _me6(_extI) = _mf6(i)
                        _extI += 1
                    End If
                Next
                'del all of the original lists
                _mf1 = Nothing
                ' The source arrays are dropped before the trims so that their memory can be
                ' reclaimed.
                _mf2 = Nothing
                _mf3 = Nothing
                _mf4 = Nothing
                _mf5 = Nothing
                _mf6 = Nothing
                ' Trimmed to the counts actually filled; when GetInteriorFaces is False, _extI
                ' stays 0 and these become empty arrays.
                ReDim Preserve _me1(_extI - 1)
                ReDim Preserve _me2(_extI - 1)
                ReDim Preserve _me3(_extI - 1)
                ReDim Preserve _me4(_extI - 1)
                ReDim Preserve _me5(_extI - 1)
                ReDim Preserve _me6(_extI - 1)
                ReDim Preserve _ms1(_intI - 1)
                ReDim Preserve _ms2(_intI - 1)
                ReDim Preserve _ms3(_intI - 1)
                ReDim Preserve _ms4(_intI - 1)
                ReDim Preserve _ms5(_intI - 1)
                ReDim Preserve _ms6(_intI - 1)
                If _showStat Then UpdateStatus("Extraction Completed" & vbCrLf)
                GC.Collect()
            Catch ex As Exception
                MsgBox("Failed to generate lists: " & ex.Message & vbCrLf & "External Size: " & _intI.ToString & vbCrLf & "Internal Size: " & _extI.ToString)
                If _showStat Then
                    _statWin.Close()
                    _statWin = Nothing
                End If
                Return Nothing
            End Try

            If _showStat Then
                _statWin.Close()
                _statWin = Nothing
            End If
            ' Item1 always holds the -1 group; Item2 carries the shared faces only on request.
            If GetInteriorFaces Then
                Return New Tuple(Of Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()), Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()))((New Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer())(_ms1, _ms2, _ms3, _ms4, _ms5, _ms6)), New Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer())(_me1, _me2, _me3, _me4, _me5, _me6))
            Else
                Return New Tuple(Of Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()), Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()))((New Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer())(_ms1, _ms2, _ms3, _ms4, _ms5, _ms6)), New Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer())(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
            End If

        End Function

        ''' <summary>
        ''' Neighbor path: finds each element's neighbor across every face first, then reads faces
        ''' from those links. Boundary faces (neighbor -1) go from SetExtFaceData into lists, and
        ''' interior faces go from SetFaceData into _mf1 to _mf6 with both elements recorded.
        ''' Element numbers here are positions in the Elements array, not IDs. Faces are produced
        ''' only for Tetra4, Pyramid5, Wedge6 and Hex8. Item2 is Nothing when interior faces are not
        ''' requested, and exceptions are rethrown to the caller.
        ''' </summary>
        Private Function GetMeshFaces(ByVal GetInteriorFaces As Boolean, ByVal UpdateVertUsedBy As Boolean) As Tuple(Of Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()), Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()))
            'A scalable method for using multiple processors to do 
            'the neighbor detection of elements.
            'Instead of getting the neighbor elements as they are detected
            'During the face extraction process, we will focus on doing a batch
            'neighbor detection up-front, calculiating the neighbors of all the
            'volume elements and then extracting the faces
            Dim watch As New Stopwatch
            ' _dT is reset so that its entries line up with the stages of this call.
            _dT.Clear()
            'Determine the number of processors to use:
            Dim MaxProcessors As Integer
            Dim useMultiProcs As Boolean = False
            ' f.CFG.MaxProcessors is parsed as an integer; a non-number, or a value of 1 or less,
            ' runs on one thread.
            If Integer.TryParse(f.CFG.MaxProcessors, MaxProcessors) Then
                If MaxProcessors > 1 Then
                    useMultiProcs = True
                Else
                    useMultiProcs = False
                End If
            Else
                useMultiProcs = False
                MaxProcessors = 1
            End If
            ' At most 24 ranges, matching the 24 literal range indices started below.
            If MaxProcessors > 24 Then MaxProcessors = 24
            Dim ArrayStarts(MaxProcessors - 1), ArrayEnds(MaxProcessors - 1) As Integer
            If useMultiProcs Then
                ' Splits the elements into inclusive, non-overlapping index ranges. With 100
                ' elements on 4 processors, the bucket is 25 and the ranges are 0-25, 26-51, 52-77
                ' and 78-99; the last end is always forced to the final element. With fewer
                ' elements than processors, later ranges can come out empty (start 2, end 1), and
                ' their tasks do nothing.
                Dim bucket As Integer = _elements.Length \ MaxProcessors
                ArrayStarts(0) = 0
                ArrayEnds(0) = bucket
                For i = 1 To MaxProcessors - 1
                    ArrayStarts(i) = ArrayEnds(i - 1) + 1
                    ArrayEnds(i) = Math.Min(ArrayStarts(i) + bucket, _elements.Length - 1)
                Next
                ArrayEnds(ArrayEnds.Length - 1) = _elements.Length - 1
            End If

            Try
                watch.Start()
                ' Neighbor detection needs the per-vertex UsedBy lists and the -1-filled Neighbor
                ' and FaceUse arrays, which are built only here. Calling with UpdateVertUsedBy
                ' False requires them to exist already.
                If UpdateVertUsedBy Then
                    'Adds a pointer from the _verts to the list
                    'of the _elements the vertices are used by
                    FindVolVertexUseBy()
                    SizeFaceDataArrays()
                End If

                watch.Stop()
                _dT.Add(watch.ElapsedMilliseconds)

                watch.Restart()
                If useMultiProcs Then
                    'Multiprocessor version
                    Dim strArray As ElementNeighborDetection
                    Dim ArrayOfTasks(MaxProcessors - 1) As Task
                    Dim iTask As Integer = 0
                    ' A single detector serves every task. Each task passes its own range index,
                    ' writes only the Neighbor slots of elements in that range, and only reads the
                    ' shared UsedBy lists.
                    strArray = New ElementNeighborDetection(_verts, _elements)
                    strArray.SetStarts = ArrayStarts
                    strArray.SetEnds = ArrayEnds
                    For i = 0 To ArrayOfTasks.Length - 1
                        ' Each lambda passes a literal index, so no loop variable is captured. The
                        ' chain stops as soon as the task array is full, which happens within the
                        ' first pass.
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(0))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(1))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(2))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(3))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(4))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(5))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(6))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(7))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(8))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(9))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(10))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(11))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(12))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(13))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(14))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(15))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(16))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(17))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(18))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(19))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(20))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(21))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(22))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                        ArrayOfTasks(iTask) = Task.Factory.StartNew(Sub() strArray.FindElementNeighbors(23))
                        iTask += 1
                        If ArrayOfTasks.Length = iTask Then Exit For
                    Next
                    ' All ranges must finish before any faces are read from the Neighbor arrays.
                    Task.WaitAll(ArrayOfTasks)
                Else
                    'SingleProcessor Version
                    Dim strArray As New ElementNeighborDetection(_verts, _elements)
                    Try
                        ' With SetStarts and SetEnds unset, the detector covers the whole element
                        ' array as range 0.
                        strArray.FindElementNeighbors(0)
                    Catch ex As Exception
                        Throw New Exception("Extraction Did not complete. Please report")
                    End Try

                End If

                watch.Stop()
                _dT.Add(watch.ElapsedMilliseconds)

                ' Repeats the size gate for the progress window, which opens only now, after the
                ' neighbor stage.
                If _elements.Length < 1000000 Then _showStat = False
                If _elements Is Nothing Then Return Nothing

                If _showStat Then
                    _statWin = New windowStatText
                    _stat = New System.Windows.Controls.TextBox
                    _statWin.scrollViewer.Content = _stat
                    _statWin.Left = 400
                    _statWin.Top = 300
                    _statWin.Show()
                    UpdateStatus("Preparing Data Arrays" & vbCrLf)
                End If

                Dim errorI As Integer
                Try
                    errorI = 1
                    ReDim _faceDictionary(_verts.Length + 100)
                Catch ex As Exception
                    MsgBox("Failed to pre-size the dictionary array: " & ex.Message & vbCrLf & "i: " & errorI.ToString & " redim: " & (_elements.Length * 6).ToString)
                End Try

                Try
                    'Heavy alteration from the UDFExtract Method, necessary
                    'for the element to face association determination
                    Dim esize As Integer = _elements.Length
                    ' Without interior faces only a token array is needed: esize 1 gives three
                    ' rows, which the interior pass never touches.
                    If Not GetInteriorFaces Then esize = 1
                    errorI = 2
                    ReDim _mf1(esize * 2.2)
                    errorI = 3
                    ReDim _mf2(esize * 2.2)
                    errorI = 4
                    ReDim _mf3(esize * 2.2)
                    errorI = 5
                    ReDim _mf4(esize * 2.2)
                    errorI = 6
                    ReDim _mf5(esize * 2.2)
                    errorI = 7
                    ReDim _mf6(esize * 2.2)
                    errorI = 8
                    If _showStat Then UpdateStatus("Data Arrays successfully sized" & vbCrLf)
                Catch ex As Exception
                    MsgBox("Failed to pre-size the mesh array: " & ex.Message & vbCrLf & "i: " & errorI.ToString & " redim: " & CInt(_elements.Length * 2.5).ToString)
                End Try

                ' Boundary faces are collected in lists because their count is not known in
                ' advance; they are converted to arrays at the end.
                Dim _mfE1 As New List(Of Integer)
                Dim _mfE2 As New List(Of Integer)
                Dim _mfE3 As New List(Of Integer)
                Dim _mfE4 As New List(Of Integer)
                Dim _mfE5 As New List(Of Integer)
                Dim _mfE6 As New List(Of Integer)

                watch.Restart()
                'This loop determines the EXTERNAL FACES ONLY
                For e = 0 To _elements.Length - 1
                    ' Elements with at least one open face go through SetExtFaceData, which adds
                    ' one row per -1 slot.
                    Dim el As Elements = _elements(e)
                    If el.Neighbor.Contains(-1) Then
                        SetExtFaceData(el.Type, el.Neighbor, el.VIndices, e, _mfE1, _mfE2, _mfE3, _mfE4, _mfE5, _mfE6)
                    End If
                    el = Nothing
                Next
                watch.Stop()
                _dT.Add(watch.ElapsedMilliseconds)


                watch.Restart()
                'This step adds knowledge about which index in the 
                'neighbor array links to which volume.
                'This prevents duplicate element associations, which 
                'can be common.
                TagNeighborIndices()
                watch.Stop()
                _dT.Add(watch.ElapsedMilliseconds)
                Dim myInc As Integer = 0
                watch.Restart()
                ' Each shared face is written once. Element e writes face i only if that slot is
                ' still unmarked, then marks it and, through the Tag dictionary, the neighbor's
                ' slot that points back to e. For elements 3 and 8 sharing a face, element 3
                ' writes the row with 3 as source and 8 as neighbor; when element 8 is reached,
                ' its matching slot is already True.
                If GetInteriorFaces Then
                    'This loop determines the INTERNAL FACES
                    For e = 0 To _elements.Length - 1
                        Dim el As Elements = _elements(e)
                        For i = 0 To el.Neighbor.Length - 1
                            If Not el.FaceUse(i) AndAlso el.Neighbor(i) > -1 Then
                                Dim neighborIndex As Integer = el.Neighbor(i)
                                SetFaceData(el.Type, el.VIndices, myInc, i, e, neighborIndex)
                                myInc += 1
                                ' The rows are full; _meshIndex is set so that ResizeFaceMeshes
                                ' grows the arrays past the current count.
                                If myInc > _mf1.Length - 1 Then
                                    _meshIndex = myInc
                                    ResizeFaceMeshes()
                                End If
                                el.FaceUse(i) = True
                                ' The neighbor's Tag maps element e to the first of its face slots
                                ' whose neighbor is e.
                                Dim usedF As Dictionary(Of Integer, Integer) = CType(_elements(neighborIndex).Tag, Dictionary(Of Integer, Integer))
                                _elements(neighborIndex).FaceUse(usedF(e)) = True
                            End If
                        Next
                        el = Nothing
                        If _showStat AndAlso myInc > _prevStat Then
                            _prevStat += 1000000
                            UpdateStatus("Generated " & Format(_meshIndex, "0.00E0") & " Faces (" & Format((e / _elements.Length) * 100, "#0") & "%)" & vbCrLf)
                        End If
                    Next
                    'Resize the arrays
                    ReDim Preserve _mf1(myInc - 1)
                    ' Together with the line above, trims the interior arrays to myInc rows, the
                    ' number of interior faces written.
                    ReDim Preserve _mf2(myInc - 1)
                    ReDim Preserve _mf3(myInc - 1)
                    ReDim Preserve _mf4(myInc - 1)
                    ReDim Preserve _mf5(myInc - 1)
                    ReDim Preserve _mf6(myInc - 1)
                End If
                watch.Stop()
                _dT.Add(watch.ElapsedMilliseconds)

                watch.Restart()
                'Clear the memory out
                Dim out As Tuple(Of Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()), Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()))

                ' Each list is copied into an array of exactly its size; an empty list gives upper
                ' bound -1 and so an empty array.
                Dim mfE1 As Integer() = {}
                ReDim mfE1(_mfE1.Count - 1)
                _mfE1.CopyTo(mfE1)
                _mfE1.Clear()

                Dim mfE2 As Integer() = {}
                ReDim mfE2(_mfE2.Count - 1)
                _mfE2.CopyTo(mfE2)
                _mfE2.Clear()

                Dim mfE3 As Integer() = {}
                ReDim mfE3(_mfE3.Count - 1)
                _mfE3.CopyTo(mfE3)
                _mfE3.Clear()

                Dim mfE4 As Integer() = {}
                ReDim mfE4(_mfE4.Count - 1)
                _mfE4.CopyTo(mfE4)
                _mfE4.Clear()

                Dim mfE5 As Integer() = {}
                ReDim mfE5(_mfE5.Count - 1)
                _mfE5.CopyTo(mfE5)
                _mfE5.Clear()

                Dim mfE6 As Integer() = {}
                ReDim mfE6(_mfE6.Count - 1)
                _mfE6.CopyTo(mfE6)
                _mfE6.Clear()

                ' Removes the UsedBy lists from every vertex once the neighbors are known,
                ' releasing the per-vertex lists built at the start.
                If UpdateVertUsedBy Then
                    'Removes pointer test candidate
                    ClearVolVertexUseBy()
                End If
                watch.Stop()
                _dT.Add(watch.ElapsedMilliseconds)

                Dim EXT As New Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer())(mfE1, mfE2, mfE3, mfE4, mfE5, mfE6)
                Dim INT As Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer())
                ' Here Item2 is Nothing itself, not a tuple of Nothing arrays as in the dictionary
                ' overload.
                If GetInteriorFaces Then
                    INT = New Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer())(_mf1, _mf2, _mf3, _mf4, _mf5, _mf6)
                    out = New Tuple(Of Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()), Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()))(EXT, INT)
                Else
                    out = New Tuple(Of Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()), Tuple(Of Integer(), Integer(), Integer(), Integer(), Integer(), Integer()))(EXT, Nothing)
                End If

                Return out

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Registers one element face. The sorted indices select a bucket by the smallest index and
        ''' form a key from the other three, with -1 in the last place for triangles. A new key gets
        ''' a fresh row with the element in array 5 and -1 in array 6. A repeated key only writes
        ''' the element into array 6 of the existing row. Faces (7, 3, 5) and (5, 7, 3) both sort to
        ''' 3, 5, 7, so the second lands in bucket 3 under key (5, 7, -1) and completes the first
        ''' face's row.
        ''' </summary>
        Private Sub PlaceMeshFaceDictionary(ByVal VertexIndices() As Integer, ByVal ElementID As Integer)
            Dim Face As Integer() = GetFaceIndices(VertexIndices)

            Dim index As Integer
            Dim subDict As Dictionary(Of Tuple(Of Integer, Integer, Integer), Integer) = Nothing
            Dim keyV As Tuple(Of Integer, Integer, Integer) = New Tuple(Of Integer, Integer, Integer)(Face(1), Face(2), Face(3))
            subDict = _faceDictionary(Face(0))
            If subDict IsNot Nothing Then
                If subDict.TryGetValue(keyV, index) Then
                    ' A face met a third time overwrites this value again, so only the last extra
                    ' element is kept.
                    _mf6(index) = ElementID
                Else
                    _faceDictionary(Face(0)).Add(keyV, _meshIndex)
                    ' Rows keep the vertex order of the element's face list, not the sorted order,
                    ' so orientation is preserved.
                    _mf1(_meshIndex) = VertexIndices(0)
                    _mf2(_meshIndex) = VertexIndices(1)
                    _mf3(_meshIndex) = VertexIndices(2)
                    If VertexIndices.Length = 3 Then
                        _mf4(_meshIndex) = -1
                    Else
                        _mf4(_meshIndex) = VertexIndices(3)
                    End If
                    _mf5(_meshIndex) = ElementID
                    _mf6(_meshIndex) = -1
                    _meshIndex += 1
                    ' Grows the arrays as soon as the next row would fall outside them.
                    If _meshIndex >= _mf1.Length Then ResizeFaceMeshes()
                End If
            Else
                ' This is the first face whose smallest vertex is this one, so the bucket
                ' dictionary is created on demand.
                subDict = New Dictionary(Of Tuple(Of Integer, Integer, Integer), Integer)
                subDict.Add(keyV, _meshIndex)
                _faceDictionary(Face(0)) = subDict
                _mf1(_meshIndex) = VertexIndices(0)
                _mf2(_meshIndex) = VertexIndices(1)
                _mf3(_meshIndex) = VertexIndices(2)
                If VertexIndices.Length = 3 Then
                    _mf4(_meshIndex) = -1
                Else
                    _mf4(_meshIndex) = VertexIndices(3)
                End If

                _mf5(_meshIndex) = ElementID
                _mf6(_meshIndex) = -1
                _meshIndex += 1
                If _meshIndex >= _mf1.Length Then ResizeFaceMeshes()
            End If

        End Sub

        ''' <summary>
        ''' Gives each element's Tag a Dictionary from neighbor element index to the first face slot
        ''' that holds it. Boundary slots are entered too, under -1. If an element lists the same
        ''' neighbor in two slots, only the first is recorded: Neighbor {8, -1, 8, 2} gives 8 to 0,
        ''' -1 to 1 and 2 to 3.
        ''' </summary>
        Private Sub TagNeighborIndices()

            For i = 0 To _elements.Length - 1
                Dim usedDict As New Dictionary(Of Integer, Integer)
                For j = 0 To _elements(i).Neighbor.Length - 1
                    If Not usedDict.ContainsKey(_elements(i).Neighbor(j)) Then usedDict.Add(_elements(i).Neighbor(j), j)
                Next
                _elements(i).Tag = usedDict
            Next
        End Sub

        ''' <summary>
        ''' Writes one interior face row at Index from the element's face slot FaceNum. The vertex
        ''' order per slot matches the slot order used by ElementNeighborDetection and
        ''' SetExtFaceData, so slot i of Neighbor always names the element across these vertices.
        ''' The fourth array gets -1 for triangular faces.
        ''' </summary>
        Private Sub SetFaceData(ByVal Type As Integer, ByVal VIndices() As Integer, ByVal Index As Integer, ByVal FaceNum As Integer, ByVal SourceElement As Integer, ByVal NeighborElement As Integer)
            Select Case Type
                Case modMeshClasses.Elements.eType.Tetra4
                    _mf4(Index) = -1
                    Select Case FaceNum
                        Case 0
                            _mf1(Index) = VIndices(0)
                            _mf2(Index) = VIndices(1)
                            _mf3(Index) = VIndices(3)
                        Case 1
                            _mf1(Index) = VIndices(1)
                            _mf2(Index) = VIndices(2)
                            _mf3(Index) = VIndices(3)
                        Case 2
                            _mf1(Index) = VIndices(2)
                            _mf2(Index) = VIndices(0)
                            _mf3(Index) = VIndices(3)
                        Case 3
                            _mf1(Index) = VIndices(0)
                            _mf2(Index) = VIndices(2)
                            _mf3(Index) = VIndices(1)
                    End Select

                Case modMeshClasses.Elements.eType.Pyramid5
                    Select Case FaceNum
                        Case 0
                            _mf1(Index) = VIndices(0)
                            _mf2(Index) = VIndices(1)
                            _mf3(Index) = VIndices(4)
                            _mf4(Index) = -1
                        Case 1
                            _mf1(Index) = VIndices(1)
                            _mf2(Index) = VIndices(2)
                            _mf3(Index) = VIndices(4)
                            _mf4(Index) = -1
                        Case 2
                            _mf1(Index) = VIndices(2)
                            _mf2(Index) = VIndices(3)
                            _mf3(Index) = VIndices(4)
                            _mf4(Index) = -1
                        Case 3
                            _mf1(Index) = VIndices(0)
                            _mf2(Index) = VIndices(4)
                            _mf3(Index) = VIndices(3)
                            _mf4(Index) = -1
                        Case 4
                            _mf1(Index) = VIndices(0)
                            _mf2(Index) = VIndices(3)
                            _mf3(Index) = VIndices(2)
                            _mf4(Index) = VIndices(1)
                    End Select

                Case modMeshClasses.Elements.eType.Wedge6
                    Select Case FaceNum
                        Case 0
                            _mf1(Index) = VIndices(0)
                            _mf2(Index) = VIndices(1)
                            _mf3(Index) = VIndices(4)
                            _mf4(Index) = VIndices(3)
                        Case 1
                            _mf1(Index) = VIndices(1)
                            _mf2(Index) = VIndices(2)
                            _mf3(Index) = VIndices(5)
                            _mf4(Index) = VIndices(4)
                        Case 2
                            _mf1(Index) = VIndices(2)
                            _mf2(Index) = VIndices(0)
                            _mf3(Index) = VIndices(3)
                            _mf4(Index) = VIndices(5)
                        Case 3
                            _mf1(Index) = VIndices(3)
                            _mf2(Index) = VIndices(4)
                            _mf3(Index) = VIndices(5)
                            _mf4(Index) = -1
                        Case 4
                            _mf1(Index) = VIndices(0)
                            _mf2(Index) = VIndices(2)
                            _mf3(Index) = VIndices(1)
                            _mf4(Index) = -1
                    End Select
                Case modMeshClasses.Elements.eType.Hex8
                    Select Case FaceNum
                        Case 0
                            _mf1(Index) = VIndices(0)
                            _mf2(Index) = VIndices(1)
                            _mf3(Index) = VIndices(5)
                            _mf4(Index) = VIndices(4)
                        Case 1
                            _mf1(Index) = VIndices(1)
                            _mf2(Index) = VIndices(2)
                            _mf3(Index) = VIndices(6)
                            _mf4(Index) = VIndices(5)
                        Case 2
                            _mf1(Index) = VIndices(2)
                            _mf2(Index) = VIndices(3)
                            _mf3(Index) = VIndices(7)
                            _mf4(Index) = VIndices(6)
                        Case 3
                            _mf1(Index) = VIndices(0)
                            _mf2(Index) = VIndices(4)
                            _mf3(Index) = VIndices(7)
                            _mf4(Index) = VIndices(3)
                        Case 4
                            _mf1(Index) = VIndices(4)
                            _mf2(Index) = VIndices(5)
                            _mf3(Index) = VIndices(6)
                            _mf4(Index) = VIndices(7)
                        Case 5
                            _mf1(Index) = VIndices(0)
                            _mf2(Index) = VIndices(3)
                            _mf3(Index) = VIndices(2)
                            _mf4(Index) = VIndices(1)
                    End Select
            End Select
            ' Array 5 is the element writing the face and array 6 is the element across it, both
            ' as array positions.
            _mf5(Index) = SourceElement
            _mf6(Index) = NeighborElement
        End Sub


        ''' <summary>
        ''' Adds one row to the six lists for every face slot of this element that has no neighbor,
        ''' with -1 in the sixth list. The slot-to-vertex mapping follows SetFaceData. Wedge slot 2
        ''' starts at a different corner, (0, 3, 5, 2) against (2, 0, 3, 5), but keeps the same
        ''' cyclic order.
        ''' </summary>
        Private Sub SetExtFaceData(ByVal Type As Integer, ByVal Neighbor() As Integer, ByVal VIndices() As Integer, ByVal e As Integer, ByRef _mfE1 As List(Of Integer), ByRef _mfE2 As List(Of Integer), ByRef _mfE3 As List(Of Integer), ByRef _mfE4 As List(Of Integer), ByRef _mfE5 As List(Of Integer), ByRef _mfE6 As List(Of Integer))

            'Set the element data of the external element.
            Select Case Type
                Case modMeshClasses.Elements.eType.Tetra4
                    If Neighbor(0) = -1 Then
                        _mfE1.Add(VIndices(0))
                        _mfE2.Add(VIndices(1))
                        _mfE3.Add(VIndices(3))
                        _mfE4.Add(-1)
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(1) = -1 Then
                        _mfE1.Add(VIndices(1))
                        _mfE2.Add(VIndices(2))
                        _mfE3.Add(VIndices(3))
                        _mfE4.Add(-1)
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(2) = -1 Then
                        _mfE1.Add(VIndices(2))
                        _mfE2.Add(VIndices(0))
                        _mfE3.Add(VIndices(3))
                        _mfE4.Add(-1)
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(3) = -1 Then
                        _mfE1.Add(VIndices(0))
                        _mfE2.Add(VIndices(2))
                        _mfE3.Add(VIndices(1))
                        _mfE4.Add(-1)
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If

                Case modMeshClasses.Elements.eType.Pyramid5
                    If Neighbor(0) = -1 Then
                        _mfE1.Add(VIndices(0))
                        _mfE2.Add(VIndices(1))
                        _mfE3.Add(VIndices(4))
                        _mfE4.Add(-1)
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(1) = -1 Then
                        _mfE1.Add(VIndices(1))
                        _mfE2.Add(VIndices(2))
                        _mfE3.Add(VIndices(4))
                        _mfE4.Add(-1)
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(2) = -1 Then
                        _mfE1.Add(VIndices(2))
                        _mfE2.Add(VIndices(3))
                        _mfE3.Add(VIndices(4))
                        _mfE4.Add(-1)
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(3) = -1 Then
                        _mfE1.Add(VIndices(0))
                        _mfE2.Add(VIndices(4))
                        _mfE3.Add(VIndices(3))
                        _mfE4.Add(-1)
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(4) = -1 Then
                        _mfE1.Add(VIndices(0))
                        _mfE2.Add(VIndices(3))
                        _mfE3.Add(VIndices(2))
                        _mfE4.Add(VIndices(1))
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                Case modMeshClasses.Elements.eType.Wedge6
                    If Neighbor(0) = -1 Then
                        _mfE1.Add(VIndices(0))
                        _mfE2.Add(VIndices(1))
                        _mfE3.Add(VIndices(4))
                        _mfE4.Add(VIndices(3))
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(1) = -1 Then
                        _mfE1.Add(VIndices(1))
                        _mfE2.Add(VIndices(2))
                        _mfE3.Add(VIndices(5))
                        _mfE4.Add(VIndices(4))
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(2) = -1 Then
                        _mfE1.Add(VIndices(0))
                        _mfE2.Add(VIndices(3))
                        _mfE3.Add(VIndices(5))
                        _mfE4.Add(VIndices(2))
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(3) = -1 Then
                        _mfE1.Add(VIndices(3))
                        _mfE2.Add(VIndices(4))
                        _mfE3.Add(VIndices(5))
                        _mfE4.Add(-1)
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(4) = -1 Then
                        _mfE1.Add(VIndices(0))
                        _mfE2.Add(VIndices(2))
                        _mfE3.Add(VIndices(1))
                        _mfE4.Add(-1)
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                Case modMeshClasses.Elements.eType.Hex8
                    If Neighbor(0) = -1 Then
                        _mfE1.Add(VIndices(0))
                        _mfE2.Add(VIndices(1))
                        _mfE3.Add(VIndices(5))
                        _mfE4.Add(VIndices(4))
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(1) = -1 Then
                        _mfE1.Add(VIndices(1))
                        _mfE2.Add(VIndices(2))
                        _mfE3.Add(VIndices(6))
                        _mfE4.Add(VIndices(5))
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(2) = -1 Then
                        _mfE1.Add(VIndices(2))
                        _mfE2.Add(VIndices(3))
                        _mfE3.Add(VIndices(7))
                        _mfE4.Add(VIndices(6))
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(3) = -1 Then
                        _mfE1.Add(VIndices(0))
                        _mfE2.Add(VIndices(4))
                        _mfE3.Add(VIndices(7))
                        _mfE4.Add(VIndices(3))
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(4) = -1 Then
                        _mfE1.Add(VIndices(4))
                        _mfE2.Add(VIndices(5))
                        _mfE3.Add(VIndices(6))
                        _mfE4.Add(VIndices(7))
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
                    If Neighbor(5) = -1 Then
                        _mfE1.Add(VIndices(0))
                        _mfE2.Add(VIndices(3))
                        _mfE3.Add(VIndices(2))
                        _mfE4.Add(VIndices(1))
                        _mfE5.Add(e)
                        _mfE6.Add(-1)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Extends all six arrays together to _meshIndex plus half the element count, keeping
        ''' existing rows. With 10,000 elements and _meshIndex at 22,001, the new upper bound is
        ''' 27,001.
        ''' </summary>
        Private Sub ResizeFaceMeshes()

            ReDim Preserve _mf1(_meshIndex + CInt(_elements.Length * 0.5))
            ReDim Preserve _mf2(_meshIndex + CInt(_elements.Length * 0.5))
            ReDim Preserve _mf3(_meshIndex + CInt(_elements.Length * 0.5))
            ReDim Preserve _mf4(_meshIndex + CInt(_elements.Length * 0.5))
            ReDim Preserve _mf5(_meshIndex + CInt(_elements.Length * 0.5))
            ReDim Preserve _mf6(_meshIndex + CInt(_elements.Length * 0.5))
            If _showStat Then UpdateStatus("Increased Arrays by " & CInt(_elements.Length * 0.5).ToString & vbCrLf)
        End Sub

        ''' <summary>
        ''' Returns the face's vertex indices in ascending order as a four-entry key, appending -1
        ''' for triangles, so (9, 2, 4) becomes (2, 4, 9, -1). The input is cloned, so the caller's
        ''' order survives. Faces of other sizes are returned sorted at their own length.
        ''' </summary>
        Private Function GetFaceIndices(ByVal Verts() As Integer) As Integer()
            Dim Face() As Integer = Verts.Clone
            Array.Sort(Face)

            If Face.Length = 3 Then
                Return {Face(0), Face(1), Face(2), -1}
            Else
                Return Face
            End If
        End Function

        ''' <summary>
        ''' Appends text to the status box and scrolls to the end. The dispatcher call at Background
        ''' priority lets pending higher-priority dispatcher work, such as rendering, run before
        ''' continuing, so the window updates during the long loops; the delegate itself changes
        ''' nothing.
        ''' </summary>
        Private Sub UpdateStatus(ByVal Text As String)
            _stat.Text &= Text
            _statWin.scrollViewer.ScrollToEnd()
            Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Background, New Action(Function() _stat.Text = _stat.Text))
        End Sub


        'Neighbor Search Functions
        Private Sub FindVolVertexUseBy()
            'For every element that is used, set a pointer in the vertex 
            'for the elements the vertices are used in. Notice that vertices may be used in multiple 
            ' This step adds time to the extraction process
            ' _elements with the effect that there may be a high correlation between the size 
            ' Support function of the neighbor detection process
            If _verts Is Nothing OrElse _elements Is Nothing Then Return
            ' Builds, for each vertex, the list of element positions that use it. Vertex indices
            ' are 1-based here, hence the -1 on every lookup: an element using vertex 12 adds its
            ' position to _verts(11).UsedBy. UsedBy must start as Nothing or as a List(Of
            ' Integer), since other contents fail the cast.
            For i = 0 To _elements.Length - 1
                Dim el As Elements = _elements(i)
                If el.VIndices IsNot Nothing Then
                    For j = 0 To el.VIndices.Length - 1
                        If _verts(el.VIndices(j) - 1).UsedBy Is Nothing Then
                            Dim eList As New List(Of Integer)
                            eList.Add(i)
                            _verts(el.VIndices(j) - 1).UsedBy = eList
                        Else
                            TryCast(_verts(el.VIndices(j) - 1).UsedBy, List(Of Integer)).Add(i)
                        End If
                    Next
                End If
                el = Nothing
            Next

        End Sub

        ''' <summary>
        ''' Drops the UsedBy lists of every vertex once detection is done.
        ''' </summary>
        Private Sub ClearVolVertexUseBy()

            If _verts Is Nothing Then Return
            For i = 0 To _verts.Length - 1
                _verts(i).UsedBy = Nothing
            Next

        End Sub

        ''' <summary>
        ''' Does the same as ClearVolVertexUseBy.
        ''' </summary>
        Private Sub RemoveVolVertexUseBy()
            'Removes those elements on the referenced vertex that are referred 
            If _verts Is Nothing Then Return
            For i = 0 To _verts.Length - 1
                _verts(i).UsedBy = Nothing
            Next
        End Sub

        ''' <summary>
        ''' Gives each linear volume element a Neighbor array with -1 per face (4 for a tetrahedron,
        ''' 5 for a pyramid or wedge, 6 for a hexahedron) and a FaceUse array of False per face.
        ''' Surface and higher-order types are accepted but get no arrays; other codes only show a
        ''' message.
        ''' </summary>
        Private Sub SizeFaceDataArrays()
            'For all of the elements - size the neighbor and face use arrays
            If _elements Is Nothing Then Return
            For i As Integer = 0 To _elements.Length - 1
                Dim el As Elements = _elements(i)
                If el.VIndices IsNot Nothing Then
                    Select Case el.Type
                        Case modMeshClasses.Elements.eType.Tetra4 '4-node Tetrahedral 
                            el.Neighbor = {-1, -1, -1, -1}
                            el.FaceUse = New Boolean(3) {}
                        Case modMeshClasses.Elements.eType.Pyramid5 'Pyramid: Five Vertices
                            el.Neighbor = {-1, -1, -1, -1, -1}
                            el.FaceUse = New Boolean(4) {}
                        Case modMeshClasses.Elements.eType.Wedge6 'Wedge: 6 Vertices
                            el.Neighbor = {-1, -1, -1, -1, -1}
                            el.FaceUse = New Boolean(4) {}
                        Case modMeshClasses.Elements.eType.Hex8 'Hexahedral 8 Vertices
                            el.Neighbor = {-1, -1, -1, -1, -1, -1}
                            el.FaceUse = New Boolean(5) {}
                        Case modMeshClasses.Elements.eType.Tri3, modMeshClasses.Elements.eType.Quad4, modMeshClasses.Elements.eType.Tri6, modMeshClasses.Elements.eType.Quad8, modMeshClasses.Elements.eType.Tetra10, modMeshClasses.Elements.eType.Pyramid13, modMeshClasses.Elements.eType.Wedge15, modMeshClasses.Elements.eType.Hex20

                        Case Else
                            MsgBox("Unknown Element encountered: EL " & i & ", Type=" & el.Type)

                    End Select
                    el = Nothing
                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Finds, for elements in an index range, the element across each face, using the UsedBy lists
    ''' of the face's vertices. The arrays are the caller's, so results are written straight into
    ''' their Neighbor arrays. Ranges for parallel runs are given through SetStarts and SetEnds as
    ''' inclusive bounds, indexed by the number passed to FindElementNeighbors.
    ''' </summary>
    Public Class ElementNeighborDetection
        Private _verts() As Verts
        Private _elements() As Elements
        Private _starts() As Integer
        Private _ends() As Integer
        Public Property SetStarts As Integer()
            Get
                Return _starts
            End Get
            Set(value As Integer())
                _starts = value
            End Set
        End Property
        Public Property SetEnds As Integer()
            Get
                Return _ends
            End Get
            Set(value As Integer())
                _ends = value
            End Set
        End Property
        Public Sub New(ByRef Vertices() As Verts, ByRef Elements() As Elements)
            _verts = Vertices
            _elements = Elements
        End Sub

        ''' <summary>
        ''' Same detection as the range-index overload, over StartElement to EndElement inclusive;
        ''' -1 for EndElement means the last element.
        ''' </summary>
        Public Sub FindElementNeighbors(ByVal StartElement As Integer, ByVal EndElement As Integer)

            'This method makes a few assumptions
            '1. Vertices meet in a convex formation (unlikely that there will be a mistake.
            'This is the "standard" implementation for all element formations
            'Solution is available by drawing out all of the tetrahedral element possibilities in several configurations
            'For a very simple algorithm (the lengths are not that long) but a long time was taken to 
            'search for an existing algorithm
            Dim vUsedBy0, vUsedBy1, vUsedBy2, vUsedBy3, vUsedBy4, vUsedBy5, vUsedBy6, vUsedBy7 As List(Of Integer)
            vUsedBy0 = New List(Of Integer)
            vUsedBy1 = New List(Of Integer)
            vUsedBy2 = New List(Of Integer)
            vUsedBy3 = New List(Of Integer)
            vUsedBy4 = New List(Of Integer)
            vUsedBy5 = New List(Of Integer)
            vUsedBy6 = New List(Of Integer)
            vUsedBy7 = New List(Of Integer)
            If EndElement = -1 Then EndElement = _elements.Length - 1
            Dim watch As New Stopwatch
            watch.Start()
            Try
                For e = StartElement To EndElement
                    Dim el As Elements = _elements(e)
                    If el.VIndices IsNot Nothing Then
                        ' Index 3 is read before the type is checked, so every element in range
                        ' with VIndices set needs at least four indices. Neighbor must already be
                        ' sized for its type. The UsedBy lists are copied into new lists before
                        ' counting.
                        vUsedBy0 = New List(Of Integer)(CType(_verts(el.VIndices(0) - 1).UsedBy, List(Of Integer)))
                        vUsedBy1 = New List(Of Integer)(CType(_verts(el.VIndices(1) - 1).UsedBy, List(Of Integer)))
                        vUsedBy2 = New List(Of Integer)(CType(_verts(el.VIndices(2) - 1).UsedBy, List(Of Integer)))
                        vUsedBy3 = New List(Of Integer)(CType(_verts(el.VIndices(3) - 1).UsedBy, List(Of Integer)))

                        Select Case el.Type
                            'Only applicable to four noded elements
                            'Note that positive values are reserved for elements neighbors
                            Case modMeshClasses.Elements.eType.Tetra4 '4-node Tetrahedral 
                                ' Each call passes the lists of one face's corners in the slot
                                ' order that SetFaceData and SetExtFaceData use; the result is the
                                ' neighbor's array position or -1.
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy1, vUsedBy3}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy1, vUsedBy2, vUsedBy3}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy2, vUsedBy3, vUsedBy0}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy2, vUsedBy1}, e)

                            Case modMeshClasses.Elements.eType.Pyramid5 'Pyramid: Five Vertices
                                vUsedBy4 = New List(Of Integer)(CType(_verts(el.VIndices(4) - 1).UsedBy, List(Of Integer)))
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy1, vUsedBy4}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy1, vUsedBy2, vUsedBy4}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy2, vUsedBy3, vUsedBy4}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy4, vUsedBy3}, e)
                                el.Neighbor(4) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy3, vUsedBy2, vUsedBy1}, e)
                            Case modMeshClasses.Elements.eType.Wedge6 'Wedge: 6 Vertices
                                vUsedBy4 = New List(Of Integer)(CType(_verts(el.VIndices(4) - 1).UsedBy, List(Of Integer)))
                                vUsedBy5 = New List(Of Integer)(CType(_verts(el.VIndices(5) - 1).UsedBy, List(Of Integer)))
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy1, vUsedBy4, vUsedBy3}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy1, vUsedBy2, vUsedBy5, vUsedBy4}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy2, vUsedBy0, vUsedBy3, vUsedBy5}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy3, vUsedBy4, vUsedBy5}, e)
                                el.Neighbor(4) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy2, vUsedBy1}, e)
                            Case modMeshClasses.Elements.eType.Hex8 'Hexahedral 8 Vertices
                                vUsedBy4 = New List(Of Integer)(CType(_verts(el.VIndices(4) - 1).UsedBy, List(Of Integer)))
                                vUsedBy5 = New List(Of Integer)(CType(_verts(el.VIndices(5) - 1).UsedBy, List(Of Integer)))
                                vUsedBy6 = New List(Of Integer)(CType(_verts(el.VIndices(6) - 1).UsedBy, List(Of Integer)))
                                vUsedBy7 = New List(Of Integer)(CType(_verts(el.VIndices(7) - 1).UsedBy, List(Of Integer)))
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy1, vUsedBy5, vUsedBy4}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy1, vUsedBy2, vUsedBy6, vUsedBy5}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy2, vUsedBy3, vUsedBy7, vUsedBy6}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy4, vUsedBy7, vUsedBy3}, e)
                                el.Neighbor(4) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy4, vUsedBy5, vUsedBy6, vUsedBy7}, e)
                                el.Neighbor(5) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy3, vUsedBy2, vUsedBy1}, e)
                        End Select
                        el = Nothing
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try
            watch.Stop()
            Dim dT As Long = watch.ElapsedMilliseconds
        End Sub


        ''' <summary>
        ''' Runs detection on the range at position BoundsIndex of SetStarts and SetEnds. If either
        ''' is unset, both become a single range over all elements, and only BoundsIndex 0 is valid.
        ''' </summary>
        Public Sub FindElementNeighbors(ByVal BoundsIndex As Integer)
            Dim vUsedBy0, vUsedBy1, vUsedBy2, vUsedBy3, vUsedBy4, vUsedBy5, vUsedBy6, vUsedBy7 As List(Of Integer)
            vUsedBy0 = New List(Of Integer)
            vUsedBy1 = New List(Of Integer)
            vUsedBy2 = New List(Of Integer)
            vUsedBy3 = New List(Of Integer)
            vUsedBy4 = New List(Of Integer)
            vUsedBy5 = New List(Of Integer)
            vUsedBy6 = New List(Of Integer)
            vUsedBy7 = New List(Of Integer)
            If _starts Is Nothing OrElse _ends Is Nothing Then
                ReDim _starts(0)
                ReDim _ends(0)
                _ends(0) = _elements.Length - 1
                _starts(0) = 0
            End If
            ' Ranges are inclusive; a range whose start is past its end runs no iterations.
            Dim e0 As Integer = _starts(BoundsIndex)
            Dim e1 As Integer = _ends(BoundsIndex)
            Dim watch As New Stopwatch
            watch.Start()
            Try
                For e = e0 To e1
                    Dim el As Elements = _elements(e)
                    If el.VIndices IsNot Nothing Then
                        vUsedBy0 = New List(Of Integer)(CType(_verts(el.VIndices(0) - 1).UsedBy, List(Of Integer)))
                        vUsedBy1 = New List(Of Integer)(CType(_verts(el.VIndices(1) - 1).UsedBy, List(Of Integer)))
                        vUsedBy2 = New List(Of Integer)(CType(_verts(el.VIndices(2) - 1).UsedBy, List(Of Integer)))
                        vUsedBy3 = New List(Of Integer)(CType(_verts(el.VIndices(3) - 1).UsedBy, List(Of Integer)))

                        Select Case el.Type
                            'Only applicable to four noded elements
                            'Note that positive values are reserved for elements neighbors
                            Case modMeshClasses.Elements.eType.Tetra4 '4-node Tetrahedral 
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy1, vUsedBy3}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy1, vUsedBy2, vUsedBy3}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy2, vUsedBy3, vUsedBy0}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy2, vUsedBy1}, e)

                            Case modMeshClasses.Elements.eType.Pyramid5 'Pyramid: Five Vertices
                                vUsedBy4 = New List(Of Integer)(CType(_verts(el.VIndices(4) - 1).UsedBy, List(Of Integer)))
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy1, vUsedBy4}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy1, vUsedBy2, vUsedBy4}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy2, vUsedBy3, vUsedBy4}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy4, vUsedBy3}, e)
                                el.Neighbor(4) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy3, vUsedBy2, vUsedBy1}, e)
                            Case modMeshClasses.Elements.eType.Wedge6 'Wedge: 6 Vertices
                                vUsedBy4 = New List(Of Integer)(CType(_verts(el.VIndices(4) - 1).UsedBy, List(Of Integer)))
                                vUsedBy5 = New List(Of Integer)(CType(_verts(el.VIndices(5) - 1).UsedBy, List(Of Integer)))
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy1, vUsedBy4, vUsedBy3}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy1, vUsedBy2, vUsedBy5, vUsedBy4}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy2, vUsedBy0, vUsedBy3, vUsedBy5}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy3, vUsedBy4, vUsedBy5}, e)
                                el.Neighbor(4) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy2, vUsedBy1}, e)
                            Case modMeshClasses.Elements.eType.Hex8 'Hexahedral 8 Vertices
                                vUsedBy4 = New List(Of Integer)(CType(_verts(el.VIndices(4) - 1).UsedBy, List(Of Integer)))
                                vUsedBy5 = New List(Of Integer)(CType(_verts(el.VIndices(5) - 1).UsedBy, List(Of Integer)))
                                vUsedBy6 = New List(Of Integer)(CType(_verts(el.VIndices(6) - 1).UsedBy, List(Of Integer)))
                                vUsedBy7 = New List(Of Integer)(CType(_verts(el.VIndices(7) - 1).UsedBy, List(Of Integer)))
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy1, vUsedBy5, vUsedBy4}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy1, vUsedBy2, vUsedBy6, vUsedBy5}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy2, vUsedBy3, vUsedBy7, vUsedBy6}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy4, vUsedBy7, vUsedBy3}, e)
                                el.Neighbor(4) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy4, vUsedBy5, vUsedBy6, vUsedBy7}, e)
                                el.Neighbor(5) = GetFaceNeighbor(New List(Of Integer)() {vUsedBy0, vUsedBy3, vUsedBy2, vUsedBy1}, e)
                        End Select
                        el = Nothing
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try
            watch.Stop()
            Dim dT As Long = watch.ElapsedMilliseconds
        End Sub

        ''' <summary>
        ''' Standalone form that takes the arrays directly instead of the stored ones, with the same
        ''' preconditions: Vertices must carry UsedBy lists, and each element's Neighbor must be
        ''' sized. Returns the same two arrays as a Tuple(Of Elements(), Verts()), typed as Object.
        ''' </summary>
        Public Function FindElementNeighbors(ByVal Elements() As Elements, ByVal Vertices() As Verts, Optional ByVal StartElement As Integer = 0, Optional ByVal EndElement As Integer = -1) As Object
            'There's a general way to do this, and there's a VERY slow way to do this that takes a long time (checking all of the vertices to see if 
            'that vertex, VOIL, FOUND YOU!!!
            'The way to do this, is to store a list of element vertices in a vertex. This only needs to be done once. Implement the current method for sure
            '
            'This updated method still stores as the vertex, but instead of using a string as a key value, it uses an array in sorted order. This array
            ' is placed in a dictionary object. Reference the SLE thread for source code of the dictionary object and the custom comparer used to 
            'compare arrays. Notice that the values had to be sorted for the compare function as the values used in the face "face creation" algorithm
            'may differ slightly. Because we know the values are integer values and UNLIKELY to be negative, no Math.Abs function had to be called to 
            'make the All of the values positive before sorting
            Dim VUseBy0, VUseBy1, VUseBy2, vUseBy3, VUseBy4, VUseBy5, VUseBy6, vUseBy7 As List(Of Integer)
            VUseBy0 = New List(Of Integer)
            VUseBy1 = New List(Of Integer)
            VUseBy2 = New List(Of Integer)
            vUseBy3 = New List(Of Integer)
            VUseBy4 = New List(Of Integer)
            VUseBy5 = New List(Of Integer)
            VUseBy6 = New List(Of Integer)
            vUseBy7 = New List(Of Integer)
            If EndElement = -1 Then EndElement = Elements.Length - 1
            Dim watch As New Stopwatch
            watch.Start()
            Try
                For e = StartElement To EndElement
                    Dim el As Elements = Elements(e)
                    If el.VIndices IsNot Nothing Then
                        VUseBy0 = New List(Of Integer)(CType(Vertices(el.VIndices(0) - 1).UsedBy, List(Of Integer)))
                        VUseBy1 = New List(Of Integer)(CType(Vertices(el.VIndices(1) - 1).UsedBy, List(Of Integer)))
                        VUseBy2 = New List(Of Integer)(CType(Vertices(el.VIndices(2) - 1).UsedBy, List(Of Integer)))
                        vUseBy3 = New List(Of Integer)(CType(Vertices(el.VIndices(3) - 1).UsedBy, List(Of Integer)))

                        Select Case el.Type
                            'Only applicable to four noded elements
                            'Note that positive values are reserved for elements neighbors
                            Case modMeshClasses.Elements.eType.Tetra4 '4-node Tetrahedral 
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {VUseBy0, VUseBy1, vUseBy3}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {VUseBy1, VUseBy2, vUseBy3}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {VUseBy2, vUseBy3, VUseBy0}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {VUseBy0, VUseBy2, VUseBy1}, e)

                            Case modMeshClasses.Elements.eType.Pyramid5 'Pyramid: Five Vertices
                                VUseBy4 = New List(Of Integer)(CType(Vertices(el.VIndices(4) - 1).UsedBy, List(Of Integer)))
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {VUseBy0, VUseBy1, VUseBy4}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {VUseBy1, VUseBy2, VUseBy4}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {VUseBy2, vUseBy3, VUseBy4}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {VUseBy0, VUseBy4, vUseBy3}, e)
                                el.Neighbor(4) = GetFaceNeighbor(New List(Of Integer)() {VUseBy0, vUseBy3, VUseBy2, VUseBy1}, e)
                            Case modMeshClasses.Elements.eType.Wedge6 'Wedge: 6 Vertices
                                VUseBy4 = New List(Of Integer)(CType(Vertices(el.VIndices(4) - 1).UsedBy, List(Of Integer)))
                                VUseBy5 = New List(Of Integer)(CType(Vertices(el.VIndices(5) - 1).UsedBy, List(Of Integer)))
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {VUseBy0, VUseBy1, VUseBy4, vUseBy3}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {VUseBy1, VUseBy2, VUseBy5, VUseBy4}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {VUseBy2, VUseBy0, vUseBy3, VUseBy5}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {vUseBy3, VUseBy4, VUseBy5}, e)
                                el.Neighbor(4) = GetFaceNeighbor(New List(Of Integer)() {VUseBy0, VUseBy2, VUseBy1}, e)
                            Case modMeshClasses.Elements.eType.Hex8 'Hexahedral 8 Vertices
                                VUseBy4 = New List(Of Integer)(CType(Vertices(el.VIndices(4) - 1).UsedBy, List(Of Integer)))
                                VUseBy5 = New List(Of Integer)(CType(Vertices(el.VIndices(5) - 1).UsedBy, List(Of Integer)))
                                VUseBy6 = New List(Of Integer)(CType(Vertices(el.VIndices(6) - 1).UsedBy, List(Of Integer)))
                                vUseBy7 = New List(Of Integer)(CType(Vertices(el.VIndices(7) - 1).UsedBy, List(Of Integer)))
                                el.Neighbor(0) = GetFaceNeighbor(New List(Of Integer)() {VUseBy0, VUseBy1, VUseBy5, VUseBy4}, e)
                                el.Neighbor(1) = GetFaceNeighbor(New List(Of Integer)() {VUseBy1, VUseBy2, VUseBy6, VUseBy5}, e)
                                el.Neighbor(2) = GetFaceNeighbor(New List(Of Integer)() {VUseBy2, vUseBy3, vUseBy7, VUseBy6}, e)
                                el.Neighbor(3) = GetFaceNeighbor(New List(Of Integer)() {VUseBy0, VUseBy4, vUseBy7, vUseBy3}, e)
                                el.Neighbor(4) = GetFaceNeighbor(New List(Of Integer)() {VUseBy4, VUseBy5, VUseBy6, vUseBy7}, e)
                                el.Neighbor(5) = GetFaceNeighbor(New List(Of Integer)() {VUseBy0, vUseBy3, VUseBy2, VUseBy1}, e)
                        End Select
                        el = Nothing
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try
            watch.Stop()
            Dim dT As Long = watch.ElapsedMilliseconds
            Return New Tuple(Of Elements(), Verts())(Elements, Vertices)

        End Function

        ''' <summary>
        ''' Counts how many of the face's corner lists contain each element and returns the first
        ''' element other than RefElement found in all of them. For a triangular face of element 5
        ''' with lists {5, 7, 9}, {5, 7} and {5, 7, 8}, elements 5 and 7 each reach a count of 2
        ''' after two lists. In the third list 5 is RefElement, so 7 is returned. When no other
        ''' element is in every list, the result is -1.
        ''' </summary>
        Private Function GetFaceNeighbor(ByVal VertUses As Object, ByVal RefElement As Integer) As Integer
            'The Face Neighbor Method is a general way to determine the neighbor element in any mesh
            'We determine how frequently each element number is detected at each of the vertex set.
            'If the frequency of any element reaches the number of vertices in the Face less 1, the 
            'number is returned as the neighbor. The Face value is determined to be at the RefElement
            'value, so if the number appears this many times, but is NOT the reference element, is 
            'the face neighbor. 
            'Face Neighbor 
            Try
                ' VertUses must be an array of List(Of Integer); anything else throws on the cast.
                Dim VertsX As List(Of Integer)() = CType(VertUses, List(Of Integer)())
                Dim NeighborDetect As New Dictionary(Of Integer, Integer)
                Dim x, y, z As Integer
                Dim VertUsesLength As Integer = VertsX.Length
                For x = 0 To VertsX.Length - 1
                    For y = 0 To VertsX(x).Count - 1
                        If NeighborDetect.TryGetValue(VertsX(x)(y), z) Then
                            ' A count of n - 1 seen again means the element is on all n corners of
                            ' this face. An element listed twice in one corner's list would count
                            ' as an extra corner.
                            If z = VertUsesLength - 1 AndAlso VertsX(x)(y) <> RefElement Then
                                Return VertsX(x)(y)
                            Else
                                NeighborDetect(VertsX(x)(y)) += 1
                            End If
                        Else
                            NeighborDetect.Add(VertsX(x)(y), 1)
                        End If
                    Next
                Next
                Return -1
            Catch ex As Exception
                Throw ex
            End Try

        End Function

    End Class


    ''' <summary>
    ''' A single-precision point class. Being a reference type, assignment shares one object rather
    ''' than copying coordinates; Double inputs are rounded to Single.
    ''' </summary>
    Public Class Point3Ds
        Public X As Single = 0
        Public Y As Single = 0
        Public Z As Single = 0

        Sub New()

        End Sub

        Sub New(ByVal _x As Single, ByVal _y As Single, ByVal _z As Single)
            X = _x
            Y = _y
            Z = _z
        End Sub
        Sub New(ByVal _x As Double, ByVal _y As Double, ByVal _z As Double)
            X = CSng(_x)
            Y = CSng(_y)
            Z = CSng(_z)
        End Sub
        Sub New(ByVal Point As Windows.Media.Media3D.Point3D)
            X = CSng(Point.X)
            Y = CSng(Point.Y)
            Z = CSng(Point.Z)
        End Sub

        Sub New(ByVal Point As Point3Ds)
            X = Point.X
            Y = Point.Y
            Z = Point.Z
        End Sub

        Shared Function Add(ByVal Point As Point3Ds, ByVal Vector As Vector3Ds) As Point3Ds
            Return New Point3Ds(Point.X + Vector.X, Point.Y + Vector.Y, Point.Z + Vector.Z)
        End Function

        ''' <summary>
        ''' Returns point2 - point1, the vector from point1 to point2, as a double-precision WPF
        ''' vector: (1, 1, 1) and (4, 5, 1) give (3, 4, 0).
        ''' </summary>
        Shared Function Subtract(ByRef point1 As Point3Ds, ByRef point2 As Point3Ds) As Windows.Media.Media3D.Vector3D
            Return New Windows.Media.Media3D.Vector3D(point2.X - point1.X, point2.Y - point1.Y, point2.Z - point1.Z)
        End Function

        ''' <summary>
        ''' The same difference as Subtract, from StartPoint to EndPoint, but as a Vector3Ds.
        ''' </summary>
        Shared Function SubtractS(ByRef StartPoint As Point3Ds, ByRef EndPoint As Point3Ds) As Vector3Ds
            Return New Vector3Ds(EndPoint.X - StartPoint.X, EndPoint.Y - StartPoint.Y, EndPoint.Z - StartPoint.Z)
        End Function

        ''' <summary>
        ''' Widening to the WPF Point3D keeps the Single values exactly, while CPt3Ds rounds back to
        ''' Single.
        ''' </summary>
        Shared Function CPt3D(ByRef Point As Point3Ds) As Windows.Media.Media3D.Point3D
            Return New Windows.Media.Media3D.Point3D(Point.X, Point.Y, Point.Z)
        End Function

        Shared Function CPt3Ds(ByRef Point As Windows.Media.Media3D.Point3D) As Point3Ds
            Return New Point3Ds(CSng(Point.X), CSng(Point.Y), CSng(Point.Z))
        End Function
        ''' <summary>
        ''' Formats as {X,Y,Z} using the current culture's number format.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "{" & X.ToString & "," & Y.ToString & "," & Z.ToString & "}"
        End Function
    End Class

    ''' <summary>
    ''' A single-precision vector with a cached length.
    ''' </summary>
    Public Class Vector3Ds
        Public X As Single
        Public Y As Single
        Public Z As Single
        ''' <summary>
        ''' 0 means the length is not yet computed. X, Y and Z are public, so writing them directly
        ''' leaves an older cached length in place; only the Length setter and Normalize update the
        ''' cache.
        ''' </summary>
        Private _length As Single
        Public Property Length As Single
            Get
                ' A true zero vector also caches 0, so its length is simply recomputed on every
                ' read.
                If _length = 0 Then
                    _length = (((X ^ 2) + (Y ^ 2) + (Z ^ 2)) ^ 0.5)
                End If
                Return _length
            End Get
            Set(ByVal value As Single)
                ' Rescales to the requested length: (3, 4, 0) set to Length 10 gets scale 2 and
                ' becomes (6, 8, 0). For a zero vector the division by zero makes the components
                ' NaN.
                Dim scale As Single = value / GetActualLength()
                X *= scale
                Y *= scale
                Z *= scale
                ' The cache is refreshed from the new components rather than set to value, so it
                ' reflects any Single rounding.
                _length = GetActualLength()
            End Set
        End Property


        Sub New(ByVal _X As Single, ByVal _Y As Single, ByVal _Z As Single)
            X = _X
            Y = _Y
            Z = _Z
        End Sub

        Sub New(ByVal _X As Double, ByVal _Y As Double, ByVal _Z As Double)
            X = CSng(_X)
            Y = CSng(_Y)
            Z = CSng(_Z)
        End Sub

        Sub New(ByVal Vector As Windows.Media.Media3D.Vector3D)
            X = CSng(Vector.X)
            Y = CSng(Vector.Y)
            Z = CSng(Vector.Z)
            _length = CSng(Vector.Length)
        End Sub

        Sub New(ByVal Vector As Vector3Ds)
            X = Vector.X
            Y = Vector.Y
            Z = Vector.Z
            ' Reading Length on the source may also compute and cache it there.
            _length = Vector.Length
        End Sub

        ''' <summary>
        ''' Divides by the current length and caches 1: (0, 3, 4) becomes (0, 0.6, 0.8). A zero
        ''' vector yields NaN components.
        ''' </summary>
        Sub Normalize()
            _length = GetActualLength()
            X /= _length
            Y /= _length
            Z /= _length
            _length = 1.0F
        End Sub

        Private Function GetActualLength() As Single
            Return (((X ^ 2) + (Y ^ 2) + (Z ^ 2)) ^ 0.5)
        End Function

        Shared Function Add(ByVal Vector1 As Vector3Ds, ByVal Vector2 As Vector3Ds) As Vector3Ds
            Return New Vector3Ds(Vector1.X + Vector2.X, Vector1.Y + Vector2.Y, Vector1.Z + Vector2.Z)
        End Function

        Shared Function Subtract(ByVal Vector1 As Vector3Ds, ByVal Vector2 As Vector3Ds) As Vector3Ds
            Return New Vector3Ds(Vector1.X - Vector2.X, Vector1.Y - Vector2.Y, Vector1.Z - Vector2.Z)
        End Function

        Shared Function Multiply(ByVal Vector As Vector3Ds, ByVal Factor As Single) As Vector3Ds
            Return New Vector3Ds(Vector.X * Factor, Vector.Y * Factor, Vector.Z * Factor)
        End Function

        ''' <summary>
        ''' Right-handed cross product: X cross Y gives Z.
        ''' </summary>
        Shared Function CrossProduct(ByVal Vector1 As Vector3Ds, ByVal Vector2 As Vector3Ds) As Vector3Ds
            Return New Vector3Ds(Vector1.Y * Vector2.Z - Vector1.Z * Vector2.Y, Vector1.Z * Vector2.X - Vector1.X * Vector2.Z, Vector1.X * Vector2.Y - Vector1.Y * Vector2.X)
        End Function

        Shared Function DotProduct(ByVal Vector1 As Vector3Ds, ByVal Vector2 As Vector3Ds) As Single
            Return (Vector1.X * Vector2.X) + (Vector1.Y * Vector2.Y) + (Vector1.Z * Vector2.Z)
        End Function

        ''' <summary>
        ''' Computes a · (b × c), the signed volume of the parallelepiped spanned by the three
        ''' vectors; it is zero when they are coplanar.
        ''' </summary>
        Shared Function TripleProduct(ByVal a As Vector3Ds, ByVal b As Vector3Ds, ByVal c As Vector3Ds) As Single
            Return DotProduct(a, (CrossProduct(b, c)))
        End Function

        ''' <summary>
        ''' Sums the vectors component by component, rounds both the sums and the target to
        ''' RoundDigits decimals, and compares them. (1, 2, 0) and (0.5, -2, 3) sum to (1.5, 0, 3)
        ''' and match that target. Rounding hides Single noise below the chosen precision.
        ''' </summary>
        Shared Function IsSumEqual(ByVal AddVectors() As Vector3Ds, ByVal EqualsVector As Vector3Ds, Optional ByVal RoundDigits As Integer = 5) As Boolean
            Dim X As Single = 0
            Dim Y As Single = 0
            Dim Z As Single = 0
            For i = 0 To AddVectors.Length - 1
                X += AddVectors(i).X
                Y += AddVectors(i).Y
                Z += AddVectors(i).Z
            Next
            X = CSng(Math.Round(X, RoundDigits))
            Y = CSng(Math.Round(Y, RoundDigits))
            Z = CSng(Math.Round(Z, RoundDigits))
            Return X = CSng(Math.Round(EqualsVector.X, RoundDigits)) AndAlso Y = CSng(Math.Round(EqualsVector.Y, RoundDigits)) AndAlso Z = CSng(Math.Round(EqualsVector.Z, RoundDigits))
        End Function

        ''' <summary>
        ''' This overload subtracts every later point from the first: points (5, 5, 5), (1, 2, 3)
        ''' and (0, 1, 0) give (4, 2, 2), which is then rounded and compared with EqualsPoint.
        ''' AddPoints needs at least one entry.
        ''' </summary>
        Shared Function IsSumEqual(ByVal AddPoints() As Point3Ds, ByVal EqualsPoint As Vector3Ds, Optional ByVal RoundDigits As Integer = 5) As Boolean
            Dim X As Single = AddPoints(0).X
            Dim Y As Single = AddPoints(0).Y
            Dim Z As Single = AddPoints(0).Z
            For i = 1 To AddPoints.Length - 1
                X -= AddPoints(i).X
                Y -= AddPoints(i).Y
                Z -= AddPoints(i).Z
            Next
            X = CSng(Math.Round(X, RoundDigits))
            Y = CSng(Math.Round(Y, RoundDigits))
            Z = CSng(Math.Round(Z, RoundDigits))
            Return X = CSng(Math.Round(EqualsPoint.X, RoundDigits)) AndAlso Y = CSng(Math.Round(EqualsPoint.Y, RoundDigits)) AndAlso Z = CSng(Math.Round(EqualsPoint.Z, RoundDigits))
        End Function

    End Class

    ''' <summary>
    ''' A plane through three points, with a unit normal Norm and the offset D in n·p + D = 0.
    ''' </summary>
    Public Class Plane
        Public Norm As Vector3Ds
        Private U As Vector3Ds
        Private V As Vector3Ds
        Private P0 As Point3Ds
        Private _D As Single
        Public ReadOnly Property D As Single
            Get
                ' Computed on first read and cached. A plane through the origin has D = 0, so it
                ' is recomputed on each read, with the same result.
                If _D = 0 Then
                    _D = -(P0.X * Norm.X + P0.Y * Norm.Y + P0.Z * Norm.Z)
                End If
                Return _D
            End Get
        End Property

        ''' <summary>
        ''' The normal is (P1 - P0) × (P2 - P0), normalized, so points in counter-clockwise order
        ''' seen from the normal's tip: (0,0,0), (1,0,0), (0,1,0) give normal (0, 0, 1) and D = 0.
        ''' Collinear points give a zero cross product and NaN normal components.
        ''' </summary>
        Sub New(ByVal Point0 As Point3Ds, ByVal Point1 As Point3Ds, ByVal Point2 As Point3Ds)
            P0 = Point0
            U = Point3Ds.SubtractS(Point0, Point1)
            V = Point3Ds.SubtractS(Point0, Point2)
            Norm = Vector3Ds.CrossProduct(U, V)
            Norm.Normalize()
        End Sub

        ''' <summary>
        ''' Signed distance from the plane, positive on the side the normal points to. For the plane
        ''' above, point (2, 3, 5) gives 5 and point (2, 3, -1) gives -1.
        ''' </summary>
        Shared Function Distance(ByVal Point As Point3Ds, ByVal Plane As Plane) As Single
            Return Vector3Ds.DotProduct(Plane.Norm, Point3Ds.SubtractS(Plane.P0, Point))
        End Function
    End Class

    ''' <summary>
    ''' Pairs a WPF vector with an integer; both are public and unset until assigned.
    ''' </summary>
    Public Class VectorInteger
        Public Vector As Windows.Media.Media3D.Vector3D
        Public Int As Integer
        Sub New()
            'Paired array item betwen Vector3D, and it's Integer position in an external array.  
        End Sub
    End Class

    ''' <summary>
    ''' Holds an ArrayList created with each instance.
    ''' </summary>
    Public Class IntegerArrayList
        Public AL As New ArrayList
        Sub New()
            'Paired array item (type Integer Array) to an integer position holder value associated with 
        End Sub
    End Class

    ''' <summary>
    ''' An integer array wrapped in an object; UVComponents.Verts holds an array of these.
    ''' </summary>
    Public Class ArrayOfArrays
        Public Ints() As Integer

        Sub New()

        End Sub

    End Class

    ''' <summary>
    ''' A plain holder of three points, a size, a visibility flag, front and back WPF material
    ''' groups, an integer type and a tag; the constructor sets nothing.
    ''' </summary>
    Public Class ErrorIndicator
        Public TipPoint As Windows.Media.Media3D.Point3D
        Public StartPoint As Windows.Media.Media3D.Point3D
        Public ReferencePoint As Windows.Media.Media3D.Point3D
        Public Size As Double
        Public Visible As Boolean
        Public Material As Windows.Media.Media3D.MaterialGroup
        Public BackMaterial As Windows.Media.Media3D.MaterialGroup
        Public Type As Integer
        Public Tag As String

        Sub New()

        End Sub

    End Class

    ''' <summary>
    ''' Holds one new value alongside an array of old values; OldVal starts as Nothing.
    ''' </summary>
    Public Class ReplacementArray
        Public NewVal As Integer
        Public OldVal() As Integer

        'This object allows us to replace multiple values of  particular instance with 
        'a new value. Implemented in the merging method
        Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' A node record with an integer ID, a WPF Matrix3D, and three ArrayLists that start as
    ''' Nothing.
    ''' </summary>
    Public Class DAENodes
        Public Sub New()
        End Sub
        Public ID As Integer
        Public RefBy As System.Collections.ArrayList
        Public Matrix As Windows.Media.Media3D.Matrix3D
        Public instanceGeom As ArrayList
        Public instanceNode As ArrayList
    End Class

    ''' <summary>
    ''' Per-face data held as public arrays of vectors, dot products, points and vertex groups; all
    ''' start as Nothing and are sized by the caller.
    ''' </summary>
    Public Class UVComponents
        Public Sub New()
            'The object Contains the components necessary 
            'to generate and compare UV vectors of the faces.
            'This particular object contains the UV values in a set order.
            'Will also contain the domain X,Y and Midpoint, though probably not...
        End Sub
        Public U() As Windows.Media.Media3D.Vector3D
        Public V() As Windows.Media.Media3D.Vector3D
        Public UdotV() As Double
        Public UdotU() As Double
        Public VdotV() As Double
        Public UV2_UUVV() As Double
        Public V0() As Windows.Media.Media3D.Point3D
        Public _D() As Double
        Public Verts() As ArrayOfArrays

    End Class

    ''' <summary>
    ''' A plain holder of two WPF vectors, four points, a radius and an edge index array for one
    ''' facet.
    ''' </summary>
    Public Class FacetUV
        Public U As Windows.Media.Media3D.Vector3D
        Public V As Windows.Media.Media3D.Vector3D
        Public V0 As Windows.Media.Media3D.Point3D
        Public V1 As Windows.Media.Media3D.Point3D
        Public Vx As Windows.Media.Media3D.Point3D
        Public Ctr As Windows.Media.Media3D.Point3D
        Public Radius As Double
        Public edgeIndices() As Integer
    End Class

    ''' <summary>
    ''' Holds a point array and a radius array, both Nothing until assigned.
    ''' </summary>
    Public Class SphereRep
        Public Center() As Windows.Media.Media3D.Point3D
        Public Radius() As Double

    End Class

    ''' <summary>
    ''' A plain holder of end points P0 and P1, a segment vector, a center, a radius and an index;
    ''' no field is derived from another, so callers must keep them consistent.
    ''' </summary>
    Public Class EdgeData
        Public Center As Windows.Media.Media3D.Point3D
        Public Radius As Double
        Public P0 As Windows.Media.Media3D.Point3D
        Public P1 As Windows.Media.Media3D.Point3D
        Public Segment As Windows.Media.Media3D.Vector3D

        Public index As Integer
        Public Sub New()

        End Sub
    End Class

End Module

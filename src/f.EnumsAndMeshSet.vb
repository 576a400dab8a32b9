Option Compare Text

Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

Partial Public Class f
    Inherits System.Windows.Window

#Region "Enumerations"
    ''' <summary>
    ''' Members have no explicit values and number from 0 in declaration order. Inserting or
    ''' reordering a member changes the integer behind every later one, which matters for anything
    ''' that stores or compares these as Integer.
    ''' </summary>
    Private Enum LightType
        Tet
        Hex
        Tri
        Simple
        Ambient
        Custom
    End Enum
    ''' <summary>
    ''' Implicit values run from STL = 0 through ALL = 3, with the same ordering rule as LightType.
    ''' </summary>
    Private Enum MeshSource
        STL
        OBJ
        VOL
        ALL
    End Enum
    ''' <summary>
    ''' ToSurface = 0, Add = 1, Replace = 2 by position; reordering the members changes these
    ''' values.
    ''' </summary>
    Private Enum MeshAction
        ToSurface
        Add
        Replace
    End Enum
    ''' <summary>
    ''' Top = 0 through Di = 8 by position. Casting an Integer such as 9 to View does not fail; it
    ''' yields an unnamed value that matches none of the members, so a Select Case on View without
    ''' Case Else silently does nothing for it.
    ''' </summary>
    Private Enum View
        Top
        Bottom
        Right
        Left
        Front
        Back
        Iso
        Tri
        Di
    End Enum
    ''' <summary>
    ''' The display mode the view-mode button steps through. ViewMode is stored as an Integer and
    ''' an import resets it to 0, so Faces must stay first.
    ''' </summary>
    Private Enum ModelViewMode
        Faces
        Edges
        FacesEdges
    End Enum
    ''' <summary>
    ''' Volume element types as stored in Element.Type: dimension times ten plus node count, the codes
    ''' the volume mesh readers assign (34 tetra, 35 pyramid, 36 wedge, 38 hexa8).
    ''' </summary>
    Private Enum eMeshType
        eT3_Tetrahedron = 34
        eT4_Pyramid = 35
        eT6_Wedge = 36
        eT8_Brick = 38
    End Enum
#End Region

End Class

''' <summary>
''' MeshSet only groups the three structures and has no members of its own.
''' </summary>
Public Class MeshSet
    ''' <summary>
    ''' Verts is a value type. Reading Vertex(i) into a local copies it, so a change to the copy's
    ''' Tag or Loc does not reach the array unless the copy is written back or the change goes
    ''' through Vertex(i) directly.
    ''' </summary>
    Public Structure Verts
        Public Loc As Point3Ds
        ''' <summary>
        ''' Tag is 0 in a new Verts and in every slot that ReDim adds.
        ''' </summary>
        Public Tag As Integer
    End Structure

    ''' <summary>
    ''' Elements is a value type that holds an array reference. Copying an Elements copies that
    ''' reference, so two copies share one VIndices array, and a change to an index through either
    ''' copy is seen by both.
    ''' </summary>
    Public Structure Elements
        ''' <summary>
        ''' Nothing until assigned. A default Elements has no index array, so reading
        ''' VIndices.Length on it throws NullReferenceException.
        ''' </summary>
        Public VIndices() As Integer
        ''' <summary>
        ''' Type and ID are plain Integers that default to 0, and nothing here limits their range.
        ''' </summary>
        Public Type As Integer
        Public ID As Integer
    End Structure

    ''' <summary>
    ''' Copying a Mesh copies only the Element and Vertex array references, not their contents, so
    ''' both copies edit the same data. An independent mesh needs each array cloned, and each
    ''' Elements item cloned again for its VIndices, because Array.Clone is shallow.
    ''' </summary>
    Public Structure Mesh
        ''' <summary>
        ''' Both arrays are Nothing in a default Mesh, so code that reads Length must test for
        ''' Nothing first. ReDim Preserve keeps existing items when the count grows.
        ''' </summary>
        Public Element() As Elements
        Public Vertex() As Verts
    End Structure

End Class

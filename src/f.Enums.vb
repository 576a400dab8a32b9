Partial Public Class f

    ' Element.Type holds the mesh element code used by the importers and MeshFaceSeparator:
    ' dimension followed by node count (23 = TRI3, 24 = QUAD4, 34 = TETRA4, 310 = TETRA10 ...).

    ''' <summary>
    ''' Element codes under the Nastran names (SaveNAS) and the Fluent/Gmsh names (SaveMSH,
    ''' SaveGmshAscii). VB names are case-insensitive, so ElementType and ELEMENTTYPE are one
    ''' enum holding both vocabularies.
    ''' </summary>
    Friend Enum ElementType
        tri = 23
        tri6 = 26
        quad = 24
        quad8 = 28
        tet = 34
        tet10 = 310
        pyr = 35
        pri = 36
        pri15 = 315
        hex = 38
        hex20 = 320
        triangle3 = tri
        triangle6 = tri6
        quad4 = quad
        tetra4 = tet
        tetra10 = tet10
        pyramid5 = pyr
        pyramid13 = 313
        wedge6 = pri
        wedge15 = pri15
        hex8 = hex
        ''' <summary>Surface element in 3D space; every volume code is above it.</summary>
        shell3 = 33
        ''' <summary>General polyhedral cell (no fixed node count).</summary>
        polyhedron = 300
    End Enum

    ''' <summary>Element codes as named in the mesh statistics (tlbMeshInfo).</summary>
    Friend Enum FEtype
        Tria3 = 23
        Tria6 = 26
        Quad4 = 24
        Quad8 = 28
        Tetra4 = 34
        Tetra10 = 310
        Pyram5 = 35
        Pyram13 = 313
        Penta6 = 36
        Penta15 = 315
        Hexa8 = 38
        Hexa20 = 320
    End Enum

    ''' <summary>Element codes for the face-angle check and LinearizeElements: X/XX are the
    ''' quadratic (mid-side node) forms of each linear type.</summary>
    Friend Enum ElemType
        Tria = 23
        TriaX = 26
        Quad = 24
        QuadX = 28
        Tetra = 34
        TetraXX = 310
        Pyra = 35
        PyraXX = 313
        Penta = 36
        PentaXX = 315
        Hexa = 38
        HexaXX = 320
    End Enum

    ''' <summary>Element codes written by SaveCFE: Line3 is the 3-node triangle LoadCFE reads back;
    ''' no importer makes Virtual elements.</summary>
    Friend Enum MeshElemType
        Line3 = 23
        Virtual = -1
    End Enum

    ''' <summary>FeatureGeom.Type of the facets made by the wall/triangle builders: a plain
    ''' triangle (Type 3, the edge count), which the STL export writes directly.</summary>
    Friend Enum FeatureType
        TriangleInTriangleOut = 3
    End Enum
End Class

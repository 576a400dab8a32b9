Partial Public Module modMeshClasses

    Partial Public Class FeatureGeom
        ''' <summary>
        ''' Values of Type for the named shapes: the edge count, as New(True) sets 3 for a triangle and
        ''' polygons keep their edge count.
        ''' </summary>
        Public Enum FeatureType
            Triangle = 3
            Quadrilateral = 4
        End Enum
    End Class

End Module

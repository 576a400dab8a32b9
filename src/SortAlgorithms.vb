' Computes mesh-element quality measures from ordered Point3D arrays, and provides three integer
' sorts. The element measures are signed triple products for tetrahedra, pyramids, wedges and
' hexahedra, plus the smallest and largest angle between vectors from the element centroid to its
' face centers. Every face-angle method relies on the private Angle helper, and Permute drives a
' recursive swap worker. MergeSort sorts in place by recursive halving. IndexSort is a counting
' sort, run either serially or as three Parallel.For passes of ParallelIndexSort workers that
' share the caller's array and one count array. The passes count values, total each value band,
' then write each band at its prefix-sum offset, and each Parallel.For blocks until done, so the
' passes run strictly in that order.
Imports System.Threading.Tasks
Imports System.Windows.Media.Media3D

''' <summary>
''' Holds no state; each method reads only its Points argument, so the order of points in the array
''' decides which vertices form which faces and edges.
''' </summary>
Public Class VolMeshCheck
    ''' <summary>
    ''' Returns the scalar triple product (P1-P0)×(P2-P0)·(P3-P0), six times the signed tetrahedron
    ''' volume; its sign follows the handedness of the vertex order. Example: P0 at the origin,
    ''' P1=(1,0,0), P2=(0,1,0), P3=(0,0,1) gives (0,0,1)·(0,0,1)=1, while swapping P1 and P2 gives
    ''' -1.
    ''' </summary>
    Public Function EquivTetVolume(ByVal Points() As Windows.Media.Media3D.Point3D) As Double
        Dim Center As Windows.Media.Media3D.Point3D
        Dim V1, V2, V3, Result As Windows.Media.Media3D.Vector3D

        V1 = Point3D.Subtract(Points(1), Points(0))
        V2 = Point3D.Subtract(Points(2), Points(0))
        V3 = Point3D.Subtract(Points(3), Points(0))
        Result = Vector3D.CrossProduct(V1, V2)
        Return Vector3D.DotProduct(Result, V3)

    End Function
    ''' <summary>
    ''' Takes the same triple product as EquivTetVolume and scales it by sqrt(2)/12, about 0.1179,
    ''' so the unit-corner example above returns about 0.118; the sign of the vertex order is kept.
    ''' </summary>
    Public Function TetVolume(ByVal Points() As Windows.Media.Media3D.Point3D) As Double
        Dim Center As Windows.Media.Media3D.Point3D
        Dim V1, V2, V3, Result As Windows.Media.Media3D.Vector3D

        V1 = Point3D.Subtract(Points(1), Points(0))
        V2 = Point3D.Subtract(Points(2), Points(0))
        V3 = Point3D.Subtract(Points(3), Points(0))
        Result = Vector3D.CrossProduct(V1, V2)
        Return Vector3D.DotProduct(Result, V3) * 2 ^ (0.5) / 12

    End Function

    ''' <summary>
    ''' Treats points 0 to 3 as a quad base and point 4 as the apex. It multiplies two triple
    ''' products: one at corner 0 using edges to 1 and 3, and one at corner 2 using edges to 3 and
    ''' 1; both are dotted with V3, the apex minus point 0. The result is positive when the two
    ''' factors share a sign and zero when either is degenerate.
    ''' </summary>
    Public Function EquivPyramidVolume(ByVal Points() As Windows.Media.Media3D.Point3D) As Double
        Dim V1, V2, V3, V4, V5, V6, R1, R2 As Windows.Media.Media3D.Vector3D
        Dim Volume As Double
        V1 = Point3D.Subtract(Points(1), Points(0))
        V2 = Point3D.Subtract(Points(3), Points(0))
        V3 = Point3D.Subtract(Points(4), Points(0))
        Volume = Vector3D.DotProduct(Vector3D.CrossProduct(V1, V2), V3)
        V4 = Point3D.Subtract(Points(3), Points(2))
        V5 = Point3D.Subtract(Points(1), Points(2))
        V6 = Point3D.Subtract(Points(4), Points(2))
        Return Volume * (Vector3D.DotProduct(Vector3D.CrossProduct(V4, V5), V3))
    End Function

    ''' <summary>
    ''' Splits the quad base 0-1-2-3 into triangles (0,1,3) and (2,3,1), whose cross products halved
    ''' are vector areas, and takes the height from the plane of the first triangle. Example: unit
    ''' square base with apex (0,0,1) gives areas 0.5 and 0.5, height 1, volume (0.5+0.5)*1/3 = 1/3.
    ''' </summary>
    Public Function PyramidVolume(ByVal Points() As Windows.Media.Media3D.Point3D) As Double
        Dim V1, V2, V3, V4, V5, V6, R1, R2 As Windows.Media.Media3D.Vector3D
        Dim Volume As Double
        V1 = Point3D.Subtract(Points(1), Points(0))
        V2 = Point3D.Subtract(Points(3), Points(0))
        Dim R1Area As Vector3D = Vector3D.CrossProduct(V1, V2) / 2
        V4 = Point3D.Subtract(Points(3), Points(2))
        V5 = Point3D.Subtract(Points(1), Points(2))
        Dim R2Area As Vector3D = Vector3D.CrossProduct(V4, V5) / 2

        V3 = Point3D.Subtract(Points(4), Points(0))
        ' The distance of the apex from the plane is |V3·A|/|A|. If points 0, 1 and 3 are
        ' collinear, |A| is 0 and this becomes NaN or infinity.
        Dim dist As Double = Math.Abs(Vector3D.DotProduct(V3, R1Area)) / R1Area.Length

        Return (R1Area.Length + R2Area.Length) * dist / 3
    End Function

    ''' <summary>
    ''' Treats triangles 0-1-2 and 3-4-5 as the wedge's ends, with 0-3, 1-4 and 2-5 as side edges.
    ''' It forms triple products at corners 0, 2 and 1, each from that corner's two triangle edges
    ''' and its side edge.
    ''' </summary>
    Public Function EquivWedgeVolume(ByVal Points() As Windows.Media.Media3D.Point3D) As Double
        Dim V1, V2, V3, V4, V5, V6, R1, R2, R3, R4 As Windows.Media.Media3D.Vector3D
        Dim Volume, V7, V8 As Double
        V1 = Point3D.Subtract(Points(1), Points(0))
        V2 = Point3D.Subtract(Points(2), Points(0))
        V3 = Point3D.Subtract(Points(3), Points(0))
        Volume = Vector3D.DotProduct(Vector3D.CrossProduct(V1, V2), V3)
        V4 = -V2
        V5 = Point3D.Subtract(Points(1), Points(2))
        V6 = Point3D.Subtract(Points(5), Points(2))
        V7 = Vector3D.DotProduct(Vector3D.CrossProduct(V4, V5), V6)
        R1 = Point3D.Subtract(Points(4), Points(1))
        V8 = Vector3D.DotProduct(Vector3D.CrossProduct(-V5, -V1), R1)

        ' The magnitude is the product of the three corner products; the sign is positive only
        ' when all three are strictly of one sign. Mixed signs return a negative value, and any
        ' zero factor returns zero.
        If (Volume > 0 AndAlso V7 > 0 AndAlso V8 > 0) OrElse (Volume < 0 AndAlso V7 < 0 AndAlso V8 < 0) Then
            Return Math.Abs(Volume * V7 * V8)
        Else
            Return -1 * Math.Abs(Volume * V7 * V8)
        End If

    End Function

    ''' <summary>
    ''' Treats 0-1-2-3 as the bottom face and 4-7 as the top, with point 4 above point 0 and so on.
    ''' It takes the triple product at each bottom corner from its two bottom edges and its vertical
    ''' edge. Example: for a unit cube each of the four products is 1, so 1 is returned.
    ''' </summary>
    Public Function EquivCubeVolume(ByVal Points() As Windows.Media.Media3D.Point3D) As Double
        Dim V1, V2, V3, V4, V5, V6, R1, R2, R3, R4 As Windows.Media.Media3D.Vector3D
        Dim Volume1, Volume2, Volume3, Volume4 As Double
        V1 = Point3D.Subtract(Points(1), Points(0))
        V2 = Point3D.Subtract(Points(3), Points(0))
        V3 = Point3D.Subtract(Points(3), Points(2))
        V4 = Point3D.Subtract(Points(1), Points(2))
        V5 = Point3D.Subtract(Points(4), Points(0))
        V6 = Point3D.Subtract(Points(5), Points(1))
        R1 = Point3D.Subtract(Points(6), Points(2))
        R2 = Point3D.Subtract(Points(7), Points(3))

        Volume1 = Vector3D.DotProduct(Vector3D.CrossProduct(V1, V2), V5)
        Volume2 = Vector3D.DotProduct(Vector3D.CrossProduct(-V4, -V1), V6)
        Volume3 = Vector3D.DotProduct(Vector3D.CrossProduct(V3, V4), R1)
        Volume4 = Vector3D.DotProduct(Vector3D.CrossProduct(-V2, -V3), R2)

        ' Same sign rule as the wedge: positive only when all four corners agree strictly,
        ' negative on any disagreement, zero if a corner is flat.
        If (Volume1 > 0 AndAlso Volume2 > 0 AndAlso Volume3 > 0 AndAlso Volume4 > 0) OrElse (Volume1 < 0 AndAlso Volume2 < 0 AndAlso Volume3 < 0 AndAlso Volume4 < 0) Then
            Return Math.Abs(Volume1 * Volume2 * Volume3 * Volume4)
        Else
            Return -1 * Math.Abs(Volume1 * Volume2 * Volume3 * Volume4)
        End If
    End Function

    ''' <summary>
    ''' Averages all given points into a centroid and builds vectors from it to the centers of faces
    ''' (0,1,3), (1,2,3), (2,0,3) and (0,2,1). It then returns {smallest, largest} of the six
    ''' pairwise angles in radians. For a regular tetrahedron all six are acos(-1/3), about 1.9106.
    ''' </summary>
    Public Function TetraFaceAngle(ByVal Points() As Windows.Media.Media3D.Point3D) As Double()
        Dim TetraAngles(5) As Double
        Dim TetraCenter, R1, R2, R3, R4 As Windows.Media.Media3D.Point3D
        Dim V1, V2, V3, V4 As Windows.Media.Media3D.Vector3D

        ' Point3D is a structure, so TetraCenter starts at (0,0,0). The loop uses every point
        ' passed, so extra points beyond four move the centroid.
        For i = 0 To Points.Length - 1
            TetraCenter.X += Points(i).X
            TetraCenter.Y += Points(i).Y
            TetraCenter.Z += Points(i).Z
        Next
        TetraCenter.X /= Points.Length
        TetraCenter.Y /= Points.Length
        TetraCenter.Z /= Points.Length

        R1 = New Point3D((Points(0).X + Points(1).X + Points(3).X) / 3, (Points(0).Y + Points(1).Y + Points(3).Y) / 3, (Points(0).Z + Points(1).Z + Points(3).Z) / 3)
        R2 = New Point3D((Points(1).X + Points(2).X + Points(3).X) / 3, (Points(1).Y + Points(2).Y + Points(3).Y) / 3, (Points(1).Z + Points(2).Z + Points(3).Z) / 3)
        R3 = New Point3D((Points(2).X + Points(0).X + Points(3).X) / 3, (Points(2).Y + Points(0).Y + Points(3).Y) / 3, (Points(2).Z + Points(0).Z + Points(3).Z) / 3)
        R4 = New Point3D((Points(0).X + Points(2).X + Points(1).X) / 3, (Points(0).Y + Points(2).Y + Points(1).Y) / 3, (Points(0).Z + Points(2).Z + Points(1).Z) / 3)

        V1 = Point3D.Subtract(R1, TetraCenter)
        V2 = Point3D.Subtract(R2, TetraCenter)
        V3 = Point3D.Subtract(R3, TetraCenter)
        V4 = Point3D.Subtract(R4, TetraCenter)

        TetraAngles(0) = Angle(V1, V2)
        TetraAngles(1) = Angle(V1, V3)
        TetraAngles(2) = Angle(V1, V4)
        TetraAngles(3) = Angle(V2, V3)
        TetraAngles(4) = Angle(V2, V4)
        TetraAngles(5) = Angle(V3, V4)

        ' Sorts ascending, so the first slot is the minimum and the last is the maximum.
        System.Array.Sort(TetraAngles)

        Return {TetraAngles(0), TetraAngles(5)}

    End Function

    ''' <summary>
    ''' Uses four triangular faces that meet at apex 4 and the quad base 0-1-2-3. Five face centers
    ''' give ten pairwise angles, and the method returns {min, max}.
    ''' </summary>
    Public Function PyraFaceAngle(ByVal Points() As Windows.Media.Media3D.Point3D) As Double()
        Dim PyraAngles(9) As Double
        Dim PyraCenter, R1, R2, R3, R4, R5 As Windows.Media.Media3D.Point3D
        Dim V1, V2, V3, V4, V5 As Windows.Media.Media3D.Vector3D

        For i = 0 To Points.Length - 1
            PyraCenter.X += Points(i).X
            PyraCenter.Y += Points(i).Y
            PyraCenter.Z += Points(i).Z
        Next
        PyraCenter.X /= Points.Length
        PyraCenter.Y /= Points.Length
        PyraCenter.Z /= Points.Length

        R1 = New Point3D((Points(0).X + Points(1).X + Points(4).X) / 3, (Points(0).Y + Points(1).Y + Points(4).Y) / 3, (Points(0).Z + Points(1).Z + Points(4).Z) / 3)
        R2 = New Point3D((Points(1).X + Points(2).X + Points(4).X) / 3, (Points(1).Y + Points(2).Y + Points(4).Y) / 3, (Points(1).Z + Points(2).Z + Points(4).Z) / 3)
        R3 = New Point3D((Points(2).X + Points(3).X + Points(4).X) / 3, (Points(2).Y + Points(3).Y + Points(4).Y) / 3, (Points(2).Z + Points(3).Z + Points(4).Z) / 3)
        R4 = New Point3D((Points(3).X + Points(0).X + Points(4).X) / 3, (Points(3).Y + Points(0).Y + Points(4).Y) / 3, (Points(3).Z + Points(0).Z + Points(4).Z) / 3)
        ' The base center is the mean of its four corners; the other four faces are triangles
        ' averaged over three points.
        R5 = New Point3D((Points(0).X + Points(3).X + Points(2).X + Points(1).X) / 4, (Points(0).Y + Points(3).Y + Points(2).Y + Points(1).Y) / 4, (Points(0).Z + Points(3).Z + Points(2).Z + Points(1).Z) / 4)

        V1 = Point3D.Subtract(R1, PyraCenter)
        V2 = Point3D.Subtract(R2, PyraCenter)
        V3 = Point3D.Subtract(R3, PyraCenter)
        V4 = Point3D.Subtract(R4, PyraCenter)
        V5 = Point3D.Subtract(R5, PyraCenter)

        PyraAngles(0) = Angle(V1, V2)
        PyraAngles(1) = Angle(V1, V3)
        PyraAngles(2) = Angle(V1, V4)
        PyraAngles(3) = Angle(V1, V5)
        PyraAngles(4) = Angle(V2, V3)
        PyraAngles(5) = Angle(V2, V4)
        PyraAngles(6) = Angle(V2, V5)
        PyraAngles(7) = Angle(V3, V4)
        PyraAngles(8) = Angle(V3, V5)
        PyraAngles(9) = Angle(V4, V5)

        System.Array.Sort(PyraAngles)

        Return {PyraAngles(0), PyraAngles(9)}

    End Function

    ''' <summary>
    ''' Uses two triangular ends (0,1,2) and (3,4,5) and three quad sides (0,1,3,4), (1,2,4,5) and
    ''' (0,2,3,5). Five face centers give ten pairwise angles, and the method returns {min, max}.
    ''' </summary>
    Public Function PentaFaceAngle(ByVal Points() As Windows.Media.Media3D.Point3D) As Double()
        Dim PentaAngles(9) As Double
        Dim PentaCenter, R1, R2, R3, R4, R5 As Windows.Media.Media3D.Point3D
        Dim V1, V2, V3, V4, V5 As Windows.Media.Media3D.Vector3D

        For i = 0 To Points.Length - 1
            PentaCenter.X += Points(i).X
            PentaCenter.Y += Points(i).Y
            PentaCenter.Z += Points(i).Z
        Next
        PentaCenter.X /= Points.Length
        PentaCenter.Y /= Points.Length
        PentaCenter.Z /= Points.Length

        R1 = New Point3D((Points(0).X + Points(1).X + Points(2).X) / 3, (Points(0).Y + Points(1).Y + Points(2).Y) / 3, (Points(0).Z + Points(1).Z + Points(2).Z) / 3)
        R2 = New Point3D((Points(3).X + Points(4).X + Points(5).X) / 3, (Points(3).Y + Points(4).Y + Points(5).Y) / 3, (Points(3).Z + Points(4).Z + Points(5).Z) / 3)
        R3 = New Point3D((Points(0).X + Points(1).X + Points(3).X + Points(4).X) / 4, (Points(0).Y + Points(1).Y + Points(3).Y + Points(4).Y) / 4, (Points(0).Z + Points(1).Z + Points(3).Z + Points(4).Z) / 4)
        R4 = New Point3D((Points(1).X + Points(2).X + Points(4).X + Points(5).X) / 4, (Points(1).Y + Points(2).Y + Points(4).Y + Points(5).Y) / 4, (Points(1).Z + Points(2).Z + Points(4).Z + Points(5).Z) / 4)
        R5 = New Point3D((Points(0).X + Points(2).X + Points(3).X + Points(5).X) / 4, (Points(0).Y + Points(2).Y + Points(3).Y + Points(5).Y) / 4, (Points(0).Z + Points(2).Z + Points(3).Z + Points(5).Z) / 4)

        V1 = Point3D.Subtract(R1, PentaCenter)
        V2 = Point3D.Subtract(R2, PentaCenter)
        V3 = Point3D.Subtract(R3, PentaCenter)
        V4 = Point3D.Subtract(R4, PentaCenter)
        V5 = Point3D.Subtract(R5, PentaCenter)

        PentaAngles(0) = Angle(V1, V2)
        PentaAngles(1) = Angle(V1, V3)
        PentaAngles(2) = Angle(V1, V4)
        PentaAngles(3) = Angle(V1, V5)
        PentaAngles(4) = Angle(V2, V3)
        PentaAngles(5) = Angle(V2, V4)
        PentaAngles(6) = Angle(V2, V5)
        PentaAngles(7) = Angle(V3, V4)
        PentaAngles(8) = Angle(V3, V5)
        PentaAngles(9) = Angle(V4, V5)

        System.Array.Sort(PentaAngles)

        Return {PentaAngles(0), PentaAngles(9)}

    End Function

    ''' <summary>
    ''' Uses six quad faces, bottom 0-3, top 4-7 and four sides, giving fifteen pairwise angles. For
    ''' a cube, adjacent faces are π/2 apart and opposite faces π, so {π/2, π} is returned.
    ''' </summary>
    Public Function HexaFaceAngle(ByVal Points() As Windows.Media.Media3D.Point3D) As Double()
        Dim HexaAngles(14) As Double
        Dim HexaCenter, R1, R2, R3, R4, R5, R6 As Windows.Media.Media3D.Point3D
        Dim V1, V2, V3, V4, V5, V6 As Windows.Media.Media3D.Vector3D

        For i = 0 To Points.Length - 1
            HexaCenter.X += Points(i).X
            HexaCenter.Y += Points(i).Y
            HexaCenter.Z += Points(i).Z
        Next
        HexaCenter.X /= Points.Length
        HexaCenter.Y /= Points.Length
        HexaCenter.Z /= Points.Length

        R1 = New Point3D((Points(0).X + Points(1).X + Points(2).X + Points(3).X) / 4, (Points(0).Y + Points(1).Y + Points(2).Y + Points(3).Y) / 4, (Points(0).Z + Points(1).Z + Points(2).Z + Points(3).Z) / 4)
        R2 = New Point3D((Points(0).X + Points(1).X + Points(4).X + Points(5).X) / 4, (Points(0).Y + Points(1).Y + Points(4).Y + Points(5).Y) / 4, (Points(0).Z + Points(1).Z + Points(4).Z + Points(5).Z) / 4)
        R3 = New Point3D((Points(1).X + Points(2).X + Points(5).X + Points(6).X) / 4, (Points(1).Y + Points(2).Y + Points(5).Y + Points(6).Y) / 4, (Points(1).Z + Points(2).Z + Points(5).Z + Points(6).Z) / 4)
        R4 = New Point3D((Points(2).X + Points(3).X + Points(6).X + Points(7).X) / 4, (Points(2).Y + Points(3).Y + Points(6).Y + Points(7).Y) / 4, (Points(2).Z + Points(3).Z + Points(6).Z + Points(7).Z) / 4)
        R5 = New Point3D((Points(0).X + Points(3).X + Points(4).X + Points(7).X) / 4, (Points(0).Y + Points(3).Y + Points(4).Y + Points(7).Y) / 4, (Points(0).Z + Points(3).Z + Points(4).Z + Points(7).Z) / 4)
        R6 = New Point3D((Points(4).X + Points(5).X + Points(6).X + Points(7).X) / 4, (Points(4).Y + Points(5).Y + Points(6).Y + Points(7).Y) / 4, (Points(4).Z + Points(5).Z + Points(6).Z + Points(7).Z) / 4)

        V1 = Point3D.Subtract(R1, HexaCenter)
        V2 = Point3D.Subtract(R2, HexaCenter)
        V3 = Point3D.Subtract(R3, HexaCenter)
        V4 = Point3D.Subtract(R4, HexaCenter)
        V5 = Point3D.Subtract(R5, HexaCenter)
        V6 = Point3D.Subtract(R6, HexaCenter)

        HexaAngles(0) = Angle(V1, V2)
        HexaAngles(1) = Angle(V1, V3)
        HexaAngles(2) = Angle(V1, V4)
        HexaAngles(3) = Angle(V1, V5)
        HexaAngles(4) = Angle(V1, V6)
        HexaAngles(5) = Angle(V2, V3)
        HexaAngles(6) = Angle(V2, V4)
        HexaAngles(7) = Angle(V2, V5)
        HexaAngles(8) = Angle(V2, V6)
        HexaAngles(9) = Angle(V3, V4)
        HexaAngles(10) = Angle(V3, V5)
        HexaAngles(11) = Angle(V3, V6)
        HexaAngles(12) = Angle(V4, V5)
        HexaAngles(13) = Angle(V4, V6)
        HexaAngles(14) = Angle(V5, V6)

        System.Array.Sort(HexaAngles)

        Return {HexaAngles(0), HexaAngles(14)}

    End Function
    ''' <summary>
    ''' Returns every ordering of values, n! new arrays. An empty input yields an empty list, one
    ''' element yields one copy, and duplicate values produce duplicate orderings. The caller's
    ''' array is permuted during the call but left in its original order on return.
    ''' </summary>
    Public Function Permute(ByVal values() As Integer) As List(Of Integer())
        Dim permList As New List(Of Integer())

        permuteWorker(values, 0, values.Length, permList)
        Return permList
    End Function

    ''' <summary>
    ''' Positions before start are fixed. Each value from start onward is swapped into start, the
    ''' rest is recursed, and the swap is undone. Example: [1,2,3] yields [1,2,3], [1,3,2], [2,1,3],
    ''' [2,3,1], [3,2,1], [3,1,2].
    ''' </summary>
    Private Sub permuteWorker(ByVal values() As Integer, _
                             ByVal start As Integer, _
                             ByVal n As Integer, _
                             ByRef permList As List(Of Integer()))
        Dim tempValue As Integer
        If start = (n - 1) Then
            ' A copy is stored because values is the one working array that keeps being
            ' rearranged.
            Dim newArray(values.Length - 1) As Integer
            values.CopyTo(newArray, 0)
            permList.Add(newArray)
        Else
            For i As Integer = start To n - 1
                tempValue = values(i)
                values(i) = values(start)
                values(start) = tempValue
                permuteWorker(values, start + 1, n, permList)
                ' Restores the two swapped slots so the next iteration starts from the order it
                ' had before this swap.
                values(start) = values(i)
                values(i) = tempValue
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the angle between the vectors in radians, in [0, π], as acos of the normalized dot
    ''' product. A zero-length vector makes the ratio NaN.
    ''' </summary>
    Private Function Angle(ByRef V1 As Vector3D, ByRef V2 As Vector3D) As Double
        Angle = Math.Acos(Vector3D.DotProduct(V1, V2) / (V1.Length * V2.Length))
    End Function
End Class

Public Class MergeSort
    ''' <summary>
    ''' Sorts the passed array itself and returns that same array. An empty array gives high = -1,
    ''' so nothing runs.
    ''' </summary>
    Public Function Sort(ByVal ArrayToSort() As Integer) As Integer()
        DoMergeSort(ArrayToSort, 0, ArrayToSort.Length - 1)
        Return ArrayToSort
    End Function


    Private Sub DoMergeSort(ByVal ar() As Integer, ByVal low As Integer, ByVal high As Integer)
        'the main merge sort algorithm, performed recursivly

        If low < high Then 'the array with length > 1 must be sorted

            ' Number of elements in the inclusive range low..high.
            Dim n As Integer = high - low + 1

            ' Floor of the midpoint. Example: low 0, high 4 gives split 2, halves 0..2 and 3..4.
            Dim split As Integer = CInt(Math.Floor((low + high) / 2))

            'call the method recursivly with with the half sized arrays
            DoMergeSort(ar, low, split)
            DoMergeSort(ar, split + 1, high)

            'merge the sorted arrays and copy them to the main array
            Dim tmp(ar.Length - 1) As Integer

            'copy the two halfes of the original array to a temporary one
            For i = 0 To n - 1 Step 1
                ' After this copy, the left half sits at tmp(0..split-low) and the right half at
                ' tmp(split-low+1..n-1).
                tmp(i) = ar(low + i)
            Next i

            'merge the sorted halfes and copy them to the original array
            Dim p1 As Integer = 0
            ' p1 and p2 are read positions into the left and right halves inside tmp.
            Dim p2 As Integer = split - low + 1

            For k = 0 To n - 1 Step 1
                ' True while the right half still has elements; otherwise the rest comes from the
                ' left.
                If p2 <= high - low Then
                    If p1 <= split - low Then
                        ' The strict comparison takes the left element on ties, so equal values
                        ' keep their original order.
                        If tmp(p1) > tmp(p2) Then
                            ar(k + low) = tmp(p2)
                            p2 += 1
                        Else
                            ar(k + low) = tmp(p1)
                            p1 += 1
                        End If
                    Else
                        ar(k + low) = tmp(p2)
                        p2 += 1
                    End If
                Else
                    ar(k + low) = tmp(p1)
                    p1 += 1
                End If
            Next k
        End If
    End Sub
End Class

''' <summary>
''' Counting sort over the array given to the constructor; both sorts overwrite that array and
''' return it.
''' </summary>
Public Class IndexSort
    Private _array() As Integer
    Private _range() As Integer

    ''' <summary>
    ''' The value range is computed once here, so later changes to the array's contents are not
    ''' reflected in _range.
    ''' </summary>
    Public Sub New(ByRef Array() As Integer)
        _array = Array
        _range = GetIndexRange()
    End Sub

    Public Function IndexedSort() As Integer()
        ' Empty input is returned unchanged; this also avoids sizing the count array from
        ' {Integer.MaxValue, Integer.MinValue}, the range of an empty array.
        If _array.Length = 0 Then Return _array
        ' Count array of max+1 slots, indexed directly by value, so every value must be 0 or more,
        ' and memory grows with the largest value.
        Dim SortedArray(_range(1)) As Integer
        Dim i, ctr, j As Integer
        For i = 0 To _array.Length - 1
            SortedArray(_array(i)) += 1
        Next
        j = 0
        ' Example: [3,1,3] has range {1,3} and counts [0,1,0,2], so this writes 1,3,3 back into
        ' _array.
        For i = _range(0) To SortedArray.Length - 1    'start index has to go from the lowest array value because that value may be higher than 0
            For ctr = 0 To SortedArray(i) - 1
                _array(j) = i
                j += 1
            Next
        Next
        Return _array
    End Function

    Public Function ParallelIndexedSort(ByVal NumberOfProcesses As Integer) As Integer()
        If _array.Length = 0 Then Return _array
        Dim SortedArray(_range(1)) As Integer
        Dim SortedArray2(_array.Length - 1) As Integer
        Dim i, StSt, EndSt As Integer

        ' Values below one are raised to one, so at least a single worker runs.
        If NumberOfProcesses < 1 Then NumberOfProcesses = 1
        Dim StartIndexOriginal(NumberOfProcesses - 1) As Integer
        Dim EndIndexOriginal(NumberOfProcesses - 1) As Integer
        Dim StartIndex(NumberOfProcesses - 1) As Integer
        Dim EndIndex(NumberOfProcesses - 1) As Integer

        ' Chunk sizes for splitting the input positions and the value range among the workers.
        Dim NumberOfIndicesOriginal As Integer = _array.Length \ NumberOfProcesses
        Dim NumberOfIndices As Integer = SortedArray.Length \ NumberOfProcesses
        ' Builds consecutive inclusive ranges, each up to size+1 wide and clipped to the last
        ' index. Example: 10 elements and 3 workers give [0,3], [4,7], [8,9]. With more workers
        ' than elements, later ranges have start > end and their loops do nothing.
        For i = 0 To NumberOfProcesses - 1
            If i = 0 Then
                StartIndexOriginal(i) = 0
                EndIndexOriginal(i) = StartIndexOriginal(i) + NumberOfIndicesOriginal
                StartIndex(i) = _range(0)
                EndIndex(i) = StartIndex(i) + NumberOfIndices
            Else
                StartIndexOriginal(i) = EndIndexOriginal(i - 1) + 1
                EndIndexOriginal(i) = StartIndexOriginal(i) + NumberOfIndicesOriginal
                StartIndex(i) = EndIndex(i - 1) + 1
                EndIndex(i) = StartIndex(i) + NumberOfIndices
            End If
            EndIndexOriginal(i) = Math.Min(EndIndexOriginal(i), _array.Length - 1)
            EndIndex(i) = Math.Min(EndIndex(i), SortedArray.Length - 1)
        Next
        ' The last range is forced to end at the final index, so any remainder from integer
        ' division goes to the last worker.
        EndIndexOriginal(NumberOfProcesses - 1) = _array.Length - 1
        EndIndex(NumberOfProcesses - 1) = SortedArray.Length - 1
        ' Has one more slot than workers. Slot 0 stays 0, and slot k+1 receives band k's element
        ' count.
        Dim length(NumberOfProcesses) As Integer

        ' Pass 1 counts values; workers may hit the same count slot, which ParallelRun1 handles
        ' with atomic increments.
        Parallel.For(0, NumberOfProcesses, Sub(k)
                                               Dim PIS As New ParallelIndexSort(_array, SortedArray)
                                               PIS.ParallelRun1(StartIndexOriginal(k), EndIndexOriginal(k))
                                           End Sub)
        ' Pass 2 totals each value band, and each worker writes only its own slot.
        Parallel.For(0, NumberOfProcesses, Sub(k)
                                               Dim PIS As New ParallelIndexSort(_array, SortedArray)
                                               length(k + 1) = PIS.ParallelRun2(StartIndex(k), EndIndex(k))
                                           End Sub)
        ' Prefix sum, so length(k) becomes the output position where band k starts. Example: band
        ' totals 2 and 1 become {0,2,3}.
        For i = 1 To length.Length - 1
            length(i) += length(i - 1)
        Next
        ' Pass 3 writes each band from its offset. Bands cover disjoint values and offsets, so
        ' writes do not overlap, and pass 1 has finished reading _array.
        Parallel.For(0, NumberOfProcesses, Sub(k)
                                               Dim PIS As New ParallelIndexSort(_array, SortedArray)
                                               PIS.ParallelRun3(StartIndex(k), EndIndex(k), length(k))
                                           End Sub)

        Return _array
    End Function

    ''' <summary>
    ''' Returns {min, max} of the array; for an empty array it returns {Integer.MaxValue,
    ''' Integer.MinValue}.
    ''' </summary>
    Private Function GetIndexRange() As Integer()
        Dim i As Integer
        Dim max As Integer = Integer.MinValue
        Dim min As Integer = Integer.MaxValue
        For i = 0 To _array.Length - 1
            max = Math.Max(max, _array(i))
            min = Math.Min(min, _array(i))
        Next
        Return {min, max}
    End Function

    ''' <summary>
    ''' Largest value in the array, or Integer.MinValue when the array is empty.
    ''' </summary>
    Private Function GetMaxIndex() As Integer
        Dim i As Integer
        Dim max As Integer = Integer.MinValue
        For i = 0 To _array.Length - 1
            If _array(i) > max Then max = _array(i)
        Next
        Return max
    End Function

End Class

''' <summary>
''' Worker that holds the same array objects passed in, so its writes land in the IndexSort's array
''' and count array.
''' </summary>
Public Class ParallelIndexSort
    Private _array() As Integer
    Private _tmpArray() As Integer

    Public Sub New(ByRef ArrayToSort() As Integer, ByRef TemporaryArray() As Integer)
        _array = ArrayToSort
        _tmpArray = TemporaryArray

    End Sub

    ''' <summary>
    ''' Counts positions StartIndex..EndIndex with plain increments. It then writes, from StartIndex
    ''' onward, one copy of i for each count of i in tmpStartIndex..tmpEndIndex, including counts
    ''' added by any other caller sharing _tmpArray.
    ''' </summary>
    Public Sub ParallelRun(ByVal StartIndex As Integer, ByVal EndIndex As Integer, ByVal tmpStartIndex As Integer, ByVal tmpEndIndex As Integer)
        Dim i, j, ctr As Integer
        For i = StartIndex To EndIndex
            _tmpArray(_array(i)) += 1
        Next
        j = StartIndex
        For i = tmpStartIndex To tmpEndIndex    'start index has to go from the lowest array value because that value may be higher than 0
            If _tmpArray(i) > 0 Then
                For ctr = 0 To _tmpArray(i) - 1
                    _array(j) = i
                    j += 1
                Next
            End If
        Next
    End Sub

    Public Sub ParallelRun1(ByVal StartIndex As Integer, ByVal EndIndex As Integer)
        Dim i As Integer
        For i = StartIndex To EndIndex
            ' Interlocked keeps increments from concurrent workers on one count slot from being
            ' lost.
            Threading.Interlocked.Increment(_tmpArray(_array(i)))
        Next
    End Sub

    ''' <summary>
    ''' Returns how many elements have values in the inclusive band TempStartIndex..TempEndIndex.
    ''' </summary>
    Public Function ParallelRun2(ByVal TempStartIndex As Integer, ByVal TempEndIndex As Integer) As Integer
        Dim i, length As Integer
        length = 0
        For i = TempStartIndex To TempEndIndex    'start index has to go from the lowest array value because that value may be higher than 0
            length += _tmpArray(i)
        Next
        Return length
    End Function

    ''' <summary>
    ''' Writes each value in the band as often as it was counted, starting at NextStart, the band's
    ''' prefix-sum offset.
    ''' </summary>
    Public Sub ParallelRun3(ByVal TempStartIndex As Integer, ByVal TempEndIndex As Integer, ByVal NextStart As Integer)
        Dim i, ctr, j As Integer
        j = NextStart
        For i = TempStartIndex To TempEndIndex    'start index has to go from the lowest array value because that value may be higher than 0
            For ctr = 0 To _tmpArray(i) - 1
                _array(j) = i
                j += 1
            Next
        Next
    End Sub

End Class

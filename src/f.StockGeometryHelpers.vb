' Helpers over the window's shared Bodies, BodiesDisplay, Edges and Vertices arrays: sign tests on
' Double arrays, removing bodies, rebuilding each feature's vertex list and normal from its edges,
' writing a STEP Part 21 header, and grouping edge directions into distinct unit vectors.
' UpdateFeatureNormals reads the VertexPoints that UpdateFeatureVertices writes, so after edges
' change the vertices must be rebuilt before the normals. Option Compare Text makes string
' equality here compare as text.
Option Compare Text

#Region "Imports statements"

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports System.Xaml
Imports Microsoft.VisualBasic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports InStep.eDrawingObjects.PolyLine
Imports InStep.eDrawingObjects.PolyArc
Imports InStep.eDrawingObjects.eView.vGraphic
Imports InStep.eDrawingObjects.eView
Imports InStep.eDrawingObjects
Imports std = InStep.My.Resources.Resources_Strings
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Effects

#End Region

Partial Public Class f
    Inherits System.Windows.Window

#Region "Stock Functions"
    ''' <summary>
    ''' Returns True when every element falls on the same side of zero as element 0, with zero
    ''' counted as non-negative: {-1,-2,0} gives False, {0,3} gives True. A one-element array gives
    ''' True, and an empty array throws on Doubles(0).
    ''' </summary>
    Private Function AllPosOrNeg(ByRef Doubles() As Double) As Boolean
        Dim i As Integer
        Dim FirstNeg As Boolean

        If Doubles(0) < 0 Then FirstNeg = True Else FirstNeg = False

        For i = 1 To Doubles.Length - 1
            If (Doubles(i) >= 0 And FirstNeg = True) Or (Doubles(i) < 0 And FirstNeg = False) Then
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Same test, but on failure firstDiff receives the first index whose sign differs from element
    ''' 0; on success firstDiff is left untouched. For {2,5,-1,-3}, firstDiff becomes 2.
    ''' </summary>
    Private Function AllPosOrNeg(ByRef Doubles() As Double, ByRef firstDiff As Integer) As Boolean
        Dim i As Integer
        Dim FirstNeg As Boolean

        If Doubles(0) < 0 Then FirstNeg = True Else FirstNeg = False

        For i = 1 To Doubles.Length - 1
            If (Doubles(i) >= 0 And FirstNeg = True) Or (Doubles(i) < 0 And FirstNeg = False) Then
                firstDiff = i
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Scans backwards, taking the sign from the last element, so firstDiff is the highest
    ''' differing index: {2,5,-1,-3} gives 1. RunInReverse is never read; passing it only selects
    ''' this overload.
    ''' </summary>
    Private Function AllPosOrNeg(ByRef Doubles() As Double, ByRef firstDiff As Integer, ByRef RunInReverse As Boolean) As Boolean
        Dim i As Integer
        Dim FirstNeg As Boolean

        If Doubles(Doubles.Length - 1) < 0 Then FirstNeg = True Else FirstNeg = False

        For i = Doubles.Length - 2 To 0 Step -1
            If (Doubles(i) >= 0 And FirstNeg = True) Or (Doubles(i) < 0 And FirstNeg = False) Then
                firstDiff = i
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Indexes in BodiesToRemove are positions in Bodies. Edges and vertices are only flagged
    ''' unused, never moved, so edge and vertex indexes held elsewhere keep pointing at the same
    ''' items.
    ''' </summary>
    Private Sub RemoveBodies(ByVal BodiesToRemove() As Integer)
        AssociateVertices()
        AssociateEdges()

        Dim j, i, k, m, p As Integer
        Dim OldBodies() As BodyGeom
        Dim OldBodiesDisplay() As BodyDisplay

        For i = 0 To BodiesToRemove.Length - 1
            k = BodiesToRemove(i)
            ' Marking the edges used by this body for deletion
            For j = 0 To Edges.Length - 1
                If (Edges(j).UseEdge = True) Then
                    If (Edges(j).AssocBody = k) Then
                        Edges(j).UseEdge = False
                    End If
                End If
            Next

            ' Marking the vertices belonging to this body for deletion
            For m = 0 To Vertices.Length - 1
                If (Vertices(m).VertUsed = True) Then
                    ' Only the first UsedBy entry decides, read as an Integer array whose element
                    ' 0 is compared with the body index.
                    If (CType(Vertices(m).UsedBy(0), Integer())(0) = k) Then
                        Vertices(m).VertUsed = False
                    End If
                End If
            Next
        Next

        ' Bringing forward the items which are not to be deleted
        OldBodies = CType(Bodies.Clone(), BodyGeom())
        OldBodiesDisplay = CType(BodiesDisplay.Clone(), BodyDisplay())
        j = -1
        For i = 0 To Bodies.Length - 1
            If (Not BodiesToRemove.Contains(i)) Then
                j += 1
                Bodies(j) = OldBodies(i)
                BodiesDisplay(j) = OldBodiesDisplay(i)
            End If
        Next
        ' j is the last kept index, so the arrays end with j+1 entries; removing every body leaves
        ' j at -1 and the arrays empty.
        ReDim Preserve Bodies(j)
        ReDim Preserve BodiesDisplay(j)
        OldBodiesDisplay = Nothing
        OldBodies = Nothing

    End Sub
    ''' <summary>
    ''' Each edge contributes the vertex where it ends when walked in the feature's direction, so
    ''' vertex k of a feature is the end of its edge k.
    ''' </summary>
    Private Sub UpdateFeatureVertices()
        Dim b, f, e As Integer ' Body, feature and edge counters
        Dim FeatVerts As New List(Of Integer)

        For b = 0 To Bodies.Length - 1
            For f = 0 To Bodies(b).Feature.Length - 1
                Dim Feat As FeatureGeom = Bodies(b).Feature(f)
                FeatVerts.Clear()
                For e = 0 To Feat.Edge.Length - 1
                    If Feat.EdgeFlip(e) = True Then ' use vertices in reverse order
                        ' An edge with P = {4,7} adds 4 when flipped and 7 when not.
                        FeatVerts.Add(Edges(Feat.Edge(e)).P(0))
                    Else ' use normal direction vertices
                        FeatVerts.Add(Edges(Feat.Edge(e)).P(1))
                    End If
                Next
                ' This preserves the winding of the vertices
                ReDim Feat.VertexPoints(FeatVerts.Count - 1)
                FeatVerts.CopyTo(Feat.VertexPoints)
                Feat = Nothing
            Next
        Next
    End Sub
    ''' <summary>
    ''' Each feature needs at least three VertexPoints, because FacetNormal reads indexes 0 to 2.
    ''' </summary>
    Private Sub UpdateFeatureNormals()

        If Not Bodies Is Nothing Then
            Dim b, f As Integer
            For b = 0 To Bodies.Length - 1
                If Not Bodies(b) Is Nothing AndAlso Not Bodies(b).Feature Is Nothing Then
                    For f = 0 To Bodies(b).Feature.Length - 1
                        Bodies(b).Feature(f).Normal = FacetNormal(Bodies(b).Feature(f).VertexPoints)
                    Next
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' The normal is (B-A)×(C-A), not normalized, so its length is twice the triangle's area and a
    ''' collinear triple gives a zero vector. A=(0,0,0), B=(1,0,0), C=(0,1,0) gives (0,0,1);
    ''' reversing the winding flips it.
    ''' </summary>
    Private Function FacetNormal(ByVal VertexIndices() As Integer) As Vector3D

        Dim A, B, C As Point3D
        Dim U, V As Vector3D

        ' Translate the facet from the original location
        ' to the origin.
        A = Vertices(VertexIndices(0)).Location
        B = Vertices(VertexIndices(1)).Location
        C = Vertices(VertexIndices(2)).Location

        U = Point3D.Subtract(B, A)
        V = Point3D.Subtract(C, A)


        ' Calculation of the normal for the triangle.
        ' Normals point in the direction that the edges
        '  curve in.
        Return Vector3D.CrossProduct(U, V)
    End Function
    ''' <summary>
    ''' Returns the complete Part 21 header section, ending at ENDSEC and a blank line, for the
    ''' caller to follow with the data section.
    ''' </summary>
    Private Function STPHeader(Optional ByVal FileName As String = "") As String
        ' Documentation file header
        Dim s As String = ""

        s += "ISO-10303-21;" + vbNewLine
        s += "HEADER;" + vbNewLine

        s += "/* Generated by " + AppInfo.MainWindowBaseTitle + vbNewLine
        s += " * from Valvatix (https:/www.valvatix.example)" + vbNewLine
        s += " */" + vbNewLine

        s += vbNewLine

        s += "FILE_DESCRIPTION(" + vbNewLine
        s += "/* description */ ('')," + vbNewLine
        s += "/* implementation_level */ '2;1');" + vbNewLine

        s += vbNewLine

        s += "FILE_NAME(" + vbNewLine
        ' Part 21 strings escape a quote by doubling it, so a'b is written as 'a''b'.
        s += "/* name */ '" + FileName.Replace("'", "''") + "'," + vbNewLine
        Dim NowT As Date = Now
        ' Local date with padded month and day, then TimeOfDay in its default form, such as
        ' 09:05:03.1234567, with no time zone offset.
        s += "/* time_stamp */ '" + NowT.Year.ToString + "-" + NowT.Month.ToString("00") + "-" + NowT.Day.ToString("00") + "T" + NowT.TimeOfDay.ToString + "'," + vbNewLine
        ' If the user name cannot be read, the author field is written empty.
        Try
            s += "/* author */ ('" + Environment.UserName.ToString + "')," + vbNewLine
        Catch ex As Exception
            s += "/* author */ ('')," + vbNewLine
        End Try
        s += "/* organization */ ('')," + vbNewLine
        s += "/* preprocessor_version */ 'InStep v2'," + vbNewLine
        s += "/* originating_system */ '" + AppInfo.MainWindowBaseTitle + "'," + vbNewLine
        s += "/* authorisation */ '');" + vbNewLine

        s += vbNewLine

        s += "FILE_SCHEMA (('AUTOMOTIVE_DESIGN { 1 0 10303 214 1 1 1 1 }'));" + vbNewLine
        s += "ENDSEC;" + vbNewLine

        s += vbNewLine

        Return s
    End Function
#End Region
    ''' <summary>
    ''' Returns one normalized vector per distinct edge direction, and fills EdgeMap so that
    ''' EdgeMap(edge) indexes that edge's vector. Unused edges keep 0 in EdgeMap. Returns Nothing
    ''' when no edge is used or any step fails.
    ''' </summary>
    Private Function Directions(ByRef EdgeMap() As Integer) As Vector3D()
        Dim i, j, h As Integer
        Dim RoundInputDecimals As Boolean = CFG.RoundInputDecimals

        Dim NewVec As Vector3D()

        Dim SortArray() As String
        Dim vx, vy, vz As String
        Dim vxd, vyd, vzd As Double
        Dim v1, v2 As Point3D
        Dim EdgeVector As Vector3D
        Dim VectorIndex As Integer
        Dim OrderVectors As Boolean = True ' True - vector sorted as per location data. False - vector coordinates order associated with order the edges were added
        Dim RoundVectorToDecimalPlace As Integer = 8
        Dim RoundVectors As Boolean = True

        SortArray = New String(Edges.Length - 1) {}
        EdgeMap = New Integer(Edges.Length - 1) {}
        NewVec = New Vector3D(Edges.Length - 1) {}

        Try
            For i = 0 To SortArray.Length - 1

                If Edges(i).UseEdge = True Then
                    v1 = Vertices(Edges(i).P(0)).Location
                    v2 = Vertices(Edges(i).P(1)).Location
                    EdgeVector = New Vector3D(v2.X - v1.X, v2.Y - v1.Y, v2.Z - v1.Z)

                    ' Without rounding, the vector keeps its length, so parallel edges of
                    ' different lengths produce different strings and get separate entries.
                    If RoundInputDecimals = True Then
                        EdgeVector.Normalize()
                        vxd = Math.Round(EdgeVector.X, RoundVectorToDecimalPlace)
                        vyd = Math.Round(EdgeVector.Y, RoundVectorToDecimalPlace)
                        vzd = Math.Round(EdgeVector.Z, RoundVectorToDecimalPlace)
                    Else
                        vxd = EdgeVector.X
                        vyd = EdgeVector.Y
                        vzd = EdgeVector.Z
                    End If

                    ' Both formats are 12 characters wide, because a negative value spends one
                    ' mantissa digit on its sign. For example, -0.5 is written as -5.00000E-01.
                    If vxd >= 0 Then
                        vx = Format(vxd, "0.000000E+00")
                    Else
                        vx = Format(vxd, "0.00000E+00")
                    End If
                    If vyd >= 0 Then
                        vy = Format(vyd, "0.000000E+00")
                    Else
                        vy = Format(vyd, "0.00000E+00")
                    End If
                    If vzd >= 0 Then
                        vz = Format(vzd, "0.000000E+00")
                    Else
                        vz = Format(vzd, "0.00000E+00")
                    End If
                    ' Each row holds three 12-character fields plus an 8-digit edge index: edge 12
                    ' along +X gives 1.000000E+000.000000E+000.000000E+0000000012.
                    SortArray(i) = vx + vy + vz + Format(i, "00000000")
                End If
            Next

            ' Remove the empty strings from the sort array
            Dim NewSortArray(SortArray.Length - 1) As String
            For i = 0 To SortArray.Length - 1
                If Not (SortArray(i) Is Nothing) Then
                    NewSortArray(h) = SortArray(i)
                    h += 1
                End If
            Next
            SortArray = CType(NewSortArray.Clone(), String())
            NewSortArray = Nothing

            If h > 0 Then
                ReDim Preserve SortArray(h - 1)
            Else
                Directions = Nothing
                Exit Function
            End If

            ' The comparer is given the three 12-character field widths, and the result is
            ' reversed into descending order.
            Array.Sort(SortArray, New modCompare.StringComparer With {.SearchGroupSize = {12, 12, 12}})
            Array.Reverse(SortArray)

            ' 36 is the width of the three direction fields; the edge index starts at character
            ' 37.
            Const EdgeStartIndex = 36
            Dim EdgeIndexNow As String
            Dim EdgeIndexVal As Integer
            Dim VectorCount As Integer

            EdgeIndexNow = Mid(SortArray(0), 1, EdgeStartIndex)
            EdgeIndexVal = CType(Mid(SortArray(0), EdgeStartIndex + 1), Integer)
            VectorCount = 0
            ' String arguments are converted to Double by VB's late conversions.
            NewVec(0) = New Vector3D(Mid(SortArray(0), 1, 12), Mid(SortArray(0), 13, 12), Mid(SortArray(0), 25, 12))
            NewVec(0).Normalize()
            EdgeMap(EdgeIndexVal) = 0
            If OrderVectors Then
                For i = 1 To SortArray.Length - 1
                    ' Rows with the same 36-character prefix have the same formatted direction and
                    ' so share one vector index.
                    If Mid(SortArray(i), 1, EdgeStartIndex) = EdgeIndexNow Then
                        EdgeIndexVal = CType(Mid(SortArray(i), EdgeStartIndex + 1), Integer)
                        EdgeMap(EdgeIndexVal) = VectorCount
                    Else
                        VectorCount += 1
                        EdgeIndexNow = Mid(SortArray(i), 1, EdgeStartIndex)
                        EdgeIndexVal = CType(Mid(SortArray(i), EdgeStartIndex + 1), Integer)
                        EdgeMap(EdgeIndexVal) = VectorCount
                        NewVec(VectorCount) = New Vector3D(Mid(SortArray(i), 1, 12), Mid(SortArray(i), 13, 12), Mid(SortArray(i), 25, 12))
                        NewVec(VectorCount).Normalize()
                    End If
                Next
            Else
                For i = 1 To SortArray.Length - 1
                    VectorCount += 1
                    EdgeIndexNow = Mid(SortArray(i), 1, EdgeStartIndex)
                    EdgeIndexVal = CType(Mid(SortArray(i), EdgeStartIndex + 1), Integer)
                    EdgeMap(EdgeIndexVal) = VectorCount
                    NewVec(VectorCount) = New Vector3D(Mid(SortArray(i), 1, 12), Mid(SortArray(i), 13, 12), Mid(SortArray(i), 25, 12))
                    NewVec(VectorCount).Normalize()
                Next
            End If
            ' Trims NewVec to the VectorCount+1 vectors actually built.
            ReDim Preserve NewVec(VectorCount)
            Directions = NewVec

        Catch ex As Exception
            ' EdgeMap was already replaced before the Try, so the caller may receive a partly
            ' filled map.
            Directions = Nothing

        End Try

    End Function
End Class

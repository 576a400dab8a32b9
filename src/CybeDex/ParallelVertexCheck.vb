' Processes a volume mesh in index ranges so the work can be split across calls. It builds
' fixed-width text keys from rounded vertex positions, builds a table from each vertex to the
' (element, slot) places that use it, and rewrites element vertex indices from a replacement list.
' Each operation uses the arrays given to the constructor, and CalculateRanges splits a length
' into inclusive ranges for these calls.
Imports InStep
Imports InStep.Decimate
Imports System.Windows.Media.Media3D

Namespace Global.CybeDex
Public Class ParallelVertexCheck

#Region " Class Member Declarations "

    Private _VertexString() As String
    Private _volmesh As Mesh
    Private _ToleranceDigits As Integer
    Private tolP As String
    Private tolN As String
    Private _HashTab() As IntegerArrayList
    Private _Replacements() As IntegerArrayList

#End Region

#Region " PROPERTIES "

    ''' <summary>
    ''' Setting Tolerance also builds the format strings, so it has to be set before
    ''' VertexStr_Parallel runs.
    ''' </summary>
    Public Property Tolerance() As Integer
        Get
            Return _ToleranceDigits
        End Get
        Set(value As Integer)
            _ToleranceDigits = value
            Dim tol As String = ""
            For i As Integer = 1 To _ToleranceDigits
                tol &= "0"
            Next
            ' The negative format has one integer digit fewer because the minus sign takes that
            ' place, so both forms have the same width for values below 1,000,000, or below
            ' 100,000 when negative. Example with 3 digits: 1.23456 gives "000001.235" and -1.5
            ' gives "-00001.500".
            tolP = "000000." & tol
            tolN = "00000." & tol
        End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New()

    End Sub

    Public Sub New(ByRef VolumeMesh As Mesh, ByRef VertexString() As String)
        _volmesh = VolumeMesh
        _VertexString = VertexString
    End Sub

    Public Sub New(ByRef VolumeMesh As Mesh, ByRef HashTable() As IntegerArrayList)
        _volmesh = VolumeMesh
        _HashTab = HashTable
    End Sub

    Public Sub New(ByRef VolumeMesh As Mesh, ByRef Replacements() As IntegerArrayList, ByRef HashTable() As IntegerArrayList)
        _volmesh = VolumeMesh
        _Replacements = Replacements
        _HashTab = HashTable
    End Sub

#End Region

#Region " Vertex String "

    Public Sub VertexStr_Parallel(ByVal StartIndex As Integer, ByVal EndIndex As Integer)

        ' Each entry is the X, Y and Z text followed by the vertex index in eight digits, so index
        ' 12 ends in "00000012". Vertices at the same rounded position therefore share the same
        ' leading text.
        For j = StartIndex To EndIndex

            Dim X As Double = Math.Round(CDbl(_volmesh.Vertex(j).Loc.X), _ToleranceDigits)
            Dim Xstring As String
            If X >= 0 Then Xstring = Format(X, tolP) Else Xstring = Format(X, tolN)
            Dim Y As Double = Math.Round(CDbl(_volmesh.Vertex(j).Loc.Y), _ToleranceDigits)
            Dim Ystring As String
            If Y >= 0 Then Ystring = Format(Y, tolP) Else Ystring = Format(Y, tolN)
            Dim Z As Double = Math.Round(CDbl(_volmesh.Vertex(j).Loc.Z), _ToleranceDigits)
            Dim Zstring As String
            If Z >= 0 Then Zstring = Format(Z, tolP) Else Zstring = Format(Z, tolN)

            _VertexString(j) = Xstring & Ystring & Zstring & Format(j, "00000000")

        Next

    End Sub

#End Region

#Region " Hash Table "

    ''' <summary>
    ''' VIndices counts vertices from 1, so vertex n is stored at _HashTab(n - 1). Each use of a
    ''' vertex adds an {element, slot} pair.
    ''' </summary>
    Public Sub HashTab_Parallel(ByVal StartIndex As Integer, ByVal EndIndex As Integer)

        'DECLARES
        Dim i As Integer
        Dim j As Integer
        Dim VertexIndex As Integer
        'BEGIN CREATION OF HASHTABLE
        For i = StartIndex To EndIndex  'For each triangle
            With _volmesh.Element(i)
                For j = 0 To .VIndices.Length - 1   'For each vertex in this triangle
                    VertexIndex = .VIndices(j)
                    ' When an index goes past the end, the table's upper bound grows to
                    ' VertexIndex + 10000, which leaves spare entries for later indices.
                    If VertexIndex > _HashTab.Length Then ReDim Preserve _HashTab(VertexIndex + 10000)
                    _HashTab(VertexIndex - 1).AL.Add(New Integer() {i, j})
                Next
            End With
        Next

    End Sub

#End Region

#Region " Vertex Replacements "

    ''' <summary>
    ''' For each target i in the range, every vertex listed in _Replacements(i) has each of its
    ''' uses, read from _HashTab using that index as given, set to i + 1.
    ''' </summary>
    Public Sub VertexReplacement_Parallel(ByVal StartIndex As Integer, ByVal EndIndex As Integer)

        Dim i As Integer
        Dim VertexIndex As Integer
        Dim j As Integer
        Dim coord As Integer()
        Dim blank As New ArrayList
        For i = StartIndex To EndIndex
            For j = 0 To _Replacements(i).AL.Count - 1
                VertexIndex = CInt(_Replacements(i).AL(j))
                blank = _HashTab(VertexIndex).AL
                For k As Integer = 0 To blank.Count - 1
                    coord = CType(blank(k), Integer())
                    ' Example: if _Replacements(4) holds 9 and _HashTab(9) holds {20, 1}, then
                    ' Element(20).VIndices(1) becomes 5.
                    _volmesh.Element(coord(0)).VIndices(coord(1)) = i + 1
                Next
            Next
        Next

    End Sub

#End Region

#Region " Parallel Processing Range Calculator "

    ''' <summary>
    ''' Returns an Object holding {StartIndex(), EndIndex()} with inclusive bounds. Each range
    ''' covers Length \ NumberOfProcesses + 1 items, cut at the final index. For example, Length
    ''' 10 and 3 processes give 0-3, 4-7 and 8-9.
    ''' </summary>
    Public Function CalculateRanges(ByVal Length As Integer, ByVal NumberOfProcesses As Integer) As Object

        ' A count of zero or less is treated as 1.
        If NumberOfProcesses < 1 Then NumberOfProcesses = 1

        Dim StartIndex(NumberOfProcesses - 1) As Integer
        Dim EndIndex(NumberOfProcesses - 1) As Integer
        Dim i As Integer

        For i = 0 To NumberOfProcesses - 1
            If i = 0 Then
                StartIndex(i) = 0
                EndIndex(i) = StartIndex(i) + Length \ NumberOfProcesses
            Else
                StartIndex(i) = EndIndex(i - 1) + 1
                EndIndex(i) = StartIndex(i) + Length \ NumberOfProcesses
            End If
            ' The clamp lets trailing ranges come out empty when there are more processes than
            ' items. Length 2 with 4 processes gives 0-0, 1-1, 2-1 and 2-1, and a For loop over a
            ' range like 2-1 runs zero times.
            If EndIndex(i) > Length - 1 Then EndIndex(i) = Length - 1
        Next

        ' The last range always ends at Length - 1, so it takes any leftover items.
        EndIndex(NumberOfProcesses - 1) = Length - 1

        ' The result is an Object wrapping two Integer arrays, so callers have to cast it to read
        ' the bounds.
        Return {StartIndex, EndIndex}

    End Function

#End Region

End Class
End Namespace

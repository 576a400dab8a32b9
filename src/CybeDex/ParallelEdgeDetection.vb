' For each triangle of a body, finds which edge lies on each side and whether the side runs
' against that edge's stored direction. A side from vertex a to vertex b is encoded as a *
' 1000000000 + b and looked up among the stored edge keys; if it is not there, the reversed key is
' used. The part below 1000000000 selects an entry of the reverse lookup table, and a scan of that
' entry's (first vertex, edge number) pairs finds the edge. The results are written into the Edge
' and EdgeFlip arrays of the matching feature in the shared body array.
Imports InStep
Imports InStep.Decimate
Namespace Global.CybeDex
Public Class ParallelEdgeDetection

#Region " Class Member Declarations "

    Private _Bodies() As BodyGeom
    Private _OBJ As OBJBody
    ''' <summary>
    ''' Edge keys in their stored direction, each built as first vertex * 1000000000 + second
    ''' vertex.
    ''' </summary>
    Private _lngLines() As Long
    ''' <summary>
    ''' Indexed by an edge's second vertex, and each entry is an Integer array of (first vertex,
    ''' edge number) pairs.
    ''' </summary>
    Private _LookUpTable() As Object
    Private _LowerBound() As Integer
    Private _UpperBound() As Integer

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Accepts ready-made ranges. The body array is kept by reference, so values written into it
    ''' are visible through the caller's array.
    ''' </summary>
    Public Sub New(ByRef Body_Data() As BodyGeom, ByRef OBJ_Data As OBJBody, ByVal LongFormattedLines() As Long, ByVal ReverseLookUpTable() As Object, ByVal StartIndex() As Integer, ByVal EndIndex() As Integer)
        _Bodies = Body_Data
        _OBJ = OBJ_Data
        _lngLines = LongFormattedLines
        _LookUpTable = ReverseLookUpTable
        _LowerBound = StartIndex
        _UpperBound = EndIndex
    End Sub

    ''' <summary>
    ''' Builds the facet range itself. Because ProcessCount is fixed at 1, there is a single range.
    ''' For 500 facets, Range is 500 and the end starts at 500, and the clamp below cuts it to 499.
    ''' </summary>
    Public Sub New(ByRef Body_Data() As BodyGeom, ByRef OBJ_Data As OBJBody, ByVal LongFormattedLines() As Long, ByVal ReverseLookUpTable() As Object, ByVal ParallelProcesses As Integer, ByVal OBJ_Body_Index As Integer)

        _Bodies = Body_Data
        _OBJ = OBJ_Data
        _lngLines = LongFormattedLines
        _LookUpTable = ReverseLookUpTable

        Dim ProcessCount As Integer = 1
        Dim StartIndex(ProcessCount - 1) As Integer
        Dim EndIndex(ProcessCount - 1) As Integer
        Dim i As Integer
        Dim Range As Integer

        'DETERMINE INDICES FOR PARALLEL PROCESSING.
        Range = _OBJ.Body(OBJ_Body_Index).Facet.Length \ ProcessCount

        For i = 0 To ProcessCount - 1
            If i = 0 Then
                StartIndex(i) = 0
                EndIndex(i) = StartIndex(i) + Range
            Else
                StartIndex(i) = EndIndex(i - 1) + 1
                EndIndex(i) = StartIndex(i) + Range
            End If
        Next

        If EndIndex(ProcessCount - 1) > _OBJ.Body(OBJ_Body_Index).Facet.Length - 1 Then EndIndex(ProcessCount - 1) = _OBJ.Body(OBJ_Body_Index).Facet.Length - 1

        _LowerBound = StartIndex
        _UpperBound = EndIndex

    End Sub

#End Region

#Region " Edge Detection-Related "

    ''' <summary>
    ''' Handles facets StartIndex through EndIndex, inclusive, of one body. The same BodyIndex
    ''' selects both the OBJ body and the BodyGeom entry.
    ''' </summary>
    Public Sub ParallelEdgeDetect(ByVal BodyIndex As Integer, ByVal StartIndex As Integer, ByVal EndIndex As Integer)

        Dim VertexIndex As Integer
        Dim EdgeIndex As Integer
        Dim LongKey As Long
        Dim Key As Integer
        Dim positive As Boolean
        Dim array() As Integer
        Dim value As Integer
        Dim compare As Integer
        Dim LastVertexIndex As Integer
        Dim lastvalue As Integer
        Dim flist As FacetGroup

        For VertexIndex = StartIndex To EndIndex
            flist = _OBJ.Body(BodyIndex).Facet(VertexIndex) 'PLACEHOLDER FOR MEM OPTIMIZATION
            ' Sides run from vertex k to vertex k + 1 for k up to Length - 2. The closing side,
            ' from the last vertex back to vertex 0, is handled after this loop.
            LastVertexIndex = flist.Vertices.Length - 2

            'TRAVERSE EACH VERTICAL (COLUMN) ELEMENT IN TRIANGLE.
            For EdgeIndex = 0 To LastVertexIndex

                'CALCULATE LONG KEY
                LongKey = flist.Vertices(EdgeIndex) * 1000000000L + flist.Vertices(EdgeIndex + 1)

                ' If the key is among the stored keys, the side runs the edge's own way and
                ' positive is True. Otherwise the reversed key is the one expected in the table.
                ' Contains goes through the array item by item.
                If _lngLines.Contains(LongKey) Then
                    positive = True
                Else
                    positive = False
                    LongKey = flist.Vertices(EdgeIndex + 1) * 1000000000L + flist.Vertices(EdgeIndex)
                End If

                'CONDENSE LONG TO INTEGER
                Key = CInt(LongKey Mod 1000000000L)
                ' Example: a side from 12 to 7 gives 12000000007. If that key is absent, the key
                ' becomes 7000000012, so Key = 12 selects table entry 12 and value = 7 is searched
                ' for among its first elements. This split only works for vertex numbers below
                ' 1000000000.
                array = _LookUpTable(Key)

                'FIND VALUE RANGE IN ARRAY OF KEY
                'VALUE IS ALWAYS EQUAL TO FIRST ELEMENT AND ATTACHED FOR REMAINDER LENGTH OF KEY
                value = (LongKey - Key) \ 1000000000L
                ' The array holds pairs, so only even positions are matched, and the odd position
                ' right after a match holds the edge number.
                For i As Integer = 0 To array.Length - 1 Step 2
                    If array(i) = value Then
                        lastvalue = array(i)
                        compare = array(i + 1)
                        Exit For
                    End If
                Next

                'CHECK TO ENSURE THAT WE FOUND CORRECT ELEMENT.
                If LongKey = lastvalue * 1000000000.0 + Key Then
                    ' The key is rebuilt from the matched first vertex and compared with LongKey
                    ' before anything is written, and any mismatch throws.
                    With _Bodies(BodyIndex).Feature(VertexIndex)
                        .Edge(EdgeIndex) = compare
                        .EdgeFlip(EdgeIndex) = positive
                    End With
                Else
                    Throw New Exception("Error identifiying Edge through Look-up Table. Please report issue.")
                End If

            Next EdgeIndex

            'CLOSING EDGE.
            EdgeIndex = flist.Vertices.Length - 1

            ' The closing side uses EdgeIndex = Length - 1, so its result goes into the last slot
            ' of Edge and EdgeFlip.
            LongKey = flist.Vertices(EdgeIndex) * 1000000000L + flist.Vertices(0)

            If _lngLines.Contains(LongKey) Then
                positive = True
            Else
                positive = False
                LongKey = flist.Vertices(0) * 1000000000L + flist.Vertices(EdgeIndex)
            End If

            Key = CInt(LongKey Mod 1000000000L)
            array = _LookUpTable(Key)

            'FIND VALUE RANGE IN ARRAY OF KEY
            'VALUE IS ALWAYS EQUAL TO FIRST ELEMENT AND ATTACHED FOR REMAINDER LENGTH OF KEY
            value = (LongKey - Key) \ 1000000000L
            For i As Integer = 0 To array.Length - 1 Step 2
                If array(i) = value Then
                    lastvalue = array(i)
                    compare = array(i + 1)
                    Exit For
                End If
            Next

            'CHECK TO ENSURE THAT WE FOUND CORRECT ELEMENT.
            If LongKey = lastvalue * 1000000000.0 + Key Then
                With _Bodies(BodyIndex).Feature(VertexIndex)
                    .Edge(EdgeIndex) = compare
                    .EdgeFlip(EdgeIndex) = positive
                End With
            Else
                Throw New Exception("Error identifiying Edge through Look-up Table. Please report issue.")
            End If

            'Negate link to array
            flist = Nothing

        Next

    End Sub

#End Region

End Class
End Namespace

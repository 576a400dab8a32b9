Option Compare Text

Imports Forms = System.Windows.Forms
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D
Imports System.Drawing

Imports System.IO

Imports System.Runtime.Serialization.Formatters.Binary
Partial Public Class f
    Inherits System.Windows.Window

#Region "local variables"
#Region "2D Zoom Translate"

#End Region
#End Region

#Region "public structures"


#End Region


#Region "Model Load Save NAS"

    ''' <summary>
    ''' Parses a bulk-data text file into a new VolMesh. GRID cards become entries of
    ''' VolMesh.Vertex, placed at grid id minus one. CTRIA, CQUAD, CTETRA, CPENTA, CPYRA and CHEXA
    ''' cards become consecutive entries of VolMesh.Element. The grid block decides the field layout
    ''' (comma, small field or large field) that later element cards are parsed with, so grids are
    ''' expected before elements. Any parse error closes the reader and is rethrown, which leaves
    ''' VolMesh partly filled.
    ''' </summary>
    Private Sub LoadNAS(ByRef FileName As String)
        'Reading msc nastran file format
        Dim Reader As New StreamReader(FileName, True)
        ' A comma separates fields only in the free-field layout, where GridRow = 1.
        Dim Delimiter() As Char = {","}
        ' Letter holds the split fields of a continuation line, or the pieces of a trailing token
        ' in the triangle space-split fallback.
        Dim Letter As String()
        Dim Line As String
        Dim Line2 As String
        Dim Line3 As String
        Dim Data() As String

        ' GridInd is the zero-based vertex slot, which is the grid id minus one. Vertices
        ' therefore sit at their own id, and the array can have empty slots between them.
        Dim GridInd As Integer
        ' ElemInd is the next free slot in VolMesh.Element. After the loop it equals the number of
        ' stored elements.
        Dim ElemInd As Integer
        Dim Id As Integer
        ' Loop counter used when copying continuation fields into Data.
        Dim Increment As Integer
        ' IntId counts the grids read and is written into each vertex's Tag. After the loop it is
        ' reused to hold the highest occupied vertex slot.
        Dim IntId As Integer
        ' Digit is a shared loop counter for field indices and for the final vertex scan.
        Dim Digit As Integer
        ' GridRow records the layout found on the first GRID line: 1 is comma separated, 2 is
        ' small fixed 8-character fields, 3 is large 16-character fields. Element cards take the
        ' comma path only when it is 1. Any other value, including 0 when no GRID card came first,
        ' uses 8-character columns.
        Dim GridRow As Integer
        ' UseGrid decides whether the loop reads a fresh line. It is cleared during a grid block
        ' because that block exits already holding the first non-GRID line. That line must be
        ' handled on the next pass, not overwritten.
        Dim UseGrid As Boolean = True
        ' UseElement is set only by a card branch that accepts its card under the loading mode. It
        ' gates the shared store step after the branches.
        Dim UseElement As Boolean = False
        Dim DoSurfaceMesh, DoVolumeMesh As Boolean
        ' Maps the loading setting to the card families that are kept. SURFACESONLY keeps only
        ' CTRIA and CQUAD. FROM3D keeps only the solid cards. TOSURFACE and any other value keep
        ' both.
        Select Case CFG.SurfaceMeshLoading.ToUpper
            Case "SURFACESONLY" : DoSurfaceMesh = True : DoVolumeMesh = False
            Case "TOSURFACE" : DoSurfaceMesh = True : DoVolumeMesh = True
            Case "FROM3D" : DoSurfaceMesh = False : DoVolumeMesh = True
            Case Else : DoSurfaceMesh = True : DoVolumeMesh = True
        End Select
        ' DoPointMass is True when the current culture writes decimals with a comma. Coordinate
        ' dots are then swapped for commas, so that CSng, which follows the current culture, reads
        ' them correctly.
        Dim DoPointMass As Boolean

        ' Under a comma-decimal culture, CSng(0.1).ToString gives "0,1", so the first three
        ' characters match.
        If Mid(CSng(0.1).ToString, 1, 3) = "0,1" Then
            DoPointMass = True
        Else
            DoPointMass = False
        End If

        ' A fresh mesh replaces any earlier one. Its vertex and element arrays are grown below
        ' whenever an index passes their end.
        Me.VolMesh = New modMeshClasses.Mesh(100000, 100000)
        ' Data and Letter are resized for each card. These one-slot arrays keep them from being
        ' Nothing before the first card.
        ReDim Data(0)
        ReDim Letter(0)
        Line = ""
        Line2 = ""
        ' The loop ends at end of stream or on ENDDATA. Grid blocks read ahead inside their own
        ' inner loops.
        Do While Not Reader.EndOfStream
            ' Skipped on the pass right after a grid block, so the non-GRID line that ended the
            ' block is processed instead of lost.
            If UseGrid Then Line = Reader.ReadLine()
            ' ToUpper.Contains is a substring test. Any line holding "GRID" anywhere, not only at
            ' its start, enters the grid branch.
            If Line.ToUpper.Contains("GRID") Then
                Try
                    UseGrid = False
                    ' The layout is detected once, from the first grid line. A comma means free
                    ' field. Otherwise a line longer than 70 characters is taken as large field
                    ' (16-character columns plus a continuation line), and anything else as small
                    ' field.
                    If InStr(Line, ",") > 0 Then
                        GridRow = 1
                        Do
                            ' Example: "GRID,12,,1.0,2.0,3.0" splits into Data(1) = "12" and
                            ' Data(3) to Data(5) = the coordinates. Data(2) is not used.
                            Data = Line.Split(Delimiter)
                            If DoPointMass Then
                                For Digit = 3 To 5
                                    ' Only the three coordinate fields are converted. The id in
                                    ' Data(1) is left as is for CInt.
                                    Data(Digit) = Data(Digit).Replace(".", ",")
                                Next
                            End If
                            ' Grows the vertex array by 100000 slots once the running grid count
                            ' passes its last index.
                            If (IntId > VolMesh.Vertex.Length - 1) Then
                                ReDim Preserve VolMesh.Vertex(VolMesh.Vertex.Length + 100000)
                            End If
                            ' Example: id 12 lands in slot 11. An id beyond the array grows it to
                            ' that id plus 100000 spare slots.
                            GridInd = CInt(Data(1)) - 1
                            If GridInd > VolMesh.Vertex.Length - 1 Then
                                ReDim Preserve VolMesh.Vertex(GridInd + 100000)
                            End If


                            ' Only a failed parse of the X field triggers the rewrite of all three
                            ' coordinates. TryParse serves just as a test; its parsed value is
                            ' discarded.
                            If Not Single.TryParse(Data(3), 0.1) Then

                                ' Inserts the missing E of a compact exponent while keeping the
                                ' leading sign. Example: "-1.5-3" becomes "-1.5E-3" and "+2.0+1"
                                ' becomes "+2.0E+1". In this comma path, a value that does not
                                ' start with a sign is left unchanged.
                                For Digit = 3 To 5
                                    If Strings.Left(Data(Digit), 1) = "-" Then
                                        Data(Digit) = "-" & Mid(Data(Digit), 2).Replace("-", "E-")
                                        Data(Digit) = Data(Digit).Replace("+", "E+")
                                    ElseIf Strings.Left(Data(Digit), 1) = "+" Then
                                        Data(Digit) = "+" & Mid(Data(Digit), 2).Replace("+", "E+")
                                        Data(Digit) = Data(Digit).Replace("-", "E-")
                                    End If
                                Next
                            End If
                            ' A new Verts is created for the slot, so a repeated grid id replaces
                            ' the earlier vertex.
                            VolMesh.Vertex(GridInd) = New modMeshClasses.Verts
                            VolMesh.Vertex(GridInd).Loc = New modMeshClasses.Point3Ds(CSng(Data(3)), CSng(Data(4)), CSng(Data(5)))
                            ' Here Tag is the one-based read order, so the first grid gets 1. The
                            ' trim after the loop treats Tag > 0 as an occupied slot.
                            VolMesh.Vertex(GridInd).Tag = IntId + 1
                            IntId += 1

                            ' Reads ahead. The block ends at end of file (Nothing) or on the first
                            ' line without "GRID", and that line stays in Line for the element
                            ' branch.
                            Line = Reader.ReadLine()
                        Loop Until Line Is Nothing OrElse Not Line.ToUpper.Contains("GRID")
                    ElseIf Line.Length > 70 Then
                        ' Large field: id in columns 9 to 24, X in 41 to 56, Y in 57 to 72, and Z
                        ' in columns 9 to 24 of the continuation line. Each grid therefore takes
                        ' two lines.
                        GridRow = 3
                        Do

                            ReDim Data(5)
                            ' The continuation is read before the fields are cut, because Z comes
                            ' from it.
                            Line2 = Reader.ReadLine()
                            Data(1) = Mid(Line, 9, 16)
                            Data(3) = Mid(Line, 41, 16)
                            Data(4) = Mid(Line, 57, 16)
                            Data(5) = Mid(Line2, 9, 16)

                            If DoPointMass Then
                                For Digit = 3 To 5
                                    Data(Digit) = Data(Digit).Replace(".", ",")
                                Next
                            End If

                            ' Same growth rules as the comma layout, applied per two-line grid.
                            If (IntId > VolMesh.Vertex.Length - 1) Then
                                ReDim Preserve VolMesh.Vertex(VolMesh.Vertex.Length + 100000)
                            End If
                            GridInd = CInt(Data(1)) - 1
                            If GridInd > VolMesh.Vertex.Length - 1 Then
                                ReDim Preserve VolMesh.Vertex(GridInd + 100000)
                            End If

                            If Not Single.TryParse(Data(3), 0.1) Then

                                For Digit = 3 To 5
                                    If Strings.Left(Data(Digit), 1) = "-" Then
                                        Data(Digit) = "-" & Mid(Data(Digit), 2).Replace("-", "E-")
                                        Data(Digit) = Data(Digit).Replace("+", "E+")
                                    ElseIf Strings.Left(Data(Digit), 1) = "+" Then
                                        Data(Digit) = "+" & Mid(Data(Digit), 2).Replace("+", "E+")
                                        Data(Digit) = Data(Digit).Replace("-", "E-")
                                    Else
                                        Data(Digit) = Data(Digit).Replace("+", "E+")
                                        Data(Digit) = Data(Digit).Replace("-", "E-")
                                    End If
                                Next
                            End If
                            VolMesh.Vertex(GridInd) = New modMeshClasses.Verts
                            VolMesh.Vertex(GridInd).Loc = New modMeshClasses.Point3Ds(CSng(Data(3)), CSng(Data(4)), CSng(Data(5)))
                            ' In the fixed-width layouts, Tag is the zero-based read order, so the
                            ' first grid read gets 0.
                            VolMesh.Vertex(GridInd).Tag = IntId
                            IntId += 1
                            Line = Reader.ReadLine()
                        Loop Until Line Is Nothing OrElse Not Line.ToUpper.Contains("GRID")
                    Else
                        ' Small field: id in columns 9 to 16, and X, Y, Z in columns 25 to 48, 8
                        ' characters each, one line per grid.
                        GridRow = 2
                        Do
                            ReDim Data(5)
                            Data(1) = Mid(Line, 9, 8)
                            Data(3) = Mid(Line, 25, 8)
                            Data(4) = Mid(Line, 33, 8)
                            Data(5) = Mid(Line, 41, 8)

                            If DoPointMass Then
                                For Digit = 3 To 5
                                    Data(Digit) = Data(Digit).Replace(".", ",")
                                Next
                            End If

                            If (IntId > VolMesh.Vertex.Length - 1) Then
                                ' This layout grows the vertex array in steps of 1000000 rather
                                ' than 100000.
                                ReDim Preserve VolMesh.Vertex(VolMesh.Vertex.Length + 1000000)
                            End If
                            GridInd = CInt(Data(1)) - 1
                            If GridInd > VolMesh.Vertex.Length - 1 Then
                                ReDim Preserve VolMesh.Vertex(GridInd + 1000000)
                            End If

                            If Not Single.TryParse(Data(3), 0.1) Then

                                For Digit = 3 To 5
                                    If Strings.Left(Data(Digit), 1) = "-" Then
                                        Data(Digit) = "-" & Mid(Data(Digit), 2).Replace("-", "E-")
                                        Data(Digit) = Data(Digit).Replace("+", "E+")
                                    ElseIf Strings.Left(Data(Digit), 1) = "+" Then
                                        Data(Digit) = "+" & Mid(Data(Digit), 2).Replace("+", "E+")
                                        Data(Digit) = Data(Digit).Replace("-", "E-")
                                    Else
                                        Data(Digit) = Data(Digit).Replace("+", "E+")
                                        Data(Digit) = Data(Digit).Replace("-", "E-")
                                    End If
                                Next
                            End If
                            VolMesh.Vertex(GridInd) = New modMeshClasses.Verts
                            VolMesh.Vertex(GridInd).Loc = New modMeshClasses.Point3Ds(CSng(Data(3)), CSng(Data(4)), CSng(Data(5)))
                            VolMesh.Vertex(GridInd).Tag = IntId
                            IntId += 1

                            Line = Reader.ReadLine()
                        Loop Until Line Is Nothing OrElse Not Line.ToUpper.Contains("GRID")

                    End If
                Catch ex As Exception       'End of try for reading in GRIDS
                    ' Closing before rethrowing releases the file even when a malformed grid
                    ' aborts the load.
                    Reader.Close()
                    Throw ex
                End Try
            Else

                Try
                    ' Re-enables reading, so the next pass fetches a new line after this card.
                    UseGrid = True

                    ' The card type is chosen by substring tests in this order. Lines matching
                    ' none of them leave UseElement False and are skipped.
                    If Line.ToUpper.Contains("CTRIA") Then
                        If DoSurfaceMesh Then
                            UseElement = True
                            ' "TRIA3" gives a three-node triangle with fields 0 to 5. Anything
                            ' else containing CTRIA is a six-node triangle with fields 0 to 8.
                            If InStr(Line.ToUpper, "TRIA3") > 0 Then
                                VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Tri3
                                ReDim Data(5)
                            Else
                                VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Tri6
                                ReDim Data(8)
                            End If

                            ' In the comma layout, the split replaces the sized array, so Data's
                            ' length follows the line.
                            If GridRow = 1 Then
                                Data = Line.Split(Delimiter)
                            Else
                                ' Small-field columns: element id in 9 to 16 and node ids from 25
                                ' on. Field 2 (columns 17 to 24) is never read, which is why node
                                ' ids start at slot 3.
                                Data(1) = Mid(Line, 9, 8)
                                Data(3) = Mid(Line, 25, 8)
                                Data(4) = Mid(Line, 33, 8)
                                Data(5) = Mid(Line, 41, 8)

                                ' If the id column is not an integer, the line is not aligned to
                                ' 8-character columns. It is split on spaces instead, and a
                                ' trailing token such as "12*" is cut at the first of * # % $ @ !
                                ' & so only "12" remains.
                                If Not Int32.TryParse(Data(1), 0) Then
                                    Data = Line.Split(New Char() {" "}, StringSplitOptions.RemoveEmptyEntries)
                                    If Not Int32.TryParse(Data(Data.Length - 1), 0) Then
                                        Letter = Data(Data.Length - 1).Split(New Char() {"*", "#", "%", "$", "@", "!", "&"}, StringSplitOptions.RemoveEmptyEntries)
                                        Data(Data.Length - 1) = Letter(0)
                                    End If
                                End If

                                ' Only the nine-slot array of the six-node triangle reads three
                                ' more node ids, from columns 49 to 72.
                                If Data.Length = 9 Then
                                    Data(6) = Mid(Line, 49, 8)
                                    Data(7) = Mid(Line, 57, 8)
                                    Data(8) = Mid(Line, 65, 8)
                                End If
                            End If
                        End If
                    ElseIf Line.ToUpper.Contains("CQUAD") Then
                        If DoSurfaceMesh Then
                            UseElement = True
                            ' Resetting Letter to one entry stops a previous card's continuation
                            ' from passing the Length > 1 test below when this is a four-node
                            ' quad.
                            ReDim Letter(0)
                            ' A QUAD4 card uses fields 0 to 6. Otherwise the card is an eight-node
                            ' quad: its continuation line is read at once and comma-split into
                            ' Letter.
                            If InStr(Line.ToUpper, "QUAD4") > 0 Then
                                VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Quad4
                                ReDim Data(6)
                            Else
                                VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Quad8
                                ReDim Data(10)
                                Line2 = Reader.ReadLine()
                                Letter = Line2.Split(Delimiter)
                            End If
                            If GridRow = 1 Then
                                Data = Line.Split(Delimiter)
                                ' Eight-node comma quad: the card line supplies slots up to 8, and
                                ' the continuation's fields 1 and 2 (after the marker in field 0)
                                ' become slots 9 and 10.
                                If (Letter.Length > 1) Then
                                    ReDim Preserve Data(10)
                                    Data(9) = Letter(1)
                                    Data(10) = Letter(2)
                                End If
                            Else
                                Data(1) = Mid(Line, 9, 8)
                                Data(3) = Mid(Line, 25, 8)
                                Data(4) = Mid(Line, 33, 8)
                                Data(5) = Mid(Line, 41, 8)
                                Data(6) = Mid(Line, 49, 8)
                                ' Eleven slots identify the eight-node quad. Columns 57 to 72 of
                                ' the card line and 9 to 24 of the continuation give its last four
                                ' node ids.
                                If Data.Length = 11 Then
                                    Data(7) = Mid(Line, 57, 8)
                                    Data(8) = Mid(Line, 65, 8)
                                    Data(9) = Mid(Line2, 9, 8)
                                    Data(10) = Mid(Line2, 17, 8)
                                End If
                            End If
                        End If
                    ElseIf Line.ToUpper.Contains("CTETRA") Then
                        If DoVolumeMesh Then
                            UseElement = True
                            ' Same reset as for CQUAD, so a stale continuation cannot extend a
                            ' four-node tetra.
                            ReDim Letter(0)
                            ' A fixed-layout CTETRA shorter than 60 characters can only hold node
                            ' ids in columns 25 to 56, so it is a four-node tetra. Longer fixed
                            ' lines are ten-node and read a continuation.
                            If (Len(Line) < 60) AndAlso GridRow <> 1 Then
                                VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Tetra4
                                ReDim Data(6)
                            Else
                                If GridRow = 1 Then
                                    Data = Line.Split(Delimiter)
                                    ' More than 7 comma fields (name, id, field 2 and four nodes)
                                    ' marks a ten-node tetra. Its last four node ids come from the
                                    ' continuation line.
                                    If Data.Length > 7 Then
                                        VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                        VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Tetra10
                                        ReDim Data(12)
                                        Line2 = Reader.ReadLine()
                                        Letter = Line2.Split(Delimiter)
                                    Else
                                        VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                        VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Tetra4
                                        ReDim Data(6)
                                    End If
                                Else
                                    VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                    VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Tetra10
                                    ReDim Data(12)
                                    Line2 = Reader.ReadLine()
                                    Letter = Line.Split(Delimiter)
                                End If
                            End If

                            ' The comma path re-splits Line, replacing the ReDim above. When
                            ' Letter has more than one entry, continuation fields 1 to 4 are
                            ' appended as slots 9 to 12.
                            If GridRow = 1 Then
                                Data = Line.Split(Delimiter)
                                If (Letter.Length > 1) Then
                                    ReDim Preserve Data(12)
                                    Data(9) = Letter(1)
                                    Data(10) = Letter(2)
                                    Data(11) = Letter(3)
                                    Data(12) = Letter(4)
                                End If
                            Else
                                Data(1) = Mid(Line, 9, 8)
                                Data(3) = Mid(Line, 25, 8)
                                Data(4) = Mid(Line, 33, 8)
                                Data(5) = Mid(Line, 41, 8)
                                Data(6) = Mid(Line, 49, 8)
                                ' Thirteen slots identify the ten-node tetra. Columns 57 to 72 of
                                ' the card line and 9 to 40 of the continuation supply six more
                                ' ids.
                                If Data.Length = 13 Then
                                    Data(7) = Mid(Line, 57, 8)
                                    Data(8) = Mid(Line, 65, 8)
                                    Data(9) = Mid(Line2, 9, 8)
                                    Data(10) = Mid(Line2, 17, 8)
                                    Data(11) = Mid(Line2, 25, 8)
                                    Data(12) = Mid(Line2, 33, 8)
                                End If
                            End If
                        End If
                    ElseIf Line.ToUpper.Contains("CPENTA") Then
                        If DoVolumeMesh Then
                            UseElement = True
                            ' A fixed-layout CPENTA shorter than 74 characters fits six node ids
                            ' in columns 25 to 72 and becomes a six-node wedge.
                            If (Len(Line) < 74) AndAlso GridRow <> 1 Then
                                VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Wedge6
                                ReDim Data(8)
                            ElseIf GridRow = 1 Then
                                Data = Line.Split(Delimiter)
                                ' More than 9 comma fields marks a fifteen-node wedge over three
                                ' lines. Slots 3 to 8 come from the card, slots 9 to 16 from
                                ' fields 1 to 8 of the first continuation, and slot 17 from field
                                ' 1 of the second.
                                If Data.Length > 9 Then
                                    VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                    VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Wedge15
                                    ReDim Preserve Data(17)
                                    Line2 = Reader.ReadLine()
                                    Letter = Line2.Split(Delimiter)
                                    For Increment = 1 To 8
                                        Data(Increment + 8) = Letter(Increment)
                                    Next
                                    Line3 = Reader.ReadLine()
                                    Data(17) = Line3.Split(Delimiter)(1)
                                Else
                                    ' A six-node comma wedge keeps Data exactly as split from the
                                    ' card line.
                                    VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                    VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Wedge6
                                End If
                            Else
                                ' Fixed-layout fifteen-node wedge. Both continuation lines are
                                ' read in the fill step below.
                                VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Wedge15
                                ReDim Data(17)
                            End If

                            If GridRow <> 1 Then
                                Data(1) = Mid(Line, 9, 8)
                                Data(3) = Mid(Line, 25, 8)
                                Data(4) = Mid(Line, 33, 8)
                                Data(5) = Mid(Line, 41, 8)
                                Data(6) = Mid(Line, 49, 8)
                                Data(7) = Mid(Line, 57, 8)
                                Data(8) = Mid(Line, 65, 8)
                                ' Eighteen slots identify the fifteen-node wedge. The second
                                ' continuation supplies only its last node id, from columns 9 to
                                ' 16.
                                If Data.Length = 18 Then
                                    Line2 = Reader.ReadLine()
                                    Line3 = Reader.ReadLine()
                                    Data(9) = Mid(Line2, 9, 8)
                                    Data(10) = Mid(Line2, 17, 8)
                                    Data(11) = Mid(Line2, 25, 8)
                                    Data(12) = Mid(Line2, 33, 8)
                                    Data(13) = Mid(Line2, 41, 8)
                                    Data(14) = Mid(Line2, 49, 8)
                                    Data(15) = Mid(Line2, 57, 8)
                                    Data(16) = Mid(Line2, 65, 8)
                                    Data(17) = Mid(Line3, 9, 8)
                                End If
                            End If
                        End If
                    ElseIf Line.ToUpper.Contains("CPYRA") Then
                        If DoVolumeMesh Then
                            UseElement = True
                            ' A fixed-layout CPYRA shorter than 74 characters holds five node ids
                            ' in columns 25 to 64, giving a five-node pyramid with fields 0 to 7.
                            If (Len(Line) < 74) AndAlso GridRow <> 1 Then
                                VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Pyramid5
                                ReDim Data(7)
                            ElseIf GridRow = 1 Then
                                Data = Line.Split(Delimiter)
                                ' More than 8 comma fields marks a thirteen-node pyramid. Slots 3
                                ' to 8 come from the card line, and the continuation's fields 1 to
                                ' 7 fill slots 9 to 15.
                                If Data.Length > 8 Then
                                    VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                    VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Pyramid13
                                    ReDim Preserve Data(15)
                                    Line2 = Reader.ReadLine()
                                    Letter = Line2.Split(Delimiter)
                                    For Increment = 1 To 7
                                        Data(Increment + 8) = Letter(Increment)
                                    Next
                                Else
                                    VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                    VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Pyramid5
                                End If
                            Else

                                ' Fixed thirteen-node pyramid. The continuation is read here,
                                ' before the fill step that takes seven ids from it.
                                Line2 = Reader.ReadLine()
                                VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Pyramid13
                                ReDim Data(15)
                            End If
                            If GridRow <> 1 Then
                                Data(1) = Mid(Line, 9, 8)
                                Data(3) = Mid(Line, 25, 8)
                                Data(4) = Mid(Line, 33, 8)
                                Data(5) = Mid(Line, 41, 8)
                                Data(6) = Mid(Line, 49, 8)
                                Data(7) = Mid(Line, 57, 8)
                                ' Sixteen slots identify the thirteen-node pyramid. Only then are
                                ' column 65 of the card line and the continuation read.
                                If Data.Length = 16 Then
                                    Data(8) = Mid(Line, 65, 8)
                                    Data(9) = Mid(Line2, 9, 8)
                                    Data(10) = Mid(Line2, 17, 8)
                                    Data(11) = Mid(Line2, 25, 8)
                                    Data(12) = Mid(Line2, 33, 8)
                                    Data(13) = Mid(Line2, 41, 8)
                                    Data(14) = Mid(Line2, 49, 8)
                                    Data(15) = Mid(Line2, 57, 8)
                                End If
                            End If
                        End If
                    ElseIf Line.ToUpper.Contains("CHEXA") Then
                        If DoVolumeMesh Then
                            UseElement = True
                            ' Every CHEXA reads a continuation first, because even the eight-node
                            ' hexa has its last two node ids there.
                            Line2 = Reader.ReadLine()
                            ' A fixed continuation shorter than 34 characters holds only two node
                            ' ids (columns 9 to 24), giving an eight-node hexa with slots 0 to 10.
                            If (Len(Line2) < 34) AndAlso GridRow <> 1 Then
                                VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Hex8
                                ReDim Data(10)
                            ElseIf GridRow = 1 Then
                                Data = Line.Split(Delimiter)
                                Letter = Line2.Split(Delimiter)
                                ' A comma continuation with more than 3 fields (marker plus more
                                ' than two ids) means a twenty-node hexa. Slots 9 to 16 come from
                                ' its fields 1 to 8, and slots 17 to 22 from fields 1 to 6 of a
                                ' second continuation.
                                If Letter.Length > 3 Then
                                    VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                    VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Hex20
                                    ReDim Preserve Data(22)
                                    Line3 = Reader.ReadLine()
                                    For Increment = 1 To 8
                                        Data(Increment + 8) = Letter(Increment)
                                    Next
                                    Letter = Line3.Split(Delimiter)
                                    For Increment = 17 To 22
                                        Data(Increment) = Letter(Increment - 16)
                                    Next
                                Else
                                    VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                    VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Hex8
                                    ' Eight-node comma hexa: the two ids after the continuation
                                    ' marker become slots 9 and 10.
                                    ReDim Preserve Data(10)
                                    Data(9) = Letter(1)
                                    Data(10) = Letter(2)
                                End If
                            Else
                                ' Fixed twenty-node hexa. The second continuation is read here so
                                ' the fill step can take six ids from it.
                                Line3 = Reader.ReadLine
                                VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                                VolMesh.Element(ElemInd).Type = modMeshClasses.Elements.eType.Hex20
                                ReDim Data(22)
                            End If

                            If GridRow <> 1 Then
                                Data(1) = Mid(Line, 9, 8)
                                Data(3) = Mid(Line, 25, 8)
                                Data(4) = Mid(Line, 33, 8)
                                Data(5) = Mid(Line, 41, 8)
                                Data(6) = Mid(Line, 49, 8)
                                Data(7) = Mid(Line, 57, 8)
                                Data(8) = Mid(Line, 65, 8)
                                Data(9) = Mid(Line2, 9, 8)
                                Data(10) = Mid(Line2, 17, 8)
                                ' Twenty-three slots identify the twenty-node hexa. The rest of
                                ' the first continuation and columns 9 to 56 of the second supply
                                ' its last twelve ids.
                                If Data.Length = 23 Then
                                    Data(11) = Mid(Line2, 25, 8)
                                    Data(12) = Mid(Line2, 33, 8)
                                    Data(13) = Mid(Line2, 41, 8)
                                    Data(14) = Mid(Line2, 49, 8)
                                    Data(15) = Mid(Line2, 57, 8)
                                    Data(16) = Mid(Line2, 65, 8)
                                    Data(17) = Mid(Line3, 9, 8)
                                    Data(18) = Mid(Line3, 17, 8)
                                    Data(19) = Mid(Line3, 25, 8)
                                    Data(20) = Mid(Line3, 33, 8)
                                    Data(21) = Mid(Line3, 41, 8)
                                    Data(22) = Mid(Line3, 49, 8)
                                End If
                            End If
                        End If
                    ElseIf Line.ToUpper.Contains("ENDDATA") Then
                        ' ENDDATA ends reading; any lines after it are ignored.
                        Exit Do
                    End If
                    ' Store step shared by every accepted card. Data(1) is the element id, and
                    ' node ids follow in the higher slots.
                    If UseElement = True Then
                        Id = CInt(Data(1))
                        ' Grows the element array by 100000 when ElemInd reaches its last two
                        ' slots. The type branches above have already written Element(ElemInd)
                        ' before this check.
                        If ElemInd > VolMesh.Element.Length - 2 Then
                            ReDim Preserve VolMesh.Element(VolMesh.Element.Length + 100000)
                        End If
                        ' Guards against a branch that set UseElement without creating the element
                        ' object.
                        If VolMesh.Element(ElemInd) Is Nothing Then VolMesh.Element(ElemInd) = New modMeshClasses.Elements
                        With VolMesh.Element(ElemInd)
                            .ID = Id
                            ' The argument Data.Length - 4 is the highest VIndices index the copy
                            ' below writes. Example: a six-slot CTRIA3 gives 2, and slots 3 to 5
                            ' go to VIndices 0 to 2.
                            .SizeVertices(Data.Length - 4)
                            ' When Type is nonzero and VIndices is shorter than the number read
                            ' from Type's name from its second character on, the buffer is resized
                            ' to Data.Length - 1 and copying starts at slot 2 instead of 3.
                            If .Type AndAlso .VIndices.Length < CInt(Mid(.Type.ToString, 2)) Then
                                .SizeVertices(Data.Length - 1)
                                For Digit = 2 To Data.Length - 1
                                    VolMesh.Element(ElemInd).VIndices(Digit - 2) = CInt(Data(Digit))
                                Next
                            Else
                                For Digit = 3 To Data.Length - 1
                                    VolMesh.Element(ElemInd).VIndices(Digit - 3) = CInt(Data(Digit))
                                Next
                            End If

                        End With
                        ' ElemInd advances only for stored cards, so Element stays packed with no
                        ' gaps.
                        ElemInd += 1
                    End If
                    ' Cleared on every pass, so a skipped card on the next line cannot be stored
                    ' again.
                    UseElement = False


                Catch ex As Exception
                    Reader.Close()
                    Throw ex
                End Try
            End If
        Loop
        Reader.Close()

        ' Finds the highest slot holding a vertex with Tag > 0. The search starts from the last
        ' index, so if no vertex qualifies the array keeps its full size. Example: grids 1 to 500
        ' make slot 499 the highest, and the array is trimmed to 500 entries.
        IntId = VolMesh.Vertex.Length - 1
        For Digit = 0 To VolMesh.Vertex.Length - 1

            If VolMesh.Vertex(Digit) IsNot Nothing Then
                If VolMesh.Vertex(Digit).Tag > 0 Then
                    IntId = Digit
                End If
            End If

        Next

        'shrink mesh if it turns out great a nodal connectivity than expected
        ReDim Preserve VolMesh.Vertex(IntId)
        ' With no elements read, ElemInd is 0 and this yields an empty array.
        ReDim Preserve VolMesh.Element(ElemInd - 1)

        ' Counts are taken after trimming. Vertex.Length is the highest used slot plus one, so it
        ' can exceed the number of grids when ids have gaps.
        StatusUpdate(LANG.Translate("Loaded", " ") & VolMesh.Element.Length.ToString & " " & LANG.Translate("Elements", ", ") & VolMesh.Vertex.Length.ToString & " " & LANG.Translate("Nodes"), True)
        Surface2DRepresentation()
        mnu_ExtractTemperature.Visibility = Windows.Visibility.Visible
    End Sub
#End Region


End Class

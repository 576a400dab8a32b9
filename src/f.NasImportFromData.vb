Option Compare Text
Option Explicit On
Option Strict On

Imports Microsoft.Win32
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports System.Windows

Partial Public Class f
    Inherits Window

    ' Common public variables

#Region "FEA"

    ''' <summary>
    ''' Builds VolMesh from bulk-data lines already held in memory, using the same rules as the
    ''' file-reading overload. Instead of a reader it walks Data with nIndex, and advances nIndex
    ''' itself to consume read-ahead and continuation lines. Whenever a needed line lies past the
    ''' end, Exit For leaves the main loop and jumps to the trimming step. Exceptions from parsing
    ''' are rethrown.
    ''' </summary>
    Private Sub LoadNAS(ByRef Data() As String, ByVal FileName As String)
        ' nIndex is also the For counter. The body advances it to consume extra lines, and Next
        ' adds one more on top of that.
        Dim nIndex As Integer   ' Current index in the data array
        ' iCounter counts the grids read and is stored in Tag. After the loop it is reused as the
        ' highest occupied vertex slot.
        Dim iCounter As Integer  ' Index in the vertex array
        ' iEleCount is the next free element slot. After the loop it equals the element count.
        Dim iEleCount As Integer ' Index in the element array
        ' bInverted is True when the current culture formats decimals with a comma. Coordinate
        ' dots are then replaced with commas so CSng can read them.
        Dim bInverted As Boolean = False
        Dim strData As String
        ' strData_Cont and strData_Cont2 hold the first and second continuation lines of the
        ' current card.
        Dim strData_Cont As String
        Dim strData_Cont2 As String

        ' valuesStr holds the current card's fields: slot 1 is the id, and slots from 3 on are
        ' coordinates or node ids. valuesCont holds split continuation fields, and valuesTail the
        ' pieces of a trailing token.
        Dim valuesStr() As String
        Dim valuesCont() As String
        Dim valuesTail() As String
        Dim delimiters() As Char = New Char() {","c}

        ' 1 = Comma delimated, 2 = Small field, 3 = Large field
        Dim nDeLim As Integer

        Dim index As Integer
        Dim i As Integer
        ' importThis is False right after a grid block, so the non-GRID line that ended the block
        ' stays in strData instead of being replaced by Data(nIndex).
        Dim importThis As Boolean = True
        ' impForce3D marks that a card branch accepted the current card. The store step resets it
        ' after storing.
        Dim impForce3D As Boolean = False

        Dim impSurface As Boolean
        Dim impVolume As Boolean

        ' SURFACESONLY keeps only CTRIA and CQUAD cards. FROM3D keeps only solid cards. TOSURFACE
        ' and any other value keep both.
        Select Case CFG.SurfaceMeshLoading.ToUpper
            Case "SURFACESONLY"
                impSurface = True
                impVolume = False
            Case "TOSURFACE"
                impSurface = True
                impVolume = True
            Case "FROM3D"
                impSurface = False
                impVolume = True
            Case Else
                impSurface = True
                impVolume = True
        End Select

        ' Under a comma-decimal culture, 0.1F.ToString gives "0,1", so its first three characters
        ' match.
        If Mid(0.1F.ToString, 1, 3) = "0,1" Then
            bInverted = True
        Else
            bInverted = False
        End If

        ' A new mesh replaces any previous one. Its arrays are grown below when ids or counters
        ' pass their end.
        VolMesh = New Mesh(100000, 100000)

        Dim v As Integer

        ' One-slot arrays keep valuesStr and valuesCont from being Nothing before the first card
        ' resizes them.
        ReDim valuesStr(0)
        ReDim valuesCont(0)

        strData = ""
        strData_Cont = ""
        ' Exit For anywhere below goes straight to trimming. A card whose continuation would lie
        ' past the last line is then not stored.
        For nIndex = 0 To Data.Length - 1

            If importThis = True Then
                strData = Data(nIndex)
            End If

            ' A substring test: any line containing "GRID", not only one starting with it, is read
            ' as a grid.
            If strData.ToUpper.Contains("GRID") Then

                Try
                    importThis = False
                    ' The layout is detected from the first grid line. A comma means free field. A
                    ' line longer than 70 characters means large field with a continuation.
                    ' Anything else means small field.
                    If InStr(strData, ",", CompareMethod.Text) > 0 Then
                        nDeLim = 1
                        Do
                            ' Example: "GRID,12,,1.0,2.0,3.0" splits into slot 1 = "12" and slots
                            ' 3 to 5 = the coordinates. Slot 2 is not used.
                            valuesStr = strData.Split(delimiters)

                            If bInverted = True Then
                                For v = 3 To 5
                                    valuesStr(v) = valuesStr(v).Replace(".", ",")

                                Next
                            End If

                            ' Grows the vertex array by 100000 once the running grid count passes
                            ' its last index.
                            If iCounter > VolMesh.Vertex.Length - 1 Then
                                ReDim Preserve VolMesh.Vertex(VolMesh.Vertex.Length + 100000)
                            End If

                            ' Grid ids are one-based, so id 12 goes to slot 11. An id beyond the
                            ' array grows it to that id plus 100000 spare slots.
                            Dim nID As Integer = CInt(valuesStr(1)) - 1
                            If nID > VolMesh.Vertex.Length - 1 Then
                                ReDim Preserve VolMesh.Vertex(nID + 100000)
                            End If
                            'Applaied the code to handel the wierd values which can not parse. ex. 1.23-4
                            If Not System.Single.TryParse(valuesStr(3), Nothing) Then
                                ' Puts E before a compact exponent while keeping the leading sign.
                                ' Example: "-1.5-3" becomes "-1.5E-3" and "+2.0+1" becomes
                                ' "+2.0E+1". A comma-layout value with no leading sign is not
                                ' rewritten.
                                For count As Integer = 3 To 5
                                    If Strings.Left(valuesStr(count), 1) = "-" Then
                                        valuesStr(count) = "-" & Mid(valuesStr(count), 2).Replace("-", "E-")
                                        valuesStr(count) = valuesStr(count).Replace("+", "E+")

                                    ElseIf Strings.Left(valuesStr(count), 1) = "+" Then
                                        valuesStr(count) = "+" & Mid(valuesStr(count), 2).Replace("+", "E+")
                                        valuesStr(count) = valuesStr(count).Replace("-", "E-")

                                    End If
                                Next
                            End If

                            ' A new Verts is created each time, so a repeated grid id replaces the
                            ' earlier vertex.
                            VolMesh.Vertex(nID) = New Verts
                            VolMesh.Vertex(nID).Loc = New Point3Ds(CSng(valuesStr(3)), CSng(valuesStr(4)), CSng(valuesStr(5)))
                            ' In the comma layout, Tag is the one-based read order, and the trim
                            ' step treats Tag > 0 as occupied.
                            VolMesh.Vertex(nID).Tag = iCounter + 1 ' Store ID

                            iCounter = iCounter + 1
                            ' Reads ahead to the next line. Running out of lines ends the whole
                            ' import, after this grid has already been stored.
                            nIndex = nIndex + 1
                            If nIndex >= Data.Length Then
                                Exit For
                            End If
                            strData = Data(nIndex)
                        Loop Until strData.ToUpper.Contains("GRID") = False
                    ElseIf strData.Length > 70 Then
                        ' Large field: each grid spans the card line and one continuation, with
                        ' 16-character columns.
                        nDeLim = 3
                        Do
                            valuesStr = New String(5) {}

                            ' The continuation line is consumed before any field is cut, because Z
                            ' lives in its columns 9 to 24.
                            nIndex = nIndex + 1
                            If nIndex >= Data.Length Then
                                Exit For
                            End If
                            strData_Cont = Data(nIndex)

                            ' The id is in columns 9 to 24, X in 41 to 56 and Y in 57 to 72.
                            valuesStr(1) = Mid(strData, 9, 16)
                            valuesStr(3) = Mid(strData, 41, 16)
                            valuesStr(4) = Mid(strData, 57, 16)
                            valuesStr(5) = Mid(strData_Cont, 9, 16)

                            If bInverted = True Then
                                For v = 3 To 5
                                    valuesStr(v) = valuesStr(v).Replace(".", ",")
                                Next
                            End If

                            If iCounter > VolMesh.Vertex.Length - 1 Then
                                ReDim Preserve VolMesh.Vertex(VolMesh.Vertex.Length + 100000)
                            End If

                            ' Same one-based id to slot mapping and growth rule as the comma
                            ' layout.
                            Dim nID As Integer = CInt(valuesStr(1)) - 1
                            If nID > VolMesh.Vertex.Length - 1 Then
                                ReDim Preserve VolMesh.Vertex(nID + 100000)
                            End If

                            'Applaied the code to handel the wierd values which can not parse. ex. 1.23-4
                            If Not System.Single.TryParse(valuesStr(3), Nothing) Then
                                For count As Integer = 3 To 5
                                    If Strings.Left(valuesStr(count), 1) = "-" Then
                                        valuesStr(count) = "-" & Mid(valuesStr(count), 2).Replace("-", "E-")
                                        valuesStr(count) = valuesStr(count).Replace("+", "E+")

                                    ElseIf Strings.Left(valuesStr(count), 1) = "+" Then
                                        valuesStr(count) = "+" & Mid(valuesStr(count), 2).Replace("+", "E+")
                                        valuesStr(count) = valuesStr(count).Replace("-", "E-")
                                    Else
                                        ' This Else also handles unsigned values. Example:
                                        ' "1.23-4" becomes "1.23E-4" and "4.5+2" becomes "4.5E+2".
                                        valuesStr(count) = valuesStr(count).Replace("+", "E+")
                                        valuesStr(count) = valuesStr(count).Replace("-", "E-")
                                    End If
                                Next
                            End If

                            VolMesh.Vertex(nID) = New Verts
                            VolMesh.Vertex(nID).Loc = New Point3Ds(CSng(valuesStr(3)), CSng(valuesStr(4)), CSng(valuesStr(5)))
                            ' In the fixed-width layouts, Tag is the zero-based read order, so the
                            ' first grid read gets 0.
                            VolMesh.Vertex(nID).Tag = iCounter ' Store ID
                            iCounter = iCounter + 1

                            nIndex = nIndex + 1
                            If nIndex >= Data.Length Then
                                Exit For
                            End If
                            strData = Data(nIndex)
                        Loop Until strData.ToUpper.Contains("GRID") = False

                    Else
                        ' Small field: id in columns 9 to 16, and X, Y, Z in columns 25 to 48, 8
                        ' characters each, one line per grid.
                        nDeLim = 2
                        Do
                            valuesStr = New String(5) {}

                            valuesStr(1) = Mid(strData, 9, 8)
                            valuesStr(3) = Mid(strData, 25, 8)
                            valuesStr(4) = Mid(strData, 33, 8)
                            valuesStr(5) = Mid(strData, 41, 8)

                            If bInverted = True Then
                                For v = 3 To 5
                                    valuesStr(v) = valuesStr(v).Replace(".", ",")
                                Next
                            End If

                            If iCounter > VolMesh.Vertex.Length - 1 Then
                                ' This layout grows the vertex array in steps of 1000000 instead
                                ' of 100000.
                                ReDim Preserve VolMesh.Vertex(VolMesh.Vertex.Length + 1000000)
                            End If

                            Dim nID As Integer = CInt(valuesStr(1)) - 1
                            If nID > VolMesh.Vertex.Length - 1 Then
                                ReDim Preserve VolMesh.Vertex(nID + 1000000)
                            End If

                            'Applaied the code to handel the wierd values which can not parse. ex. 1.23-4
                            If Not System.Single.TryParse(valuesStr(3), Nothing) Then
                                For count As Integer = 3 To 5
                                    If Strings.Left(valuesStr(count), 1) = "-" Then
                                        valuesStr(count) = "-" & Mid(valuesStr(count), 2).Replace("-", "E-")
                                        valuesStr(count) = valuesStr(count).Replace("+", "E+")

                                    ElseIf Strings.Left(valuesStr(count), 1) = "+" Then
                                        valuesStr(count) = "+" & Mid(valuesStr(count), 2).Replace("+", "E+")
                                        valuesStr(count) = valuesStr(count).Replace("-", "E-")
                                    Else
                                        valuesStr(count) = valuesStr(count).Replace("+", "E+")
                                        valuesStr(count) = valuesStr(count).Replace("-", "E-")
                                    End If
                                Next
                            End If

                            VolMesh.Vertex(nID) = New Verts
                            VolMesh.Vertex(nID).Loc = New Point3Ds(CSng(valuesStr(3)), CSng(valuesStr(4)), CSng(valuesStr(5)))
                            VolMesh.Vertex(nID).Tag = iCounter ' Store ID
                            iCounter = iCounter + 1

                            nIndex = nIndex + 1
                            If nIndex >= Data.Length Then
                                Exit For
                            End If
                            strData = Data(nIndex)
                        Loop Until strData.ToUpper.Contains("GRID") = False
                    End If
                Catch ex As Exception
                    ' Any conversion failure in the grid block, such as CInt on a blank id,
                    ' propagates to the caller.
                    Throw ex
                End Try
            Else
                Try
                    ' Re-enables fetching, so the next pass reads Data(nIndex) afresh.
                    importThis = True
                    ' The card is chosen by substring tests in this order. Lines matching none of
                    ' them leave impForce3D False and are skipped.
                    If strData.ToUpper.Contains("CTRIA") Then
                        If impSurface = True Then
                            impForce3D = True
                            ' "TRIA3" means three nodes in slots 0 to 5. Otherwise the card is a
                            ' six-node triangle with slots 0 to 8.
                            If InStr(strData.ToUpper, "TRIA3", CompareMethod.Text) > 0 Then
                                VolMesh.Element(iEleCount) = New Elements
                                VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Tri3
                                ReDim valuesStr(5)
                            Else
                                VolMesh.Element(iEleCount) = New Elements
                                VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Tri6
                                ReDim valuesStr(8)
                            End If

                            ' In the comma layout, the split replaces the sized array, so its
                            ' length follows the line.
                            If nDeLim = 1 Then
                                valuesStr = strData.Split(delimiters)
                            Else
                                ' Small-field columns: element id in 9 to 16, node ids from column
                                ' 25 on. Slot 2 is left empty, so node ids start at slot 3.
                                valuesStr(1) = Mid(strData, 9, 8)
                                valuesStr(3) = Mid(strData, 25, 8)
                                valuesStr(4) = Mid(strData, 33, 8)
                                valuesStr(5) = Mid(strData, 41, 8)

                                ' A non-integer id column means the line is not aligned to
                                ' 8-character columns. It is split on spaces, and a final token
                                ' like "12*" is cut at the first of * # % $ @ ! & to leave "12".
                                If Not Integer.TryParse(valuesStr(1), Nothing) Then
                                    valuesStr = strData.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                                    If Not Integer.TryParse(valuesStr(UBound(valuesStr)), Nothing) Then
                                        valuesTail = valuesStr(UBound(valuesStr)).Split(New Char() {"*"c, "#"c, "%"c, "$"c, "@"c, "!"c, "&"c}, StringSplitOptions.RemoveEmptyEntries)
                                        valuesStr(UBound(valuesStr)) = valuesTail(0)
                                    End If
                                End If

                                ' Only the nine-slot six-node triangle reads three more ids from
                                ' columns 49 to 72.
                                If valuesStr.Length = 9 Then
                                    valuesStr(6) = Mid(strData, 49, 8)
                                    valuesStr(7) = Mid(strData, 57, 8)
                                    valuesStr(8) = Mid(strData, 65, 8)
                                End If
                            End If
                        End If
                    ElseIf strData.ToUpper.Contains("CQUAD") Then
                        If impSurface = True Then
                            impForce3D = True
                            ' Resetting valuesCont to one entry stops a previous card's
                            ' continuation from passing the Length > 1 test for a four-node quad.
                            ReDim valuesCont(0)
                            If InStr(strData.ToUpper, "QUAD4", CompareMethod.Text) > 0 Then
                                VolMesh.Element(iEleCount) = New Elements
                                VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Quad4
                                ReDim valuesStr(6)
                            Else
                                VolMesh.Element(iEleCount) = New Elements
                                VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Quad8
                                ReDim valuesStr(10)
                                ' An eight-node quad consumes its continuation line now. If none
                                ' is left, the import stops without storing this quad.
                                nIndex = nIndex + 1
                                If nIndex >= Data.Length Then
                                    Exit For
                                End If
                                strData_Cont = Data(nIndex)
                                valuesCont = strData_Cont.Split(delimiters)
                            End If


                            If nDeLim = 1 Then
                                valuesStr = strData.Split(delimiters)
                                ' Eight-node comma quad: continuation fields 1 and 2, after the
                                ' marker in field 0, become slots 9 and 10.
                                If valuesCont.Length > 1 Then
                                    ReDim Preserve valuesStr(10)
                                    valuesStr(9) = valuesCont(1)
                                    valuesStr(10) = valuesCont(2)
                                End If
                            Else
                                valuesStr(1) = Mid(strData, 9, 8)
                                valuesStr(3) = Mid(strData, 25, 8)
                                valuesStr(4) = Mid(strData, 33, 8)
                                valuesStr(5) = Mid(strData, 41, 8)
                                valuesStr(6) = Mid(strData, 49, 8)
                                ' Eleven slots identify the eight-node quad. Its last ids come
                                ' from columns 57 to 72 of the card line and 9 to 24 of the
                                ' continuation.
                                If valuesStr.Length = 11 Then
                                    valuesStr(7) = Mid(strData, 57, 8)
                                    valuesStr(8) = Mid(strData, 65, 8)
                                    valuesStr(9) = Mid(strData_Cont, 9, 8)
                                    valuesStr(10) = Mid(strData_Cont, 17, 8)
                                End If
                            End If
                        End If
                    ElseIf strData.ToUpper.Contains("CTETRA") Then
                        If impVolume = True Then
                            impForce3D = True
                            ReDim valuesCont(0)
                            ' A fixed-layout CTETRA under 60 characters fits only four node ids
                            ' (columns 25 to 56), so it is a four-node tetra.
                            If Len(strData) < 60 AndAlso nDeLim <> 1 Then
                                VolMesh.Element(iEleCount) = New Elements
                                VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Tetra4
                                ReDim valuesStr(6)
                            Else
                                If nDeLim = 1 Then
                                    valuesStr = strData.Split(delimiters)
                                    ' More than 7 comma fields marks a ten-node tetra, whose last
                                    ' four ids come from the next line.
                                    If valuesStr.Length > 7 Then
                                        VolMesh.Element(iEleCount) = New Elements
                                        VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Tetra10
                                        ReDim valuesStr(12)
                                        nIndex = nIndex + 1
                                        If nIndex >= Data.Length Then
                                            Exit For
                                        End If
                                        strData_Cont = Data(nIndex)
                                        valuesCont = strData_Cont.Split(delimiters)
                                    Else
                                        VolMesh.Element(iEleCount) = New Elements
                                        VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Tetra4
                                        ReDim valuesStr(6)
                                    End If

                                Else
                                    VolMesh.Element(iEleCount) = New Elements
                                    VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Tetra10
                                    ReDim valuesStr(12)
                                    nIndex = nIndex + 1
                                    If nIndex >= Data.Length Then
                                        Exit For
                                    End If
                                    strData_Cont = Data(nIndex)
                                    valuesCont = strData.Split(delimiters)
                                End If
                            End If

                            ' The comma path re-splits the card line, undoing the ReDim above.
                            ' Continuation fields 1 to 4 then become slots 9 to 12.
                            If nDeLim = 1 Then
                                valuesStr = strData.Split(delimiters)
                                If valuesCont.Length > 1 Then
                                    ReDim Preserve valuesStr(12)
                                    valuesStr(9) = valuesCont(1)
                                    valuesStr(10) = valuesCont(2)
                                    valuesStr(11) = valuesCont(3)
                                    valuesStr(12) = valuesCont(4)
                                End If
                            Else
                                valuesStr(1) = Mid(strData, 9, 8)
                                valuesStr(3) = Mid(strData, 25, 8)
                                valuesStr(4) = Mid(strData, 33, 8)
                                valuesStr(5) = Mid(strData, 41, 8)
                                valuesStr(6) = Mid(strData, 49, 8)
                                ' Thirteen slots identify the ten-node tetra. Columns 57 to 72 and
                                ' continuation columns 9 to 40 supply six more ids.
                                If valuesStr.Length = 13 Then
                                    valuesStr(7) = Mid(strData, 57, 8)
                                    valuesStr(8) = Mid(strData, 65, 8)
                                    valuesStr(9) = Mid(strData_Cont, 9, 8)
                                    valuesStr(10) = Mid(strData_Cont, 17, 8)
                                    valuesStr(11) = Mid(strData_Cont, 25, 8)
                                    valuesStr(12) = Mid(strData_Cont, 33, 8)
                                End If
                            End If
                        End If
                    ElseIf strData.ToUpper.Contains("CPENTA") Then
                        If impVolume = True Then
                            impForce3D = True
                            ' A fixed CPENTA under 74 characters holds six ids in columns 25 to
                            ' 72, so it is a six-node wedge.
                            If Len(strData) < 74 AndAlso nDeLim <> 1 Then
                                VolMesh.Element(iEleCount) = New Elements
                                VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Wedge6
                                ReDim valuesStr(8)
                            Else
                                If nDeLim = 1 Then
                                    valuesStr = strData.Split(delimiters)
                                    ' More than 9 comma fields marks a fifteen-node wedge. Slots 9
                                    ' to 16 come from fields 1 to 8 of the first continuation.
                                    If valuesStr.Length > 9 Then
                                        VolMesh.Element(iEleCount) = New Elements
                                        VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Wedge15
                                        ReDim Preserve valuesStr(17)
                                        nIndex = nIndex + 1
                                        If nIndex >= Data.Length Then
                                            Exit For
                                        End If
                                        strData_Cont = Data(nIndex)
                                        valuesCont = strData_Cont.Split(delimiters)
                                        For i = 1 To 8
                                            valuesStr(i + 8) = valuesCont(i)
                                        Next
                                        ' The second continuation supplies only node 15, from its
                                        ' field 1 into slot 17.
                                        nIndex = nIndex + 1
                                        If nIndex >= Data.Length Then
                                            Exit For
                                        End If
                                        valuesStr(17) = Data(nIndex).Split(delimiters)(1)
                                    Else
                                        VolMesh.Element(iEleCount) = New Elements
                                        VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Wedge6
                                    End If
                                Else
                                    ' Fixed fifteen-node wedge. Both continuation lines are
                                    ' consumed in the fill step below.
                                    VolMesh.Element(iEleCount) = New Elements
                                    VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Wedge15
                                    ReDim valuesStr(17)
                                End If
                            End If
                            If nDeLim <> 1 Then
                                valuesStr(1) = Mid(strData, 9, 8)
                                valuesStr(3) = Mid(strData, 25, 8)
                                valuesStr(4) = Mid(strData, 33, 8)
                                valuesStr(5) = Mid(strData, 41, 8)
                                valuesStr(6) = Mid(strData, 49, 8)
                                valuesStr(7) = Mid(strData, 57, 8)
                                valuesStr(8) = Mid(strData, 65, 8)
                                ' Eighteen slots identify the fifteen-node wedge. Two more lines
                                ' are consumed, and either one missing ends the import.
                                If valuesStr.Length = 18 Then
                                    nIndex = nIndex + 1
                                    If nIndex >= Data.Length Then
                                        Exit For
                                    End If
                                    strData_Cont = Data(nIndex)

                                    nIndex = nIndex + 1
                                    If nIndex >= Data.Length Then
                                        Exit For
                                    End If
                                    strData_Cont2 = Data(nIndex)

                                    valuesStr(9) = Mid(strData_Cont, 9, 8)
                                    valuesStr(10) = Mid(strData_Cont, 17, 8)
                                    valuesStr(11) = Mid(strData_Cont, 25, 8)
                                    valuesStr(12) = Mid(strData_Cont, 33, 8)
                                    valuesStr(13) = Mid(strData_Cont, 41, 8)
                                    valuesStr(14) = Mid(strData_Cont, 49, 8)
                                    valuesStr(15) = Mid(strData_Cont, 57, 8)
                                    valuesStr(16) = Mid(strData_Cont, 65, 8)
                                    valuesStr(17) = Mid(strData_Cont2, 9, 8)
                                End If
                            End If

                        End If
                    ElseIf strData.ToUpper.Contains("CPYRA") Then
                        If impVolume = True Then
                            impForce3D = True
                            ' A fixed CPYRA under 74 characters holds five ids in columns 25 to
                            ' 64, giving a five-node pyramid with slots 0 to 7.
                            If Len(strData) < 74 AndAlso nDeLim <> 1 Then
                                VolMesh.Element(iEleCount) = New Elements
                                VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Pyramid5
                                ReDim valuesStr(7)
                            Else
                                If nDeLim = 1 Then
                                    valuesStr = strData.Split(delimiters)
                                    ' More than 8 comma fields marks a thirteen-node pyramid. The
                                    ' continuation's fields 1 to 7 fill slots 9 to 15.
                                    If valuesStr.Length > 8 Then
                                        VolMesh.Element(iEleCount) = New Elements
                                        VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Pyramid13
                                        ReDim Preserve valuesStr(15)
                                        nIndex = nIndex + 1
                                        If nIndex >= Data.Length Then
                                            Exit For
                                        End If
                                        strData_Cont = Data(nIndex)
                                        valuesCont = strData_Cont.Split(delimiters)
                                        For i = 1 To 7
                                            valuesStr(i + 8) = valuesCont(i)
                                        Next
                                    Else
                                        VolMesh.Element(iEleCount) = New Elements
                                        VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Pyramid5
                                    End If
                                Else
                                    ' Fixed thirteen-node pyramid. Its continuation is consumed
                                    ' here, before the fill step reads columns 9 to 64 of it.
                                    nIndex = nIndex + 1
                                    If nIndex >= Data.Length Then
                                        Exit For
                                    End If
                                    strData_Cont = Data(nIndex)
                                    VolMesh.Element(iEleCount) = New Elements
                                    VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Pyramid13
                                    ReDim valuesStr(15)
                                End If
                            End If
                            If nDeLim <> 1 Then
                                valuesStr(1) = Mid(strData, 9, 8)
                                valuesStr(3) = Mid(strData, 25, 8)
                                valuesStr(4) = Mid(strData, 33, 8)
                                valuesStr(5) = Mid(strData, 41, 8)
                                valuesStr(6) = Mid(strData, 49, 8)
                                valuesStr(7) = Mid(strData, 57, 8)
                                ' Sixteen slots identify the thirteen-node pyramid, which also
                                ' takes column 65 of the card line.
                                If valuesStr.Length = 16 Then
                                    valuesStr(8) = Mid(strData, 65, 8)
                                    valuesStr(9) = Mid(strData_Cont, 9, 8)
                                    valuesStr(10) = Mid(strData_Cont, 17, 8)
                                    valuesStr(11) = Mid(strData_Cont, 25, 8)
                                    valuesStr(12) = Mid(strData_Cont, 33, 8)
                                    valuesStr(13) = Mid(strData_Cont, 41, 8)
                                    valuesStr(14) = Mid(strData_Cont, 49, 8)
                                    valuesStr(15) = Mid(strData_Cont, 57, 8)
                                End If
                            End If
                        End If
                    ElseIf strData.ToUpper.Contains("CHEXA") Then
                        If impVolume = True Then
                            impForce3D = True
                            ' Every CHEXA consumes a continuation line first, because even the
                            ' eight-node hexa keeps two node ids there.
                            nIndex = nIndex + 1
                            If nIndex >= Data.Length Then
                                Exit For
                            End If
                            strData_Cont = Data(nIndex)
                            ' A fixed continuation under 34 characters holds only two ids (columns
                            ' 9 to 24), giving an eight-node hexa with slots 0 to 10.
                            If Len(strData_Cont) < 34 AndAlso nDeLim <> 1 Then
                                VolMesh.Element(iEleCount) = New Elements
                                VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Hex8
                                ReDim valuesStr(10)
                            Else
                                If nDeLim = 1 Then
                                    valuesStr = strData.Split(delimiters)
                                    valuesCont = strData_Cont.Split(delimiters)
                                    ' A comma continuation with more than 3 fields means a
                                    ' twenty-node hexa with a second continuation. Fields 1 to 8
                                    ' of the first continuation go to slots 9 to 16.
                                    If valuesCont.Length > 3 Then
                                        VolMesh.Element(iEleCount) = New Elements
                                        VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Hex20
                                        ReDim Preserve valuesStr(22)
                                        nIndex = nIndex + 1
                                        If nIndex >= Data.Length Then
                                            Exit For
                                        End If
                                        strData_Cont2 = Data(nIndex)

                                        For i = 1 To 8
                                            valuesStr(i + 8) = valuesCont(i)
                                        Next
                                        valuesCont = strData_Cont2.Split(delimiters)

                                        ' Fields 1 to 6 of the second continuation are written to
                                        ' slots 15 to 20, at index i - 14.
                                        For i = 15 To 20
                                            valuesStr(i) = valuesCont(i - 14)
                                        Next
                                    Else
                                        VolMesh.Element(iEleCount) = New Elements
                                        VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Hex8
                                        ReDim Preserve valuesStr(10)
                                        ' Eight-node comma hexa: the two ids after the
                                        ' continuation marker become slots 9 and 10.
                                        valuesStr(9) = valuesCont(1)
                                        valuesStr(10) = valuesCont(2)
                                    End If
                                Else
                                    ' Fixed twenty-node hexa. The second continuation is consumed
                                    ' here for the fill step.
                                    nIndex = nIndex + 1
                                    If nIndex >= Data.Length Then
                                        Exit For
                                    End If
                                    strData_Cont2 = Data(nIndex)
                                    VolMesh.Element(iEleCount) = New Elements
                                    VolMesh.Element(iEleCount).Type = modMeshClasses.Elements.eType.Hex20
                                    ReDim valuesStr(22)
                                End If
                            End If
                            If nDeLim <> 1 Then
                                valuesStr(1) = Mid(strData, 9, 8)
                                valuesStr(3) = Mid(strData, 25, 8)
                                valuesStr(4) = Mid(strData, 33, 8)
                                valuesStr(5) = Mid(strData, 41, 8)
                                valuesStr(6) = Mid(strData, 49, 8)
                                valuesStr(7) = Mid(strData, 57, 8)
                                valuesStr(8) = Mid(strData, 65, 8)
                                valuesStr(9) = Mid(strData_Cont, 9, 8)
                                valuesStr(10) = Mid(strData_Cont, 17, 8)
                                ' Twenty-three slots identify the twenty-node hexa. The rest of
                                ' the first continuation and columns 9 to 56 of the second supply
                                ' twelve more ids.
                                If valuesStr.Length = 23 Then
                                    valuesStr(11) = Mid(strData_Cont, 25, 8)
                                    valuesStr(12) = Mid(strData_Cont, 33, 8)
                                    valuesStr(13) = Mid(strData_Cont, 41, 8)
                                    valuesStr(14) = Mid(strData_Cont, 49, 8)
                                    valuesStr(15) = Mid(strData_Cont, 57, 8)
                                    valuesStr(16) = Mid(strData_Cont, 65, 8)
                                    valuesStr(17) = Mid(strData_Cont2, 9, 8)
                                    valuesStr(18) = Mid(strData_Cont2, 17, 8)
                                    valuesStr(19) = Mid(strData_Cont2, 25, 8)
                                    valuesStr(20) = Mid(strData_Cont2, 33, 8)
                                    valuesStr(21) = Mid(strData_Cont2, 41, 8)
                                    valuesStr(22) = Mid(strData_Cont2, 49, 8)
                                End If
                            End If
                        End If
                    ElseIf strData.ToUpper.Contains("ENDDATA") Then
                        ' ENDDATA ends the import; lines after it are ignored.
                        Exit For
                    End If

                    ' Store step shared by every accepted card. Slot 1 is the element id, and node
                    ' ids follow.
                    If impForce3D = True Then
                        index = CType(valuesStr(1), Integer)
                        ' Grows the element array by 100000 when iEleCount reaches its last two
                        ' slots. The branches above already wrote Element(iEleCount) before this
                        ' check.
                        If iEleCount > VolMesh.Element.Length - 2 Then
                            ReDim Preserve VolMesh.Element(VolMesh.Element.Length + 100000)
                        End If

                        ' Guards against a branch that accepted a card without creating its
                        ' element object.
                        If VolMesh.Element(iEleCount) Is Nothing = True Then
                            VolMesh.Element(iEleCount) = New Elements
                        End If

                        With VolMesh.Element(iEleCount)
                            .ID = index
                            ' The argument valuesStr.Length - 4 is the highest VIndices index the
                            ' default copy writes. Example: a six-slot CTRIA3 gives 2, and slots 3
                            ' to 5 go to VIndices 0 to 2.
                            .SizeVertices(valuesStr.Length - 4)
                            ' A Type of 0 always copies from slot 3.
                            If .Type <> 0 Then
                                ' If VIndices is shorter than the number read from Type's name
                                ' from its second character on, the buffer is resized to
                                ' valuesStr.Length - 1 and copying starts at slot 2.
                                If .VIndices.Length < CInt(Mid(.Type.ToString, 2)) Then
                                    .SizeVertices(valuesStr.Length - 1)
                                    For i = 2 To valuesStr.Length - 1
                                        VolMesh.Element(iEleCount).VIndices(i - 2) = CInt(valuesStr(i))
                                    Next
                                Else
                                    For i = 3 To valuesStr.Length - 1
                                        VolMesh.Element(iEleCount).VIndices(i - 3) = CInt(valuesStr(i))
                                    Next
                                End If

                            Else
                                For i = 3 To valuesStr.Length - 1
                                    VolMesh.Element(iEleCount).VIndices(i - 3) = CInt(valuesStr(i))
                                Next
                            End If
                        End With

                        ' The counter advances only for stored cards, so Element stays packed.
                        ' Clearing the flag keeps the next, possibly skipped, card from being
                        ' stored.
                        iEleCount = iEleCount + 1
                        impForce3D = False
                    End If
                Catch ex As Exception
                    Throw ex
                End Try
            End If


        Next

        ' Starting at the last index means the array keeps its size if no vertex has Tag > 0.
        iCounter = VolMesh.Vertex.Length - 1

        For i = 0 To VolMesh.Vertex.Length - 1
            If VolMesh.Vertex(i) IsNot Nothing Then
                ' Example: grids with ids 1 to 500 make slot 499 the highest, so the array is
                ' trimmed to 500 entries.
                If VolMesh.Vertex(i).Tag > 0 Then
                    iCounter = i
                End If
            End If
        Next
        ReDim Preserve VolMesh.Vertex(iCounter)
        ' With no elements, iEleCount is 0 and this produces an empty array.
        ReDim Preserve VolMesh.Element(iEleCount - 1)

        ' Counts are read after trimming. The node count is the highest used slot plus one, so
        ' gaps in grid ids raise it above the number of grids read.
        StatusUpdate(LANG.Translate("Loaded", " ") & VolMesh.Element.Length.ToString & " " & LANG.Translate("Elements", ", ") & VolMesh.Vertex.Length.ToString & " " & LANG.Translate("Nodes"), True)
        Surface2DRepresentation()

        ' Display Nodal Temperature Extraction Menu
        mnu_ExtractTemperature.Visibility = Windows.Visibility.Visible

    End Sub


#End Region


End Class

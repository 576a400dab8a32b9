' Reads the lines of a GDML file into the form's shared OBJ mesh, a single body holding every
' vertex and triangle, and then splits, names and shifts the resulting bodies. One pass over the
' lines handles position, triangular, tessellated, volume and physvol elements. The volume and
' physvol handlers read their own following lines by advancing the shared loop index. Position
' names of the form v plus a number index vertices directly. Other v-names are numbered in file
' order and looked up by name when triangles cite them, and the first such name switches triangle
' parsing into that mode for good. After the pass the arrays are trimmed, each tessellated solid's
' first triangle edge is paired with a solid or volume name for RenameBodies, the length unit is
' stored, and physvol offsets are added to vertices of the bodies whose names match.
Option Compare Text
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Partial Public Class f
    Inherits System.Windows.Window


    ''' <summary>
    ''' Retrieves data from .gdml file as defined here 
    ''' http://lcgapp.cern.ch/project/simu/framework/GDML/doc/GDMLmanual.pdf
    ''' </summary>
    ''' <param name="Data">file interpreted as a an array of strings</param>
    ''' <param name="FileName">Path and Filename of .gdml file</param>
    ''' <remarks></remarks>
    Private Sub LoadGDML(ByRef Data As String(), ByVal FileName As String)
        ' i counts facets written and k counts name-indexed vertices; both start at 0 and so also
        ' give the next free slot.
        Dim i, j, k As Integer
        Dim ln As String
        Dim Parse() As String
        Dim parseChar As Char() = New Char() {""""c}
        Dim Position(2) As Double
        ' Storage starts at 100001 facets and vertices and grows in steps of 100000; the unused
        ' tail is cut after the scan.
        OBJ = New modMeshClasses.OBJBody
        OBJ.Body(0) = New modMeshClasses.OBJFacet(100000, True, 2)
        OBJ.Vertex = New Media3D.Point3D(100000) {}
        OBJ.SizeColor(100000)

        ' Each entry holds a solid name and the first two vertex indexes of that solid's first
        ' triangle.
        Dim VolToFace As New List(Of Tuple(Of String, Integer, Integer))
        Dim Tag As String = ""
        Dim UnitType = "mm"
        Dim fCoordinate As Boolean = True
        Dim tessellated As Boolean = False
        ' Maps a vertex name to its sequential index; Add throws if the same name appears twice.
        Dim UsedVertices As New Dictionary(Of String, Integer)

        Dim foundVolume As Boolean = False
        Dim foundPosition As Boolean = False

        ' Solid name to volume name, filled from solidref lines; the first volume seen for a solid
        ' wins.
        Dim VolLookup As New Dictionary(Of String, String)
        ' Volume name to the translation read from the physvol that references it.
        Dim offset As New Dictionary(Of String, Media3D.Vector3D)
        Dim newBody As Integer
        ' Cornsilk marks each vertex slot that was written, so the trim after the scan can find
        ' the last used slot.
        Dim aColor = Windows.Media.Colors.Cornsilk
        Dim toggledecimalcomma As Boolean = False
        ' Starting guess at the decimal sign from the current culture; the first coordinate parsed
        ' replaces this guess.
        If Format((0.1F), "0.0") = "0,1" Then toggledecimalcomma = True


        ' ln is refilled from Data(j) at the end of each pass, so each pass handles the line
        ' loaded by the previous one; nested readers that advance j skip the lines they consumed.
        ln = Data(0)

        For j = 2 To Data.Length - 1
            If InStr(ln.ToLower, "<position", CompareMethod.Text) > 0 Then
                ln = Mid(ln, InStr(ln, "<", CompareMethod.Text))
                ' Splitting on the quote puts attribute values at odd indexes: in name="v1"
                ' unit="mm" x="1" y="2" z="3", Parse(1) is v1 and Parse(5), Parse(7), Parse(9) are
                ' x, y, z.
                Parse = ln.Split(parseChar)
                ' Names like "v12" carry their own index, e.g. v12 is stored at OBJ.Vertex(12).
                ' Other names, such as those containing "_", are numbered in file order instead.
                If Mid(Parse(1), 1, 1).ToLower = "v" Then
                    ' TryParse both checks the tail and fills newBody, so "v12" yields 12.
                    If InStr(Parse(1), "_", CompareMethod.Text) = 0 AndAlso Integer.TryParse(Mid(Parse(1), 2), newBody) Then
                        newBody = CInt(Mid(Parse(1), 2))

                        ' Both arrays grow together so Color stays index-aligned with Vertex.
                        If newBody >= OBJ.Vertex.Length Then
                            ReDim Preserve OBJ.Vertex(OBJ.Vertex.Length + 100000)
                            ReDim Preserve OBJ.Color(OBJ.Color.Length + 100000)
                        End If
                        ' The decimal sign is settled from the first coordinate. Under a culture
                        ' whose decimal sign is a comma, "1.5" fails with Float style but "1,5"
                        ' succeeds, so toggling turns on for every later number. If both attempts
                        ' fail, fCoordinate stays True and the next position tries again.
                        If fCoordinate Then
                            Dim tp As Double
                            If Double.TryParse(Parse(5), Globalization.NumberStyles.Float, Nothing, tp) = False Then
                                If Double.TryParse(Parse(5).Replace(".", ","), tp) = False Then
                                    MsgBox(LANG.Translate("Comma/Point Delimiting failed. Please report issue", "."))
                                Else
                                    fCoordinate = False
                                    toggledecimalcomma = True
                                End If
                            Else
                                fCoordinate = False
                                toggledecimalcomma = False
                            End If
                        End If

                        If toggledecimalcomma = True Then
                            Parse(5) = Replace(Parse(5), ".", ",")
                            Parse(7) = Replace(Parse(7), ".", ",")
                            Parse(9) = Replace(Parse(9), ".", ",")
                        End If
                        ' interpret the new position points

                        Position(0) = Double.Parse(Parse(5))
                        Position(1) = Double.Parse(Parse(7))
                        Position(2) = Double.Parse(Parse(9))

                        OBJ.Vertex(newBody) = New Windows.Media.Media3D.Point3D(Position(0), Position(1), Position(2))
                        OBJ.Color(newBody) = aColor
                    Else
                        ' Any v-name with "_" or a non-numeric tail lands here; positions whose
                        ' name doesn't start with v are not read at all.
                        tessellated = True
                        newBody = k
                        UsedVertices.Add(Parse(1), k)
                        k = k + 1
                        If newBody >= OBJ.Vertex.Length Then
                            ReDim Preserve OBJ.Vertex(OBJ.Vertex.Length + 100000)
                            ReDim Preserve OBJ.Color(OBJ.Color.Length + 100000)
                        End If
                        If fCoordinate Then
                            Dim tp As Double
                            If Double.TryParse(Parse(5), Globalization.NumberStyles.Float, Nothing, tp) = False Then
                                If Double.TryParse(Parse(5).Replace(".", ","), tp) = False Then
                                    MsgBox(LANG.Translate("Comma/Point Delimiting failed. Please report issue", "."))
                                Else
                                    fCoordinate = False
                                    toggledecimalcomma = True
                                End If
                            Else
                                fCoordinate = False
                                toggledecimalcomma = False
                            End If
                        End If
                        If toggledecimalcomma = True Then
                            ' This layout has no unit attribute, so x, y, z sit at 3, 5, 7, and
                            ' the decimal check above looked at Parse(5), which is y here.
                            Parse(3) = Replace(Parse(3), ".", ",")
                            Parse(5) = Replace(Parse(5), ".", ",")
                            Parse(7) = Replace(Parse(7), ".", ",")
                        End If
                        Position(0) = Double.Parse(Parse(3))
                        Position(1) = Double.Parse(Parse(5))
                        Position(2) = Double.Parse(Parse(7))

                        OBJ.Vertex(newBody) = New Windows.Media.Media3D.Point3D(Position(0), Position(1), Position(2))
                        OBJ.Color(newBody) = aColor
                    End If
                End If
            ElseIf InStr(ln.ToLower, "<triangular", CompareMethod.Text) > 0 Then
                If tessellated Then
                    ln = Mid(ln, InStr(ln, "<", CompareMethod.Text))
                    Parse = ln.Split(parseChar)
                    If i >= OBJ.Body(0).Facet.Length Then ReDim Preserve OBJ.Body(0).Facet(OBJ.Body(0).Facet.Length + 100000)

                    ' Corners are looked up by vertex name; a name never given by a position makes
                    ' the dictionary lookup throw.
                    OBJ.Body(0).Facet(i).Vertices = New Integer(2) {}
                    OBJ.Body(0).Facet(i).Vertices(0) = UsedVertices(Parse(1))
                    OBJ.Body(0).Facet(i).Vertices(1) = UsedVertices(Parse(3))
                    OBJ.Body(0).Facet(i).Vertices(2) = UsedVertices(Parse(5))

                    ' Tag is cleared here, so only the first triangle after a tessellated element
                    ' is recorded for that solid.
                    If Tag <> "" Then
                        VolToFace.Add(New Tuple(Of String, Integer, Integer)(Tag, OBJ.Body(0).Facet(i).Vertices(0), OBJ.Body(0).Facet(i).Vertices(1)))
                        Tag = ""
                    End If
                    i = i + 1
                Else
                    ln = Mid(ln, InStr(ln, "<", CompareMethod.Text))
                    Parse = ln.Split(parseChar)
                    If i >= OBJ.Body(0).Facet.Length Then ReDim Preserve OBJ.Body(0).Facet(OBJ.Body(0).Facet.Length + 100000)
                    OBJ.Body(0).Facet(i).Vertices = New Integer(2) {}

                    ' With exactly three quote characters the corners are pieces 1 to 3; otherwise
                    ' they are the quoted values at 1, 3 and 5.
                    If Parse.Length = 4 Then
                        For corner = 1 To 3
                            Dim vs() As String = Parse(corner).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                            For token = 0 To vs.Length - 1
                                ' The first space-separated token whose text after its first
                                ' character is an integer gives the index. A failed TryParse
                                ' writes 0, so a corner with no parsable token ends as vertex 0.
                                If Int32.TryParse(Mid(vs(token), 2), OBJ.Body(0).Facet(i).Vertices(corner - 1)) Then Exit For
                            Next
                        Next
                    Else
                        For corner = 0 To 2
                            Dim vs() As String = Parse((1 + (2 * corner))).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                            For token = 0 To vs.Length - 1
                                If Int32.TryParse(Mid(vs(token), 2), OBJ.Body(0).Facet(i).Vertices(corner)) Then Exit For
                            Next
                        Next
                    End If

                    If Tag <> "" Then
                        VolToFace.Add(New Tuple(Of String, Integer, Integer)(Tag, OBJ.Body(0).Facet(i).Vertices(0), OBJ.Body(0).Facet(i).Vertices(1)))
                        Tag = ""
                    End If

                    i = i + 1
                End If
            ElseIf InStr(ln.ToLower, "<tessellated", CompareMethod.Text) > 0 Then
                Parse = ln.Split(parseChar)
                ' lunit is only read if it comes before name, because the loop stops at name.
                For s = 0 To Parse.Length - 2
                    If Parse(s).Contains("name=") Then
                        Tag = Parse(s + 1)
                        Exit For
                    ElseIf Parse(s).Contains("lunit=") Then
                        UnitType = Parse(s + 1)
                    End If
                Next
            ElseIf InStr(ln.ToLower, "<volume name", CompareMethod.Text) > 0 Then
                ' Empty pieces are dropped, so Parse(1) is the volume name.
                Parse = ln.Split(New Char() {""""c}, StringSplitOptions.RemoveEmptyEntries)
                Dim BodyN = Parse(1)
                ' Reads ahead from the line after the volume tag, moving j. Reaching the end of
                ' the data leaves the whole scan.
                Do
                    ln = Data(j)
                    j = j + 1
                    If j >= Data.Length Then Exit For
                    If InStr(ln.ToLower, "<solidref", CompareMethod.Text) > 0 Then
                        'found a volume reference line, link the solid name to this volume
                        Parse = ln.Split(New Char() {""""c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim sVol As String = Parse(1)
                        Dim tmp As String = ""
                        If sVol <> "" Then
                            If VolLookup.TryGetValue(sVol, tmp) = False Then
                                VolLookup.Add(Parse(1), BodyN)
                            End If
                        End If
                        ' foundVolume later decides whether solid names are replaced by volume
                        ' names.
                        foundVolume = True
                        Exit Do
                    End If
                Loop While InStr(ln.ToLower, "</volume>", CompareMethod.Text) <= 0 And InStr(ln.ToLower, "<physvol", CompareMethod.Text) <= 0

            ElseIf InStr(ln.ToLower, "<physvol", CompareMethod.Text) > 0 Then
                ' Placements are only read once name-indexed vertices have been seen.
                If tessellated Then
                    Dim volName As String = ""
                    Dim thisOffset As New Media3D.Vector3D()
                    Do
                        ln = Data(j)
                        j = j + 1
                        If j >= Data.Length Then Exit For
                        If InStr(ln.ToLower, "<position", CompareMethod.Text) > 0 Then
                            Parse = ln.Split(parseChar)
                            ' The position is expected as name="..." x="..." y="..." z="..." with
                            ' x at 3. The strings are converted like the vertex coordinates.
                            If toggledecimalcomma = True Then
                                Parse(3) = Replace(Parse(3), ".", ",")
                                Parse(5) = Replace(Parse(5), ".", ",")
                                Parse(7) = Replace(Parse(7), ".", ",")
                            End If
                            thisOffset = New Media3D.Vector3D(Double.Parse(Parse(3)), Double.Parse(Parse(5)), Double.Parse(Parse(7)))
                        ElseIf InStr(ln.ToLower, "<volumeref", CompareMethod.Text) > 0 Then
                            Parse = ln.Split(New Char() {""""c}, StringSplitOptions.RemoveEmptyEntries)
                            volName = Parse(1)
                        End If
                    Loop While InStr(ln.ToLower, "</physvol>", CompareMethod.Text) <= 0
                    ' A later physvol referencing the same volume replaces the earlier offset. volName
                    ' is empty when no volumeref was found.
                    offset(volName) = thisOffset
                    ' foundPosition enables the offset pass after the scan.
                    foundPosition = True
                End If
            End If
            ln = Data(j)
        Next
        ' Finds the highest slot marked with aColor; for example, vertices written at 0 to 41 give
        ' newBody 41 and arrays of 42 elements.
        newBody = OBJ.Vertex.Length
        For j = 0 To OBJ.Vertex.Length - 1
            If OBJ.Color(j) = aColor Then newBody = j
        Next

        ReDim Preserve OBJ.Vertex(newBody)
        ReDim Preserve OBJ.Color(newBody)
        ' Keeps exactly i facets; with none, the upper bound -1 gives an empty array.
        ReDim Preserve OBJ.Body(0).Facet(i - 1)
        Dim TaggedFaces As New List(Of Tuple(Of String, Windows.Media.Media3D.Point3D, Windows.Media.Media3D.Point3D))
        Try
            ' Each recorded solid name is swapped for the volume that references it when solidref
            ' linked them; otherwise the solid name is kept.
            For j = 0 To VolToFace.Count - 1
                Dim p1 As Media3D.Point3D = OBJ.Vertex(VolToFace(j).Item2)
                Dim p2 As Media3D.Point3D = OBJ.Vertex(VolToFace(j).Item3)
                If foundVolume Then
                    Dim VolLink As String = ""
                    If VolLookup.TryGetValue(VolToFace(j).Item1, VolLink) = True Then
                        TaggedFaces.Add(New Tuple(Of String, Media3D.Point3D, Media3D.Point3D)(VolLookup(VolToFace(j).Item1), p1, p2))
                    Else
                        TaggedFaces.Add(New Tuple(Of String, Media3D.Point3D, Media3D.Point3D)(VolToFace(j).Item1, p1, p2))
                    End If
                Else
                    TaggedFaces.Add(New Tuple(Of String, Media3D.Point3D, Media3D.Point3D)(VolToFace(j).Item1, p1, p2))
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try

        ' Counts are taken after trimming.
        StatusUpdate(LANG.Translate("Loaded", " ") & OBJ.Body(0).Facet.Length.ToString & " " & LANG.Translate("Faces", ", ") & OBJ.Vertex.Length.ToString & " " & LANG.Translate("Vertices"), True)

        UnitType = UnitType.ToLower
        ' Without lunit, UnitType is still "mm" and is stored as such; an unrecognised unit leaves
        ' CFG.WorkUnits unchanged.
        If UnitType = "mm" Or UnitType = "m" Or UnitType = "cm" Or UnitType = "in" Or UnitType = "inch" Or UnitType = "ft" Or UnitType = "foot" Or UnitType = "meter" Then CFG.WorkUnits = UnitType
        FindOBJBodies(Nothing)
        RenameBodies(TaggedFaces)
        ' Offsets are applied after RenameBodies, and a body gets one only when its Name equals a
        ' volumeref name.
        If foundPosition Then
            Try
                StatusUpdate(" (" & LANG.Translate("Offsetting Vertices", ")"), True)
                AssociateVertices()
                For p = 0 To Bodies.Length - 1
                    Dim totaloffset As New Media3D.Vector3D
                    ' A body with no matching physvol gets a zero shift.
                    If offset.TryGetValue(Bodies(p).Name, totaloffset) = False Then totaloffset = New Media3D.Vector3D(0, 0, 0)
                    For o = 0 To Vertices.Length - 1
                        ' A vertex moves with the body listed first in its UsedBy entry, so a
                        ' vertex shared by several bodies is shifted only once.
                        If (CType(Vertices(o).UsedBy(0), Integer()))(0) = p Then
                            Vertices(o).Location = Media3D.Point3D.Add(Vertices(o).Location, totaloffset)
                        End If
                    Next
                Next
            Catch ex As Exception
                Throw ex
            End Try
        End If
    End Sub
End Class

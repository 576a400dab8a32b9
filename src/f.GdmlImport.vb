Option Compare Text
Option Strict Off
Imports InStep.eZottModule
Imports InStep.eZstlModule
Imports InStep.eZOnnxReader
Imports InStep.AdditionFunctions
Imports InStep.eZDxfStuff
Imports InStep.modFileIO
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.IO
Imports System.Globalization
Imports System.Web.UI
Imports inStepMath

Partial Public Class f
    Inherits Window
    ' Module for reading GDML files 
    ' GDML files use facets with 3 corners, but no designation of triangle or quadrangle (so accepts both)
    ' as such much work needs doing to determine which facets belong to a given body, similarly to Onnx
    ' not all information must be present in a GDML. For example a Color code may not be present
    ' but is we can add it. GDML files have 2 basic parts: one part with vertices and facets
    ' and one part with placement (one or more bodies with location and orientation)
    Private Sub LoadGDML(ByRef FileName As String)

        Dim R As StreamReader = New StreamReader(FileName)
        Dim Ln As String
        Dim L() As String
        ' Splitting at double quotes puts each attribute value at an odd index, e.g. L(1) is the
        ' name.
        Dim Delimit() As Char = {Chr(34)}
        Dim m As Integer
        Dim i, j As Integer
        Dim D(2) As Double
        OBJ = New modMeshClasses.OBJBody
        ' nO FACES AND NO VERTEX IN A GDML FILE
        OBJ.Body(0) = New modMeshClasses.OBJFacet(100000, True, 2)
        ' Arrays start at 100000 slots and grow by 100000 whenever an index reaches the end. They
        ' are trimmed after reading.
        ReDim OBJ.Vertex(100000)
        OBJ.SizeColor(100000)
        ' List temporarily saves found facets
        Dim FacetSaver As List(Of Tuple(Of String, Integer, Integer))
        ' FacetSaver will finally get the name, starting vertex and closing vertex. No other useful information, 
        ' just to make facets and remember, which vertex are in which body
        FacetSaver = New List(Of Tuple(Of String, Integer, Integer))
        Dim VolumeName As String = ""
        Dim WorkValue As String
        Dim UnitName As String = "mm"
        Dim MeasureParse As Boolean = True
        Dim Swap As Boolean = False
        ' Might be optimized ....
        Dim VertexTable As New Dictionary(Of String, Integer)
        Dim VertexCounter As Integer
        Dim VertexFound As Boolean = False
        Dim PhysVolFound As Boolean = False
        Dim VolDirectory As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim OffSetTable As Dictionary(Of String, Vector3D) = New Dictionary(Of String, Vector3D)
        Dim ParameterFound As Boolean

        Dim FacetNumber As Integer
        Dim TmpColor As Color = Colors.Cornsilk
        ' Tessellated Group holds info where each body is made up by how many sets of vertices.
        ' if the file is ok these numbers never change and one set of vertices builds one (+ only one) body
        ' Tessellated Group is not necessarily needed but gives more control of the reading process
        Dim ParseLang As Boolean = False
        ' look if comma or point is used as delimiter and toggle ParseLang if necessary
        ' as long as Excel does it (German ...) it can be whatever is thrown at it. 
        ' StreamReader does not care
        If Format(0.1F, "0.0") = "0,1" Then ParseLang = True

        Try
        Ln = R.ReadLine
        Do Until R.EndOfStream
            If InStr(Ln.ToLower, "<position", CompareMethod.Text) > 0 Then
                ' Cutting at the first "<" drops leading indentation so the split indices are the
                ' same for every line.
                Ln = Mid(Ln, InStr(Ln, "<", CompareMethod.Text))
                L = Ln.Split(Delimit)
                If Mid(L(1), 1, 1).ToLower = "v" And InStr(L(1), "_", CompareMethod.Text) = 0 Then
                    ' open a new Vertex
                    m = Mid(L(1), 2)
                    If m >= OBJ.Vertex.Length Then
                        ReDim Preserve OBJ.Vertex(OBJ.Vertex.Length + 100000)
                        ReDim Preserve OBJ.Color(OBJ.Color.Length + 100000)
                    End If
                    ' first time parsing does not know if point or comma. if parsing with comma works, Format(0.1, "0.0") will be 0,1
                    ' which is what the line will indicate. Tossing MeasureParse on the first run.
                    ' As Impositioner already took care of the char since Feb2016, no worries about if RunRoot or RoSiL is running. Either
                    ' good old BASIC or XMLLib ensure comma for vertices and points for measure
                    If MeasureParse Then
                        ' The first vertex decides the decimal separator for all later ones. If
                        ' neither form parses, MeasureParse stays True so the next vertex tries
                        ' again, and the Double.Parse below still runs.
                        If Double.TryParse(L(5), NumberStyles.Float, CultureInfo.CurrentCulture, D(0)) Then
                            MeasureParse = False
                            ParseLang = False
                        ElseIf Double.TryParse(L(5).Replace(".", ","), D(0)) Then
                            MeasureParse = False
                            ParseLang = True
                        Else
                            MsgBox(LANG.Translate("Comma/Point Delimiting failed. Please report issue", "."))
                        End If
                    End If
                    If ParseLang Then
                        L(5) = Replace(L(5), ".", ",")
                        L(7) = Replace(L(7), ".", ",")
                        L(9) = Replace(L(9), ".", ",")
                    End If
                    D(0) = Double.Parse(L(5))
                    D(1) = Double.Parse(L(7))
                    D(2) = Double.Parse(L(9))
                    OBJ.Vertex(m) = New Point3D(D(0), D(1), D(2))
                    OBJ.Color(m) = TmpColor
                ElseIf Mid(L(1), 1, 1).ToLower = "v" And InStr(L(1), "_", CompareMethod.Text) <> 0 Then
                    VertexFound = True
                    m = VertexCounter
                    ' CREATE NEW DICTIONARY VERTEXTABLE ENTRY WITH COUNTER AND VERTEX NAME, EG v0_1. VALUE IS COUNTER
                    VertexTable.Add(L(1), VertexCounter)
                    VertexCounter += 1
                    If m >= OBJ.Vertex.Length Then
                        ReDim Preserve OBJ.Vertex(OBJ.Vertex.Length + 100000)
                        ReDim Preserve OBJ.Color(OBJ.Color.Length + 100000)
                    End If
                    If MeasureParse Then
                        If Double.TryParse(L(5), NumberStyles.Float, CultureInfo.CurrentCulture, D(0)) Then
                            MeasureParse = False
                            ParseLang = False
                        ElseIf Double.TryParse(L(5).Replace(".", ","), D(0)) Then
                            MeasureParse = False
                            ParseLang = True
                        Else
                            MsgBox(LANG.Translate("Comma/Point Delimiting failed. Please report issue", "."))
                        End If
                    End If
                    If ParseLang Then
                        L(5) = Replace(L(5), ".", ",")
                        L(7) = Replace(L(7), ".", ",")
                        L(3) = Replace(L(3), ".", ",")
                    End If
                    D(0) = Double.Parse(L(3))
                    D(1) = Double.Parse(L(5))
                    D(2) = Double.Parse(L(7))
                    OBJ.Vertex(m) = New Point3D(D(0), D(1), D(2))
                    OBJ.Color(m) = TmpColor
                End If
            ElseIf InStr(Ln.ToLower, "<triangular", CompareMethod.Text) > 0 Then
                ' write 'Swap'. No need for ref points, as only space filling triangles are build and their orientation is irrelevant
                ' we may have to swap the orientation of an entire body, once know what facet belongs to what body.
                If VertexFound Then
                    Ln = Mid(Ln, InStr(Ln, "<", CompareMethod.Text))
                    'finds used vertex and adds the right ones to the Facet Object
                    L = Ln.Split(Delimit)
                    If FacetNumber >= OBJ.Body(0).Facet.Length Then
                        ReDim Preserve OBJ.Body(0).Facet(OBJ.Body(0).Facet.Length + 100000)
                    End If
                    ReDim OBJ.Body(0).Facet(FacetNumber).Vertices(2)
                    ' Corners are looked up by full vertex name. A name not defined in a position
                    ' line raises KeyNotFoundException.
                    OBJ.Body(0).Facet(FacetNumber).Vertices(0) = VertexTable(L(1))
                    OBJ.Body(0).Facet(FacetNumber).Vertices(1) = VertexTable(L(3))
                    OBJ.Body(0).Facet(FacetNumber).Vertices(2) = VertexTable(L(5))
                    ' Only the first facet after a tessellated name is recorded, since VolumeName
                    ' is cleared right after. FacetSaver so holds one entry per body, with the
                    ' first two corner indices of that facet.
                    If VolumeName <> "" Then
                        FacetSaver.Add(New Tuple(Of String, Integer, Integer)(VolumeName, OBJ.Body(0).Facet(FacetNumber).Vertices(0), OBJ.Body(0).Facet(FacetNumber).Vertices(1)))
                        VolumeName = ""
                    End If
                    FacetNumber += 1
                Else
                    Ln = Mid(Ln, InStr(Ln, "<", CompareMethod.Text))
                    'finds used vertex and adds the right ones to the Facet Object
                    L = Ln.Split(Delimit)
                    If FacetNumber >= OBJ.Body(0).Facet.Length Then
                        ReDim Preserve OBJ.Body(0).Facet(OBJ.Body(0).Facet.Length + 100000)
                    End If
                    ReDim OBJ.Body(0).Facet(FacetNumber).Vertices(2)
                    ' NEED TO DIG OUT V.   AND GET RID OF BLANK ROW ' OBJECT C
                    If L.Length = 4 Then
                        ' SPLIT VERTICES
                        For j = 1 To 3
                            Dim arr2() As String = L(j).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                            For k As Integer = 0 To arr2.Length - 1
                                ' take vertice only if the others cannot simply be parsed to Integer
                                If Integer.TryParse(Mid(arr2(k), 2), OBJ.Body(0).Facet(FacetNumber).Vertices(j - 1)) Then Exit For
                            Next
                        Next
                    Else
                        ' SPLIT VERTICES
                        For j = 0 To 2
                            Dim arr2() As String = L(1 + (2 * j)).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                            For k As Integer = 0 To arr2.Length - 1
                                ' take vertice only if the others cannot simply be parsed to Integer
                                If Integer.TryParse(Mid(arr2(k), 2), OBJ.Body(0).Facet(FacetNumber).Vertices(j)) Then Exit For
                            Next
                        Next
                    End If
                    ' FacetSaver will finally get the name, starting vertex and closing vertex. No other useful information, 
                    ' just to make facets and remember, which vertex are in which body
                    If VolumeName <> "" Then
                        FacetSaver.Add(New Tuple(Of String, Integer, Integer)(VolumeName, OBJ.Body(0).Facet(FacetNumber).Vertices(0), OBJ.Body(0).Facet(FacetNumber).Vertices(1)))
                        VolumeName = ""
                    End If
                    FacetNumber += 1
                End If
            ElseIf InStr(Ln.ToLower, "<tessellated", CompareMethod.Text) > 0 Then
                ' Is getting troublesome for files like produced by Treatstock
                ' This may cause errors if more than 1 <tessellated..> are in a file
                L = Ln.Split(Delimit)
                ' Stops one short so L(i + 1) always exists. Exit For at name means an lunit
                ' attribute placed after name is not read.
                For i = 0 To L.Length - 2    ' last will only have "/>" if lucky or "lv2:" if unlucky
                    ' this only finds name if name is first word after <tessellated > which is not 
                    ' the case for Treatstock because locuk2:name is not valid probably
                    If L(i).Contains("name=") Then
                        VolumeName = L(i + 1)
                        Exit For
                    ElseIf L(i).Contains("lunit=") Then
                        UnitName = L(i + 1)
                    End If
                Next
            ElseIf InStr(Ln.ToLower, "<volume name", CompareMethod.Text) > 0 Then
                ' reads name of any volume and directory to the volumes that belong to primary volumes
                L = Ln.Split(New Char() {Chr(34)}, StringSplitOptions.RemoveEmptyEntries)
                Dim VolName As String = L(1)
                Do
                    Ln = R.ReadLine
                    If InStr(Ln.ToLower, "<solidref", CompareMethod.Text) > 0 Then
                        L = Ln.Split(New Char() {Chr(34)}, StringSplitOptions.RemoveEmptyEntries)
                        Dim VolRef As String = L(1)
                        Dim VolTarg As String = ""
                        ' The first volume naming a solid wins; later volumes using the same solid
                        ' are not recorded.
                        If VolRef <> "" AndAlso VolDirectory.TryGetValue(VolRef, VolTarg) = False Then
                            VolDirectory.Add(L(1), VolName)
                        End If
                        ' if a volume has a SolidRef it is one of the lower volumes and no has the material assigned.
                        PhysVolFound = True
                        Exit Do
                    End If
                Loop Until InStr(Ln.ToLower, "</volume>", CompareMethod.Text) > 0 Or InStr(Ln.ToLower, "<physvol", CompareMethod.Text) > 0
            ElseIf InStr(Ln.ToLower, "<physvol", CompareMethod.Text) > 0 Then
                ' reads name of any PhysVol that point to a volume and the associated location of the volume. Solistref is irrelevant here.
                ' includes unnecessary Translations
                If VertexFound Then
                    Dim VolRef As String = ""
                    Dim VolLocation As Vector3D = New Vector3D
                    Do
                        Ln = R.ReadLine
                        If InStr(Ln.ToLower, "<position", CompareMethod.Text) > 0 Then
                            L = Ln.Split(Delimit)
                            ' Only the position is taken from a physvol, so bodies are shifted,
                            ' never rotated. CDbl follows the current culture; the separator swap
                            ' of the vertices is applied first.
                            VolLocation = New Vector3D(CDbl(If(ParseLang, Replace(L(3), ".", ","), L(3))), CDbl(If(ParseLang, Replace(L(5), ".", ","), L(5))), CDbl(If(ParseLang, Replace(L(7), ".", ","), L(7))))
                        ElseIf InStr(Ln.ToLower, "<volumeref", CompareMethod.Text) > 0 Then
                            L = Ln.Split(New Char() {Chr(34)}, StringSplitOptions.RemoveEmptyEntries)
                            VolRef = L(1)
                        End If
                    Loop Until InStr(Ln.ToLower, "</physvol>", CompareMethod.Text) > 0
                    ' A physvol without volumeref is stored under "". A later physvol naming the
                    ' same volume replaces the earlier offset.
                    OffSetTable(VolRef) = VolLocation
                    ParameterFound = True
                End If
            End If
            ' Ln is examined on the next pass. Once the stream is at its end the loop stops, so
            ' the last line of the file is not examined.
            Ln = R.ReadLine
        Loop
        Finally
            R.Close()
        End Try

        m = OBJ.Vertex.Length
        For i = 0 To OBJ.Vertex.Length - 1
            ' Every read vertex is stamped with TmpColor, so the highest slot holding it marks the
            ' last vertex. If no slot holds it, m stays at Length and the ReDim below adds one
            ' slot.
            If OBJ.Color(i) = TmpColor Then m = i
        Next
        ReDim Preserve OBJ.Vertex(m)
        ReDim Preserve OBJ.Color(m)

        ' With no facets FacetNumber - 1 is -1, which leaves an empty array.
        ReDim Preserve OBJ.Body(0).Facet(FacetNumber - 1)  ' Redim array of facets to used array length

        ' FInally boil Facet Information down to limited number of vertices and offset those facets on which no offset is needed
        Dim FacetSet As List(Of Tuple(Of String, Point3D, Point3D)) = New List(Of Tuple(Of String, Point3D, Point3D))

        Try
            For i = 0 To FacetSaver.Count - 1
                Dim CornerLeftFront As Point3D = OBJ.Vertex(FacetSaver(i).Item2)
                Dim CornerRightFront As Point3D = OBJ.Vertex(FacetSaver(i).Item3)
                If PhysVolFound Then
                    Dim TestName As String = ""
                    ' Solid names are turned into their volume names so that body names match the
                    ' volumeref keys of OffSetTable looked up after renaming.
                    If VolDirectory.TryGetValue(FacetSaver(i).Item1, TestName) Then
                        FacetSet.Add(New Tuple(Of String, Point3D, Point3D)(VolDirectory(FacetSaver(i).Item1), CornerLeftFront, CornerRightFront))
                    Else
                        FacetSet.Add(New Tuple(Of String, Point3D, Point3D)(FacetSaver(i).Item1, CornerLeftFront, CornerRightFront))
                    End If
                Else
                    FacetSet.Add(New Tuple(Of String, Point3D, Point3D)(FacetSaver(i).Item1, CornerLeftFront, CornerRightFront))
                End If

            Next
        Catch ex As Exception
            Throw ex
        End Try

        StatusUpdate(LANG.Translate("Loaded", " ") & OBJ.Body(0).Facet.Length.ToString & " " & LANG.Translate("Faces", ", ") & OBJ.Vertex.Length.ToString & " " & LANG.Translate("Vertices"), True)

        ' Finally check if the unit given in GDML file is valid and overwrite the recordings in CFG. Units, that are not understood can still be fixed later in Settings.
        UnitName = UnitName.ToLower
        ' UnitName keeps "mm" when no lunit was read, so such files also set WorkUnits to mm.
        ' Units not listed leave WorkUnits unchanged.
        If UnitName = "mm" Or UnitName = "m" Or UnitName = "cm" Or UnitName = "in" Or UnitName = "inch" Or UnitName = "ft" Or UnitName = "foot" Or UnitName = "meter" Then
            CFG.WorkUnits = UnitName
        End If

        FindOBJBodies(Nothing)
        RenameBodies(FacetSet)
        ' Now all vertices have the right number. All Facets are up to date. 

        If ParameterFound Then

            Try

                StatusUpdate(" (" & LANG.Translate("Offsetting Vertices", ")"), True)
                AssociateVertices()

                Dim Directive As Vector3D
                For i = 0 To Bodies.Length - 1
                    ' Bodies without a physvol entry get a zero offset and stay in place.
                    If OffSetTable.TryGetValue(Bodies(i).Name, Directive) = False Then
                        Directive = New Vector3D(0, 0, 0)
                    End If
                    For j = 0 To Vertices.Length - 1
                        ' Each vertex is moved only with the first body in its UsedBy list, so a
                        ' vertex shared by two bodies moves once.
                        If CType(Vertices(j).UsedBy(0), Integer())(0) = i Then
                            Vertices(j).Location = Point3D.Add(Vertices(j).Location, Directive)
                        End If
                    Next
                Next

            Catch ex As Exception
                Throw ex
            End Try

        End If

    End Sub

End Class

' Reads a Wavefront OBJ text file into the shared OBJ mesh: vertex positions, polygon faces as
' zero-based vertex indices, and optional object, material and group names. LoadOBJ first scans
' lines with number conversion that follows the current culture. If that gives no faces or no
' vertices, it calls itself with UseDirectParse set, which parses points in invariant form and
' replaces OBJ. Collected face tags go to CreateMTLColorDictionary. The mesh then passes through
' QuadOBJtoTris, RemoveDuplicateOBJVertices, ModifyUnits, RemoveMultiFacets and FindOBJBodies in
' that order, and group names are kept in objGrpDict. Option Compare Text makes every string = and
' <> here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Windows
Imports System.Windows.Media

Imports InStep.modMeshClasses
Partial Public Class f
    Inherits Window
#Region "Variables"
#End Region

#Region "Properties"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Maps each vertex position seen after the first "g" line to the group name current when that
    ''' position first appeared. It is assigned only at the very end of LoadOBJ, so an early Exit
    ''' Sub leaves the value from the previous load in place.
    ''' </summary>
    Private objGrpDict As Dictionary(Of Media3D.Point3D, String)

    ''' <summary>
    ''' Builds OBJ from the file. Lines not starting with "v ", "f ", "o ", "g ", "us" or "mtllib"
    ''' (for example "vt", "vn" or "s") match no branch and are ignored.
    ''' </summary>
    Private Sub LoadOBJ(ByRef FileName As String, Optional UseDirectParse As Boolean = False)
        ' The True argument lets the reader pick its encoding from a byte order mark, if the file
        ' has one.
        Dim inFile As New StreamReader(FileName, True)
        Dim InLine As String
        Dim InArray() As String
        Dim i As Integer
        Dim deli() As Char = {" "}
        Dim delf() As Char = {"/"}
        Dim VCount As Integer
        Dim FCount As Integer
        OBJ = New OBJBody

        ' Both arrays start with 100001 slots and grow in steps of 100000 while reading; they are
        ' trimmed to the real counts after the loop.
        OBJ.Body(0) = New OBJFacet(100000)
        ReDim OBJ.Vertex(100000)

        'DefaultColor
        Dim col As Color = Colors.Coral

        'Support variables για material
        Dim objMat As New Dictionary(Of Integer, Dictionary(Of Byte, Object))
        Dim objO As String
        Dim objGrpMat As String
        Dim objMtlLib As String
        Dim isVnext As Boolean

        Dim objO_exists, objGrp_exists, objMtlLib_exists As Boolean
        Dim objUsemtl_exists As Boolean = False

        'Atomical particle groups. 
        Dim objGrp_name_col As New Dictionary(Of Media3D.Point3D, String)
        Dim grp_name As String
        Dim new_objGrp As Boolean

        'define decimal symbol
        If Format(0.1F, "0.0") = "0.1" Then
            isVnext = True
        Else
            isVnext = False
        End If


        VCount = 0 : FCount = 0
        objO = "" : objGrpMat = "" : objMtlLib = ""
        objO_exists = False : objGrp_exists = False : objMtlLib_exists = False
        grp_name = "" : new_objGrp = False
        ' The Finally closes the reader on every exit. A CDbl or CInt failure in the first mode is
        ' not caught and leaves the method at this point.
        Try
        If Not UseDirectParse Then
            Do While Not inFile.EndOfStream
                InLine = inFile.ReadLine()

                '' Get Vertex and Facet Data
                If Mid(InLine.ToUpper, 1, 2) = "V " Then
                    InArray = InLine.Split(deli, StringSplitOptions.RemoveEmptyEntries)
                    ' A vertex line with fewer than three coordinates is skipped without counting,
                    ' so the next vertex takes its index.
                    If InArray.Length >= 4 Then
                        Dim tPoint As Media3D.Point3D
                        If isVnext Then
                            tPoint = New Media3D.Point3D(CDbl(InArray(1).Replace(",", ".")), _
                                                     CDbl(InArray(2).Replace(",", ".")), _
                                                     CDbl(InArray(3).Replace(",", ".")))
                        Else
                            tPoint = New Media3D.Point3D(CDbl(InArray(1).Replace(".", ",")), _
                                                     CDbl(InArray(2).Replace(".", ",")), _
                                                     CDbl(InArray(3).Replace(".", ",")))
                        End If

                        OBJ.Vertex(VCount) = tPoint

                        'extract obj grp
                        If new_objGrp Then
                            ' For a duplicate position, the first group name is kept. The
                            ' ContainsKey check also avoids the exception Dictionary.Add throws on
                            ' a repeated key.
                            If Not objGrp_name_col.ContainsKey(tPoint) Then objGrp_name_col.Add(tPoint, grp_name)

                        End If

                        VCount += 1
                        ' The array grows once the next free slot is the last one. Example: with
                        ' 100001 slots, after vertex 100000 VCount is 100000, equal to Length - 1,
                        ' so the array is enlarged to 200002 slots before the next write.
                        If OBJ.Vertex.Length - 1 <= VCount Then ReDim Preserve OBJ.Vertex(OBJ.Vertex.Length + 100000)

                    End If
                ElseIf Mid(InLine.ToUpper, 1, 2) = "F " Then
                    InArray = InLine.Split(deli, StringSplitOptions.RemoveEmptyEntries)
                    ' InArray.Length - 2 is the last slot the loop below fills. For "f 1 2 3" the
                    ' split gives four parts, the argument is 2, and slots 0 to 2 get the indices.
                    OBJ.Body(0).Facet(FCount) = New FacetGroup(InArray.Length - 2)
                    For i = 1 To InArray.Length - 1
                        Dim InArray2() As String = InArray(i).Split(delf)
                        ' Only the position index before the first "/" is kept, so texture and
                        ' normal indices are dropped. OBJ indices start at 1, and relative indices
                        ' are resolved here against the vertices read so far.
                        Dim vIdx As Integer = CInt(InArray2(0))
                        OBJ.Body(0).Facet(FCount).Vertices(i - 1) = If(vIdx < 0, VCount + vIdx, vIdx - 1)
                    Next

                    ' In this mode a face is tagged only when the material library file was found.
                    ' objMat is keyed by the face's first vertex index; entry 1 holds the object
                    ' name and entry 0 the material name. When several faces share a first vertex,
                    ' only the first name of each kind is kept.
                    If objMtlLib_exists Then
                        ' objO_exists and objUsemtl_exists are never reset in this mode, so every
                        ' face after an "o" or "usemtl" line is tagged with the latest name.
                        If objO_exists Then
                            Dim index As Integer
                            index = OBJ.Body(0).Facet(FCount).Vertices(0)
                            If objMat.ContainsKey(index) Then
                                If Not objMat(index).ContainsKey(1) Then objMat(index).Add(1, objO)
                            Else
                                Dim facetAtt As New Dictionary(Of Byte, Object)
                                facetAtt.Add(1, objO)
                                objMat.Add(index, facetAtt)
                            End If
                        End If
                    End If

                    If objMtlLib_exists Then
                        If objUsemtl_exists Then
                            Dim index As Integer
                            index = OBJ.Body(0).Facet(FCount).Vertices(0)
                            If objMat.ContainsKey(index) Then
                                If Not objMat(index).ContainsKey(0) Then objMat(index).Add(0, objGrpMat)
                            Else
                                Dim facetMtl As New Dictionary(Of Byte, Object)
                                facetMtl.Add(0, objGrpMat)
                                objMat.Add(index, facetMtl)
                            End If
                        End If
                    End If

                    FCount += 1
                    If InArray.Length > 5 Then
                        FCount = FCount
                    End If

                    If OBJ.Body(0).Facet.Length - 1 <= FCount Then ReDim Preserve OBJ.Body(0).Facet(OBJ.Body(0).Facet.Length + 100000)
                ElseIf Mid(InLine.ToUpper, 1, 2) = "O " Then
                    ' Object and group names are ignored when the import type is "data" or
                    ' "datacolor". Material names are ignored only for "data", and the material
                    ' library is ignored only for "data".
                    If CFG.OBJImportType.ToLower <> "data" AndAlso _
                       CFG.OBJImportType.ToLower <> "datacolor" Then
                        ' Mid from position 3 drops the "o " prefix, and position 8 below drops
                        ' "usemtl " and "mtllib " (seven characters each).
                        objO = Mid(InLine, 3)
                        objO_exists = True
                    End If
                ElseIf Mid(InLine.ToUpper, 1, 2) = "G " Then
                    If CFG.OBJImportType.ToLower <> "data" AndAlso _
                        CFG.OBJImportType.ToLower <> "datacolor" Then
                        grp_name = Mid(InLine, 3)
                        new_objGrp = True
                    End If
                ElseIf Mid(InLine.ToUpper, 1, 2) = "US" Then
                    If CFG.OBJImportType.ToLower <> "data" AndAlso _
                      Mid(InLine.ToUpper, 1, 6) = "USEMTL" Then
                        objGrpMat = Mid(InLine, 8)
                        objUsemtl_exists = True
                    End If
                ElseIf Mid(InLine.ToUpper, 1, 6) = "MTLLIB" Then
                    If CFG.OBJImportType.ToLower <> "data" Then
                        objMtlLib = Mid(InLine, 8)

                        ' The library name is resolved against the OBJ file's folder. objMtlLib
                        ' keeps that full path even when the file is missing, and the exists flag
                        ' records the outcome.
                        Dim tFIle As String = My.Computer.FileSystem.GetFileInfo(FileName).DirectoryName & "\" & objMtlLib
                        If Not My.Computer.FileSystem.FileExists(tFIle) Then
                            objMtlLib_exists = False
                        Else
                            objMtlLib_exists = True
                        End If
                        objMtlLib = tFIle

                    End If
                End If
            Loop
        Else
            Do While Not inFile.EndOfStream
                InLine = inFile.ReadLine()
                '' Get Vertex and Facet Data
                If Mid(InLine.ToUpper, 1, 2) = "V " Then
                    ' This turns a vertex line into the comma-separated form Point3D.Parse reads
                    ' in invariant culture. Example: "v 1,5 2 3" becomes "v 1.5 2 3", then
                    ' "v,1.5,2,3", and Mid from 3 leaves "1.5,2,3". Consecutive spaces give empty
                    ' tokens, and the parse then fails.
                    InLine = InLine.Replace(",", ".") : InLine = InLine.Replace(";", ",") : InLine = InLine.Replace(" ", ",")
                    InLine = Mid(InLine, 3)
                    Try
                        Dim tPoint As Media3D.Point3D = Media3D.Point3D.Parse(InLine)

                        OBJ.Vertex(VCount) = tPoint

                        'extract obj grp
                        If new_objGrp Then
                            If Not objGrp_name_col.ContainsKey(tPoint) Then objGrp_name_col.Add(tPoint, grp_name)
                        End If

                    Catch ex As Exception
                        ' A bad vertex shows a message and rethrows, so the load ends here and the
                        ' Finally still closes the file.
                        MsgBox(LANG.Translate("Vertex Data is corrupt", ".") & _
                               LANG.Translate("Please check source file for issues", "."), _
                               MsgBoxStyle.Critical, _
                               LANG.Translate("Error in file"))
                        Throw ex
                    End Try
                    VCount += 1
                    If OBJ.Vertex.Length - 1 <= VCount Then ReDim Preserve OBJ.Vertex(OBJ.Vertex.Length + 100000)

                ElseIf Mid(InLine.ToUpper, 1, 2) = "F " Then
                    InArray = InLine.Split(deli, StringSplitOptions.RemoveEmptyEntries)
                    OBJ.Body(0).Facet(FCount) = New FacetGroup(InArray.Length - 2)
                    InLine = Mid(InLine, 3)
                    For i = 1 To InArray.Length - 1
                        Dim InArray2() As String = InArray(i).Split(delf)
                        Dim vIdx As Integer = Integer.Parse(InArray2(0))
                        OBJ.Body(0).Facet(FCount).Vertices(i - 1) = If(vIdx < 0, VCount + vIdx, vIdx - 1)
                    Next

                    ' Unlike the first mode, tags here do not depend on a found material library,
                    ' and each flag is cleared after use. Only the first face after each "o" or
                    ' "usemtl" line gets the name.
                    If objO_exists Then
                        Dim index As Integer
                        index = OBJ.Body(0).Facet(FCount).Vertices(0)
                        If objMat.ContainsKey(index) Then
                            If Not objMat(index).ContainsKey(1) Then objMat(index).Add(1, objO)
                        Else
                            Dim facetAtt As New Dictionary(Of Byte, Object)
                            facetAtt.Add(1, objO)
                            objMat.Add(index, facetAtt)
                        End If
                        objO_exists = False
                    End If

                    If objUsemtl_exists Then
                        Dim index As Integer
                        index = OBJ.Body(0).Facet(FCount).Vertices(0)
                        If objMat.ContainsKey(index) Then
                            If Not objMat(index).ContainsKey(0) Then objMat(index).Add(0, objGrpMat)
                        Else
                            Dim facetMtl As New Dictionary(Of Byte, Object)
                            facetMtl.Add(0, objGrpMat)
                            objMat.Add(index, facetMtl)
                        End If
                        objUsemtl_exists = False
                    End If

                    FCount += 1
                    If InArray.Length > 5 Then
                        FCount = FCount
                    End If

                    If OBJ.Body(0).Facet.Length - 1 <= FCount Then ReDim Preserve OBJ.Body(0).Facet(OBJ.Body(0).Facet.Length + 100000)
                ElseIf Mid(InLine.ToUpper, 1, 2) = "O " Then
                    If CFG.OBJImportType.ToLower <> "data" AndAlso _
                       CFG.OBJImportType.ToLower <> "datacolor" Then
                        objO = Mid(InLine, 3)
                        objO_exists = True
                    End If
                ElseIf Mid(InLine.ToUpper, 1, 2) = "G " Then
                    If CFG.OBJImportType.ToLower <> "data" AndAlso _
                        CFG.OBJImportType.ToLower <> "datacolor" Then
                        grp_name = Mid(InLine, 3)
                        new_objGrp = True
                    End If
                ElseIf Mid(InLine.ToUpper, 1, 2) = "US" Then
                    If CFG.OBJImportType.ToLower <> "data" AndAlso _
                      Mid(InLine.ToUpper, 1, 6) = "USEMTL" Then
                        objGrpMat = Mid(InLine, 8)
                        objUsemtl_exists = True
                    End If
                ElseIf Mid(InLine.ToUpper, 1, 6) = "MTLLIB" Then
                    If CFG.OBJImportType.ToLower <> "data" Then
                        objMtlLib = Mid(InLine, 8)

                        Dim tFIle As String = My.Computer.FileSystem.GetFileInfo(FileName).DirectoryName & "\" & objMtlLib
                        If Not My.Computer.FileSystem.FileExists(tFIle) Then
                            objMtlLib_exists = False
                        Else
                            objMtlLib_exists = True
                        End If
                        objMtlLib = tFIle

                    End If
                End If
            Loop

        End If

        Finally
            inFile.Close()
        End Try

        ' Every vertex gets the default coral color. With VCount or FCount at zero, the upper
        ' bound -1 gives empty arrays, which the check below detects.
        ReDim OBJ.Color(VCount - 1)
        For i = 0 To VCount - 1
            OBJ.Color(i) = col
        Next
        ReDim Preserve OBJ.Body(0).Facet(FCount - 1)
        ReDim Preserve OBJ.Vertex(VCount - 1)


        ' When the first mode finds no faces or no vertices, the direct parser reruns on the same
        ' file and replaces OBJ. If that run yields both, it has already done the remaining steps
        ' itself, so this call exits. Otherwise the checks below run on the fallback's result.
        If OBJ.Body(0).Facet.Length = 0 OrElse OBJ.Vertex.Length = 0 Then
            If Not UseDirectParse Then
                LoadOBJ(FileName, True)
                StatusUpdate(LANG.Translate("Loaded", " ") & OBJ.Vertex.Length.ToString & " " & LANG.Translate("Vertices and", " ") & OBJ.Body(0).Facet.Length.ToString & " " & LANG.Translate("Faces through alt. importer"), True)
                If OBJ.Body(0).Facet.Length > 0 AndAlso OBJ.Vertex.Length > 0 Then Exit Sub
            Else
                ' A direct-parse run that finds nothing stops here without setting
                ' _SurfaceMeshLoaded.
                Exit Sub
            End If
        Else
            StatusUpdate(LANG.Translate("Loaded", " ") & OBJ.Vertex.Length.ToString & " " & LANG.Translate("Vertices and", " ") & OBJ.Body(0).Facet.Length.ToString & " " & LANG.Translate("Faces"), True)
        End If

        ' Reached in the first mode only after the fallback also came back short. Missing faces
        ' may be generated if the user agrees, while missing vertices always end the import.
        If Not UseDirectParse Then
            If OBJ.Body(0).Facet.Length = 0 Then
                Dim result As MsgBoxResult
                result = MsgBox(LANG.Translate("Attempt to Autogenerate", "?") & " " & LANG.Translate("Issues may arise", "."), MsgBoxStyle.YesNo)
                If result = MsgBoxResult.No Then
                    StatusUpdate(LANG.Translate("File does not contain Face data. Terminating Import", "."), True)
                    Exit Sub
                End If
                Generate123OBJFacets()
            End If
            If OBJ.Vertex.Length = 0 Then
                StatusUpdate(LANG.Translate("File does not contain Vertex data. Terminating Import", "."), True)
                Exit Sub
            End If
        End If

        ' Set before the post-processing steps, so it is already True if any of them throws.
        _SurfaceMeshLoaded = True

        Dim lastvN As Integer
        lastvN = OBJ.Vertex.Length

        For i = 0 To OBJ.Body(0).Facet.Length - 1
            Dim FG As FacetGroup = OBJ.Body(0).Facet(i)
            For e = 0 To FG.Vertices.Length - 1
                If FG.Vertices(e) < 0 Then
                    ' Relative indices are already resolved while reading, against the vertex
                    ' count when the face appeared. Any value still below zero here is offset
                    ' by the total vertex count read.
                    FG.Vertices(e) = lastvN + FG.Vertices(e) + 1
                End If
            Next

            FG = Nothing
        Next

        ' Called only when at least one face got an object or material tag. objMtlLib is still
        ' empty if the file had no "mtllib" line.
        If Not objMat Is Nothing AndAlso objMat.Count > 0 Then CreateMTLColorDictionary(objMat, objMtlLib)

        QuadOBJtoTris()
        ' Duplicate vertices and repeated facets are removed unless CheckOverlaps is "no" in any
        ' letter case. Units are converted between those two steps, after triangulation and before
        ' FindOBJBodies.
        If Not CFG.CheckOverlaps = "no" Then RemoveDuplicateOBJVertices()
        ModifyUnits(CFG.OBJImportUnit, CFG.WorkUnits, MeshSource.OBJ)
        If Not CFG.CheckOverlaps = "no" Then RemoveMultiFacets()
        FindOBJBodies(Nothing)

        ' An empty group map is stored as Nothing, so callers see Nothing rather than an empty
        ' dictionary when the file had no "g" lines.
        If Not objGrp_name_col Is Nothing AndAlso objGrp_name_col.Count > 0 Then
            objGrpDict = objGrp_name_col
        Else
            objGrpDict = Nothing
        End If
    End Sub

#End Region
End Class

' Option Compare Text makes every string comparison below case-insensitive. The routines on window
' f import a point cloud into bodies, fill in missing translations, run a macro file, open the
' NURBS window, collapse short edges or chosen elements, and trim or export the loaded VolMesh.
' The volume-mesh routines share VolMesh. SliceVolMeshLocation removes an element by setting its
' VIndices to Nothing, and both OBJ exporters skip such elements, so exporting after a slice
' writes only what remains. GenerateMultiBodiesFromVolMesh writes one OBJ per element into a
' temporary folder, loads them all through RunMacroCommand, then deletes the folder. VIndices hold
' 1-based vertex numbers, as the direct OBJ write and the "- 1" lookup both show.
Option Compare Text

Imports System.IO
Imports System.Globalization
Imports System.Windows
Imports InStep.eMeshType
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports InStep.moduleLang
Imports InStep.modFileSupport
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Threading
Imports System.Windows.Resources
Imports InStep.modMeshClasses


Partial Public Class f
    Inherits System.Windows.Window


#Region "Properties Definitions"

#End Region

    ''' <summary>
    ''' Each text line is read as one point using Point3D.Parse, for example "1.5,2,3". The points
    ''' go to windowScanPreview. If the preview returns STLData, it replaces STL and is rebuilt into
    ''' bodies with fresh statistics. A line that fails to parse raises out of the method after the
    ''' Finally block closes the file, and nothing is imported.
    ''' </summary>
    Private Sub PointCloudDataImport()
        Dim dlg As New OpenFileDialog

        dlg.Filter = "Triple Data Files(*.txt)|*.txt|All Files(*.*)|*.*"
        dlg.CheckFileExists = True
        dlg.Multiselect = False
        dlg.Title = "Open Point Data File"


        If dlg.ShowDialog = True _
            Then
            Dim OBJLoadName As String = dlg.FileName

            Dim fstr As New StreamReader(OBJLoadName, AppInfo.SysEncoding)

            Dim DataStr As String
            Dim v As List(Of Media3D.Point3D)
            v = New List(Of Media3D.Point3D)

            Dim PointSet As Media3D.Point3D()

            Dim iBody1 As Integer

            Dim newScan As windowScanPreview

            Try
            Do
                DataStr = fstr.ReadLine
                v.Add(System.Windows.Media.Media3D.Point3D.Parse(DataStr))

            Loop Until fstr.EndOfStream
            Finally
                fstr.Close()
            End Try

            ' VB array bounds are upper indices, so Count - 1 gives exactly Count slots: three
            ' points fill PointSet(0) to PointSet(2).
            ReDim PointSet(v.Count - 1)
            v.CopyTo(PointSet)

            ' Dropping the list reference leaves the array as the only holder of the points before
            ' the modal preview opens.
            v = Nothing

            newScan = New windowScanPreview(PointSet)
            newScan.ShowDialog()

            ' If the preview leaves STLData as Nothing, STL, Bodies and the selection are all left
            ' untouched.
            If newScan.STLData IsNot Nothing Then


                ' STL becomes a new array of the right length with the preview's facets copied in.
                ' It is filled before STLtoOBJ and FindOBJBodies run, so the bodies come from the
                ' new scan.
                ReDim STL(newScan.STLData.Length - 1)
                newScan.STLData.CopyTo(STL, 0)
                newScan = Nothing


                Dim TempOBJ As ArrayList
                TempOBJ = STLtoOBJ(True)


                FindOBJBodies(TempOBJ)

                ' Marks the facets of the freshly built bodies as not consolidated, so the flag
                ' does not carry over from the previous model.
                _FacetsConsolidated = False

                InitLoadedData()

                RunImportAnalysisWizard(Me, Nothing)


                ' Normals and areas are computed after the import wizard has run, and before the
                ' per-body statistics loop below.
                CalculateNormalsAndAreas(-1)


                ' Stores the edge count, vertex count and surface area of every body. Each value
                ' comes from the helper for that body index.
                For iBody1 = 0 To Bodies.Length - 1
                    With Bodies(iBody1)
                        .NumEdges = NumberOfEdgesInBody(iBody1)
                        .NumVertices = NumberOfVerticesInBody(iBody1)
                        .SurfaceArea = BodySurfaceArea(iBody1)
                    End With
                Next

                UpdateFeatureVertices()
                BodySelected(_SelBody)

                ' Forces a collection after the large temporary point and facet arrays have been
                ' released.
                GC.Collect()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Walks the test list of language items. Each item that TryTranslate cannot resolve is
    ''' prompted for and added with AddTranslation. An empty answer, which is also what InputBox
    ''' returns on Cancel, ends the session at once. Saving is offered both on that early exit and
    ''' after the last item, so translations already entered can be kept either way.
    ''' </summary>
    Private Sub GetMissingLanguageItems()
        Dim LangItems As List(Of String)
        Dim s As String
        Dim i As Integer

        LangItems = New List(Of String)(GenLangTestList())
        s = ""
        For i = 0 To LangItems.Count - 1
            If Not (LANG.TryTranslate(LangItems(i), s)) Then
                Dim NewTranslation As String = InputBox(LangItems(i), "Missing Translation, (Empty to quit)", "")
                If NewTranslation = "" Then
                    If MsgBox("Save File?", vbYesNo) = vbYes _
                        Then
                        LANG.WriteXMLData(LANG.FileLocation)
                    End If
                    Exit Sub
                Else
                    LANG.AddTranslation(LangItems(i), NewTranslation)
                End If
            End If
        Next

        If MsgBox("Save File?", vbYesNo) = vbYes _
                        Then
            LANG.WriteXMLData(LANG.FileLocation)
        End If


    End Sub


    ''' <summary>
    ''' The thread culture is switched to en-US before the macro loads. Culture-sensitive parsing
    ''' and formatting on this thread then use "." as the decimal separator, and this setting is not
    ''' restored afterwards. The valid commands run in order and invalid ones are skipped. Any
    ''' exception stops the remaining commands and is reported, while commands already run stay
    ''' applied.
    ''' </summary>
    Private Sub TestMacroDialogs()
        Dim dlgPts As New OpenFileDialog
        Dim dlgResult As Boolean?
        Dim fl As String
        Dim iCmd As Integer

        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US", True)

        fl = "Macro Files(*.txt)|*.txt|All Files(*.*)|*.*"
        dlgPts.Filter = fl
        dlgPts.Multiselect = False
        dlgPts.CheckFileExists = True


        dlgResult = dlgPts.ShowDialog()
        ' ShowDialog returns a nullable Boolean, and only an explicit True continues.
        If dlgResult = True Then
            Try

                Dim NewMacro As Macro
                NewMacro = New modCmdMacro.Macro(dlgPts.FileName)

                ' Exits before any command runs. HideGUI is then not called, and it is also
                ' skipped when an exception is caught.
                If NewMacro.FailedToLoad Then
                    MsgBox("Failed to load macro file")
                    Exit Sub
                End If

                For iCmd = 0 To NewMacro.Commands.Count - 1
                    With NewMacro.Commands(iCmd)
                        If .isValid Then
                            RunMacroCommand(.type, .file, .bool)
                        End If
                    End With
                Next

                HideGUI(False)

            Catch ex As Exception
                MsgBox("Error in macro file: " + ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the NURBS window modally without passing any mesh data to it.
    ''' </summary>
    Private Sub testNurbs()
        Dim dlg As windowNURBS

        dlg = New windowNURBS
        dlg.ShowDialog()

    End Sub

    ''' <summary>
    ''' AssociateVertices and UpdateFeatureVertices run first. The window then receives the current
    ''' Bodies, Vertices and Edges arrays through its setters.
    ''' </summary>
    Private Sub testNurbsConv()
        AssociateVertices()
        UpdateFeatureVertices()


        Dim dlg As windowNURBS

        dlg = New windowNURBS
        dlg.SetBodies = Bodies
        dlg.SetVertices = Vertices
        dlg.SetEdges = Edges
        dlg.ShowDialog()

    End Sub


    ''' <summary>
    ''' The default 0.001 is shown using l.ToString, and the reply is read back with
    ''' Double.TryParse. Both use the current culture, so the untouched default parses to the same
    ''' value. Cancel returns "", which fails TryParse and shows the error instead of collapsing
    ''' anything.
    ''' </summary>
    Private Sub CollapseSmallEdges_Direct()
        Dim s As String
        Dim l As Double = 0.001
        s = InputBox(LANG.Translate("Shortest Edge length to retain", ": "), LANG.Translate("Define Threshold"), l.ToString)
        If Not Double.TryParse(s, l) Then
            MsgBox(LANG.Translate("Input not understood"), MsgBoxStyle.Critical)
            Exit Sub
        End If
        CollapseTinyEdges(l)
    End Sub

    ''' <summary>
    ''' First asks for a center point, then asks for either three half-extents or a single value
    ''' labelled R in the prompt. Elements with no vertex inside the range are removed by setting
    ''' their VIndices to Nothing, and the number removed is reported in the status bar.
    ''' </summary>
    Private Sub SliceVolMeshLocation()
        If VolMesh Is Nothing OrElse VolMesh.Element Is Nothing OrElse VolMesh.Vertex Is Nothing _
            Then Exit Sub

        Dim s As String
        Dim p0, p1 As Media3D.Point3D
        Dim SDist As String
        Dim dx, dy, dz As Double
        Dim i As Integer
        Dim j As Integer

        s = InputBox("Location of Center: ", "Define Box center for extraction of mesh", New Media3D.Point3D(0, 0, 0).ToString())
        If s = "" Then Exit Sub
        Try
            p0 = System.Windows.Media.Media3D.Point3D.Parse(s)
        Catch ex As Exception
            MsgBox("Input not understood", MsgBoxStyle.Critical)
            Exit Sub
        End Try

        ' Formats the point (1,2,3) and replaces its digits with X, Y and Z. The hint therefore
        ' shows the separator Point3D.ToString uses in the current culture, such as "X,Y,Z".
        p1 = New Media3D.Point3D(1, 2, 3)
        SDist = p1.ToString
        SDist = SDist.Replace("1", "X")
        SDist = SDist.Replace("2", "Y")
        SDist = SDist.Replace("3", "Z")
        s = InputBox("Distances to Center to be included (" + SDist + ") or (R): ", "Define Dimensions", New Media3D.Point3D(1, 1, 1).ToString())
        If s = "" Then Exit Sub
        Try
            p1 = System.Windows.Media.Media3D.Point3D.Parse(s)
            ' Negative extents are folded to positive, so "-2,1,1" gives dx = 2, dy = 1 and dz =
            ' 1.
            dx = Abs(p1.X)
            dy = Abs(p1.Y)
            dz = Abs(p1.Z)

        Catch ex As Exception
            ' If the input does not parse as a point, a single number is accepted instead. For
            ' example, "0.5" gives dx = 0.5 with dy = dz = -1, which is how the single-value form
            ' reaches VertsWithinRange.
            If Not Double.TryParse(s, dx) Then
                MsgBox("Input not understood", MsgBoxStyle.Critical)
                Exit Sub
            End If
            dy = -1
            dz = -1
        End Try


        'get vertices to export
        Dim ExportVertexList As List(Of Integer)
        Dim IsVertexExported As Boolean()

        ExportVertexList = VertsWithinRange(p0, dx, dy, dz)
        ' ReDim with Length as the upper bound gives Length + 1 flags (indices 0 to Length). This
        ' lets the 1-based vertex numbers held in VIndices, up to Vertex.Length, index the array
        ' directly.
        ReDim IsVertexExported(VolMesh.Vertex.Length)
        For i = 0 To ExportVertexList.Count - 1
            IsVertexExported(ExportVertexList(i)) = True
        Next

        Dim NumElesRemoved As Integer = 0
        ' An element is kept if at least one of its vertices is in range. Elements already cleared
        ' by an earlier slice are skipped, so they are not counted again.
        For i = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(i)
                If .VIndices IsNot Nothing Then
                    Dim NoneExported As Boolean = True
                    For j = 0 To .VIndices.Length - 1
                        If IsVertexExported(.VIndices(j)) Then
                            NoneExported = False
                            Exit For
                        End If
                    Next
                    If NoneExported Then
                        .VIndices = Nothing
                        NumElesRemoved += 1
                    End If

                End If
            End With
        Next

        StatusUpdate(LANG.Translate("Removed", " ") +
                     Format(NumElesRemoved, "###,###,###,###,###,###") +
                         " " + LANG.Translate("Elements"), True)

    End Sub


    ''' <summary>
    ''' Writes the whole VolMesh as one OBJ file. Every vertex becomes a "v" line in array order, so
    ''' the 1-based VIndices can be written directly as OBJ face indices. Each remaining element
    ''' writes all of its faces with no merging, so a face shared by two neighbouring elements
    ''' appears once for each of them. Element types other than the four handled here produce no
    ''' faces.
    ''' </summary>
    Private Sub GenerateFullyWebbedOBJFromVolMesh()
        If VolMesh Is Nothing OrElse VolMesh.Element Is Nothing OrElse VolMesh.Vertex Is Nothing Then
            MsgBox("No suitable Mesh loaded")
            Exit Sub
        End If

        Dim i As Integer
        Dim j As Integer
        Dim f As Integer()
        Dim fstr As StreamWriter


        Dim dg As New SaveFileDialog
        dg.Filter = "OBJ Files (*.obj)|*.obj| All Files(*.*)|*.*"
        dg.FilterIndex = 1
        dg.OverwritePrompt = True
        ' The file name currently in use is offered as the default save name.
        dg.FileName = UseFileName

        Dim SaveName As String
        If Not dg.ShowDialog Then Exit Sub


        'get save file
        SaveName = dg.FileName

        fstr = New StreamWriter(SaveName)
        fstr.WriteLine("#InStep OBJ File")
        fstr.WriteLine("usemtl (null)")
        fstr.WriteLine("s(off)")

        'write object definitions (by type)
        For i = 0 To VolMesh.Vertex.Length - 1
            ' Coordinates are formatted with the thread's current culture, so the decimal
            ' separator in the file follows that culture.
            fstr.WriteLine("v " +
                           VolMesh.Vertex(i).Loc.X.ToString + " " + VolMesh.Vertex(i).Loc.Y.ToString() + " " +
                           VolMesh.Vertex(i).Loc.Z.ToString())
        Next

        For i = 0 To VolMesh.Element.Length - 1
            With VolMesh.Element(i)
                If VolMesh.Element(i).VIndices Is Nothing Then Continue For
                Select Case .Type
                    ' The four triangles are 0-2-1, 0-1-3, 1-2-3 and 0-3-2. Each tetrahedron edge
                    ' is traversed once in each direction across them, so all four faces share one
                    ' winding orientation.
                    Case eMeshType.eT3_Tetrahedron
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(0), VolMesh.Element(i).VIndices(2),
                             VolMesh.Element(i).VIndices(1)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(0), VolMesh.Element(i).VIndices(1),
                             VolMesh.Element(i).VIndices(3)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(1), VolMesh.Element(i).VIndices(2),
                             VolMesh.Element(i).VIndices(3)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(0), VolMesh.Element(i).VIndices(3),
                             VolMesh.Element(i).VIndices(2)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()

                    ' Pyramid faces are four triangles meeting at vertex 4, then the quad base
                    ' 0-3-2-1.
                    Case eMeshType.eT4_Pyramid
                        ' The entries of fi are positions within VIndices, not vertex numbers. The
                        ' face 0-3-2-1 therefore writes VIndices(0), VIndices(3), VIndices(2) and
                        ' VIndices(1).
                        For Each fi As Integer() In New Integer()() {New Integer() {0, 1, 4}, New Integer() {1, 2, 4},
                                                                      New Integer() {2, 3, 4}, New Integer() {0, 4, 3},
                                                                      New Integer() {0, 3, 2, 1}}
                            fstr.Write("f")
                            For j = 0 To fi.Length - 1
                                fstr.Write(" " + VolMesh.Element(i).VIndices(fi(j)).ToString())
                            Next
                            fstr.WriteLine()
                        Next

                    ' The three side quads are 0-1-4-3, 1-2-5-4 and 2-0-3-5, followed by the end
                    ' triangles 0-2-1 and 3-4-5. Every wedge edge appears once in each direction
                    ' across these five faces.
                    Case eMeshType.eT6_Wedge
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(0), VolMesh.Element(i).VIndices(1),
                             VolMesh.Element(i).VIndices(4), VolMesh.Element(i).VIndices(3)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(1), VolMesh.Element(i).VIndices(2),
                             VolMesh.Element(i).VIndices(5), VolMesh.Element(i).VIndices(4)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(2), VolMesh.Element(i).VIndices(0),
                             VolMesh.Element(i).VIndices(3), VolMesh.Element(i).VIndices(5)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()

                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(0), VolMesh.Element(i).VIndices(2),
                             VolMesh.Element(i).VIndices(1)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(3), VolMesh.Element(i).VIndices(4),
                             VolMesh.Element(i).VIndices(5)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()

                    ' The four side quads are 0-1-5-4, 1-2-6-5, 2-3-7-6 and 3-0-4-7, followed by
                    ' the top 4-5-6-7 and the bottom 0-3-2-1. Each of the twelve edges is used
                    ' once in each direction, so the winding is consistent.
                    Case eMeshType.eT8_Brick
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(0), VolMesh.Element(i).VIndices(1),
                             VolMesh.Element(i).VIndices(5), VolMesh.Element(i).VIndices(4)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '------
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(1), VolMesh.Element(i).VIndices(2),
                             VolMesh.Element(i).VIndices(6), VolMesh.Element(i).VIndices(5)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '----------
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(2), VolMesh.Element(i).VIndices(3),
                             VolMesh.Element(i).VIndices(7), VolMesh.Element(i).VIndices(6)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '-----------
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(3), VolMesh.Element(i).VIndices(0),
                             VolMesh.Element(i).VIndices(4), VolMesh.Element(i).VIndices(7)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '-------------
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(4), VolMesh.Element(i).VIndices(5),
                             VolMesh.Element(i).VIndices(6), VolMesh.Element(i).VIndices(7)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '----------------
                        fstr.Write("f")
                        f = {VolMesh.Element(i).VIndices(0), VolMesh.Element(i).VIndices(3),
                             VolMesh.Element(i).VIndices(2), VolMesh.Element(i).VIndices(1)}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                End Select
            End With
        Next

        ' Flushing first pushes the buffered text to the stream, so BaseStream.Length counts every
        ' byte written.
        fstr.Flush()
        StatusUpdate(LANG.Translate("Wrote", " ") + fstr.BaseStream.Length.ToString() + " " + LANG.Translate("bytes"), True)

        fstr.Close()

    End Sub

    ''' <summary>
    ''' When ExportElements is given, only those elements are exported; otherwise every element of
    ''' VolMesh is. Each element gets its own small OBJ file whose vertices are renumbered 1 to n by
    ''' their position in VIndices. The files are then loaded together as separate bodies, and the
    ''' temporary folder is removed.
    ''' </summary>
    Private Sub GenerateMultiBodiesFromVolMesh(ByVal sender As Object, ByVal ev As RoutedEventArgs,
                                               Optional ExportElements As List(Of modMeshClasses.Elements) = Nothing)
        If VolMesh Is Nothing OrElse VolMesh.Element Is Nothing OrElse VolMesh.Vertex Is Nothing Then
            MsgBox("No suitable Mesh loaded")
            Exit Sub
        End If

        Dim ElesToExport As Elements()


        If ExportElements Is Nothing Then
            ElesToExport = VolMesh.Element
        Else
            ReDim ElesToExport(ExportElements.Count - 1)
            ExportElements.CopyTo(ElesToExport)
        End If


        Dim i As Integer
        Dim ev1 As Integer
        Dim j As Integer
        Dim f As Integer()
        Dim fstr As StreamWriter


        ' CreateDirectory does not fail when the folder already exists, so a repeated export can
        ' reuse the same folder.
        Dim TempDir As String = AppInfo.AppPath + "tmpOBJ"
        My.Computer.FileSystem.CreateDirectory(TempDir)
        Dim TempFilePath As String

        'go over all (desired) elements and write individual OBJ files for each one
        For i = 0 To ElesToExport.Length - 1
            ' The file suffix is the position i in ElesToExport, giving _tmp0.obj, _tmp1.obj and
            ' so on.
            TempFilePath = TempDir + "\_tmp" + i.ToString + ".obj"

            fstr = New StreamWriter(TempFilePath)
            fstr.WriteLine("#InStep OBJ File")
            fstr.WriteLine("usemtl (null)")
            fstr.WriteLine("s(off)")

            With ElesToExport(i)
                ' A removed element still leaves a file containing only the header lines. That
                ' file matches the load wildcard but holds no vertices or faces.
                If .VIndices Is Nothing Then
                    fstr.Close()
                    Continue For
                End If

                For j = 0 To .VIndices.Length - 1
                    ' VIndices are 1-based, so vertex number 7 reads Vertex(6).
                    ev1 = .VIndices(j) - 1
                    fstr.WriteLine("v " +
                               VolMesh.Vertex(ev1).Loc.X.ToString + " " + VolMesh.Vertex(ev1).Loc.Y.ToString() + " " +
                               VolMesh.Vertex(ev1).Loc.Z.ToString())
                Next

                ' The local face indices are the shared-mesh face positions plus one. For example,
                ' the tetrahedron face at positions 0-2-1 becomes the local vertices 1-3-2,
                ' keeping the same winding as in the single-file export.
                Select Case .Type
                    Case eMeshType.eT3_Tetrahedron
                        fstr.Write("f")
                        f = {1, 3, 2}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {1, 2, 4}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {2, 3, 4}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {1, 4, 3}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                    Case eMeshType.eT4_Pyramid
                        fstr.Write("f")
                        f = {1, 2, 5}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {2, 3, 5}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {3, 4, 5}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {1, 5, 4}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {1, 4, 3, 2}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()


                    Case eMeshType.eT6_Wedge
                        fstr.Write("f")
                        f = {1, 2, 5, 4}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {2, 3, 6, 5}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {3, 1, 4, 6}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()

                        fstr.Write("f")
                        f = {1, 3, 2}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '--------
                        fstr.Write("f")
                        f = {4, 5, 6}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()

                    Case eMeshType.eT8_Brick
                        fstr.Write("f")
                        f = {1, 2, 6, 5}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '------
                        fstr.Write("f")
                        f = {2, 3, 7, 6}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '----------
                        fstr.Write("f")
                        f = {3, 4, 8, 7}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '-----------
                        fstr.Write("f")
                        f = {4, 1, 5, 8}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '-------------
                        fstr.Write("f")
                        f = {5, 6, 7, 8}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()
                        '----------------
                        fstr.Write("f")
                        f = {1, 4, 3, 2}
                        For j = 0 To f.Length - 1
                            fstr.Write(" " + f(j).ToString())
                        Next
                        fstr.WriteLine()

                End Select

            End With

            fstr.Close()
        Next

        ' All the per-element files are loaded in one macro call through the wildcard. The folder
        ' is deleted only after that call returns, so an exception during loading leaves the files
        ' on disk.
        RunMacroCommand("load", TempDir + "\_tmp*.obj", True)

        'delete OBJ files
        My.Computer.FileSystem.DeleteDirectory(TempDir, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
    End Sub


    ''' <summary>
    ''' Accepts a comma-separated list of element indices, such as "3, 7,x". Entries that
    ''' Int32.TryParse accepts are collected, so this example yields 3 and 7, while "x" is dropped.
    ''' The indices go unchanged to CollapseElementVertices, with no range check here.
    ''' </summary>
    Private Sub CollapseElementIndex()
        If VolMesh Is Nothing OrElse VolMesh.Element Is Nothing Then Exit Sub

        Dim s As String
        Dim ElementIndex As Integer
        s = InputBox("Enter Index of Element to collapse: ", "0", "")
        If s = "" Then Exit Sub

        Dim ssplit As String()
        Dim iEleList As List(Of Integer)
        Dim i As Integer
        Try
            ssplit = s.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Catch ex As Exception
            ' If the split fails, a single non-numeric entry is substituted. That entry never
            ' parses, so the input is reported as not understood.
            ssplit = New String() {"a"}
        End Try

        'collect all valid values
        iEleList = New List(Of Integer)
        For i = 0 To ssplit.Length - 1
            If Int32.TryParse(ssplit(i), ElementIndex) Then
                'there is another Element Index
                iEleList.Add(ElementIndex)
            End If
        Next

        ' Only input with no parsable entry at all is rejected; partly valid input goes ahead with
        ' the values that did parse.
        If iEleList.Count = 0 Then
            MsgBox(LANG.Translate("Input not understood", ""), MsgBoxStyle.Critical)
            Exit Sub
        End If

        CollapseElementVertices(iEleList)

    End Sub


    ''' <summary>
    ''' Shows the plane-selection window modally. Nothing changes unless OK was pressed. The
    ''' window's Selection pair, a string and a number, is passed unchanged to
    ''' RemoveElementsByDatumPlane.
    ''' </summary>
    Private Sub SliceVolMesh()
        Dim dlg As windowPlaneSelection

        dlg = New windowPlaneSelection
        dlg.ShowDialog()

        If Not dlg.OkPressed Then
            dlg = Nothing
            Exit Sub
        End If

        Dim SliceCoords As Tuple(Of String, Double)
        SliceCoords = dlg.Selection
        dlg = Nothing

        RemoveElementsByDatumPlane(SliceCoords.Item1, SliceCoords.Item2)
    End Sub

End Class

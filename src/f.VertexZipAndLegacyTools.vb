' Repairs mesh geometry held in the shared Vertices, Edges, Bodies and STL arrays, and adds two
' export tools. Vertices are bucketed into a coarse spatial grid, and the nearest vertex is
' searched only within one bucket. Short edges are collapsed to their midpoints, then nearby
' non-manifold vertices are paired, confirmed in a dialog and snapped together. The whole mesh is
' then rebuilt by writing it out as STL and reloading it. Other routines split merged features
' back into single triangles, turn typed text into Visual Basic string-building code, and write an
' HTML page with an OBJ-viewing Java applet.
Option Compare Text
Imports InStep.modMeshClasses
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Threading

Partial Public Class f
    Inherits System.Windows.Window

#Region "Class Private Data Declarations"
#End Region

    'Utility Functions
    Private Function ApproximateVertexGrid(Optional ByVal GridSpacing As Double = 0.1) As Dictionary(Of Windows.Media.Media3D.Point3D, List(Of Integer))
        ' Buckets every vertex index by its location snapped to the nearest multiple of
        ' GridSpacing. With spacing 0.1, X = 0.26 gives 2.6, which the implicit Double-to-Long
        ' conversion rounds to 3, so the key X is 3 * 0.1. Keys are compared exactly, so lookups
        ' must rebuild the key with the same expression and spacing, as FindClosestVertexNeighbor
        ' does.
        ApproximateVertexGrid = New Dictionary(Of Media3D.Point3D, List(Of Integer))
        Dim Vloc As Integer
        Dim xm, ym, zm As Long
        ' Holds the list returned by TryGetValue; it is also reused as the fresh list for each
        ' newly created bucket.
        Dim ExistList As New List(Of Integer)
        For Vloc = 0 To Vertices.Length - 1 'maps Body number to vertex
            With Vertices(Vloc).Location
                xm = .X / GridSpacing
                ym = .Y / GridSpacing
                zm = .Z / GridSpacing
                Dim v As New Media3D.Point3D(xm * GridSpacing, ym * GridSpacing, zm * GridSpacing)
                ' The list from TryGetValue is the one stored in the dictionary, so the new index
                ' is appended to the bucket's existing members in ascending vertex order.
                If ApproximateVertexGrid.TryGetValue(v, ExistList) Then
                    ExistList.Add(Vloc)
                    ' Removing the key and adding it back leaves it mapped to the extended list.
                    ApproximateVertexGrid.Remove(v)
                    ApproximateVertexGrid.Add(v, ExistList)
                Else
                    ' A fresh list is required here; reusing the previous one would make two grid
                    ' cells share the same member list.
                    ExistList = New List(Of Integer)
                    ExistList.Add(Vloc)
                    ApproximateVertexGrid.Add(v, ExistList)
                End If
            End With
        Next Vloc
    End Function
    ''' <summary>
    ''' Returns the index of the nearest vertex within the same grid cell as VertexIndex, or -1.
    ''' Cells are not searched beyond that one cell, so a neighbour just across a cell boundary is
    ''' never found. ApproxGrid must have been built by ApproximateVertexGrid with the same
    ''' GridSpacing, or the rebuilt key will not match.
    ''' </summary>
    Private Function FindClosestVertexNeighbor(ByVal VertexIndex As Integer, ByVal GridSpacing As Double, ByVal ApproxGrid As Dictionary(Of Media3D.Point3D, List(Of Integer)), Optional ByVal ExclusionList As List(Of Integer) = Nothing) As Integer
        'This finds the closest vertex number based on the Vertex Geometry Grid. GridSpacing is stil in question and based on the PrecCalc value
        Dim xm As Long = Vertices(VertexIndex).Location.X / GridSpacing
        ' Rebuilds the cell key with the same division, rounding and multiplication as
        ' ApproximateVertexGrid, so that the Point3D matches exactly.
        Dim ym As Long = Vertices(VertexIndex).Location.Y / GridSpacing
        Dim zm As Long = Vertices(VertexIndex).Location.Z / GridSpacing
        Dim v As New Media3D.Point3D(xm * GridSpacing, ym * GridSpacing, zm * GridSpacing)
        Dim ClosestSetList As New List(Of Integer)
        ' A miss means the vertex was not present when the grid was built, for example when it was
        ' moved afterwards.
        If Not ApproxGrid.TryGetValue(v, ClosestSetList) Then Return -1 'no vertex at location of interest
        If ClosestSetList.Count = 0 Then Return -1  'no Vertex Grid
        ' The search starts at Double.MaxValue with result -1. If the cell holds only VertexIndex
        ' itself, nothing qualifies and -1 is returned.
        Dim ld As Double = Double.MaxValue
        Dim cl As Integer = -1
        If ExclusionList Is Nothing Then
            ' Without an exclusion list, the vertex itself is skipped, so a coincident duplicate
            ' at distance 0 can still be chosen.
            For Vloc As Integer = 0 To ClosestSetList.Count - 1
                If Not VertexIndex = ClosestSetList(Vloc) Then 'default use first one
                    Dim distance As Double = (Media3D.Point3D.Subtract(Vertices(VertexIndex).Location, Vertices(ClosestSetList(Vloc)).Location)).Length
                    ' The comparison is strict, so on a tie the earlier list member wins, which is
                    ' the lower vertex index.
                    If distance < ld Then
                        ld = distance
                        cl = ClosestSetList(Vloc)
                    End If
                End If
            Next Vloc
        Else
            'make sure none of the vertices of interest are excluded
            For Vloc As Integer = 0 To ClosestSetList.Count - 1
                ' In this branch the vertex itself is not skipped. It becomes the result at
                ' distance 0 unless the exclusion list contains it.
                Dim distance As Double = (Media3D.Point3D.Subtract(Vertices(VertexIndex).Location, Vertices(ClosestSetList(Vloc)).Location)).Length
                If distance < ld AndAlso Not ExclusionList.Contains(ClosestSetList(Vloc)) Then
                    ld = distance
                    cl = ClosestSetList(Vloc)
                End If
            Next Vloc
        End If

        ' Either the chosen vertex index or -1.
        Return cl
    End Function
    ''' <summary>
    ''' Edges are handled in array order. Each later edge reads vertex positions that earlier
    ''' collapses may already have moved, but its stored Length is not recomputed.
    ''' </summary>
    Private Sub CollapseTinyEdges(ByVal ThresholdDist As Double)
        Dim e, k, VerCount As Integer
        Dim Ecount As Integer = 0
        'This routine collapses any Edges with a distance less than x down to a single point 
        'to eliminate sliver Edges. OTHER ROUTINE MUST CORRECT TO RETAIN HOLES AND OTHER DEFINITIONS
        For e = 0 To Edges.Length - 1
            With Edges(e)
                If .Length <= ThresholdDist Then
                    ' Midpoint of the two endpoints, rounded to 6 decimals. For endpoints at X = 0
                    ' and X = 0.0000004 the midpoint 0.0000002 rounds to 0, so both ends land on
                    ' exactly the same coordinate.
                    Dim ddata As New Media3D.Point3D((Vertices(.P(0)).Location.X + Vertices(.P(1)).Location.X) / 2, (Vertices(.P(0)).Location.Y + Vertices(.P(1)).Location.Y) / 2, (Vertices(.P(0)).Location.Z + Vertices(.P(1)).Location.Z) / 2)
                    ddata.X = Math.Round(ddata.X, 6)
                    ddata.Y = Math.Round(ddata.Y, 6)
                    ddata.Z = Math.Round(ddata.Z, 6)
                    ' Both endpoints receive the same Point3D, making the edge degenerate.
                    Vertices(.P(0)).Location = ddata
                    Vertices(.P(1)).Location = ddata
                    'NOTE: adding functionality here will likely require reloading data before next chunk runs
                    .Length = 0
                    ' The edge is marked unused with zero length, and every feature that
                    ' references it is disabled in that edge's own body.
                    .UseEdge = False
                    Dim bod As Integer = .AssocBody
                    Dim FeatGrid() As Integer
                    FeatGrid = .AssocFeats.ToArray
                    ' A Nothing array is replaced by two -1 entries, which the > -1 test below
                    ' skips.
                    If FeatGrid Is Nothing Then FeatGrid = {-1, -1}
                    Ecount += 1
                    For k = 0 To FeatGrid.Length - 1
                        If FeatGrid(k) > -1 Then
                            Bodies(bod).Feature(FeatGrid(k)).UseFeature = False
                        End If
                    Next k
                End If
            End With
        Next e
        'run the collapse to make sure vertices aren't spaced too close.
        ZipClosestOpenVertices(ThresholdDist * 4)
        VerCount = Edges.Length
        If Ecount > 0 Then
            ' Ecount is the number of edges collapsed in the loop above, not the number of
            ' vertices merged by the zip.
            StatusUpdate(LANG.Translate("Collapsed", " ") & Ecount.ToString & " " & LANG.Translate("Edges"), True)
        Else
            StatusUpdate(LANG.Translate("No Edges collapsed"), True)
        End If
    End Sub
    ''' <summary>
    ''' Pairs each non-manifold vertex with its nearest grid neighbour, lets the user confirm a
    ''' tolerance in windowVertexZipping, and snaps pairs within that tolerance to their midpoint.
    ''' The mesh is then rebuilt through ReloadThroughSTL. A MatchGridSize of -1 means that the grid
    ''' spacing is derived from the edge lengths.
    ''' </summary>
    Private Sub ZipClosestOpenVertices(Optional ByVal MatchGridSize As Double = -1)
        AssociateEdges()
        Dim NonmanifoldVertices As List(Of Integer) = FindNonManifoldVertices()
        ' Only a Nothing result stops the routine here. An empty list continues, and ends with the
        ' "No Vertices Collapsed" message.
        If NonmanifoldVertices Is Nothing Then StatusUpdate(LANG.Translate("No Non-Manifold Vertices found"), True) : Exit Sub
        Dim GS As Double
        If MatchGridSize = -1 Then
            ' The default grid cell is 100 times Item1 of FindEdgeLengths.
            GS = FindEdgeLengths().Item1 * 100
        Else
            GS = MatchGridSize
        End If
        Dim VGrid As Dictionary(Of Media3D.Point3D, List(Of Integer)) = ApproximateVertexGrid(GS)
        Dim vlos As Integer
        ' TargetProx(i) is the partner of NonmanifoldVertices(i). The two lists must stay the same
        ' length and order, because the snapping loop below indexes both with the same vlos.
        Dim TargetProx As New List(Of Integer)
        '############### Vertex "zipping checker, listing grid location. At present just offseeting changing the vertex locations
        For vlos = 0 To NonmanifoldVertices.Count - 1
            ' The For bound is evaluated once at the start, but RemoveAt shrinks the list. With 5
            ' entries and 2 removals the count becomes 3, and this check exits when vlos reaches
            ' 3.
            If vlos > NonmanifoldVertices.Count - 1 Then Exit For
            ' A vertex already chosen as some earlier vertex's partner is not given a partner of
            ' its own, so no vertex is moved by two pairs.
            If Not TargetProx.Contains(NonmanifoldVertices(vlos)) Then
                Dim Sep As Integer = FindClosestVertexNeighbor(NonmanifoldVertices(vlos), GS, VGrid, Nothing)
                If Not Sep = -1 Then
                    TargetProx.Add(Sep)
                Else
                    ' A vertex with no neighbour is dropped too, so the pairs stay in step.
                    NonmanifoldVertices.RemoveAt(vlos)
                    ' Stepping back re-examines the element that RemoveAt shifted into this
                    ' position.
                    vlos -= 1
                End If
            Else
                ' Removing the already-claimed vertex keeps the two lists aligned by index.
                NonmanifoldVertices.RemoveAt(vlos)
                vlos -= 1
            End If
        Next vlos
        ' Used when the dialog closes with neither ApplyData nor AbortOperation set.
        Dim MatchTolerance As Double = 0.001
        Dim PW As New windowVertexZipping
        PW.PopulateList(NonmanifoldVertices, TargetProx, Vertices)
        PW.ShowDialog()
        ' Only AbortOperation cancels the routine; the other outcomes carry on with either the
        ' user's tolerance or the default.
        If PW.ApplyData Then
            MatchTolerance = PW.ToleranceValue
        ElseIf PW.AbortOperation Then
            Exit Sub
        End If
        For vlos = 0 To TargetProx.Count - 1
            ' Distance between the pair. For (1,0,0) and (1.0004,0,0) it is 0.0004, within the
            ' 0.001 default, so both move to (1.0002,0,0).
            Dim zt As Double = (Media3D.Point3D.Subtract(Vertices(NonmanifoldVertices(vlos)).Location, Vertices(TargetProx(vlos)).Location)).Length
            If zt <= MatchTolerance Then
                ' This uses the same rounded-midpoint rule as CollapseTinyEdges, so both vertices
                ' end up with identical coordinates.
                Dim ddata As New Media3D.Point3D((Vertices(NonmanifoldVertices(vlos)).Location.X + Vertices(TargetProx(vlos)).Location.X) / 2, (Vertices(NonmanifoldVertices(vlos)).Location.Y + Vertices(TargetProx(vlos)).Location.Y) / 2, (Vertices(NonmanifoldVertices(vlos)).Location.Z + Vertices(TargetProx(vlos)).Location.Z) / 2)
                ddata.X = Math.Round(ddata.X, 6)
                ddata.Y = Math.Round(ddata.Y, 6)
                ddata.Z = Math.Round(ddata.Z, 6)
                Vertices(NonmanifoldVertices(vlos)).Location = ddata
                Vertices(TargetProx(vlos)).Location = ddata
            End If
        Next vlos
        ' The reload runs whenever any pair was formed, even if no pair fell within the tolerance.
        If TargetProx.Count > 0 Then
            'reload the original STL data to eliminate vertex mismatches and render an update geometry.
            Dim OrigVCount As Integer = Vertices.Length
            StatusUpdate(LANG.Translate("Reloading Data"), True)
            ReloadThroughSTL(True)
            ' The reported count is simply the drop in vertex count across the reload.
            StatusUpdate(LANG.Translate("Collapsed", " ") & (OrigVCount - Vertices.Length).ToString & " " & LANG.Translate("Vertices"), True)
        Else
            StatusUpdate(LANG.Translate("No Vertices Collapsed"), True)
        End If

    End Sub
#Region "Landmark Extraction - CFD Routines"
    ''' <summary>
    ''' Rebuilds every body from its own triangles. Each body is converted by ToSTL, the results are
    ''' concatenated in body order into STL, and the data is then re-imported from that STL. Derived
    ''' body data is recalculated afterwards, and the current body selection is reapplied.
    ''' </summary>
    Private Sub ReloadThroughSTL(Optional ByVal UseRounding As Boolean = True)
        'resaves the geometry as STL and reloads it without discarding any unused data.
        Dim STLpoints As New List(Of STLData())

        For b As Integer = 0 To Bodies.Length - 1
            STLpoints.Add(ToSTL(b))
        Next b
        Dim RetList As List(Of STLData) = New List(Of STLData)
        For p As Integer = 0 To STLpoints.Count - 1
            For s As Integer = 0 To STLpoints(p).Length - 1
                RetList.Add(STLpoints(p)(s))
            Next s
        Next p
        ' With no triangles, ReDim to -1 leaves STL as an empty array.
        ReDim STL(RetList.Count - 1)
        RetList.CopyTo(STL)
        ' UseRounding is passed through to STLtoOBJ.
        Dim objOut As ArrayList = STLtoOBJ(UseRounding)
        FindOBJBodies(objOut)
        ' The rebuilt bodies are treated as unconsolidated, matching the state that DeConsolidate
        ' leaves.
        _FacetsConsolidated = False
        InitLoadedData()
        RunImportAnalysisWizard(Me, Nothing)
        ' Normals and areas are computed before the loop below, which reads per-body surface
        ' areas.
        CalculateNormalsAndAreas(-1)
        'Need to update the Edge lengths, Areas and Sizes, Vertex values
        For b As Integer = 0 To Bodies.Length - 1
            With Bodies(b)
                ' Edge, vertex and area totals are refreshed per body from the rebuilt data.
                .NumEdges = NumberOfEdgesInBody(b)
                .NumVertices = NumberOfVerticesInBody(b)
                .SurfaceArea = BodySurfaceArea(b)
            End With
        Next b
        UpdateFeatureVertices()
        BodySelected(_SelBody)
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Splits every feature into one feature per triangle. Consecutive triples of its edge list
    ''' become separate features, so a feature with 6 edges becomes two features holding edges 0-2
    ''' and 3-5. Each feature's edge count must be a multiple of 3. Afterwards every feature is
    ''' enabled and has no holes, including features that were disabled before.
    ''' </summary>
    Private Sub DeConsolidate()
        'this separates any Merged Faces into their individual components. Done before saving if a clean set of planar faces is required.
        If Bodies Is Nothing OrElse Bodies.Length = 0 OrElse Bodies(0).Feature Is Nothing OrElse Bodies(0).Feature.Length = 0 Then Exit Sub
        For b As Integer = 0 To Bodies.Length - 1
            ' A body without features keeps its existing feature array.
            If Bodies(b).Feature Is Nothing OrElse Bodies(b).Feature.Length = 0 Then Continue For
            Dim NoConsolidateFeats As New List(Of FeatureGeom)
            For Feat As Integer = 0 To Bodies(b).Feature.Length - 1
                ' Each split triangle copies its other properties from this feature through the
                ' FeatureGeom copy constructor, before the body's feature array is replaced.
                Dim ThisFeature As New FeatureGeom(Bodies(b).Feature(Feat))
                For e As Integer = 0 To ThisFeature.Edge.Length - 1 Step 3
                    Dim IndivFace As New FeatureGeom(ThisFeature)
                    IndivFace.Edge = New Integer() {ThisFeature.Edge(e), ThisFeature.Edge(e + 1), ThisFeature.Edge(e + 2)}
                    IndivFace.EdgeFlip = New Boolean() {ThisFeature.EdgeFlip(e), ThisFeature.EdgeFlip(e + 1), ThisFeature.EdgeFlip(e + 2)}
                    IndivFace.EdgeUse = New Boolean() {ThisFeature.EdgeUse(e), ThisFeature.EdgeUse(e + 1), ThisFeature.EdgeUse(e + 2)}
                    ' The hole data belonged to the merged outline, so it is cleared on each
                    ' single triangle.
                    IndivFace.FeatureHasVoids = False
                    IndivFace.Holes = Nothing
                    IndivFace.IsHoleEdge = Nothing
                    IndivFace.UseFeature = True
                    NoConsolidateFeats.Add(IndivFace)
                Next e
            Next Feat
            ' The body's feature array is replaced by the split triangles, so feature indices held
            ' elsewhere no longer point to the same features.
            ReDim Bodies(b).Feature(NoConsolidateFeats.Count - 1)
            NoConsolidateFeats.CopyTo(Bodies(b).Feature)
        Next b
        UpdateFeatureVertices()
        _FacetsConsolidated = False
    End Sub
#End Region
    'Tool handling
    Private Sub TextTranslator() Handles TxtTranslator.Click
        Dim tw As New windowText
        Dim Txt As String
        ' Qout is a double quote, then " & chr(34) & ", then another double quote. Substituted for
        ' each quote, it makes the text "hi" come out as " & chr(34) & "hi" & chr(34) & ", which
        ' reads back as quoted text inside the generated literal.
        Dim Qout As String = Chr(34) & " & chr(34) & " & Chr(34)
        tw.ShowDialog()
        If tw.OkClicked Then
            Txt = tw.TextField.Text
            If MsgBox(LANG.Translate("Save to file", "?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim diaFileOut As New Microsoft.Win32.SaveFileDialog
                diaFileOut.Filter = "Text Files(*.txt)|*.txt|All Files(*.*)|*.*"
                diaFileOut.FilterIndex = 1
                diaFileOut.OverwritePrompt = True
                If diaFileOut.ShowDialog = True Then
                    Dim AsArray As Boolean
                    If MsgBox(LANG.Translate("Write as array", "?"), MsgBoxStyle.YesNo, LANG.Translate("Export Format")) = MsgBoxResult.Yes Then AsArray = True Else AsArray = False
                    Dim SW As New IO.StreamWriter(diaFileOut.FileName)
                    Txt = Txt.Replace(Chr(34), Qout)
                    ' Splitting on carriage returns gives one output line per typed line, with any
                    ' leftover line feeds stripped below.
                    Dim Tlist() As String = Txt.Split(Chr(13))
                    SW.WriteLine("'### AUTOMATICALLY GENERATED STRING REPRESENATION OF DIRECTLY ENTERED CHARACTERS ###")
                    If AsArray Then SW.WriteLine("Dim xs as New ArrayList()") Else SW.WriteLine("Dim xs as String =" & Chr(34) & Chr(34))
                    For l As Integer = 0 To Tlist.Length - 1
                        Tlist(l) = Tlist(l).Replace(Chr(13) & Chr(10), "")
                        Tlist(l) = Tlist(l).Replace(Chr(10), "")
                        If AsArray Then
                            ' Each generated line ends with a comment L followed by its zero-based
                            ' line number.
                            SW.WriteLine(vbTab & " xs.add(" & Chr(34) & Tlist(l) & Chr(34) & ") ' L" & l.ToString)
                        Else
                            ' In concatenation form each line is followed by vbCrLf, so the
                            ' rebuilt string ends with a line break after every line, including
                            ' the last.
                            SW.WriteLine(vbTab & " xs &= " & Chr(34) & Tlist(l) & Chr(34) & " & vbCrLf ' L" & l.ToString)
                        End If
                    Next l
                    SW.WriteLine("'####################################################################################")
                    SW.Close()
                End If
            Else
                Dim TOut As String = ""
                ' Without a file, the same quote substitution and line splitting are applied, but
                ' only the concatenation form is produced.
                Txt = Txt.Replace(Chr(34), Qout)
                Dim Tlist() As String = Txt.Split(Chr(13))
                TOut &= "'### AUTOMATICALLY GENERATED STRING REPRESENATION OF DIRECTLY ENTERED CHARACTERS ###" & vbCrLf
                TOut &= "Dim xs as String =" & Chr(34) & Chr(34) & vbCrLf
                For l As Integer = 0 To Tlist.Length - 1
                    Tlist(l) = Tlist(l).Replace(Chr(13) & Chr(10), "")
                    Tlist(l) = Tlist(l).Replace(Chr(10), "")
                    TOut &= vbTab & " xs &= " & Chr(34) & Tlist(l) & Chr(34) & " & vbCrLf ' L" & l.ToString & vbCrLf
                Next l
                TOut &= "'####################################################################################" & vbCrLf
                StatusUpdate(TOut, True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes an HTML page holding the applet, then an OBJ copy of the mesh into the folder of that
    ''' page. The OBJ takes the file name from the last segment of the URL entered by the user.
    ''' </summary>
    Private Sub WriteJavaApplet()
        'This writes out an html file with an applet, then goes and writes an OBJ file in the same folder
        If Bodies Is Nothing OrElse Bodies(0).Feature Is Nothing OrElse Bodies(0).Feature.Length < 3 Then MsgBox(LANG.Translate("Please load a geometry first")) : Exit Sub
        Dim FileLoc As String
        Dim diaFileOut As New Microsoft.Win32.SaveFileDialog
        Dim Url As String = ""
        'save the html code 
        diaFileOut.Filter = "Html Files(*.html)|*.html|All Files(*.*)|*.*"
        diaFileOut.OverwritePrompt = True
        If diaFileOut.ShowDialog = True Then
            ' A cancelled save dialog, or an empty or cancelled input box, leaves Url empty, and
            ' nothing is written.
            Url = InputBox("Location/Name where mesh file will be located (eg. http://www.someplace.com/files/mesh.obj):", "Define Location of Geometry file")
        End If
        If Not Url = "" Then
            Dim i As Integer
            Dim lastslash As Integer
            'Determine the file directory to save ObJ in
            For i = 1 To diaFileOut.FileName.Length - 1
                ' Mid is 1-based, and lastslash ends at the position of the last backslash in the
                ' path.
                If Mid(diaFileOut.FileName, i, 1) = "\" Then lastslash = i
            Next i
            ' The folder keeps its trailing backslash, so a page saved as C:\web\page.html gives
            ' C:\web\.
            Dim LocalFolder As String = Mid(diaFileOut.FileName, 1, lastslash)
            'Determine the remote folder and location to include in 'URL' for consistency with html
            For i = 1 To Url.Length - 1
                If Mid(Url, i, 1) = "/" Then lastslash = i
            Next i
            ' The text after the last slash of the URL is used as the file name, so a URL ending
            ' in /files/mesh.obj produces mesh.obj.
            Dim RemoteFile As String = Mid(Url, lastslash + 1)

            FileLoc = diaFileOut.FileName
            Dim SW As New IO.StreamWriter(FileLoc)
            ' The applet class is named Main, and the colours for the left and right eye come from
            ' the configured 3D view colours, with an eye offset of 0.03.
            SW.Write(AppletJavaHtml("Main", Url, True, CFG.LH3DViewColor, CFG.RH3DViewColor, 0.03))
            SW.Close()
            ' The OBJ is saved next to the HTML page under the name the page will request, so that
            ' both can be uploaded together.
            SaveOBJ(LocalFolder & RemoteFile, True, Nothing)
            'Open the File Location 
            If MsgBox(LANG.Translate("Files have been created. Remember to upload the OBJ file to", " ") & Url & vbCrLf & LANG.Translate("Open File Location", "?"), MsgBoxStyle.YesNo, LANG.Translate("Java Applet Files generated")) = MsgBoxResult.Yes Then
                System.Diagnostics.Process.Start("explorer.exe", LocalFolder)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds a complete HTML page containing an APPLET tag for AppletName.class in AppletName.jar,
    ''' with a url parameter set to MeshLoc. The full Java source of that applet is listed in a pre
    ''' block. The Java code loads the OBJ and draws each named shape twice, as half-transparent
    ''' copies in the two eye colours, shifted in opposite directions by eyeOffset.
    ''' </summary>
    Private Function AppletJavaHtml(ByVal AppletName As String, ByVal MeshLoc As String, ByVal StereoView As Boolean, ByVal LeftCol As Windows.Media.Color, ByVal RightCol As Windows.Media.Color, ByVal EyeOffset As Single) As String
        'The LeftCol/ RightCol is the color associated with the Left/Right Eye and offset describes the fraction of the width the eyes are offset
        Dim HTMLout As String = ""
        HTMLout &= "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">" & vbCrLf
        HTMLout &= "<HTML>" & vbCrLf
        HTMLout &= "<HEAD>" & vbCrLf
        HTMLout &= " <META HTTP-EQUIV=""CONTENT-TYPE"" CONTENT=""text/html; charset=windows-1252"">" & vbCrLf
        HTMLout &= " <TITLE></TITLE>" & vbCrLf
        HTMLout &= "</HEAD>" & vbCrLf
        HTMLout &= "<BODY>" & vbCrLf
        HTMLout &= vbCrLf
        HTMLout &= "<!-- Insert Page Content Here and modify the applet location to run in a frame if desired -->"
        HTMLout &= vbCrLf
        HTMLout &= "<APPLET  CODE = """ & AppletName & ".class"" CODEBASE = ""."" ARCHIVE = """ & AppletName & ".jar"" WIDTH = 600 HEIGHT = 600 ALIGN = middle >" & vbCrLf
        HTMLout &= "<blockquote>" & vbCrLf
        HTMLout &= "<hr>" & vbCrLf
        HTMLout &= "This applet requires the Java 3D runtime and the java plug-in. You can download the Java Runtime from <a href=""http://java.sun.com/javase/downloads/index.jsp"">http://java.sun.com/javase/downloads/index.jsp</a>. The Java3D Extension is availble from <a href=""https://java3d.dev.java.net/binary-builds.html""> https://java3d.dev.java.net/binary-builds.html</a>" & vbCrLf
        HTMLout &= "<hr></blockquote>" & vbCrLf
        HTMLout &= vbCrLf
        ' The applet reads this url parameter in init and uses it in place of the URLString
        ' default written below.
        HTMLout &= "<PARAM NAME=""url"" VALUE=""" & MeshLoc & """>" & vbCrLf
        HTMLout &= vbCrLf
        HTMLout &= vbCrLf
        HTMLout &= "</APPLET>" & vbCrLf
        HTMLout &= "<span id=""code"">" & vbCrLf
        HTMLout &= "<pre>" & vbCrLf
        'sample applet code
        HTMLout &= "import java.applet.Applet;" & vbCrLf
        HTMLout &= "import java.awt.FlowLayout;" & vbCrLf
        HTMLout &= "import java.awt.event.*;" & vbCrLf
        HTMLout &= "import java.awt.GraphicsConfiguration;" & vbCrLf
        HTMLout &= "import com.sun.j3d.utils.applet.MainFrame;" & vbCrLf
        HTMLout &= "import com.sun.j3d.utils.universe.*;" & vbCrLf
        HTMLout &= "import javax.media.j3d.*;" & vbCrLf
        HTMLout &= "import javax.vecmath.*;" & vbCrLf
        HTMLout &= "import javax.swing.*;" & vbCrLf
        HTMLout &= "import com.sun.j3d.utils.behaviors.mouse.*;" & vbCrLf
        HTMLout &= "import com.sun.j3d.utils.behaviors.keyboard.KeyNavigatorBehavior;" & vbCrLf
        HTMLout &= "import com.sun.j3d.loaders.objectfile.ObjectFile;" & vbCrLf
        HTMLout &= "import com.sun.j3d.loaders.Scene;" & vbCrLf
        HTMLout &= "import java.net.URL;" & vbCrLf
        HTMLout &= "import java.util.Hashtable;" & vbCrLf
        HTMLout &= "import java.util.Enumeration;" & vbCrLf
        HTMLout &= "public class " & AppletName & " extends Applet {" & vbCrLf
        HTMLout &= "    " & vbCrLf
        HTMLout &= "    protected Canvas3D c1 = new Canvas3D(SimpleUniverse.getPreferredConfiguration());" & vbCrLf
        HTMLout &= "   // private Canvas3D c2 = new Canvas3D(SimpleUniverse.getPreferredConfiguration());" & vbCrLf
        HTMLout &= "    private static MainFrame mf;" & vbCrLf
        HTMLout &= "    protected SimpleUniverse u = null;" & vbCrLf
        HTMLout &= "    protected BranchGroup scene = null;" & vbCrLf
        HTMLout &= "    protected String URLString = """ & MeshLoc & """;" & vbCrLf
        ' CStr of the Single followed by F forms a Java float literal, so 0.03 becomes 0.03F.
        HTMLout &= "    protected float eyeOffset =" & CStr(EyeOffset) & "F;" & vbCrLf
        HTMLout &= "    protected static int size=600;" & vbCrLf
        HTMLout &= "    public void init() {" & vbCrLf
        HTMLout &= "        setLayout(new FlowLayout());" & vbCrLf
        HTMLout &= "        GraphicsConfiguration config =" & vbCrLf
        HTMLout &= "           SimpleUniverse.getPreferredConfiguration();" & vbCrLf
        HTMLout &= "        String v = getParameter(""url"");   " & vbCrLf
        HTMLout &= "        if (v != null) { URLString = v; }" & vbCrLf
        HTMLout &= "        c1.setSize(size, size);" & vbCrLf
        HTMLout &= "        add(c1);" & vbCrLf
        HTMLout &= "        scene = createSceneGraph(0);" & vbCrLf
        HTMLout &= "        u = new SimpleUniverse(c1);" & vbCrLf
        HTMLout &= "        // This will move the ViewPlatform back a bit so the" & vbCrLf
        HTMLout &= "        // objects in the scene can be viewed." & vbCrLf
        HTMLout &= "        //u.getViewingPlatform().setNominalViewingTransform();" & vbCrLf
        HTMLout &= "        u.addBranchGraph(scene);" & vbCrLf
        HTMLout &= vbCrLf
        HTMLout &= "    }" & vbCrLf
        HTMLout &= "    public BranchGroup createSceneGraph(int i) {" & vbCrLf
        HTMLout &= "        System.out.println(""Creating scene for: ""+URLString);" & vbCrLf
        HTMLout &= "        // Create the root of the branch graph" & vbCrLf
        HTMLout &= "        BranchGroup objRoot = new BranchGroup();" & vbCrLf
        HTMLout &= "        try{" & vbCrLf
        HTMLout &= "         Transform3D myTransform3D = new Transform3D();" & vbCrLf
        ' The whole scene is moved down and back from the viewer so that the loaded model is
        ' visible.
        HTMLout &= "         myTransform3D.setTranslation(new Vector3f(+0.0f,-0.15f,-3.6f));" & vbCrLf
        HTMLout &= "         TransformGroup objTrans = new TransformGroup(myTransform3D);" & vbCrLf
        HTMLout &= "            objTrans.setCapability(TransformGroup.ALLOW_TRANSFORM_WRITE);" & vbCrLf
        HTMLout &= "            Transform3D t = new Transform3D();" & vbCrLf
        HTMLout &= "         TransformGroup tg = new TransformGroup(t);" & vbCrLf
        HTMLout &= "         tg.setCapability(TransformGroup.ALLOW_TRANSFORM_READ);" & vbCrLf
        HTMLout &= "         tg.setCapability(TransformGroup.ALLOW_TRANSFORM_WRITE);" & vbCrLf
        HTMLout &= "         objTrans.addChild(tg);" & vbCrLf
        HTMLout &= "            URL url = new URL(URLString) ;" & vbCrLf
        HTMLout &= "            ObjectFile f = new ObjectFile();" & vbCrLf
        HTMLout &= "            f.setFlags(ObjectFile.RESIZE | ObjectFile.TRIANGULATE | ObjectFile.STRIPIFY);" & vbCrLf
        HTMLout &= "            System.out.println( ""About to load"" );" & vbCrLf
        HTMLout &= "            " & vbCrLf
        HTMLout &= "            Scene s = f.load(url);" & vbCrLf
        HTMLout &= "            Transform3D myTrans = new Transform3D();" & vbCrLf
        ' The first copy is shifted by (+eyeOffset, -eyeOffset) and the second by the opposite
        ' amount, which separates the two coloured images.
        HTMLout &= "            myTrans.setTranslation(new Vector3f(eyeOffset, -eyeOffset, 0F));" & vbCrLf
        HTMLout &= "            TransformGroup mytg = new TransformGroup(myTrans);" & vbCrLf
        HTMLout &= "            //mytg.addChild(s.getSceneGroup());" & vbCrLf
        HTMLout &= "            tg.addChild(mytg);" & vbCrLf
        HTMLout &= "            Transform3D myTrans2 = new Transform3D();" & vbCrLf
        HTMLout &= "            myTrans2.setTranslation(new Vector3f(-eyeOffset, +eyeOffset, 0F));" & vbCrLf
        HTMLout &= "            TransformGroup mytg2 = new TransformGroup(myTrans2);" & vbCrLf
        HTMLout &= "            //mytg2.addChild(s.getSceneGroup());" & vbCrLf
        HTMLout &= "            Hashtable table = s.getNamedObjects(); " & vbCrLf
        HTMLout &= "            for (Enumeration e = table.keys() ; e.hasMoreElements() ;) {" & vbCrLf
        HTMLout &= "            Object key = e.nextElement();" & vbCrLf
        HTMLout &= "            System.out.println(key);" & vbCrLf
        HTMLout &= "            Object obj = table.get(key);" & vbCrLf
        HTMLout &= "            System.out.println(obj.getClass().getName());" & vbCrLf
        HTMLout &= "            Shape3D shape  = (Shape3D)obj;" & vbCrLf
        HTMLout &= "            //shape.setCapability(Shape3D.ALLOW_APPEARANCE_WRITE);" & vbCrLf
        HTMLout &= "            Appearance ap = new Appearance();" & vbCrLf
        HTMLout &= "            Color3f black = new Color3f(0.0f, 0.0f, 0.0f);" & vbCrLf
        ' Each colour channel is scaled from 0-255 to 0-1, rounded, and then formatted with one
        ' decimal, so R = 200 gives 0.784 and is written as 0.8. The Java variable red takes
        ' RightCol and green takes LeftCol.
        HTMLout &= "            Color3f red = new Color3f(" & Format(Math.Round(RightCol.R / 255, 3), "0.0") & "f, " & Format(Math.Round(RightCol.G / 255, 3), "0.0") & "f, " & Format(Math.Round(RightCol.B / 255, 3), "0.0") & "f);" & vbCrLf
        HTMLout &= "            Color3f green = new Color3f(" & Format(Math.Round(LeftCol.R / 255, 3), "0.0") & "f, " & Format(Math.Round(LeftCol.G / 255, 3), "0.0") & "f, " & Format(Math.Round(LeftCol.B / 255, 3), "0.0") & "f);" & vbCrLf
        ' Appearance ap uses the left-eye colour and is applied to shapes under mytg. Appearance
        ' ap2 uses the right-eye colour and is applied to shapes under mytg2.
        HTMLout &= "            ap.setMaterial(new Material(green,black, green, black, 1.0f));" & vbCrLf
        HTMLout &= "            Appearance ap2 = new Appearance();" & vbCrLf
        HTMLout &= "            ap2.setMaterial(new Material(red, black, red, black, 1.0f));" & vbCrLf
        ' Both appearances share one blended transparency of 0.5, so where the two images overlap
        ' their colours mix.
        HTMLout &= "            float transparencyValue = 0.5f;" & vbCrLf
        HTMLout &= "            TransparencyAttributes t_attr =" & vbCrLf
        HTMLout &= "                new TransparencyAttributes(" & vbCrLf
        HTMLout &= "                TransparencyAttributes.BLENDED," & vbCrLf
        HTMLout &= "                transparencyValue," & vbCrLf
        HTMLout &= "                TransparencyAttributes.BLEND_SRC_ALPHA," & vbCrLf
        HTMLout &= "                TransparencyAttributes.BLEND_ONE);" & vbCrLf
        HTMLout &= "            ap2.setTransparencyAttributes( t_attr );" & vbCrLf
        HTMLout &= "            ap2.setRenderingAttributes( new RenderingAttributes() );" & vbCrLf
        HTMLout &= "            ap.setTransparencyAttributes( t_attr );" & vbCrLf
        HTMLout &= "            ap.setRenderingAttributes( new RenderingAttributes() );" & vbCrLf
        HTMLout &= "            // bg.addChild(ap);" & vbCrLf
        HTMLout &= "            shape.setAppearance(ap);" & vbCrLf
        HTMLout &= "            mytg2.addChild(new Shape3D(shape.getGeometry(),ap2));" & vbCrLf
        HTMLout &= "            mytg.addChild(new Shape3D(shape.getGeometry(),ap));" & vbCrLf
        HTMLout &= "        }" & vbCrLf
        ' mytg2 is attached to tg only after every shape has been added to it, whereas mytg was
        ' attached earlier.
        HTMLout &= "        tg.addChild(mytg2);" & vbCrLf
        HTMLout &= "        System.out.println( ""Finished Loading"" );" & vbCrLf
        HTMLout &= "        BoundingSphere bounds =" & vbCrLf
        HTMLout &= "         new BoundingSphere(new Point3d(0.0,0.0,0.0), 100.0);" & vbCrLf
        HTMLout &= "        Color3f light1Color = new Color3f(.9f, 0.9f, 0.9f);" & vbCrLf
        HTMLout &= "        Vector3f light1Direction  = new Vector3f(4.0f, -7.0f, -12.0f);" & vbCrLf
        HTMLout &= "        DirectionalLight light1" & vbCrLf
        HTMLout &= "        = new DirectionalLight(light1Color, light1Direction);" & vbCrLf
        HTMLout &= "        light1.setInfluencingBounds(bounds);" & vbCrLf
        HTMLout &= "        objTrans.addChild(light1);" & vbCrLf
        HTMLout &= "             // Set up the ambient light" & vbCrLf
        HTMLout &= "        Color3f ambientColor = new Color3f(1.0f, .4f, 0.3f);" & vbCrLf
        HTMLout &= "        AmbientLight ambientLightNode = new AmbientLight(ambientColor);" & vbCrLf
        HTMLout &= "        ambientLightNode.setInfluencingBounds(bounds);" & vbCrLf
        HTMLout &= "        objTrans.addChild(ambientLightNode);" & vbCrLf
        HTMLout &= "        " & vbCrLf
        HTMLout &= "        " & vbCrLf
        HTMLout &= "        MouseRotate behavior = new MouseRotate();" & vbCrLf
        ' Mouse rotation, mouse translation and keyboard navigation all drive tg, so both copies
        ' move together.
        HTMLout &= "     behavior.setTransformGroup(tg);" & vbCrLf
        HTMLout &= "     objTrans.addChild(behavior);" & vbCrLf
        HTMLout &= "       // Create the translate behavior node" & vbCrLf
        HTMLout &= "     MouseTranslate behavior3 = new MouseTranslate();" & vbCrLf
        HTMLout &= "     behavior3.setTransformGroup(tg);" & vbCrLf
        HTMLout &= "     objTrans.addChild(behavior3);" & vbCrLf
        HTMLout &= "     behavior3.setSchedulingBounds(bounds);" & vbCrLf
        HTMLout &= "     " & vbCrLf
        HTMLout &= "     KeyNavigatorBehavior keyNavBeh = new KeyNavigatorBehavior(tg);" & vbCrLf
        HTMLout &= "  keyNavBeh.setSchedulingBounds(new BoundingSphere(" & vbCrLf
        HTMLout &= "   new Point3d(),1000.0));" & vbCrLf
        HTMLout &= "  objTrans.addChild(keyNavBeh);" & vbCrLf
        HTMLout &= "  " & vbCrLf
        HTMLout &= "     behavior.setSchedulingBounds(bounds);" & vbCrLf
        HTMLout &= "        objRoot.addChild(objTrans);" & vbCrLf
        ' Any failure while loading is printed, and the possibly empty root group is still
        ' returned.
        HTMLout &= "        } catch(Throwable t){System.out.println(""Error: ""+t);}" & vbCrLf
        HTMLout &= "        return objRoot;" & vbCrLf
        HTMLout &= "    }     " & vbCrLf
        HTMLout &= "    public " & AppletName & "() {" & vbCrLf
        HTMLout &= "    }" & vbCrLf
        HTMLout &= "    public void destroy() {" & vbCrLf
        HTMLout &= "        u.removeAllLocales();" & vbCrLf
        HTMLout &= "    }" & vbCrLf
        HTMLout &= " " & vbCrLf
        HTMLout &= "    public static void main(String[] args) {" & vbCrLf
        HTMLout &= "       " & vbCrLf
        ' Run as a program, the first argument replaces the mesh URL and the applet opens in a 600
        ' by 600 MainFrame.
        HTMLout &= "        " & AppletName & " s = new " & AppletName & "();" & vbCrLf
        HTMLout &= "        if (args.length > 0) {" & vbCrLf
        HTMLout &= "            s.URLString = args[0];" & vbCrLf
        HTMLout &= "        }" & vbCrLf
        HTMLout &= "        mf = new MainFrame(s, size, size);" & vbCrLf
        HTMLout &= "    }" & vbCrLf
        HTMLout &= "}" & vbCrLf
        HTMLout &= vbCrLf
        HTMLout &= "</pre>" & vbCrLf
        HTMLout &= "</span>" & vbCrLf
        HTMLout &= vbCrLf
        HTMLout &= "</BODY>" & vbCrLf
        HTMLout &= "</HTML>" & vbCrLf
        ' Assigning to the function name sets the return value.
        AppletJavaHtml = HTMLout
    End Function
End Class

' Handles the toolbar actions of the main window for surface meshes: making facet normals
' consistent inside each body, opening the inflation tool window, and writing a text report of
' mesh statistics. The normal check walks each body outward from feature 0 across shared edges. It
' rewrites each neighbour's Edge and EdgeFlip arrays so that neighbours agree, then recomputes the
' normals and counts the ones that changed. All three actions read and change the shared Bodies,
' Edges and Vertices arrays, and they refuse to run unless a surface mesh is loaded.
' AppErrs.FnName and FnPt are updated as the code runs, so an error report records how far
' execution got.
Imports System.Windows.Input
Imports System.Windows.Media.Media3D

Partial Public Class f
    Inherits System.Windows.Window


#Region " Interface Items "


    ''' <summary>
    ''' Makes facet orientation consistent inside each body by breadth-first propagation. Feature 0
    ''' keeps its orientation and every feature reached from it through two-feature edges is aligned
    ''' to it. The reported count is TriCounter, the number of features whose rounded normal differs
    ''' before and after the walk.
    ''' </summary>
    Private Sub CheckNormals() Handles BtnCheckNormals.Click
        AppErrs.UserSteps.Add("tlbCheckNormsClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainCheckNormals"
        Dim sw As New Stopwatch
        sw.Start()
        ' A failed licence check returns without any message, unlike the two checks below it.
        If Not _DesignLicenseOK Then Return

        If Not _SurfaceMeshLoaded Then
            MsgBox(LANG.Translate("This function requires a file to be loaded"))
            Return
        End If

        If _FacetsConsolidated Then
            MsgBox(LANG.Translate("Cannot operate on consolidated facets. Exiting"))
            Return
        End If

        ' The wait cursor is cleared on both exits: in the Catch block and after the Try.
        Me.Cursor = Cursors.Wait
        StatusUpdate("", False)

        ' TriCounter is declared outside the body loop, so it sums the changed normals over all
        ' bodies. NeighEdge and x receive the slot positions returned by TryGetValue.
        Dim x As Integer, FaceCount As Integer, NeighEdge As Integer
        Dim EdgeCount As Integer, TriCounter As Integer

        AppErrs.FnPt = 1
        Try
            ' This counts each rewrite done by DefineEdgeParameters, but the status message
            ' reports TriCounter instead.
            Dim TotalFacetFlipCount As Integer = 0 'Counter for how many normals have been flipped
            Dim cntCounter As Integer

            ' This function begins with the first facet and grabs it's edges.  All the other edges are then inspected for neighbours with associated
            'triangles already checked.  If all the edges for an adjacent facet are reversed from the current facet then that is checked. Once the first
            'face has been evaluated all the other edges are then evaluated for neighbours that need to be checked.

            'First step is to correct for the direction of the perimeter facets to ensure that they represent an outside boundary.

            Dim IterationCount As Integer = 0
            ' Both calls run before any body is walked, because the walk below reads
            ' Edges(...).AssocFeats for every edge index it meets.
            PerformLastEdgeCorrections()

            AssociateEdges()

            AppErrs.FnPt = 2
            For body As Integer = 0 To Bodies.Length - 1
                Dim geom As BodyGeom = Bodies(body)
                Dim TotalFacetCount As Integer = geom.Feature.Length
                ' A body with zero or one feature has no neighbour pair to compare, so it is
                ' skipped.
                If Not TotalFacetCount >= 2 Then Continue For

                AppErrs.FnPt = 3
                'First step is to store the feature normals in a temporary array
                Dim FeatNormal(geom.Feature.Length - 1) As Vector3D
                For featcount As Integer = 0 To geom.Feature.Length - 1
                    FeatNormal(featcount) = New Vector3D(Math.Round(geom.Feature(featcount).Normal.X, 3), Math.Round(geom.Feature(featcount).Normal.Y, 3), Math.Round(geom.Feature(featcount).Normal.Z, 3))
                Next

                AppErrs.FnPt = 4
                'Next step is to create a dictionary point to the respective features
                Dim edgeDict As New Dictionary(Of Tuple(Of Integer, Integer), Integer)
                For faceCount = 0 To geom.Feature.Length - 1
                    For edgeCount = 0 To geom.Feature(faceCount).Edge.Length - 1
                        Dim tuple As New Tuple(Of Integer, Integer)(faceCount, geom.Feature(faceCount).Edge(edgeCount))
                        If edgeDict.ContainsKey(tuple) Then Continue For
                        edgeDict.Add(tuple, edgeCount)
                    Next
                Next

                AppErrs.FnPt = 5
                'Now with the dictionary we evaluate with pairs the necessity to reverse the Normal
                Dim CurrentCheck As New List(Of Integer)
                Dim AllChecked As New List(Of Integer)
                Dim AllStoppers = False
                Dim FeatureIncluded(geom.Feature.Length - 1) As Boolean

                FeatureIncluded(0) = True 'Feature 0 is first for evaluation and it must be flagged
                'Preset the Currentcheck with the first feature defined, but not start the loop until we've tried all the edges
                AppErrs.FnPt = 6
                ' The first frontier is every edge of feature 0, the reference feature.
                For cntCounter = 0 To geom.Feature(0).Edge.Length - 1
                    CurrentCheck.Add(geom.Feature(0).Edge(cntCounter))
                Next

                AppErrs.FnPt = 7
                ' Each pass handles the whole frontier and gathers the next one in CheckNext. The
                ' loop ends after a pass that gathers no new edges.
                Do
                    AllStoppers = False
                    Dim CheckNext As New List(Of Integer)

                    For cntCounter = 0 To currentCheck.Count - 1
                        'currentCheck contains until the end of the loop individual edges to evaluate
                        'We are only interested in groups of 2 or three - so if there is only 1 or -1 then continue
                        Dim Assoc() As Integer = Edges(currentCheck(cntCounter)).AssocFeats.ToArray
                        If Assoc Is Nothing Then Assoc = New Integer() {-1, -1} 'This one was already added so ignore
                        If Assoc.Length < 2 OrElse Assoc.Contains(-1) Then Continue For
                        'Now we have both Feats - if one is checked - do the edges need to be flipped?  Copy logic from the old code
                        If FeatureIncluded(Assoc(0)) AndAlso Not FeatureIncluded(Assoc(1)) Then
                            'Neighbour flip from current
                            'Use the edgeDict tuples to see which feature/edge number is assigned to an edge and then see if the remaining edges are equally flipped
                            If edgeDict.TryGetValue(New Tuple(Of Integer, Integer)(Assoc(0), currentCheck(cntCounter)), NeighEdge) Then
                                ' CurrentFlip is the direction flag that the settled feature uses
                                ' on this shared edge.
                                Dim CurrentFlip As Boolean = geom.Feature(Assoc(0)).EdgeFlip(NeighEdge)
                                If edgeDict.TryGetValue(New Tuple(Of Integer, Integer)(Assoc(1), currentCheck(cntCounter)), x) Then
                                    ' Consistent neighbours traverse a shared edge in opposite
                                    ' directions, so equal flags mean the neighbour must be
                                    ' reversed. For example, settled True and neighbour True gives
                                    ' a flip, while settled True and neighbour False leaves the
                                    ' neighbour unchanged.
                                    Dim ChangeDirection As Boolean = geom.Feature(Assoc(1)).EdgeFlip(x) = CurrentFlip
                                    ' The neighbour is marked settled whether or not it is
                                    ' flipped, so that it becomes the reference for its own other
                                    ' edges.
                                    FeatureIncluded(Assoc(1)) = True

                                    If ChangeDirection Then
                                        ' The old keys are removed before the rewrite because the
                                        ' rewrite may move edges to different slots, and stale
                                        ' slot values would give wrong lookups later. Here and
                                        ' below, 0 To 2 assumes exactly three edges per feature.
                                        For i = 0 To 2
                                            edgeDict.Remove(New Tuple(Of Integer, Integer)(Assoc(1), geom.Feature(Assoc(1)).Edge(i)))
                                        Next

                                        ' DefineEdgeParameters receives the current edge list, the
                                        ' slot x of the shared edge and the flag it must now carry
                                        ' (Not CurrentFlip). It returns a new edge array and a new
                                        ' flag array, which are cloned into the feature.
                                        Dim ExchangeValue = DefineEdgeParameters(geom.Feature(Assoc(1)).Edge, x, Not CurrentFlip)
                                        geom.Feature(Assoc(1)).Edge = CType(ExchangeValue.Item1.Clone, Integer())
                                        geom.Feature(Assoc(1)).EdgeFlip = CType(ExchangeValue.Item2.Clone, Boolean())

                                        TotalFacetFlipCount += 1

                                        'update dictionary with new values
                                        For i = 0 To 2
                                            ' The feature is re-registered under its new slot
                                            ' positions, and a key that is already present is left
                                            ' alone.
                                            Dim key = New Tuple(Of Integer, Integer)(Assoc(1), geom.Feature(Assoc(1)).Edge(i))
                                            If edgeDict.ContainsKey(key) Then Continue For
                                            edgeDict.Add(key, i)
                                        Next

                                    End If

                                    'Add any other edges to the list to check
                                    For i = 0 To 2
                                        ' The newly settled feature's edges join the next frontier
                                        ' unless they are already queued or processed. The shared
                                        ' edge is in CurrentCheck, so it is excluded.
                                        Dim CN = geom.Feature(Assoc(1)).Edge(i)
                                        If Not currentCheck.Contains(CN) AndAlso Not AllChecked.Contains(CN) AndAlso Not CheckNext.Contains(cn) Then

                                            CheckNext.Add(cn)
                                        End If
                                    Next
                                End If

                            End If

                        ElseIf FeatureIncluded(Assoc(1)) AndAlso Not FeatureIncluded(Assoc(0)) Then

                            If edgeDict.TryGetValue(New Tuple(Of Integer, Integer)(Assoc(1), currentCheck(cntCounter)), NeighEdge) Then
                                Dim CurrentFlip As Boolean = geom.Feature(Assoc(1)).EdgeFlip(NeighEdge)
                                If edgeDict.TryGetValue(New Tuple(Of Integer, Integer)(Assoc(0), currentCheck(cntCounter)), x) Then
                                    Dim ChangeDirection As Boolean = geom.Feature(Assoc(0)).EdgeFlip(x) = CurrentFlip
                                    FeatureIncluded(Assoc(0)) = True

                                    If ChangeDirection Then
                                        For i = 0 To 2
                                            edgeDict.Remove(New Tuple(Of Integer, Integer)(Assoc(0), geom.Feature(Assoc(0)).Edge(i)))
                                        Next

                                        Dim ExchangeValue = DefineEdgeParameters(geom.Feature(Assoc(0)).Edge, x, Not CurrentFlip)
                                        geom.Feature(Assoc(0)).Edge = CType(ExchangeValue.Item1.Clone, Integer())
                                        geom.Feature(Assoc(0)).EdgeFlip = CType(ExchangeValue.Item2.Clone, Boolean())

                                        TotalFacetFlipCount += 1

                                        'update dictionary with new values
                                        For i = 0 To 2
                                            Dim key = New Tuple(Of Integer, Integer)(Assoc(0), geom.Feature(Assoc(0)).Edge(i))
                                            If edgeDict.ContainsKey(key) Then Continue For
                                            edgeDict.Add(key, i)
                                        Next

                                    End If

                                    'Add any other edges to the list to check
                                    For i As Integer = 0 To 2
                                        Dim CN = geom.Feature(Assoc(0)).Edge(i)
                                        If Not currentcheck.Contains(CN) AndAlso Not AllChecked.Contains(CN) AndAlso Not CheckNext.Contains(CN) Then

                                            CheckNext.Add(CN)
                                        End If
                                    Next
                                End If

                            End If
                        End If

                    Next

                    ' Features that cannot be reached from feature 0 through two-feature edges are
                    ' never settled and keep their orientation.
                    AllStoppers = CheckNext.Count > 0
                    'Finally, add the order and check for stoppers.

                    For i As Integer = 0 To CurrentCheck.Count - 1
                        AllChecked.Add(CurrentCheck(i))
                    Next

                    ' A copy is taken, so the next pass builds a fresh CheckNext list.
                    CurrentCheck = New List(Of Integer)(CheckNext)
                Loop While AllStoppers

                'Now Recalc the Feature Normals so we can get an accurate measure of the number of flipped ones
                AppErrs.FnPt = 100
                ' After the normals are recalculated, each one is rounded and compared with the
                ' snapshot, so a facet counts as changed only if its normal really moved.
                CalculateNormalsAndAreas(body)

                AppErrs.FnPt = 101
                For featcount As Integer = 0 To geom.Feature.Length - 1
                    If Not FeatNormal(featcount) = New Vector3D(Math.Round(geom.Feature(featcount).Normal.X, 3), Math.Round(geom.Feature(featcount).Normal.Y, 3), Math.Round(geom.Feature(featcount).Normal.Z, 3)) Then
                        TriCounter += 1
                    End If
                Next

                AppErrs.FnPt = 102
            Next

            'Last stage - recalc the feature vertex list to reflect the new direction
            AppErrs.FnPt = 103
            ' The edge associations are rebuilt once after all bodies, because the Edge and
            ' EdgeFlip arrays may have been rewritten.
            AssociateEdges()

            AppErrs.FnPt = 104
            ' The vertex update and the display refresh run only when at least one normal changed,
            ' so a run that changes nothing leaves the display untouched.
            If TriCounter > 0 Then
                UpdateFeatureVertices()
            End If

            AppErrs.FnPt = 105
            'If flips were completed then update the data display
            If TriCounter > 0 Then RefreshDisplayData()

            AppErrs.FnPt = 106

            sw.Stop()
            Dim TimeCt As Long = sw.ElapsedMilliseconds

            If TriCounter = 0 Then
                StatusUpdate(LANG.Translate("No feature Normals flipped"), True)
            Else
                StatusUpdate(LANG.Translate("Flipped", " ") & " " & CStr(TriCounter) & " " & LANG.Translate("Facet Normals"), True)
            End If

        Catch ex As Exception
            Me.Cursor = Nothing
            ' The error is stored and submitted before ErrorHandling is called with the message.
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            ErrorHandling(ex.Message, "ToolCheckNormals", ex)
        End Try
        Me.Cursor = Nothing


    End Sub

    ''' <summary>
    ''' Uses a single pass over all edges instead of propagation, and has no event handler in this
    ''' file. It collects the edges whose two features carry equal flags, then reverses every
    ''' feature whose three edges are all collected. The stored normal is negated directly instead
    ''' of being recalculated.
    ''' </summary>
    Private Sub CheckNormals_OLD()

        SetCulture(AppInfo.AppCulture)
        ' c is declared at method level because the later flip loop assigns it from the stored
        ' offset.
        Dim c As Integer

        If Not _SurfaceMeshLoaded Then
            MsgBox(LANG.Translate("This function requires a file to be loaded"))
            Return
        End If

        If Not _DesignLicenseOK Then Exit Sub


        Try

            AssociateEdges()
            Dim ComplexNot As New ArrayList
            Dim AssociatedEdges As New ArrayList
            Dim EdgeCorrectStatus(1) As Boolean
            Dim ComplexNormal As Boolean = False


            '''''Begin with finding the associated edges that have flipped normal directions between the 2 TriCounter
            For p = 0 To Edges.Length - 1
                Dim body As Integer = Edges(p).AssocBody
                Dim featNumbers() As Integer = Edges(p).AssocFeats.ToArray
                ' featNumbers is padded to at least two entries, with -1 marking a missing
                ' feature; for example {7} becomes {7,-1}.
                If featNumbers Is Nothing OrElse featNumbers.Length = 0 Then
                    featNumbers = New Integer() {-1, -1} 'This one was already added so ignore
                ElseIf featNumbers.Length = 1 Then
                    featNumbers = New Integer() {featNumbers(0), -1}
                End If

                If Not featNumbers(0) = -1 Then
                    With Bodies(body).Feature(featNumbers(0))
                        ' The slot of edge p is found by a linear search through the feature's
                        ' Edge array.
                        For q = 0 To .Edge.Length - 1
                            If .Edge(q) = p Then
                                EdgeCorrectStatus(0) = .EdgeFlip(q)
                                Exit For
                            End If
                        Next
                    End With
                End If
                If Not featNumbers(1) = -1 Then
                    With Bodies(body).Feature(featNumbers(1))
                        For q = 0 To .Edge.Length - 1
                            If .Edge(q) = p Then
                                EdgeCorrectStatus(1) = .EdgeFlip(q)
                                Exit For
                            End If
                        Next
                    End With
                End If

                ' When both features exist and carry the same flag on this edge, they disagree in
                ' orientation, so the edge is collected.
                If Not (featNumbers(0) = -1) AndAlso Not (featNumbers(1) = -1) AndAlso EdgeCorrectStatus(0) = EdgeCorrectStatus(1) Then
                    'Same direction for the edges - so a flip is in order
                    AssociatedEdges.Add(p)
                End If

                ' An edge shared by more than two facets only raises the warning shown at the end;
                ' its first two features were still compared above.
                If featNumbers.Length > 2 Then
                    'Too many triangles connected - so must flip by hand.
                    ComplexNormal = True
                End If
            Next

            ''''Now gather the Feature information that contains all the Assoc Edges - this is fairly easy as only 3 edges per facet
            For a = 0 To Bodies.Length - 1
                For b = 0 To Bodies(a).Feature.Length - 1
                    With Bodies(a).Feature(b)
                        ' The Edge array is read in triples, so a three-edge feature is visited
                        ' once with c = 0. Each entry stored is {body, feature, offset}.
                        For c = 0 To .Edge.Length - 1 Step 3
                            If AssociatedEdges.Contains(.Edge(c)) AndAlso AssociatedEdges.Contains(.Edge(c + 1)) AndAlso AssociatedEdges.Contains(.Edge(c + 2)) Then
                                ComplexNot.Add({a, b, c})
                            End If
                        Next
                    End With
                Next
            Next

            ' If no feature had all three edges collected, nothing is changed and the method exits
            ' early.
            If ComplexNot.Count = 0 Then
                StatusUpdate(LANG.Translate("No feature Normals flipped"), True)

                Exit Sub
            End If

            For a = 0 To ComplexNot.Count - 1
                Dim section() As Integer = CType(ComplexNot(a), Integer())
                With Bodies(section(0)).Feature(section(1))
                    c = section(2)


                    ' The facet is reversed by swapping the first two edges, inverting their
                    ' flags, and inverting the third flag. For example, Edge {A,B,C} with flags
                    ' {T,F,T} becomes {B,A,C} with flags {T,F,F}.
                    Dim newFlipSecond As Boolean = .EdgeFlip(c)
                    Dim newFlipThird As Boolean = .EdgeFlip(c + 1)
                    Dim newEdgeSecond As Integer = .Edge(c)
                    Dim newEdgeThird As Integer = .Edge(c + 1)

                    .Edge(c) = newEdgeThird  'MAKe this one the old edge
                    .Edge(c + 1) = newEdgeSecond

                    If newFlipThird Then
                        .EdgeFlip(c) = False
                    Else
                        .EdgeFlip(c) = True
                    End If
                    If newFlipSecond Then
                        .EdgeFlip(c + 1) = False
                    Else
                        .EdgeFlip(c + 1) = True
                    End If

                    If .EdgeFlip(c + 2) Then
                        .EdgeFlip(c + 2) = False
                    Else
                        .EdgeFlip(c + 2) = True
                    End If

                    ' The stored normal is negated instead of being recalculated from the
                    ' vertices.
                    .Normal = Vector3D.Multiply(-1.0, .Normal)

                End With
            Next

            StatusUpdate(LANG.Translate("Flipped", " ") & " " & CStr(ComplexNot.Count) & " " & LANG.Translate("Facet Normals"), True)

            RefreshDisplayData()

            ' The warning about overused edges follows the flip count in the status line.
            If ComplexNormal = True Then
                StatusUpdate(LANG.Translate("Some facets not checked due to overused edges"), True)
            End If

        Catch ex As Exception
            ErrorHandling(ex.Message, "ToolCheckNormals", ex)
        End Try


    End Sub


    ''' <summary>
    ''' Opens the inflation tool as a non-modal child window. The tool's UserApply event is routed
    ''' to InflateSurface and its Closed event to InflateSurface_ToolClosed.
    ''' </summary>
    Private Sub tlbInflateSurfaces() Handles BtnInflateSurface.Click
        AppErrs.UserSteps.Add("tlbInflateClick")
        SetCulture(AppInfo.AppCulture)

        If Not _SurfaceMeshLoaded Then
            MsgBox(LANG.Translate("This operation requires a surface mesh to be loaded", "."), MsgBoxStyle.Critical)
            Return
        End If

        If _FacetsConsolidated Then
            MsgBox(LANG.Translate("This operation cannot make use of consolidated features", "."), MsgBoxStyle.Critical)
            Return
        End If

        If Not _DesignLicenseOK Then Return

        AppErrs.FnName = "MainTLBInflate"

        Try
            'Some error checking to ensure first that certain variables are reset

            If _SelBody > Bodies.Length - 1 Then
                AppErrs.FnPt = 1
                _SelBody = 0
            End If

            AppErrs.FnPt = 2
            ' Only the reference is dropped here; a window already open is not closed by this
            ' code.
            If Not _childInflations Is Nothing Then _childInflations = Nothing

            AppErrs.FnPt = 3
            _childInflations = New windowToolInflation(LANG)

            'startup code for the window
            AppErrs.FnPt = 4
            With _childInflations
                .Owner = Me
                AddHandler .Closed, AddressOf InflateSurface_ToolClosed
                AddHandler .UserApply, AddressOf InflateSurface

                AppErrs.FnPt = 5
                ' _ShowSelected is set before RefreshDisplayData is called.
                _ShowSelected = True

                RefreshDisplayData()

                AppErrs.FnPt = 6
                .HeaderUpdate = "Inflate " & If(_SelBody >= 0, Bodies(_SelBody).Name, "")
                .SetUnits = CFG.WorkUnits
                ' Show does not block, so the minimum edge and spacing values below are pushed
                ' into a window that is already visible.
                .Show()

                AppErrs.FnPt = 7
                If _SelBody >= 0 Then
                    AppErrs.FnPt = 8
                    ' Both values are measured on the selected body only, and both calls pass
                    ' False.
                    .SetMinEdge = FindShortestEdge(_SelBody, False)
                    AppErrs.FnPt = 9
                    .SetMinDist = FindShortestSpacing(_SelBody, False)
                End If

            End With
            AppErrs.FnPt = 10
            UpdateBodySolidInformation()

        Catch ex As Exception
            AppErrs.ErrEx = ex
            AppErrs.SubmitCurrentErrAsync()

            ErrorHandling(ex.Message, "ToolInflateSurface", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a plain-text summary of the bodies, the degenerate features, edge use and the
    ''' shortest edges, writes it to a temporary .txt file and opens that file with the shell.
    ''' </summary>
    Private Sub tlbInfoFeatures()
        AppErrs.UserSteps.Add("tlbInfoFeaturesClick")
        SetCulture(AppInfo.AppCulture)
        AppErrs.FnName = "MainTLBInfoFeatures"

        Try
            If Bodies Is Nothing Then
                MsgBox(LANG.Translate("Please load geometry first", "."), MsgBoxStyle.Critical, LANG.Translate("Nothing to check"))
                Return
            End If
            Dim mystr As String = ""

            ' Creates a text file list with specific details about the project and opens it.
            Dim x As Integer, y As Integer, z As Integer
            ' GetTempFileName creates an empty .tmp file. The last three characters are replaced
            ' with txt, and RenameFile takes only the new file name, hence the Split that keeps
            ' the last path segment.
            Dim nPath As String = System.IO.Path.GetTempFileName

            ' Set the extension to txt
            Dim Report As String = Mid(nPath, 1, Len(nPath) - 3) & "txt"
            Try
                My.Computer.FileSystem.RenameFile(nPath, Report.Split("\"c)(Report.Split("\"c).Length - 1))
            Catch ex As Exception
                ' If the rename fails, only a message is shown; the StreamWriter below still
                ' creates the .txt file at Report.
                MsgBox(LANG.Translate("Error", ": ") & vbCrLf & ex.Message)
            End Try

            mystr += "*** InStep V2.2 Data Summary ***" & vbCrLf
            mystr += " File Name: " & UseFileName & vbCrLf
            mystr += " File Path: " & UsePath & vbCrLf
            mystr += " Report Location: " & Report & vbCrLf

            mystr += "--------------------------------------------------------" & vbCrLf
            mystr += vbCrLf

            mystr += " Independent Bodies        : " & CStr(Bodies.Length) & vbCrLf
            mystr += " Total number of Vertices : " & CStr(Vertices.Length) & vbCrLf
            mystr += " Total number of Edges    : " & CStr(Edges.Length) & vbCrLf
            mystr += vbCrLf

            mystr += " ### Features/Facets for the Bodies ###" & vbCrLf
            For x = 0 To Bodies.Length - 1
                mystr += " Body " & (x + 1).ToString & " : " & CStr(Bodies(x).Feature.Length) & vbCrLf
            Next
            mystr += vbCrLf

            mystr += " ### Degenerate Features ###" & vbCrLf
            Dim DegenerateList() As String = {}
            Dim sp() As Char = {";"c}
            Dim spl() As String
            Dim SelFeat As FeatureGeom


            ' The parsing below expects each entry in DegenerateList to have the form
            ' "body;feature".
            RemoveDegenerateFeatures(Degeneratelist, False)

            If DegenerateList Is Nothing OrElse DegenerateList.Length = 0 Then
                mystr += " None found" & vbCrLf
            Else
                For x = 0 To DegenerateList.Length - 1
                    spl = DegenerateList(x).Split(sp)
                    SelFeat = Bodies(CInt(spl(0))).Feature(CInt(spl(1)))
                    ' Both endpoints of every edge are stored, so for a triangle with edges AB, BC
                    ' and CA the points are A,B,B,C,C,A. The mean of these equals the mean of the
                    ' three vertices.
                    Dim factorPts(SelFeat.Edge.Length * 2 - 1) As Point3D
                    For n = 0 To SelFeat.Edge.Length - 1
                        factorPts(n * 2) = Vertices(Edges(SelFeat.Edge(n)).P(0)).Location
                        factorPts(n * 2 + 1) = Vertices(Edges(SelFeat.Edge(n)).P(1)).Location
                    Next
                    SelFeat = Nothing
                    'Now derive the center point of the feature.
                    Dim X_coord, Y_coord, Z_coord As Single
                    X_coord = 0.0 : Y_coord = 0.0 : Z_coord = 0.0

                    For n = 0 To factorPts.Length - 1
                        X_coord += CType(factorPts(n).X, Single)
                        Y_coord += CType(factorPts(n).Y, Single)
                        Z_coord += CType(factorPts(n).Z, Single)
                    Next
                    mystr += (x + 1).ToString & "(" & Bodies(CInt(spl(0))).Name & ";Feature" & spl(1) & ") Centroid : " & CStr(X_coord / factorPts.Length) & "/" & CStr(Y_coord / factorPts.Length) & "/" & CStr(Z_coord / factorPts.Length) & vbCrLf
                Next
            End If

            mystr += vbCrLf
            mystr += " ### Edge Issues ###" & vbCrLf

            ' Counts how many feature edge slots refer to each edge. The array grows if a feature
            ' refers to an index beyond Edges.
            Dim EdgeCount(Edges.Length - 1) As Integer, EdgeCheck As Integer

            For x = 0 To Bodies.Length - 1
                For y = 0 To Bodies(x).Feature.Length - 1
                    For z = 0 To Bodies(x).Feature(y).Edge.Length - 1
                        EdgeCheck = Bodies(x).Feature(y).Edge(z)
                        If EdgeCheck > EdgeCount.Length - 1 Then ReDim Preserve EdgeCount(EdgeCheck)
                        EdgeCount(EdgeCheck) += 1
                    Next
                Next
            Next

            Dim EdgeFound As Boolean = False

            For x = 0 To EdgeCount.Length - 1
                ' A count of 2 is a normal shared edge, 1 is an open edge and 3 or more is
                ' overused. A count of 0 is reported only when UseEdge is set.
                Select Case EdgeCount(x)
                    Case 2
                        'Do nothing - it is correct.
                    Case 0
                        If Edges(x).UseEdge Then
                            mystr += " Edge " & x.ToString & " : Unused (not marked)" & vbCrLf
                            EdgeFound = True
                        End If
                    Case 1
                        mystr += " Edge " & x.ToString & " : OPEN (attached to only 1 facet)" & vbCrLf
                        EdgeFound = True
                    Case Else
                        mystr += " Edge " & x.ToString & " : Overused (attached to more than 2 facets)" & vbCrLf
                        EdgeFound = True

                End Select
            Next
            If Not EdgeFound Then mystr += " No Issues detected" & vbCrLf
            mystr += vbCrLf

            'Identify different vertices that are too close - use the length as a prime indicator
            mystr += " ### Vertex Proximity ###" & vbCrLf
            ' The edge lengths are sorted together with their indices, so edgeOrder follows
            ' lengthArray. Zero lengths sort first, and the first loop reports the shortest
            ' nonzero edge. For example, lengths {0, 0.5, 0} sort to {0, 0, 0.5}.
            Dim lengthArray(Edges.Length - 1) As Single
            Dim edgeOrder(Edges.Length - 1) As Integer
            For x = 0 To Edges.Length - 1
                Dim vect As Vector3D = Point3D.Subtract(Vertices(Edges(x).P(0)).Location, Vertices(Edges(x).P(1)).Location)
                ' Edge lengths are stored and printed as distances.
                lengthArray(x) = CSng(vect.Length)
                edgeOrder(x) = x
            Next
            Array.Sort(lengthArray, edgeOrder)
            For x = 0 To lengthArray.Length - 1
                If lengthArray(x) > 0.0 Then
                    mystr += " Point " & Edges(edgeOrder(x)).P(1).ToString & " to Point " & Edges(edgeOrder(x)).P(0).ToString & " Distance is smallest at " & lengthArray(x).ToString & vbCrLf
                    Exit For
                End If
            Next
            ' Lists every zero-length edge and stops at the first positive length, which the sort
            ' places after all the zeros.
            For x = 0 To lengthArray.Length - 1
                If lengthArray(x) = 0.0 Then
                    mystr += " Point " & Edges(edgeOrder(x)).P(1).ToString & " to Point " & Edges(edgeOrder(x)).P(0).ToString & " Distance is Zero!" & vbCrLf
                ElseIf lengthArray(x) > 0.0 Then
                    Exit For
                End If
            Next

            Try
                Dim file As System.IO.StreamWriter
                ' Any existing file is overwritten. The report path is added to TmpFilesToDelete
                ' and then opened with the shell's default handler for .txt files.
                file = New System.IO.StreamWriter(Report, False)
                file.Write(mystr)
                file.Close()
                TmpFilesToDelete.Add(Report)
                Process.Start(New ProcessStartInfo() With {.FileName = Report, .UseShellExecute = True})
            Catch ex As Exception
                MsgBox(LANG.Translate("Error: ") & vbCrLf & ex.Message)
            End Try

        Catch ex As Exception
            ErrorHandling(ex.Message, "ToolFeatureInfo", ex)

        End Try


    End Sub


#End Region

End Class

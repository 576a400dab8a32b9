Option Compare Text
Option Strict Off
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Partial Public Class f
    Inherits Window

    ' ====================================================================================================
    ' MTL and GRP dictionaries


#Region "Loading Enhancements"
    ''' <summary>
    ''' Colours and names bodies from MTL data keyed by vertex location. Key 2 holds a
    ''' three-component colour with components from 0 to 1, and key 1 holds a material name.
    ''' Grouping, tree building and display refresh follow in that order, so the tree and display
    ''' show the merged bodies.
    ''' </summary>
    Private Sub ApplyMTLColors()
        ' ==================================================================================================
        '   This function is used to apply colors and names developed from an associated MTL file to
        '   bodies that have been loaded from an OBJ file. If the load included a GRP file, then the
        '   names will be applied
        ' --------------------------------------------------------------------------------------------------
        If objMTLDict Is Nothing OrElse objMTLDict.Count = 0 Then Exit Sub
        StatusUpdate("Attempting to apply MTL data... ", False)
        Dim KdColor(2) As Single
        Dim RGBColor(2) As Byte
        Dim iV As Integer
        Dim iB As Integer
        Dim MtlColor() As Single
        Dim DataItem As Object = Nothing
        Dim iBodyColorDefined As New Dictionary(Of Integer, Boolean)
        Dim MeshColor As Color = Colors.LightGray
        Try
            For iV = 0 To Vertices.Length - 1
                Dim vLoc As Point3D = Vertices(iV).Location

                ' A body is coloured only if one of its vertex locations appears exactly in the
                ' MTL dictionary.
                If objMTLDict.ContainsKey(vLoc) Then
                    ' ------------------------------------------------------------------------------------------
                    '   Get the index of the body that this vertex goes to. If it is already written then Skip
                    '   the rest of this bit. It is safe (I believe) to assume that the first vertex is 
                    '   representative of all of them.
                    ' ------------------------------------------------------------------------------------------
                    iB = DirectCast(Vertices(iV).UsedBy(0), Integer())(0)
                    ' Each body is coloured once: the first matching vertex in vertex order
                    ' decides its colour and name.
                    If Not iBodyColorDefined.ContainsKey(iB) Then
                        ' ------------------------------------------------------------------------------------------
                        '   The color has not been written yet, so let's populate the dictionary so it will not be
                        ' ------------------------------------------------------------------------------------------
                        iBodyColorDefined.Add(iB, True)
                        Dim mVL As Dictionary(Of Byte, Object) = objMTLDict.Item(vLoc)
                        mVL.ContainsKey(2)

                        If mVL.TryGetValue(2, DataItem) Then
                            ' ------------------------------------------------------------------------------------------
                            '   Good news, we have color.
                            ' ------------------------------------------------------------------------------------------
                            MtlColor = DirectCast(DataItem, Single())
                            ' Each component is scaled to the 0 to 255 Byte range. A component
                            ' above 1 overflows the Byte conversion, and the outer Catch then ends
                            ' the method before grouping and naming run.
                            MeshColor = Color.FromRgb(MtlColor(0) * 255.0F, MtlColor(1) * 255.0F, MtlColor(2) * 255.0F)
                            BodiesDisplay(iB).Color = MeshColor
                        Else
                            ' ----------------------------------------------------------
                            '   Don't print a message here. Using default color.
                            ' ----------------------------------------------------------
                            BodiesDisplay(iB).Color = MeshColor
                        End If
                        ' Keeps the geometry colour in step with the display colour.
                        Bodies(iB).Color = BodiesDisplay(iB).Color
                        ' ------------------------------------------------------------------------------------------
                        '   OK, do we have a Material Name here? We could apply a body Name if there is. Again,
                        '   this might not be the best way to do this.
                        ' ------------------------------------------------------------------------------------------
                        If mVL.ContainsKey(1) Then
                            ' A group merge later replaces this name for bodies that belong to a
                            ' group.
                            Bodies(iB).Name = mVL.Item(1).ToString
                        End If
                    End If
                End If

            Next
            StatusUpdate("Done", True)
            ' ==============================================================================================
            '   Group merge
            ' ----------------------------------------------------------------------------------------------
            Try
                ' Merge failures are ignored, so naming and refresh still run on the unmerged
                ' bodies.
                StatusUpdate("Applying Grouping... ", False)
                If Not objGrpDict Is Nothing AndAlso objGrpDict.Count > 0 Then
                    OBJGroupMerge()
                End If
            Catch ex As Exception

            End Try
            ' ==============================================================================================
            '   Now try to find the naming information
            ' ----------------------------------------------------------------------------------------------
            Try
                StatusUpdate("Applying Naming... ", False)
                ' Runs after the merge so the tree is built from the final body list.
                CreateTreeFromArrays()
                StatusUpdate("Done", True)
            Catch ex As Exception
                StatusUpdate("Failed", True)
            End Try
            Try
                RefreshDisplayData()
            Catch ex As Exception

            End Try
        Catch ex As Exception
            StatusUpdate("Failed", True)
        End Try

    End Sub
    ''' <summary>
    ''' Merges bodies that share a group name from objGrpDict into one body. Afterwards, body
    ''' indices and the Bodies and BodiesDisplay arrays are replaced.
    ''' </summary>
    Private Sub OBJGroupMerge()
        Dim bdyDictIndexed As New Dictionary(Of String, List(Of Integer)) ' used to grab body lists
        Dim bdyDictRevIndexed As New Dictionary(Of Integer, String)
        Dim iLoc As Point3D
        Dim i As Integer
        Dim iB As Integer
        Dim bdyDict As New Dictionary(Of Point3D, Integer)
        ' The upper bound is Bodies.Length, one more than the number of bodies. It is indexed by
        ' body number.
        Dim bAdd(Bodies.Length) As Boolean
        Dim nBodies As New List(Of BodyGeom)
        Dim nBodyDisplay As New List(Of BodyDisplay)
        Dim bVar As Integer


        Dim bViz As New Dictionary(Of Integer, Boolean)
        ' ==============================================================================================
        '   Loop through objGrpDict to build the key values pair that has the 
        '   index of a body corresponding to the ldraw name of the entry. 
        '   The ldraw part name is the actual key for this dictionary
        ' -----------------------------------------------------------------------------------------------

        Try
            ' Only the first vertex met for each body, in vertex order, is registered under its
            ' location. If that location already belongs to another body, this body gets no entry
            ' and cannot be grouped.
            For i = 0 To Vertices.Length - 1
                iLoc = Vertices(i).Location
                iB = DirectCast(Vertices(i).UsedBy(0), Integer())(0)
                If Not bAdd(iB) Then
                    If Not bdyDict.ContainsKey(iLoc) Then
                        bdyDict.Add(iLoc, iB)
                    End If
                    bAdd(iB) = True
                End If
            Next

            ' ----------------------------------------------------------------------------------------------
            '   The Body Dictionary (BDICT) now has entries for each body that can be looked up using the
            '   vertex location (assuming that we used the right location. Let's hope so.) Loop through
            '   the grp Dict to get a dictionary and then a key-value pair (use multiple keys) that has a
            '   list of body information to be loaded into the key-value pair, BdyPr for each group name
            ' ----------------------------------------------------------------------------------------------
            For Each grpBodies In objGrpDict

                ' Point3D keys match only on exactly equal coordinates. A group entry finds a body
                ' only if its point is that body's registered vertex.
                If bdyDict.TryGetValue(grpBodies.Key, iB) Then

                    ' ------------------------------------------------------------------------------------------
                    '   Get the name entry for this key here, in grpBodies.value. Then group the body index
                    '   in the name key.
                    ' ------------------------------------------------------------------------------------------
                    If bdyDictIndexed.ContainsKey(grpBodies.Value) Then
                        bdyDictIndexed(grpBodies.Value).Add(iB)
                    Else
                        Dim bdyList As New List(Of Integer)
                        bdyList.Add(iB)
                        bdyDictIndexed.Add(grpBodies.Value, bdyList)
                    End If
                    ' When a body appears under more than one group, the first group seen decides
                    ' its name.
                    If Not bdyDictRevIndexed.ContainsKey(iB) Then
                        bdyDictRevIndexed.Add(iB, grpBodies.Value)
                    End If
                End If
            Next

            ' ----------------------------------------------------------------------------------------------
            '   bdyDictIndexed now has an entry for each group and a keyValuePair (sub-dictionary) of body 
            '   indexes in the bodies array. Using this information, create a new array of bodies and display.
            ' ----------------------------------------------------------------------------------------------
            For bVar = 0 To Bodies.Length - 1
                ' Bodies already absorbed into an earlier merged body are skipped. Each group
                ' therefore appears once, at the position of its lowest-index member.
                If Not bViz.ContainsKey(bVar) Then
                    If Not bdyDictRevIndexed.ContainsKey(bVar) Then
                        nBodies.Add(Bodies(bVar))
                    Else
                        ' The merged body takes its colour and name from the first member's
                        ' position. Surface area, volume and edge and vertex counts are summed,
                        ' and the extents are combined. A member whose volume is not calculated
                        ' (negative) leaves the merged volume at -2, not calculated.
                        Dim bGrp As New BodyGeom()
                        bGrp.Color = Bodies(bVar).Color
                        Dim nFtrs As New List(Of FeatureGeom)
                        Dim nEdges As Integer = 0
                        Dim nVert As Integer = 0
                        Dim nSA As Double = 0
                        Dim nVol As Double = 0
                        ' Starting from the extreme values lets the first member's extents replace
                        ' them.
                        Dim extMin As New Point3D(Double.MaxValue, Double.MaxValue, Double.MaxValue)
                        Dim extMax As New Point3D(Double.MinValue, Double.MinValue, Double.MinValue)

                        For Each iPB In bdyDictIndexed(bdyDictRevIndexed(bVar))
                            nFtrs.AddRange(Bodies(iPB).Feature)
                            nEdges += Bodies(iPB).NumEdges
                            nVert += Bodies(iPB).NumVertices
                            nSA += Bodies(iPB).SurfaceArea
                            nVol = If(nVol < 0 OrElse Bodies(iPB).Volume < 0, -2, nVol + Bodies(iPB).Volume)
                            Dim vMin As Point3D = Bodies(iPB).ExtentMin
                            Dim vMax As Point3D = Bodies(iPB).ExtentMax
                            ' ----------------------------------------------------------
                            '   Update extent min
                            ' ----------------------------------------------------------
                            If vMin.X < extMin.X Then extMin.X = vMin.X
                            If vMin.Y < extMin.Y Then extMin.Y = vMin.Y
                            If vMin.Z < extMin.Z Then extMin.Z = vMin.Z
                            ' ----------------------------------------------------------
                            '   Update extent max
                            ' ----------------------------------------------------------
                            If vMax.X > extMax.X Then extMax.X = vMax.X
                            If vMax.Y > extMax.Y Then extMax.Y = vMax.Y
                            If vMax.Z > extMax.Z Then extMax.Z = vMax.Z
                            ' ------------------------------------------------------------------------------------------
                            '   Make a note so that we don't add this body again
                            ' ------------------------------------------------------------------------------------------
                            If Not bViz.ContainsKey(iPB) Then
                                bViz.Add(iPB, True)
                            End If
                        Next

                        ' ----------------------------------------------------------------------------------------------
                        '   Now that we have processed all bodies for this group using the actual key value (used in 
                        '   bdyDictIndexed), create the new body and assign the information
                        ' ----------------------------------------------------------------------------------------------
                        bGrp.ExtentMin = extMin
                        bGrp.ExtentMax = extMax
                        bGrp.Feature = nFtrs.ToArray
                        bGrp.Name = bdyDictRevIndexed(bVar)
                        bGrp.NumEdges = nEdges
                        bGrp.NumVertices = nVert
                        bGrp.SurfaceArea = nSA
                        bGrp.Volume = nVol
                        nBodies.Add(bGrp)
                    End If
                    ' One display entry is kept per output body: the one at the lowest-index
                    ' member's position.
                    nBodyDisplay.Add(BodiesDisplay(bVar))

                End If
            Next

            Bodies = nBodies.ToArray
            BodiesDisplay = nBodyDisplay.ToArray
            ' Feature and edge indices now refer to the new body numbering, so edge and vertex
            ' associations are rebuilt.
            AssociateEdges()
            AssociateVertices()
            StatusUpdate("Done", True)
        Catch ex As Exception
            StatusUpdate("Failed", True)
        End Try
    End Sub
    ''' <summary>
    ''' Splits edges that are shared by more than two features. The features on each such edge are
    ''' paired by the angle between their normals. The smallest-angle pair keeps the original edge,
    ''' and every other surviving pair gets its own copy of it. AssociateEdges runs first so that
    ''' AssocFeats reflects the current feature-to-edge links.
    ''' </summary>
    Private Sub FixOverusedEdges()
        AssociateEdges()
        Dim eDel As New List(Of Integer)
        Dim iE As Integer
        Dim iF0 As Integer
        Dim iF1 As Integer
        Dim iBody As Integer
        ' Only edges with three or more associated features are collected. Edges whose AssocFeats
        ' is Nothing are skipped.
        For iE = 0 To Edges.Length - 1
            If Not (Edges(iE).AssocFeats Is Nothing) Then
                If Edges(iE).AssocFeats.Count > 2 Then
                    eDel.Add(iE)
                End If
            End If
        Next
        Dim nEdges As Integer
        Dim eToDelete As Integer
        Dim AF As List(Of Integer)
        Dim FtrDict As SortedDictionary(Of Single, Integer())
        Dim iF0F1CompFail As Dictionary(Of Integer, Boolean)
        Dim iF0F1AngIndex As List(Of Single)
        Dim fTMP As Integer
        Dim iFM As Integer()
        Dim iFMList As List(Of Integer())
        Dim [iF] As Integer
        If eDel.Count <> 0 Then
            StatusUpdate(LANG.Translate("Fixing Overused Edges", "..."), False)
            Dim nEdgeDict As New Dictionary(Of Integer, EdgeGeom)
            nEdges = Edges.Length
            ' ==============================================================================================
            '   Loop through the list of edges that have been found to have too many features assigned
            ' ----------------------------------------------------------------------------------------------
            Try
                For iE = 0 To eDel.Count - 1
                    eToDelete = eDel(iE)
                    iBody = Edges(eToDelete).AssocBody
                    AF = New List(Of Integer)
                    AF.AddRange(Edges(eToDelete).AssocFeats)
                    ' ==============================================================================================
                    '   Loop through the list of features associated to this edge and find two with the biggest 
                    '   (and most similar) angle between features. Make a dictionary to do this
                    ' ----------------------------------------------------------------------------------------------
                    FtrDict = New SortedDictionary(Of Single, Integer())


                    ' Builds every unordered pair of features on the edge. An edge with k features
                    ' gives k*(k-1)/2 pairs, so 4 features give 6.
                    For iF0 = 0 To AF.Count - 1
                        For iF1 = 0 To AF.Count - 1
                            fTMP = AF(iF0)
                            [iF] = AF(iF1)
                            ' The fTMP < iF test keeps each pair once and drops the pairing of a
                            ' feature with itself.
                            If fTMP < [iF] Then
                                ' ----------------------------------------------------------------------------------------------
                                '   Find the angle between features in this body for the two feature indexes here
                                ' ----------------------------------------------------------------------------------------------
                                Dim fAng As Single = Vector3D.AngleBetween(Bodies(iBody).Feature(fTMP).Normal, Bodies(iBody).Feature([iF]).Normal)
                                If Not FtrDict.ContainsKey(fAng) Then
                                    FtrDict.Add(fAng, New Integer() {fTMP, [iF]})
                                Else
                                    ' Equal angles are made distinct by adding at least 1e-6,
                                    ' scaled with the angle so that the Single always changes,
                                    ' for up to 1001 tries.
                                    For i = 0 To 1000
                                        fAng += Math.Max(0.000001F, Math.Abs(fAng) * 0.000001F)
                                        If Not FtrDict.ContainsKey(fAng) Then
                                            FtrDict.Add(fAng, New Integer() {fTMP, [iF]})
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    Next
                    ' ==============================================================================================
                    '   We now have a dictionary listing the indexes of the features associated to this edge 
                    '   sorted by the angle between the features. Now, we never want to give two features that
                    '   mutually do not have a unique dictionary entry.
                    '   Check for the validity of the items in the Dictionary
                    ' ----------------------------------------------------------------------------------------------
                    iF0F1CompFail = New Dictionary(Of Integer, Boolean)
                    iF0F1AngIndex = New List(Of Single)
                    ' Greedy pass in ascending angle order. The first pair whose two features are
                    ' both still unclaimed claims them. Any later pair that reuses a claimed
                    ' feature is marked for removal, so the pairs that remain never share a
                    ' feature.
                    For Each item In FtrDict
                        If iF0F1CompFail.ContainsKey(item.Value(0)) OrElse iF0F1CompFail.ContainsKey(item.Value(1)) Then
                            iF0F1AngIndex.Add(item.Key)
                        Else
                            iF0F1CompFail.Add(item.Value(0), True)
                            iF0F1CompFail.Add(item.Value(1), True)
                        End If
                    Next
                    ' ----------------------------------------------------------------------------------------------
                    '   Remove these entries that fail from the FtrDict
                    ' ----------------------------------------------------------------------------------------------
                    For Each item In iF0F1AngIndex
                        FtrDict.Remove(item)
                    Next
                    ' ----------------------------------------------------------------------------------------------
                    '   Get the first item in the list of FtrDict as the key to keep. Get a list of integer arrays
                    '   that would be associated to new features in the body. These will then become new edges.
                    ' ----------------------------------------------------------------------------------------------
                    Dim vBase As KeyValuePair(Of Single, Integer()) = FtrDict.First()
                    Dim iMatVec As Integer() = vBase.Value
                    iFMList = New List(Of Integer())
                    For Each item In FtrDict
                        ' Because the surviving pairs are disjoint, this test excludes only vBase
                        ' itself.
                        If item.Value(0) <> iMatVec(0) AndAlso item.Value(1) <> iMatVec(1) Then
                            iFMList.Add(item.Value)
                        End If
                    Next
                    ' ----------------------------------------------------------------------------------------------
                    '   At this point, iFMList is a list of arrays of feature indexes for features associated to 
                    '    this body that are not the two specified in the vbase. The features here going to the
                    '   to the same body as the iMatVec array and are going to be given new edge information. 
                    '   Each will contain a new edge if the particular edge is common to both features (and I think.
                    '   they will all be common to both features.)
                    ' ----------------------------------------------------------------------------------------------
                    For Each iFM In iFMList ' go through each candidate feature to move
                        ' ----------------------------------------------------------------------------------------------
                        '   Similarly, we should find all edges that are common to both body indexes and create
                        '   new edges if needed
                        ' ----------------------------------------------------------------------------------------------
                        Dim eNew As New EdgeGeom(Edges(eToDelete))
                        nEdgeDict.Add(nEdges, eNew)
                        For j = 0 To 1
                            ' Within both features of the pair, references to the old edge are
                            ' repointed to the new index. Features that ended up in no surviving
                            ' pair keep the old edge.
                            For iiE = 0 To Bodies(iBody).Feature(iFM(j)).Edge.Length - 1
                                If Bodies(iBody).Feature(iFM(j)).Edge(iiE) = eToDelete Then
                                    Bodies(iBody).Feature(iFM(j)).Edge(iiE) = nEdges
                                End If
                            Next
                        Next
                        ' ----------------------------------------------------------------------------------------------
                        '   Up the value here for eNew
                        ' ----------------------------------------------------------------------------------------------
                        nEdges += 1
                    Next
                Next
                ' ==============================================================================================
                '   Copy the new edges to the edge array
                ' ----------------------------------------------------------------------------------------------
                nEdges = Edges.Length
                ' nEdgeDict keys run consecutively from the old Edges.Length, so after growing the
                ' array each new edge lands at its own key.
                ReDim Preserve Edges(Edges.Length + nEdgeDict.Count - 1)

                For iE = nEdges To Edges.Length - 1
                    Edges(iE) = nEdgeDict(iE)
                Next
                ' Feature edge indices have changed, so vertex and edge associations must be
                ' rebuilt from scratch.
                AssociateVertices()

                AssociateEdges()

                For i = 0 To Edges.Length - 1
                    Dim E As Integer = Edges(i).AssocFeats.Count
                Next
                StatusUpdate(LANG.Translate("Done"), True)
            Catch ex As Exception
                StatusUpdate(LANG.Translate("Failed", ex.Message), True)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Treats OBJ.Vertex as a flat list of triangles: facet i uses vertices 3i, 3i+1 and 3i+2.
    ''' OBJ.Body(0) must already exist.
    ''' </summary>
    Private Sub Generate123OBJFacets()
        ' Integer division drops one or two trailing vertices. For example, 10 vertices give 3
        ' facets and vertex 9 is unused. Fewer than 3 vertices give an empty facet array.
        ReDim OBJ.Body(0).Facet(OBJ.Vertex.Length \ 3 - 1)
        Dim Col As Color = Colors.Moccasin
        Dim vInc As Integer = 0
        For i = 0 To OBJ.Body(0).Facet.Length - 1
            With OBJ.Body(0).Facet(i)
                .Color = {Col, Col, Col}
                .Vertices = {vInc, vInc + 1, vInc + 2}
                vInc += 3
            End With
        Next
    End Sub
    ''' <summary>
    ''' Scales loaded coordinates in place by the factor from InputUnits to OutputUnits. The
    ''' conversion goes through millimetres. Each call multiplies again, so converting twice
    ''' compounds the scale.
    ''' </summary>
    Private Sub ModifyUnits(InputUnits As String, OutputUnits As String, Optional Source As MeshSource = MeshSource.ALL)
        Dim InMult As Double
        Dim OutMult As Double
        Dim MM As Double
        Dim In3 As String = InputUnits.ToLower
        Dim Out3 As String = OutputUnits.ToLower
        ' ==============================================================================================
        '   Find the input multiplier to convert to millimeters
        ' ----------------------------------------------------------------------------------------------
        If In3 = "mm" Then
            InMult = 1.0
        ElseIf In3 = "cm" Then
            InMult = 10.0
        ElseIf In3 = "dm" Then
            InMult = 100.0
        ElseIf In3 = "m" Then
            InMult = 1000.0
        ElseIf In3 = "km" Then
            InMult = 1000000.0
        ElseIf In3 = "inch" Then
            ' These literals are Single, so they widen to Double with small errors; 25.4F becomes
            ' about 25.3999996. The rounding below absorbs this.
            InMult = 25.4F
        ElseIf In3 = "in" Then
            InMult = 25.4F
        ElseIf In3 = "foot" Then
            InMult = 304.8F
        ElseIf In3 = "ft" Then
            InMult = 304.8F
        End If
        ' ==============================================================================================
        '   Find the output multiplier to get it out of Milimeters
        ' ----------------------------------------------------------------------------------------------
        If Out3 = "mm" Then
            OutMult = 1.0
        ElseIf Out3 = "cm" Then
            OutMult = 0.1F
        ElseIf Out3 = "dm" Then
            OutMult = 0.01F
        ElseIf Out3 = "m" Then
            OutMult = 0.001F
        ElseIf Out3 = "km" Then
            OutMult = 0.000001F
        ElseIf Out3 = "inch" Then
            OutMult = 1.0F / 25.4F
        ElseIf Out3 = "in" Then
            OutMult = 1.0F / 25.4F
        ElseIf Out3 = "foot" Then
            OutMult = 1.0F / 304.8F
        ElseIf Out3 = "ft" Then
            OutMult = 1.0F / 304.8F
        End If
        ' ==============================================================================================
        '   Multiply the millimeters together here
        ' ----------------------------------------------------------------------------------------------
        MM = InMult * OutMult
        ' Rounds to 6 decimal places. Inch to mm gives exactly 25.4, and mm to ft gives 0.003281.
        ' An unrecognised unit leaves its multiplier at 0, so MM becomes 0 and the selected data
        ' is multiplied to zero.
        MM = Math.Round(MM, 6)
        ' The factor is recorded even when it is 1.0 and nothing is scaled.
        _LoadScale = MM
        ' A factor of exactly 1.0 skips every rescale.
        If MM <> 1.0 Then
            ' ==============================================================================================
            '   Need to check for null values here because for some reason, the VB compiler does not
            '   allow _LoadScale to be updated in all cases, even though they could be...
            ' ----------------------------------------------------------------------------------------------
            Try
                ' Each mesh source is scaled in its own Try block, so a failure in one still lets
                ' the others run. The data that failed may be left partly scaled.
                If Source = MeshSource.ALL OrElse Source = MeshSource.OBJ Then
                    If Vertices IsNot Nothing AndAlso Vertices.Length > 2 Then
                        For vIdx = 0 To Vertices.Length - 1
                            If Vertices(vIdx) IsNot Nothing Then
                                Vertices(vIdx).Location.X *= MM
                                Vertices(vIdx).Location.Y *= MM
                                Vertices(vIdx).Location.Z *= MM
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                MsgBox("Error Trying to scale GLOBAL data. Please report if this is persistent." & vbCrLf &
                       "Please note that the scale of your data may be in an inconsistent state. Closing and restarting the application is recommended.", MsgBoxStyle.Critical, "Error applying Scale")

            End Try
            Try
                If Source = MeshSource.ALL OrElse Source = MeshSource.VOL Then
                    If Me.VolMesh IsNot Nothing AndAlso Me.VolMesh.Vertex IsNot Nothing AndAlso Me.VolMesh.Vertex.Length > 2 Then
                        For vIdx = 0 To Me.VolMesh.Vertex.Length - 1
                            If Me.VolMesh.Vertex(vIdx) IsNot Nothing AndAlso Me.VolMesh.Vertex(vIdx).Loc IsNot Nothing Then
                                ' VolMesh coordinates are Single, so the factor is narrowed before
                                ' multiplying.
                                Me.VolMesh.Vertex(vIdx).Loc.X *= CSng(MM)
                                Me.VolMesh.Vertex(vIdx).Loc.Y *= CSng(MM)
                                Me.VolMesh.Vertex(vIdx).Loc.Z *= CSng(MM)
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                MsgBox("Error Trying to scale VOL data. Please report if this is persistent." & vbCrLf &
                       "Please note that the scale of your data may be in an inconsistent state. Closing and restarting the application is recommended.", MsgBoxStyle.Critical, "Error applying Scale")

            End Try
            Try
                If Source = MeshSource.ALL OrElse Source = MeshSource.STL Then
                    If STL IsNot Nothing AndAlso STL.Length > 0 Then
                        For sIdx = 0 To STL.Length - 1
                            If STL(sIdx) IsNot Nothing AndAlso STL(sIdx).P IsNot Nothing Then
                                ' Each STL entry is treated as a triangle with exactly three
                                ' points.
                                For pIdx = 0 To 2
                                    STL(sIdx).P(pIdx).X *= MM
                                    STL(sIdx).P(pIdx).Y *= MM
                                    STL(sIdx).P(pIdx).Z *= MM
                                Next
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                MsgBox("Error Trying to scale STL data. Please report if this is persistent." & vbCrLf &
                       "Please note that the scale of your data may be in an inconsistent state. Closing and restarting the application is recommended.", MsgBoxStyle.Critical, "Error applying Scale")

            End Try
            Try
                If Source = MeshSource.ALL OrElse Source = MeshSource.OBJ Then
                    ' The OBJ data is scaled alongside Vertices under the OBJ source. The check
                    ' requires at least one body and one vertex.
                    If Not OBJ Is Nothing AndAlso OBJ.Body.Length > 0 AndAlso OBJ.Vertex.Length > 0 Then
                        For vIDx = 0 To OBJ.Vertex.Length - 1
                            OBJ.Vertex(vIDx).X *= MM
                            OBJ.Vertex(vIDx).Y *= MM
                            OBJ.Vertex(vIDx).Z *= MM
                        Next
                    End If
                End If
            Catch ex As Exception
                MsgBox("Error Trying to scale OBJ data. Please report if this is persistent." & vbCrLf &
                       "Please note that the scale of your data may be in an inconsistent state. Closing and restarting the application is recommended.", MsgBoxStyle.Critical, "Error applying Scale")

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns the factor from InputUnits to OutputUnits, using Double constants and no rounding.
    ''' Unlike ModifyUnits, dm and km are not recognised here. Any unrecognised unit returns 0.
    ''' </summary>
    Private Function UnitConversion(InputUnits As String, OutputUnits As String) As Double
        Dim InMult As Double
        Dim OutMult As Double
        Dim MM As Double
        Dim In3 As String = InputUnits.ToLower
        Dim Out3 As String = OutputUnits.ToLower
        ' ==============================================================================================
        '   Find the input multiplier to convert to millimeters
        ' ----------------------------------------------------------------------------------------------
        If In3 = "mm" Then
            InMult = 1.0
        ElseIf In3 = "cm" Then
            InMult = 10.0
        ElseIf In3 = "m" Then
            InMult = 1000.0
        ElseIf In3 = "inch" Then
            InMult = 25.4
        ElseIf In3 = "in" Then
            InMult = 25.4
        ElseIf In3 = "foot" Then
            InMult = 304.79999999999995
        ElseIf In3 = "ft" Then
            InMult = 304.79999999999995
        End If
        ' ==============================================================================================
        '   Find the output multiplier to get it out of Milimeters
        ' ----------------------------------------------------------------------------------------------
        If Out3 = "mm" Then
            OutMult = 1.0
        ElseIf Out3 = "cm" Then
            OutMult = 0.1
        ElseIf Out3 = "m" Then
            OutMult = 0.001
        ElseIf Out3 = "inch" Then
            OutMult = 1.0 / 25.4
        ElseIf Out3 = "in" Then
            OutMult = 1.0 / 25.4
        ElseIf Out3 = "foot" Then
            OutMult = 0.0032808398950131237
        ElseIf Out3 = "ft" Then
            OutMult = 0.0032808398950131237
        End If
        ' ==============================================================================================
        '   Multiply the millimeters together here
        ' ----------------------------------------------------------------------------------------------
        MM = InMult * OutMult
        ' Example: "in" to "mm" gives 25.4 * 1.0 = 25.4, and "mm" to "in" gives about
        ' 0.0393700787.
        Return MM
    End Function
    ''' <summary>
    ''' Chooses how surface meshes are built from the SurfaceMeshLoading setting. The text is
    ''' upper-cased before matching, and an unrecognised value does nothing.
    ''' </summary>
    Private Sub Surface2DRepresentation()
        Select Case CFG.SurfaceMeshLoading.ToUpper
            Case "NONE"
                ' ----------------------------------------------------------------------------------------------
                '   No Surface representation is required, Nothing to do here.
                ' ----------------------------------------------------------------------------------------------
            Case "TOSURFACE"
                ' ----------------------------------------------------------------------------------------------
                '   This will convert the OBJ mesh to the surface STL mesh
                ' ----------------------------------------------------------------------------------------------
                SurfacesToSTL()
            ' SURFACESONLY makes the same call as TOSURFACE.
            Case "SURFACESONLY"
                SurfacesToSTL()
            Case "FROM3D"
                GetSurfacesFromMesh_CUR(MeshAction.ToSurface)
        End Select
    End Sub

#End Region
End Class

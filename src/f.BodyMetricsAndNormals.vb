' Holds geometry and settings helpers for the main window, which share the Bodies, Edges and
' Vertices arrays: a body's features list edge indices, and each edge's P(0) and P(1) index into
' Vertices. CalculateNormalsAndAreas fills each feature's Normal and Area, which VertexNormalsCalc
' averages and BodySurfaceArea sums, so it must run before both. UpdateBodyExtents supplies the
' ExtentMin.Z that BodyVolumeCalc uses for its floor. Other members handle the error-indicator
' window's events, a 2D segment intersection test, and copying CFG settings into fields, lights,
' input devices and toolbars. Option Compare Text makes the string comparisons and Select Case
' matches here case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Shapes
Imports TDx.TDxInput
Imports Vector3D = System.Windows.Media.Media3D.Vector3D
Imports InStep.AppInfo

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Any exception from the translation export is shown in a message box with a translated
    ''' "Error" prefix instead of propagating to the caller.
    ''' </summary>
    Private Sub ExportLanguageTXT()
        SetCulture(AppCulture)
        Try
            LANG.WriteTranslationsToTXTFile()
        Catch ex As Exception
            MsgBox(LANG.Translate("Error", ": ") & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same pattern as ExportLanguageTXT: the culture is set first, and any failure is
    ''' reported in a message box.
    ''' </summary>
    Private Sub AutoConvert()
        SetCulture(AppCulture)
        Try
            LANG.AutoTranslate()
        Catch ex As Exception
            MsgBox(LANG.Translate("Error", ": ") & ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Each indicator's size is its own reference-to-tip distance times the window's factor, so
    ''' indicators keep their relative proportions. For example, a tip 5 units from its reference
    ''' with IndicatorSize 0.2 gets Size 1. The display is then rebuilt so the new sizes show.
    ''' </summary>
    Private Sub ErrIndicatorSizeChanged()
        SetCulture(AppCulture)
        If Not _errWindow Is Nothing Then
            Dim sizex As Double = _errWindow.IndicatorSize
            If Not ErrorPointer Is Nothing Then
                Dim RefLen As Double
                For Each indicator As ErrorIndicator In ErrorPointer
                    RefLen = Point3D.Subtract(indicator.TipPoint, indicator.ReferencePoint).Length
                    indicator.Size = RefLen * sizex
                Next
                CreateDisplayFromArrays(0.01)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clearing the field is what lets ErrIndicatorSizeChanged and ToggleErrIndicator detect
    ''' through their Nothing checks that the window is gone.
    ''' </summary>
    Private Sub ErrWindowClosed()
        SetCulture(AppCulture)
        _errWindow = Nothing
    End Sub
    ''' <summary>
    ''' The empty Catch absorbs the failure from calling Close when no error window exists. The
    ''' fixer is launched whether or not a window was open, but only when the design license flag is
    ''' set.
    ''' </summary>
    Private Sub ErrFixerLaunch()
        SetCulture(AppCulture)
        Try
            _errWindow.Close()
            _errWindow = Nothing
        Catch
        End Try
        If _DesignLicenseOK Then tlbLaunchFixer()
    End Sub
    ''' <summary>
    ''' When no error window exists, ShowIndicators stays False, so the indicators are switched off.
    ''' The display is rebuilt only when the flag actually changes.
    ''' </summary>
    Private Sub ToggleErrIndicator()
        SetCulture(AppCulture)
        Dim ShowIndicators As Boolean = False
        Try
            If Not _errWindow Is Nothing Then ShowIndicators = _errWindow.ShowIndicators
        Catch ex As Exception
            'if the error collection window didn't start yet, just ignore this.
        End Try
        If ShowIndicators <> _showIssueIndicatorsInErrWiz Then
            _showIssueIndicatorsInErrWiz = ShowIndicators
            CreateDisplayFromArrays(0.01)
        End If
    End Sub

    ''' <summary>
    ''' Solves both segments parametrically. The denominator is the 2D cross product of the two
    ''' direction vectors. It is zero for parallel or collinear segments, which are reported as not
    ''' intersecting even if they overlap.
    ''' </summary>
    Public Shared Function DoLinesIntersect(ByVal L1 As Line, L2 As Line, ByRef ptIntersection As Point) As Boolean
        Dim denominator As Double =
            ((L2.Y2 - L2.Y1) * (L1.X2 - L1.X1) - (L2.X2 - L2.X1) * (L1.Y2 - L1.Y1))
        If denominator = 0 Then
            Return False ' Lines are parallel.
        Else

            ' uA and uB are the fractions along L1 and L2. Both must lie within 0..1, endpoints
            ' included, for the crossing to lie on both segments. Example: L1 (0,0)-(2,2) and L2
            ' (0,2)-(2,0) give a denominator of -8, uA = uB = 0.5, and a point at (1,1).
            Dim uA As Double =
                ((L2.X2 - L2.X1) * (L1.Y1 - L2.Y1) -
                 (L2.Y2 - L2.Y1) * (L1.X1 - L2.X1)) / denominator
            Dim uB As Double =
                ((L1.X2 - L1.X1) * (L1.Y1 - L2.Y1) -
                 (L1.Y2 - L1.Y1) * (L1.X1 - L2.X1)) / denominator

            If uA >= 0 AndAlso uA <= 1 AndAlso uB >= 0 AndAlso uB <= 1 Then
                ' ptIntersection is written only when True is returned, so callers should ignore
                ' it after a False result.
                ptIntersection.X = L1.X1 + uA * (L1.X2 - L1.X1)
                ptIntersection.Y = L1.Y1 + uA * (L1.Y2 - L1.Y1)
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Uses 1-based body and feature numbers in the names: feature index 4 of body index 0, with 4
    ''' edges, becomes "Quad_1:5". For polygons, Type is set to the edge count itself. Features with
    ''' fewer than 3 edges keep their old name and type. The default of -1 processes every body.
    ''' </summary>
    Private Sub AutoNameBodies(Optional ByRef BodyNum As Integer = -1)
        Dim i, j, frombody, tobody As Integer
        If BodyNum > -1 Then
            frombody = BodyNum
            tobody = BodyNum
        Else
            frombody = 0
            tobody = Bodies.Length - 1
        End If
        For i = frombody To tobody
            For j = 0 To Bodies(i).Feature.Length - 1
                If Bodies(i).Feature(j).Edge.Length = 3 Then
                    Bodies(i).Feature(j).Name = "Tria_" & (i + 1).ToString & ":" & (j + 1).ToString
                    Bodies(i).Feature(j).Type = FeatureGeom.FeatureType.Triangle
                ElseIf Bodies(i).Feature(j).Edge.Length = 4 Then
                    Bodies(i).Feature(j).Name = "Quad_" & (i + 1).ToString & ":" & (j + 1).ToString
                    Bodies(i).Feature(j).Type = FeatureGeom.FeatureType.Quadrilateral
                ElseIf Bodies(i).Feature(j).Edge.Length > 4 Then
                    Bodies(i).Feature(j).Name = "Poly_" & (i + 1).ToString & ":" & (j + 1).ToString
                    Bodies(i).Feature(j).Type = Bodies(i).Feature(j).Edge.Length
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds the normal from three points. Pcommon and pEdgeEnd are edge 0's endpoints in the
    ''' order set by EdgeFlip(0), and pEdgeStart is edge 1's first point as oriented by EdgeFlip(1).
    ''' </summary>
    Private Sub CalculateNormalsAndAreas(Optional UpdateBody As Integer = -1)
        'get normals for each feature:
        Dim BodyNum, FeatureNum, B0, B1 As Integer
        Dim pEdgeStart As Point3D
        Dim pEdgeEnd As Point3D
        Dim Pcommon As Point3D
        Dim feature As FeatureGeom

        Dim Vector1, Vector2, Vectorc As Vector3D
        If UpdateBody = -1 Then
            B0 = 0
            B1 = Bodies.Length - 1
        Else
            B0 = UpdateBody
            B1 = UpdateBody
        End If
        For BodyNum = B0 To B1
            ' Bodies without features and features without edges are skipped, so their existing
            ' Normal and Area stay unchanged.
            If Not Bodies(BodyNum).Feature Is Nothing Then
                For FeatureNum = 0 To Bodies(BodyNum).Feature.Length - 1
                    If Not Bodies(BodyNum).Feature(FeatureNum).Edge Is Nothing Then
                        feature = Bodies(BodyNum).Feature(FeatureNum)
                        If feature.EdgeFlip(0) = False Then
                            Pcommon = Vertices(Edges(feature.Edge(0)).P(0)).Location
                            pEdgeEnd = Vertices(Edges(feature.Edge(0)).P(1)).Location
                        Else
                            pEdgeEnd = Vertices(Edges(feature.Edge(0)).P(0)).Location
                            Pcommon = Vertices(Edges(feature.Edge(0)).P(1)).Location
                        End If
                        If feature.EdgeFlip(1) Then
                            pEdgeStart = Vertices(Edges(feature.Edge(1)).P(1)).Location
                        Else
                            pEdgeStart = Vertices(Edges(feature.Edge(1)).P(0)).Location
                        End If
                        Vector1 = New Vector3D(pEdgeEnd.X - Pcommon.X, pEdgeEnd.Y - Pcommon.Y, pEdgeEnd.Z - Pcommon.Z)
                        Vector2 = New Vector3D(pEdgeStart.X - Pcommon.X, pEdgeStart.Y - Pcommon.Y, pEdgeStart.Z - Pcommon.Z)
                        ' The cross product's length is twice the area of the triangle spanned by
                        ' the three points. Example: Pcommon (0,0,0), pEdgeEnd (1,0,0) and
                        ' pEdgeStart (0,1,0) give (0,0,1), an Area of 0.5 and a Normal of (0,0,1).
                        ' Collinear points give length 0, and the division then makes the Normal's
                        ' components NaN.
                        Vectorc = Vector3D.CrossProduct(Vector1, Vector2)
                        Bodies(BodyNum).Feature(FeatureNum).Area = Vectorc.Length / 2
                        Bodies(BodyNum).Feature(FeatureNum).Normal = Vectorc / Vectorc.Length
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears every tag first, so vertices that no body edge references end up with an empty tag. A
    ''' vertex shared by several bodies keeps the tag of the highest body index, because later
    ''' bodies overwrite earlier ones.
    ''' </summary>
    Private Sub TagVertices()
        Dim VertIndex, BodyIndex, FeatureIndex, EdgeIndex As Integer

        For VertIndex = 0 To Vertices.Length - 1
            Vertices(VertIndex).Tag = ""
        Next

        For BodyIndex = 0 To Bodies.Length - 1
            For FeatureIndex = 0 To Bodies(BodyIndex).Feature.Length - 1
                For EdgeIndex = 0 To Bodies(BodyIndex).Feature(FeatureIndex).Edge.Length - 1

                    Vertices(Edges(Bodies(BodyIndex).Feature(FeatureIndex).Edge(EdgeIndex)).P(0)).Tag = "B" & BodyIndex.ToString
                    Vertices(Edges(Bodies(BodyIndex).Feature(FeatureIndex).Edge(EdgeIndex)).P(1)).Tag = "B" & BodyIndex.ToString
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Computes an axis-aligned bounding box from both endpoints of every feature edge. Vertices
    ''' shared by several edges are visited repeatedly, which does not change a min or max.
    ''' </summary>
    Private Sub UpdateBodyExtents(ByVal BodyNum As Integer)
        Dim maxX, maxY, maxZ, minX, minY, minZ As Double
        Dim curPt As Point3D
        Dim FeatureNum As Integer
        Dim EdgeNum As Integer
        curPt = New Point3D
        ' The starting values are the extreme doubles. A body with no features or edges therefore
        ' stores ExtentMin at Double.MaxValue and ExtentMax at Double.MinValue, so its minimum
        ' exceeds its maximum.
        minX = Double.MaxValue : minY = Double.MaxValue : minZ = Double.MaxValue
        maxX = Double.MinValue : maxY = Double.MinValue : maxZ = Double.MinValue
        If Not Bodies(BodyNum).Feature Is Nothing Then
            For FeatureNum = 0 To Bodies(BodyNum).Feature.Length - 1
                If Not Bodies(BodyNum).Feature(FeatureNum).Edge Is Nothing Then
                    For EdgeNum = 0 To Bodies(BodyNum).Feature(FeatureNum).Edge.Length - 1

                        With Vertices(Edges(Bodies(BodyNum).Feature(FeatureNum).Edge(EdgeNum)).P(0))
                            curPt.X = .Location.X : curPt.Y = .Location.Y : curPt.Z = .Location.Z
                            If curPt.X > maxX Then maxX = curPt.X
                            If curPt.Y > maxY Then maxY = curPt.Y
                            If curPt.Z > maxZ Then maxZ = curPt.Z
                            If curPt.X < minX Then minX = curPt.X
                            If curPt.Y < minY Then minY = curPt.Y
                            If curPt.Z < minZ Then minZ = curPt.Z
                        End With
                        With Vertices(Edges(Bodies(BodyNum).Feature(FeatureNum).Edge(EdgeNum)).P(1))
                            curPt.X = .Location.X : curPt.Y = .Location.Y : curPt.Z = .Location.Z
                            If curPt.X > maxX Then maxX = curPt.X
                            If curPt.Y > maxY Then maxY = curPt.Y
                            If curPt.Z > maxZ Then maxZ = curPt.Z
                            If curPt.X < minX Then minX = curPt.X
                            If curPt.Y < minY Then minY = curPt.Y
                            If curPt.Z < minZ Then minZ = curPt.Z
                        End With
                    Next
                End If
            Next
        End If

        Bodies(BodyNum).ExtentMax = New Point3D(maxX, maxY, maxZ)
        Bodies(BodyNum).ExtentMin = New Point3D(minX, minY, minZ)
    End Sub

    ''' <summary>
    ''' Mid positions are 1-based. Example: "#80FF0000" gives alpha &amp;H80 and red &amp;HFF, while
    ''' "{00FF00}" is read as opaque green. A string containing non-hex characters makes CByte
    ''' throw, and this function does not catch it.
    ''' </summary>
    Private Function ColorFromString(str As String) As Color
        'str is in either of 2 formats: RRGGBB or AARRGGBB
        Dim c As Color
        Dim aR, rr, gg, bb As Byte
        str = str.Replace("{", "")
        str = str.Replace("}", "")
        str = str.Replace("#", "")
        str = str.Replace(" ", "")
        ' Any cleaned string shorter than 8 characters is treated as RRGGBB with full alpha &HFF.
        If str.Length < 8 Then  'not ARGB
            aR = &HFF
            rr = CByte("&h" & Mid(str, 1, 2))
            gg = CByte("&h" & Mid(str, 3, 2))
            bb = CByte("&h" & Mid(str, 5, 2))
        Else
            aR = CByte("&h" & Mid(str, 1, 2))
            rr = CByte("&h" & Mid(str, 3, 2))
            gg = CByte("&h" & Mid(str, 5, 2))
            bb = CByte("&h" & Mid(str, 7, 2))
        End If
        c = Color.FromArgb(aR, rr, gg, bb)
        Return c
    End Function

    ''' <summary>
    ''' Copies the configuration into the working fields and applies it to the view.
    ''' </summary>
    Private Sub UpdateCFGParameters()

        UnitName = CFG.WorkUnits
        ' UnitScale is meters per work unit; for example, "in" gives 0.0254. A unit name not
        ' listed here leaves UnitScale at its previous value.
        Select Case UnitName.ToLower
            Case "m", "meter", "metre", "meters", "metres"
                UnitScale = 1.0F
            Case "cm", "centimeter", "centimetre", "centimeters", "centimetres"
                UnitScale = 0.01F
            Case "mm", "milimeter", "milimetre", "milimeters", "milimetres"
                UnitScale = 0.001F
            Case "in", "inch", "inches"
                UnitScale = 0.0254F
            Case "ft", "foot", "feet"
                UnitScale = 0.3048F
        End Select
        _STLinBinary = CFG.SaveSTLasBinary
        ' This setting is only ever switched off here and is never switched back on.
        If CFG.SurfaceMeshLoading.ToLower = "none" Then _LoadSurfacesFromPlanarElements = False
        _AnaglyphOffset = New Vector3D(CFG.Offset3D, 0.0, 0.0)
        _3DColorL = CFG.LH3DViewColor
        _3DColorR = CFG.RH3DViewColor
        _3DBackColorBottom = CFG.BackgroundColor3DBottom
        _3DBackColorTop = CFG.BackgroundColor3DTop
        _primOpacity = CFG.OpacityMain
        _auxOpacity = CFG.OpacityAux
        Dim Btm2D As Color = CFG.BackgroundColor2DBottom
        Dim top2D As Color = CFG.BackgroundColor2DTop
        _2DBackColorTop = top2D
        _2DBackColorBottom = Btm2D
        SetBackground(top2D, Btm2D)
        ' Existing lights are removed before one light is added per CFG.Lights entry, so calling
        ' this repeatedly does not stack up duplicate lights.
        RemoveAllAmbientLights()
        RemoveAllDirectionalLights()
        Dim cfgLights() As String = CFG.Lights
        Dim Lc, Rc As Color
        Lc = CFG.LH3DViewColor
        Rc = CFG.RH3DViewColor
        For vCount As Integer = 0 To cfgLights.Length - 1
            SetLights(LightType.Custom, Lc, Rc, cfgLights(vCount))
        Next
        ' Slot layout: 0 to 2 hold the mouse X, Y and W sensitivities, 3 to 5 the spaceball
        ' translation sensitivities, and 6 to 8 the spaceball rotation sensitivities.
        mSensitivities(0) = CFG.MouseSensitivityX
        mSensitivities(1) = CFG.MouseSensitivityY
        mSensitivities(2) = CFG.MouseSensitivityW
        mSensitivities(3) = CFG.SpaceballTransSensitivityX
        mSensitivities(4) = CFG.SpaceballTransSensitivityY
        mSensitivities(5) = CFG.SpaceballTransSensitivityZ
        mSensitivities(6) = CFG.SpaceballRotSensitivityX
        mSensitivities(7) = CFG.SpaceballRotSensitivityY
        mSensitivities(8) = CFG.SpaceballRotSensitivityZ
        If CFG.UseSpaceball Then
            If Not Init3DMouse() Then
                MsgBox(LANG.Translate("Failed to load 3D Mouse"))
            End If
        Else
            ' Disconnects the device only if it exists and is connected, so turning the spaceball
            ' off never touches an absent device.
            If (Not TDXDevice Is Nothing) AndAlso (TDXDevice.IsConnected = True) Then
                TDXDevice.Disconnect()
            End If
        End If
        If CFG.IconsSize.ToLower = "large" Then
            ImgOpen.Height = 40
        Else
            ImgOpen.Height = 25
        End If
        ToolBarTrayTop.Margin = New Thickness(0)
        ToolBarTrayTop.UpdateLayout()
        ToolBarTrayBottom.Margin = New Thickness(0)
        ToolBarTrayBottom.UpdateLayout()

    End Sub

    ''' <summary>
    ''' Sets each vertex normal to the arithmetic mean of the normals of the features listed in its
    ''' UsedBy, as {body, feature} Integer() pairs that AssociateVertices rebuilds when requested.
    ''' The mean is not renormalized: unit normals (1,0,0) and (0,1,0) average to (0.5,0.5,0), with
    ''' a length of about 0.707. Every vertex marked VertUsed must have at least one UsedBy entry.
    ''' </summary>
    Private Sub VertexNormalsCalc(Optional BodyNumber As Integer = -1, Optional ReAssociateVerts As Boolean = True)
        Dim list As New ArrayList
        Dim tmpData() As Integer
        If ReAssociateVerts Then AssociateVertices()
        If BodyNumber = -1 Then
            For Vindex = 0 To Vertices.Length - 1
                If Vertices(Vindex).VertUsed = True Then
                    Dim tmp = Vertices(Vindex).UsedBy
                    Dim FeatureIndexs(tmp.Count - 1) As Integer
                    Dim BodyIndexes(tmp.Count - 1) As Integer
                    For Find = 0 To tmp.Count - 1
                        tmpData = CType(tmp(Find), Integer())
                        BodyIndexes(Find) = tmpData(0)
                        FeatureIndexs(Find) = tmpData(1)
                    Next
                    tmp = Nothing
                    Dim TotalNormal As Vector3D = Bodies(BodyIndexes(0)).Feature(FeatureIndexs(0)).Normal
                    For Findex = 1 To FeatureIndexs.Length - 1
                        TotalNormal = Vector3D.Add(TotalNormal, Bodies(BodyIndexes(Findex)).Feature(FeatureIndexs(Findex)).Normal)
                    Next
                    TotalNormal = Vector3D.Divide(TotalNormal, FeatureIndexs.Length)
                    Vertices(Vindex).VertNormal = TotalNormal
                End If
            Next
        Else
            For Vindex = 0 To Vertices.Length - 1
                If Vertices(Vindex).VertUsed = True Then
                    Dim tmp = Vertices(Vindex).UsedBy
                    ' A vertex is selected by the body of its first UsedBy entry only. Its average
                    ' still includes features from other bodies that share it.
                    If CType(tmp(0), Integer())(0) = BodyNumber Then
                        Dim FeatureIndexs(tmp.Count - 1) As Integer
                        Dim BodyIndexes(tmp.Count - 1) As Integer
                        For Find = 0 To tmp.Count - 1
                            tmpData = CType(tmp(Find), Integer())
                            BodyIndexes(Find) = tmpData(0)
                            FeatureIndexs(Find) = tmpData(1)
                        Next
                        tmp = Nothing
                        Dim TotalNormal As Vector3D = Bodies(BodyIndexes(0)).Feature(FeatureIndexs(0)).Normal
                        For Findex = 1 To FeatureIndexs.Length - 1
                            TotalNormal = Vector3D.Add(TotalNormal, Bodies(BodyIndexes(Findex)).Feature(FeatureIndexs(Findex)).Normal)
                        Next
                        TotalNormal = Vector3D.Divide(TotalNormal, FeatureIndexs.Length)
                        Vertices(Vindex).VertNormal = TotalNormal
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns one body's volume when BodyNumber is given and the total of all bodies otherwise.
    ''' Each body's own result is also stored in its Volume field.
    ''' </summary>
    Private Function BodyVolumeCalc(Optional BodyNumber As Integer = -1) As Double
        Dim FromBody, ToBody As Integer
        Dim BVolume, V, zmin, Vfeat As Double
        Dim pts() As Point3D
        If BodyNumber = -1 Then
            FromBody = 0
            ToBody = Bodies.Length - 1
        Else
            FromBody = BodyNumber
            ToBody = BodyNumber
        End If
        Dim vmath As New VolumeMath
        Dim fptr As FeatureGeom
        Dim p As Integer
        vmath.SetVerticalVector = New Vector3D(0, 0, 1)
        vmath.SetZFloor = -10.0
        ' Each feature's VertexPoints must be current before the per-feature polygons are built,
        ' so they are refreshed first.
        UpdateFeatureVertices()
        V = 0
        For BodyNum = FromBody To ToBody
            Vfeat = 0
            zmin = Bodies(BodyNum).ExtentMin.Z
            ' Places the floor about two units below the body's lowest point. Example: ExtentMin.Z
            ' of -3.4 rounds to -3, giving a floor of -5. This per-body value replaces the initial
            ' -10. Math.Round rounds halves to even, so -2.5 becomes -2.
            zmin = Math.Round(zmin)
            zmin = zmin - 2
            vmath.SetZFloor = zmin
            For FeatureNum = 0 To Bodies(BodyNum).Feature.Length - 1
                fptr = Bodies(BodyNum).Feature(FeatureNum)
                ReDim pts(fptr.VertexPoints.Length - 1)
                For p = 0 To fptr.VertexPoints.Length - 1
                    pts(p) = Vertices(fptr.VertexPoints(p)).Location
                Next
                vmath.SetNormal = fptr.Normal
                Dim v1 As Double
                ' The feature's vertex locations and normal, together with the floor and vertical
                ' axis set above, determine each feature's contribution, which is added to the
                ' body total.
                v1 = vmath.PrismatoidVolume(pts)
                Vfeat += v1
                fptr = Nothing
            Next
            Bodies(BodyNum).Volume = Vfeat
            V += Vfeat
        Next
        If BodyNumber > -1 Then
            BVolume = Vfeat
        Else
            BVolume = V
        End If
        Return BVolume
    End Function
    ''' <summary>
    ''' Sums the feature areas stored by CalculateNormalsAndAreas. A NaN total is returned as 0.
    ''' </summary>
    Private Function BodySurfaceArea(BodyIndex As Integer) As Double
        Dim I As Integer
        Dim BArea As Double = 0
        If Not Bodies(BodyIndex).Feature Is Nothing Then
            For I = 0 To Bodies(BodyIndex).Feature.Length - 1
                BArea += Bodies(BodyIndex).Feature(I).Area
            Next
        Else
            BArea = 0
        End If
        If Not Double.IsNaN(BArea) Then
            Return BArea
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Counts the distinct vertex indices among the endpoints of edges that are both used by the
    ''' feature (EdgeUse) and enabled (UseEdge). The list grows in steps of 10000 and is then
    ''' sorted, so equal indices become adjacent and each run counts once.
    ''' </summary>
    Private Function NumberOfVerticesInBody(BodyIndex As Integer) As Integer
        Dim cFeature As Integer
        Dim nFeatures As Integer
        Dim cEdge As Integer
        Dim nEdges As Integer
        Dim ptList(10000) As Long
        Dim PtCount As Integer
        Dim lastPt As Long
        Dim NodeCount As Integer
        Dim HasInvalid As Boolean = False
        Try
            nFeatures = Bodies(BodyIndex).Feature.Length
            For cFeature = 0 To nFeatures - 1
                nEdges = Bodies(BodyIndex).Feature(cFeature).Edge.Length
                For cEdge = 0 To nEdges - 1
                    If Bodies(BodyIndex).Feature(cFeature).EdgeUse(cEdge) Then
                        If PtCount >= ptList.Length - 1 Then ReDim Preserve ptList(ptList.Length + 10000)
                        If Edges(Bodies(BodyIndex).Feature(cFeature).Edge(cEdge)).UseEdge Then
                            ptList(PtCount) = Edges(Bodies(BodyIndex).Feature(cFeature).Edge(cEdge)).P(0)
                            PtCount += 1
                            ptList(PtCount) = Edges(Bodies(BodyIndex).Feature(cFeature).Edge(cEdge)).P(1)
                            PtCount += 1
                            ' A product of zero means one of the endpoints is index 0. Index 0 is
                            ' mixed with unfilled zero slots and skipped in the run count, so this
                            ' flag adds it back as a single vertex.
                            If ptList(PtCount - 1) * ptList(PtCount - 2) = 0 Then
                                HasInvalid = True
                            End If
                        End If
                    End If
                Next
            Next
            ReDim Preserve ptList(PtCount)
            Array.Sort(ptList)
            ' Skips the leading zeros left by sorting before counting runs. Example: indices 0, 5,
            ' 5 and 7 give the runs 5 and 7, plus 1 for index 0, so 3.
            For cFeature = 0 To ptList.Length - 1
                If ptList(cFeature) <> 0 Then Exit For
            Next
            lastPt = ptList(cFeature)
            NodeCount = 1
            For cEdge = cFeature + 1 To ptList.Length - 1
                If ptList(cEdge) <> lastPt Then
                    NodeCount += 1
                    lastPt = ptList(cEdge)
                End If
            Next
            If HasInvalid Then NodeCount += 1
            Return NodeCount
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Counts the distinct edge indices that are both used by the feature and enabled. An edge
    ''' shared by two features is listed twice, and sorting merges the copies into one run. Edge
    ''' index 0 is excluded from the runs and, when present, counted once through HasInvalid.
    ''' </summary>
    Private Function NumberOfEdgesInBody(BodyIndex As Integer) As Integer
        Dim cFeature As Integer
        Dim nFeatures As Integer
        Dim cEdge As Integer
        Dim EdgeList(10000) As Integer
        Dim EdgeCount As Integer
        Dim lastEdge As Integer
        Dim NodeCount As Integer
        Dim HasInvalid As Boolean = False
        Dim ptrFeature As FeatureGeom
        Dim nE As Integer
        Try
            nFeatures = Bodies(BodyIndex).Feature.Length
            For cFeature = 0 To nFeatures - 1
                ptrFeature = Bodies(BodyIndex).Feature(cFeature)
                nE = ptrFeature.Edge.Length
                For cEdge = 0 To nE - 1
                    If EdgeCount >= EdgeList.Length - 1 Then ReDim Preserve EdgeList(EdgeList.Length + 100000)
                    If ptrFeature.EdgeUse(cEdge) Then
                        If Edges(ptrFeature.Edge(cEdge)).UseEdge Then
                            EdgeList(EdgeCount) = ptrFeature.Edge(cEdge)
                            If EdgeList(EdgeCount) = 0 Then HasInvalid = True
                            EdgeCount += 1
                        Else ' not a valid (visible) edge
                            'the vertexnodes of this edge will be included in any case as the start and end of other edges.
                        End If
                    Else ' not adjacent to this feature.
                        'the vertexnodes of this edge will be included in any case as the start and end of other edges.
                    End If
                Next
                ptrFeature = Nothing
            Next
            ' With no qualifying edges, this creates an empty array, the check below sets the
            ' count to 0, and the function returns 0.
            ReDim Preserve EdgeList(EdgeCount - 1)
            Array.Sort(EdgeList)
            For cFeature = 0 To EdgeList.Length - 1
                If EdgeList(cFeature) <> 0 Then Exit For
            Next
            If cFeature < EdgeList.Length Then
                lastEdge = EdgeList(cFeature)
                NodeCount = 1
            Else
                lastEdge = 0
                NodeCount = 0
            End If
            For cEdge = cFeature + 1 To EdgeList.Length - 1
                If EdgeList(cEdge) <> lastEdge Then
                    NodeCount += 1
                    lastEdge = EdgeList(cEdge)
                End If
            Next
            If HasInvalid Then NodeCount += 1
            Return NodeCount
        Catch ex As Exception
            Return -1
        End Try
    End Function

End Class

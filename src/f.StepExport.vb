' Writes the model's non-suppressed bodies as an ISO 10303-21 (STEP) text of planar faces, either
' to FileName or, when OutputData is passed in non-Nothing, into a Byte array returned through
' OutputData. SaveSTP converts the geometry to the export unit, then builds a header string plus a
' line array RData whose entity ids come from one running counter. The blocks are emitted in a
' fixed order: solid headers, directions, vectors, points, vertices, lines, edge curves, two
' oriented-edge sets, edge loops, face bounds, plane placements, planes, faces and shells. Later
' blocks find earlier entities by id arithmetic on block sizes, so the order and the filters of
' these blocks must stay in step. A step marker is reported with any error, and a ten-second
' DispatcherTimer runs during the export. Option Compare Text makes the "SUPPRESSED" comparisons
' case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports LogicNP.CryptoLicensing

Partial Public Class f
    Inherits Window

#Region "Input Output Files"


#Region "Export STP"


    ''' <summary>
    ''' FileName is the target path and also names the header and the product. Verbose only controls
    ''' the message box shown when no directions are found. outName seeds UseFileName when that
    ''' member is still Nothing.
    ''' </summary>
    Private Sub SaveSTP(ByRef FileName As String, Optional ByVal Verbose As Boolean = True, Optional ByRef OutputData As Object = Nothing, Optional ByVal outName As String = "body")
        ' Creating the status timer is best effort: any failure here is swallowed, so the export
        ' still runs without periodic ticks.
        Try
            '== Start status timer
            Me.updateTimer = New DispatcherTimer()
            ' The arguments are (days, hours, minutes, seconds, milliseconds), so updateTimer_Tick
            ' fires every ten seconds until the Finally block stops the timer.
            updateTimer.Interval = New TimeSpan(0, 0, 0, 10, 0)
            AddHandler updateTimer.Tick, AddressOf Me.updateTimer_Tick
            updateTimer.Start()
        Catch ex As Exception

        End Try

        ' ES is a step marker advanced through the method; on an exception the catch copies it
        ' into AppErrs.FnName and the status line.
        Dim ES As String = ""

        ' Data collects the header and the Graphical output, which are written ahead of every
        ' RData line.
        Dim Data As String = ""

        Try

            ES = "0"

            Dim Demo As Boolean = False
            Dim d As Integer = CFG.RoundInputDecimals

            ' RData holds one STEP line per element, indexed by ln. It starts with 100001 slots,
            ' and each block below grows it with ReDim Preserve before writing, so any block that
            ' adds lines needs a matching capacity check.
            Dim RData(100000) As String

            '== convert to desired units for export

            ModifyUnits(CFG.WorkUnits, CFG.STPExportUnit, f.MeshSource.OBJ)

            ES = "1"

            '== Prepare and Re-open export file
            Dim SWStream As IO.StreamWriter = Nothing

            ' Splitting the path on backslashes leaves the bare file name as the last segment,
            ' which is what STPHeader receives.
            Dim fsep() As Char = {"\"}

            Dim nfSegs() As String = FileName.Split(fsep)

            ' sp splits both the strings returned by SortConnectedEdges and the per-body face id
            ' lists.
            Dim sp() As Char = {","}

            '== Calculate holes for each body
            Dim nHoles As Integer = GetNumberOfHoles()

            ' ln is the next free RData index. i is the next STEP entity id and, from the
            ' direction block on, grows by one for each entity line.
            Dim ln As Integer = 0

            Dim i As Integer = 0

            '== Update edge usage table
            UpdateEdgeUse()

            Dim nBodies As Integer = 0

            ' This first count of non-suppressed bodies is reset and recounted when the shells are
            ' written.
            For n As Integer = 0 To Bodies.Length - 1
                '== checks suppression
                If BodiesDisplay(n).Representation.ToUpper <> "SUPPRESSED" Then nBodies += 1
            Next

            ES = "2"

            Dim nEdgesUsed As Integer = 0

            ' nEdgesUsed is the size of each per-edge block (lines, edge curves and both
            ' oriented-edge sets). Later references are computed from it, so it must equal the
            ' number of LINE entities actually written.
            For n As Integer = 0 To Edges.Length - 1
                If Edges(n).UseEdge Then nEdgesUsed += 1
            Next

            ES = "3"

            '== Calculate directions
            Dim vecInd(0) As Integer

            ' Directions fills vecInd, which is read later as a map from edge index to position in
            ' vectors, and returns the direction vectors. A result of Nothing means there is
            ' nothing to export.
            Dim vectors() As Media3D.Vector3D = Directions(vecInd)

            If vectors Is Nothing Then
                If Verbose Then MsgBox(Lang.Translate("No valid data to export. Check the valididy of the data and settings. Consult the help file for information on how to set the import/export options", "."))

                Call StatusUpdate(Lang.Translate("Export terminated", "."), True)

                ' Leaving here still runs the Finally block, so the timer is stopped.
                Exit Sub
            End If

            ' ldi(k) will hold the entity id of DIRECTION k.
            Dim ldi(vectors.Length - 1) As Integer

            ES = "4"

            '== Write header
            Data += STPHeader(nfSegs(nfSegs.Length - 1))

            '== Write bodies
            Dim fName As String = My.Computer.FileSystem.GetFileInfo(FileName).Name.Replace(" ", "_")

            Dim fNamed() As String

            Dim PartsBodyIdList(0) As Integer

            ' UseFileName persists between calls. When it is Nothing it is set to outName, so the
            ' next export takes the first branch and uses the last dot-separated part of that
            ' name.
            If UseFileName IsNot Nothing Then
                fNamed = UseFileName.Split({"."c}, StringSplitOptions.RemoveEmptyEntries)
            Else
                fNamed = {outName, "stp"}
                UseFileName = outName
            End If

            ' Single quotes are replaced because STEP strings are delimited by them.
            fName = fName.Replace("'", "_")

            ' String.Replace is case-sensitive even under Option Compare Text, so only a
            ' lower-case ".stp" is rewritten. For example, "my part.stp" with UseFileName Nothing
            ' and outName "body" becomes "my_part_stp".
            fName = fName.Replace(".stp", "_" & fNamed(fNamed.Length - 1))

            ES = "5"

            ' Graphical appends its entities to Data and leaves the ids reserved for the solids in
            ' PartsBodyIdList; its last element decides where numbering continues.
            Data += Graphical(PartsBodyIdList, "", 1, fName)

            For n As Integer = 0 To PartsBodyIdList.Length - 1
                ' Each solid line is left open after ",#". Once the shells exist, its CLOSED_SHELL
                ' id is appended, which works because these lines occupy RData(0) onward. Quotes
                ' in the body name are doubled, as STEP string escaping requires.
                RData(ln) = "#" & PartsBodyIdList(n).ToString & "=MANIFOLD_SOLID_BREP('" & Replace(Me.Bodies(n).Name, "'", "''") & "',#"
                ln += 1
                i += 1
            Next

            ' The increments of i in the loop above are discarded here; numbering resumes one past
            ' the last reserved solid id.
            i = PartsBodyIdList(PartsBodyIdList.Length - 1) + 1

            '== Add Direction Data

            ES = "6"

            ' This reserves room for one DIRECTION and one VECTOR per vector.
            If RData.Length < ln + vectors.Length * 2 Then ReDim Preserve RData(RData.Length + vectors.Length * 2 + 10000)

            ES = "7"

            For n As Integer = 0 To vectors.Length - 1

                ' Coordinates use scientific format, and replacing commas gives a decimal point
                ' under cultures that use a comma separator.
                RData(ln) = "#" & i.ToString & "=DIRECTION('',(" & Format(vectors(n).X, "0.00000000E00").Replace(",", ".") & "," & Format(vectors(n).Y, "0.00000000E00").Replace(",", ".") & "," & Format(vectors(n).Z, "0.00000000E00").Replace(",", ".") & "));"

                ldi(n) = i
                ln += 1
                i += 1
            Next

            ES = "8"

            For n As Integer = 0 To vectors.Length - 1
                ' VECTOR k points back vectors.Length ids to DIRECTION k, with unit magnitude. For
                ' example, with directions #10..#12 the vectors are #13..#15 and #13 refers to
                ' #10, so a direction's VECTOR id is ldi(k) + vectors.Length.
                RData(ln) = "#" & i.ToString & "=VECTOR('',#" & (i - vectors.Length).ToString & ",1.);"
                ln += 1
                i += 1
            Next

            '== Add Vertices to edge data
            ES = "9"

            If RData.Length < ln + Vertices.Length * 2 Then ReDim Preserve RData(RData.Length + Vertices.Length * 2 + 10000)

            StatusUpdate(Lang.Translate("Writing Vertices", " ... "), False)

            ' NV must equal the number of vertices with VertUsed set, because the VERTEX_POINT
            ' block below pairs each point with its vertex by subtracting NV.
            Dim NV As Integer = VertexUseCheck()

            ES = "10"

            ' ind maps a vertex index to its CARTESIAN_POINT id; unused vertices keep 0.
            Dim ind(Vertices.Length - 1) As Integer

            For n As Integer = 0 To Vertices.Length - 1
                If Vertices(n).VertUsed Then
                    If Demo Then
                        RData(ln) = "#" & i.ToString & "=CARTESIAN_POINT('',(" & Format(Math.Round(Vertices(n).Location.X, d), "0.000000E00").Replace(",", ".") & "," & Format(Math.Round(Vertices(n).Location.Y, d), "0.000000E00").Replace(",", ".") & "," & Format(Math.Round(Vertices(n).Location.Z, d), "0.000000E00").Replace(",", ".") & "));"
                    Else
                        RData(ln) = "#" & i.ToString & "=CARTESIAN_POINT('',(" & Format(Vertices(n).Location.X, "0.000000E00").Replace(",", ".") & "," & Format(Vertices(n).Location.Y, "0.000000E00").Replace(",", ".") & "," & Format(Vertices(n).Location.Z, "0.000000E00").Replace(",", ".") & "));"

                    End If
                    ind(n) = i
                    ln += 1
                    i += 1
                End If
            Next

            ES = "11"

            For n As Integer = 0 To NV - 1
                ' Each VERTEX_POINT refers to the point written NV entries earlier, which gives
                ' vertex n the id ind(n) + NV; the edge curves rely on this.
                RData(ln) = "#" & i.ToString & "=VERTEX_POINT('',#" & (i - NV).ToString & ");"
                ln += 1
                i += 1
            Next
            ES = "12"

            Call StatusUpdate(NV.ToString & " " & Lang.Translate("written"), True)

            Call StatusUpdate(Lang.Translate("Writing Edges", " ... "), False)

            '== Write edges
            If RData.Length < ln + Edges.Length * 4 Then ReDim Preserve RData(RData.Length + Edges.Length * 4 + 10000)

            ES = "13"

            ' Edind maps an edge index to its LINE id. Every later per-edge id is Edind plus a
            ' multiple of nEdgesUsed.
            Dim Edind(Edges.Length - 1) As Integer

            Dim j As Integer = 0
            Dim LineErrsShown As Boolean = False

            For n As Integer = 0 To Edges.Length - 1
                If Edges(n) IsNot Nothing Then
                    If Edges(n).UseEdge Then
                        Dim p1 As String
                        Dim p2 As String

                        Try
                            ' The LINE starts at the edge's first vertex point and runs along the
                            ' VECTOR of the direction that vecInd assigns to this edge.
                            p1 = (ind(Edges(n).P(0))).ToString
                            p2 = (ldi(vecInd(n)) + vectors.Length).ToString

                            RData(ln) = "#" & i.ToString & "=LINE('',#" & p1 & ",#" & p2 & ");"

                            Edind(n) = i

                            ln += 1
                            i += 1
                            j += 1
                        Catch ex As Exception
                            ' An edge whose LINE can't be built, for example because an index
                            ' falls outside ind or vecInd, is dropped from every later block and
                            ' from nEdgesUsed, which keeps the block sizes equal. Only the first
                            ' such failure is reported.
                            Edges(n).UseEdge = False
                            nEdgesUsed -= 1
                            If Not LineErrsShown Then
                                Call StatusUpdate("Error in Edge Output... Attempting to continue", True)

                                LineErrsShown = True
                            End If
                        End Try
                    End If
                End If
            Next

            j = 0

            '== Connect Vertices

            ES = "14"

            ' EDGE_CURVE uses the same filter and order as the LINE loop, so edge n's curve lands
            ' at Edind(n) + nEdgesUsed.
            For n As Integer = 0 To Edges.Length - 1
                If Edges(n).UseEdge Then
                    ' Adding NV to a point id gives the matching VERTEX_POINT.
                    RData(ln) = "#" & i.ToString & "=EDGE_CURVE('',#" & ((ind(Edges(n).P(0)) + NV)).ToString & ",#" & ((ind(Edges(n).P(1)) + NV)).ToString & ",#" & Edind(n).ToString & ",.T.);"
                    ln += 1
                    i += 1
                    j += 1
                End If
            Next

            ES = "15"

            '== Create oriented edges
            For n As Integer = 0 To Edges.Length - 1
                If Edges(n).UseEdge Then
                    ' The forward oriented edges also follow edge order, so i - nEdgesUsed is this
                    ' edge's curve and its own id is Edind(n) + 2 * nEdgesUsed.
                    RData(ln) = "#" & i.ToString & "=ORIENTED_EDGE('',*,*,#" & (i - nEdgesUsed).ToString & ",.T.);"
                    ln += 1
                    i += 1
                End If
            Next

            ES = "16"

            For n As Integer = 0 To Edges.Length - 1
                If Edges(n).UseEdge Then
                    ' The reversed set starts another nEdgesUsed later, so the curve is 2 *
                    ' nEdgesUsed back and this id is Edind(n) + 3 * nEdgesUsed. For example, with
                    ' 4 used edges and LINEs at #40..#43, the curves are #44..#47, the forward
                    ' edges #48..#51 and the reversed edges #52..#55.
                    RData(ln) = "#" & i.ToString & "=ORIENTED_EDGE('',*,*,#" & (i - 2 * nEdgesUsed).ToString & ",.F.);"
                    ln += 1
                    i += 1
                End If
            Next

            ES = "17"

            Call StatusUpdate(nEdgesUsed.ToString & " " & Lang.Translate("written"), True)

            ' An expired trial session ends the export here, before anything is written.
            If AppSettings.isTimeExpired Then TrialProcessExpired() : Exit Sub

            '== Write facets

            Call StatusUpdate(Lang.Translate("Writing Facets", " ... "), False)

            ' eCount is the largest feature count of any non-suppressed body and sizes the second
            ' dimension of the per-feature id tables; eTotCount is the total number of those
            ' features.
            Dim eCount As Integer = 0
            Dim eTotCount As Integer = 0

            For n As Integer = 0 To Bodies.Length - 1
                '== checks suppression
                If BodiesDisplay(n).Representation <> "SUPPRESSED" Then
                    If Bodies(n).Feature.Length > eCount Then eCount = Bodies(n).Feature.Length
                    eTotCount += Bodies(n).Feature.Length
                End If
            Next

            ES = "18"

            ' Reserves about five entities per feature and two per hole.
            If RData.Length < ln + 5 * eTotCount + 2 * nHoles Then ReDim Preserve RData(RData.Length + 5 * eTotCount + 2 * nHoles + 10000)

            '== Write loops for each feature

            Dim ec(Bodies.Length - 1, eCount) As Integer
            ' ec(n, fn) holds the EDGE_LOOP id of a feature's outer loop and stays 0 when no loop
            ' is written. ecHoles is indexed by holeIdx, which runs across all bodies rather than
            ' per body, with 10 columns beyond nHoles.
            Dim ecHoles(Bodies.Length - 1, nHoles + 10) As Integer
            Dim holeIdx As Integer

            ES = "19"

            '== Write body loops
            For n As Integer = 0 To Bodies.Length - 1
                If BodiesDisplay(n).Representation <> "SUPPRESSED" Then
                    For fn As Integer = 0 To Bodies(n).Feature.Length - 1

                        '== Record exterior edge loop and extract information
                        RData(ln) = "#" & i.ToString & "=EDGE_LOOP('',("

                        Dim f As FeatureGeom = Bodies(n).Feature(fn)
                        Dim etx(f.Edge.Length - 1) As String
                        ' jj counts the outer-loop edges kept in etx.
                        Dim jj As Integer = 0

                        For e As Integer = 0 To f.Edge.Length - 1
                            If Edges(f.Edge(e)).UseEdge Then
                                ' Edges flagged in IsHoleEdge belong to an inner loop and are left
                                ' out of the outer loop.
                                If (f.IsHoleEdge Is Nothing OrElse f.IsHoleEdge.Length < e - 1 OrElse Not f.IsHoleEdge(e)) Then
                                    If f.EdgeFlip(e) Then
                                        ' Each key is four 7-digit fields: start vertex, end
                                        ' vertex (swapped when EdgeFlip is False), global edge
                                        ' index, and position e in the feature. These fields give
                                        ' SortConnectedEdges what it needs to chain the edges.
                                        etx(jj) = Format(Edges(f.Edge(e)).P(0), "0000000") & Format(Edges(f.Edge(e)).P(1), "0000000") & Format(f.Edge(e), "0000000") & Format(e, "0000000")
                                    Else
                                        etx(jj) = Format(Edges(f.Edge(e)).P(1), "0000000") & Format(Edges(f.Edge(e)).P(0), "0000000") & Format(f.Edge(e), "0000000") & Format(e, "0000000")

                                    End If
                                    jj += 1
                                    Continue For
                                End If
                            End If

                            '== Remove not used edges
                            If Edges(f.Edge(e)).AssocFeats.Count <= 2 Then
                                ' An unused, non-hole edge shared by at most two features is
                                ' marked unused for this feature, which removes it from the
                                ' reference-direction choice when placements are written.
                                If (f.IsHoleEdge Is Nothing OrElse f.IsHoleEdge.Length < e - 1 OrElse Not f.IsHoleEdge(e)) Then
                                    f.EdgeUse(e) = False
                                End If
                            End If

                        Next

                        ' Fewer than three usable edges can't bound a face. In that case the
                        ' partial EDGE_LOOP in RData(ln) is overwritten by the next line because
                        ' ln doesn't advance, ec stays 0, and the feature gets no bounds or face.
                        If jj >= 3 Then

                            ReDim Preserve etx(jj - 1)
                            ' Each returned entry is read as two comma-separated fields: the first
                            ' indexes Edind (a global edge) and the second indexes EdgeFlip (the
                            ' edge's position in this feature).
                            Dim eCon() As String = SortConnectedEdges(etx, True)
                            Dim jjj As Integer = 0

                            For nEdge As Integer = 0 To eCon.Length - 1
                                If (jjj > 0) Then RData(ln) += ","
                                Dim NevTemp() As String = eCon(nEdge).Split(sp)
                                ' A flipped edge is referenced through its forward oriented edge
                                ' (Edind + 2 * nEdgesUsed); otherwise the reversed one (Edind + 3
                                ' * nEdgesUsed) is used.
                                If f.EdgeFlip(NevTemp(1)) Then
                                    RData(ln) += "#" & (Edind(NevTemp(0)) + 2 * nEdgesUsed).ToString
                                Else
                                    RData(ln) += "#" & (Edind(NevTemp(0)) + 3 * nEdgesUsed).ToString
                                End If
                                jjj += 1
                            Next
                            RData(ln) += "));"

                            ec(n, fn) = i
                            i += 1
                            ln += 1

                            ' f is released here, so the hole section reads the feature from
                            ' Bodies again.
                            f = Nothing

                            If Bodies(n).Feature(fn).FeatureHasVoids Then

                                '== Record interior hole loops and extract information
                                For hole As Integer = 0 To Bodies(n).Feature(fn).Holes.Length - 1

                                    RData(ln) = "#" & i.ToString & "=EDGE_LOOP('',("

                                    Dim FH As HoleGeom = Bodies(n).Feature(fn).Holes(hole)

                                    Dim eth(FH.Edge.Length - 1) As String
                                    Dim jth As Integer = 0

                                    ' Hole loops keep every used edge, without the IsHoleEdge
                                    ' filter or the three-edge minimum applied to outer loops.
                                    For e As Integer = 0 To FH.Edge.Length - 1
                                        If Edges(FH.Edge(e)).UseEdge Then

                                            If FH.EdgeFlip(e) Then
                                                eth(jth) = Format(Edges(FH.Edge(e)).P(0), "0000000") & Format(Edges(FH.Edge(e)).P(1), "0000000") & Format(FH.Edge(e), "0000000") & Format(e, "0000000")
                                            Else
                                                eth(jth) = Format(Edges(FH.Edge(e)).P(1), "0000000") & Format(Edges(FH.Edge(e)).P(0), "0000000") & Format(FH.Edge(e), "0000000") & Format(e, "0000000")
                                            End If
                                            jth += 1

                                        End If
                                    Next

                                    ReDim Preserve eth(jth - 1)

                                    Dim eConh() As String = SortConnectedEdges(eth, True)

                                    jth = 0
                                    For nEdge As Integer = 0 To eConh.Length - 1
                                        If jth > 0 Then RData(ln) += ","
                                        Dim NevTemp() As String = eConh(nEdge).Split(sp)
                                        If FH.EdgeFlip(NevTemp(1)) Then
                                            RData(ln) += "#" & (Edind(NevTemp(0)) + 2 * nEdgesUsed).ToString
                                        Else
                                            RData(ln) += "#" & (Edind(NevTemp(0)) + 3 * nEdgesUsed).ToString
                                        End If
                                        jth += 1
                                    Next

                                    RData(ln) += "));"

                                    ' FeatureAssoc stores the hole's global slot so that the
                                    ' FACE_BOUND and ADVANCED_FACE blocks can find this loop's id
                                    ' in ecHoles and efbh.
                                    FH.FeatureAssoc = holeIdx
                                    ecHoles(n, holeIdx) = i

                                    holeIdx += 1
                                    i += 1
                                    ln += 1

                                    FH = Nothing
                                Next

                            End If

                        End If

                    Next

                End If
            Next

            ES = "20"

            Dim efb(Bodies.Length - 1, eCount) As Integer
            Dim efbh(Bodies.Length - 1, nHoles) As Integer

            For n As Integer = 0 To Bodies.Length - 1
                If BodiesDisplay(n).Representation <> "SUPPRESSED" Then
                    For fn As Integer = 0 To Bodies(n).Feature.Length - 1
                        ' Features without an outer loop get no bounds, and efb stays 0 for them.
                        If ec(n, fn) = 0 Then Continue For
                        RData(ln) = "#" & i.ToString & "=FACE_OUTER_BOUND('',#" & ec(n, fn).ToString & ",.T.);"
                        efb(n, fn) = i
                        ln += 1
                        i += 1

                        Dim f As FeatureGeom = Bodies(n).Feature(fn)

                        If f.FeatureHasVoids Then
                            '== Add inner voids
                            For hole As Integer = 0 To f.Holes.Length - 1

                                ' Inner bounds reach their hole loops through FeatureAssoc and
                                ' record their own ids in efbh at the same slot.
                                RData(ln) = "#" & i.ToString & "=FACE_BOUND('',#" & ecHoles(n, f.Holes(hole).FeatureAssoc).ToString & ",.T.);"

                                efbh(n, f.Holes(hole).FeatureAssoc) = i

                                ln += 1
                                i += 1

                            Next
                        End If

                        f = Nothing
                    Next
                End If
            Next

            ES = "21"

            Dim eac(Bodies.Length - 1, eCount) As Integer

            ' startUofCPL is the id of the first DIRECTION in the alternating DIRECTION and
            ' AXIS2_PLACEMENT_3D pairs written below; countUofCPL counts those pairs.
            Dim startUofCPL As Integer = i

            Dim countUofCPL As Integer = 0

            Dim Vect1 As Media3D.Vector3D

            Dim v1 As Media3D.Point3D
            Dim v2 As Media3D.Point3D
            Dim v3 As Media3D.Point3D

            For n As Integer = 0 To Bodies.Length - 1
                If BodiesDisplay(n).Representation <> "SUPPRESSED" Then
                    ' Unlike the loop blocks, this writes a pair for every feature of a
                    ' non-suppressed body even when its loop was skipped, so the k-th pair belongs
                    ' to the k-th feature in body and feature order.
                    For fn As Integer = 0 To Bodies(n).Feature.Length - 1
                        With Bodies(n).Feature(fn)

                            Dim eu As Integer = 0

                            '== Determine vector to first unique vertex
                            If .EdgeFlip(eu) Then
                                ' v1 and v2 are the first edge's endpoints, ordered by its
                                ' EdgeFlip, and v3 is an endpoint of the second edge chosen by
                                ' that edge's EdgeFlip, so each feature needs at least two edges.
                                v1 = Vertices(Edges(.Edge(eu)).P(1)).Location
                                v2 = Vertices(Edges(.Edge(eu)).P(0)).Location
                            Else
                                v1 = Vertices(Edges(.Edge(eu)).P(0)).Location
                                v2 = Vertices(Edges(.Edge(eu)).P(1)).Location
                            End If

                            If .EdgeFlip(eu + 1) Then
                                v3 = Vertices(Edges(.Edge(eu + 1)).P(1)).Location
                            Else
                                v3 = Vertices(Edges(.Edge(eu + 1)).P(0)).Location
                            End If

                            ' The plane normal is the cross product (v2 - v1) x (v3 - v1),
                            ' normalized, and it is written negated as the placement axis.
                            Vect1 = Media3D.Vector3D.CrossProduct(New Media3D.Vector3D(v2.X - v1.X, v2.Y - v1.Y, v2.Z - v1.Z), New Media3D.Vector3D(v3.X - v1.X, v3.Y - v1.Y, v3.Z - v1.Z))

                            Vect1.Normalize()

                            RData(ln) = "#" & i.ToString & "=DIRECTION('',(" & Format(-1 * Vect1.X, "0.0000000E00").Replace(",", ".") & "," & Format(-1 * Vect1.Y, "0.0000000E00").Replace(",", ".") & "," & Format(-1 * Vect1.Z, "0.0000000E00").Replace(",", ".") & "));"
                            i += 1
                            ln += 1

                            '== Select a suitable first point on the edge loop

                            Dim FEU As Integer = -1

                            ' The placement origin comes from the first edge marked UseEdge. FEU
                            ' stays -1 when edge 0 is usable or when no edge is, and both cases
                            ' fall back to edge 0.
                            If Not Edges(.Edge(0)).UseEdge Then
                                '== Check that any edge is used if not finds the first edge that is used, this can only be an error
                                For e As Integer = 1 To .Edge.Length - 1
                                    If Edges(.Edge(e)).UseEdge Then
                                        FEU = e
                                        Exit For
                                    End If
                                Next

                                If FEU = -1 Then
                                    StatusUpdate(Lang.Translate("Error finding suitable Facet Edge. Please report issue together with sample geometry to", " support@vendor.example"), True)
                                End If
                            End If

                            If FEU = -1 Then
                                If .EdgeFlip(0) Then
                                    ' The origin is a CARTESIAN_POINT id taken through ind, and i
                                    ' - 1 is the DIRECTION written just above.
                                    RData(ln) = "#" & i.ToString & "=AXIS2_PLACEMENT_3D('',#" & (ind(Edges(.Edge(0)).P(0))).ToString & ",#" & (i - 1).ToString & ",#"
                                Else
                                    RData(ln) = "#" & i.ToString & "=AXIS2_PLACEMENT_3D('',#" & (ind(Edges(.Edge(0)).P(1))).ToString & ",#" & (i - 1).ToString & ",#"
                                End If
                            Else
                                If .EdgeFlip(FEU) Then
                                    RData(ln) = "#" & i.ToString & "=AXIS2_PLACEMENT_3D('',#" & (ind(Edges(.Edge(FEU)).P(0))).ToString & ",#" & (i - 1).ToString & ",#"
                                Else
                                    RData(ln) = "#" & i.ToString & "=AXIS2_PLACEMENT_3D('',#" & (ind(Edges(.Edge(FEU)).P(1))).ToString & ",#" & (i - 1).ToString & ",#"
                                End If
                            End If

                            ' The reference direction is the DIRECTION of the edge at the first
                            ' position whose EdgeUse is True, found through vecInd and ldi.
                            If .EdgeUse(0) Then
                                RData(ln) += (ldi(vecInd(.Edge(0))) & ");")
                            Else
                                For e As Integer = 1 To .EdgeUse.Length - 1
                                    If .EdgeUse(e) Then
                                        RData(ln) += (ldi(vecInd(.Edge(e))) & ");")
                                        Exit For
                                    End If
                                Next
                            End If

                            eac(n, fn) = i
                            i += 1
                            ln += 1
                            countUofCPL += 1
                        End With
                    Next
                End If
            Next

            ES = "22"

            Dim sbiel As Integer = i
            Dim aecn As Integer = 0

            For n As Integer = 0 To countUofCPL - 1
                ' Plane n uses the placement of pair n at startUofCPL + 2n + 1. For example, with
                ' startUofCPL = 500 the pairs are #500/#501 and #502/#503, so the planes refer to
                ' #501 and #503. sbiel is the first PLANE id, so the k-th feature's plane is sbiel
                ' + k.
                RData(ln) = "#" & i.ToString & "=PLANE('',#" & (startUofCPL + n * 2 + 1).ToString & ");"
                i += 1
                ln += 1
            Next

            '== Resize incase of invalid geom error
            ES = "23"

            Dim eTotCountP As Integer = 0

            For n As Integer = 0 To Bodies.Length - 1
                eTotCountP += Bodies(n).Feature.Length
            Next

            ' This reserves room for one ADVANCED_FACE per feature, counted over all bodies
            ' including suppressed ones.
            If RData.Length < ln + eTotCountP + 1000 Then ReDim Preserve RData(RData.Length + eTotCountP + 10000)

            ES = "24"

            If AppSettings.isTimeExpired Then TrialProcessExpired() : Exit Sub

            '== Assign faces to bodies and start ref counter
            Dim FaceIdList(Bodies.Length - 1) As String

            For n As Integer = 0 To Bodies.Length - 1
                If BodiesDisplay(n).Representation <> "SUPPRESSED" Then
                    For fn As Integer = 0 To Bodies(n).Feature.Length - 1
                        Dim f As FeatureGeom = Bodies(n).Feature(fn)
                        ' aecn advances even for skipped features so that sbiel + aecn stays on
                        ' the plane written for this feature.
                        If efb(n, fn) = 0 Then aecn += 1 : Continue For
                        If Not f.FeatureHasVoids Then
                            RData(ln) = "#" & i.ToString & "=ADVANCED_FACE('',(#" & efb(n, fn).ToString & "),#" & (sbiel + aecn).ToString & ",.T.);"
                            ' FaceIdList(n) collects face ids with a leading comma, which is
                            ' stripped after the body's features are done.
                            FaceIdList(n) += "," & i.ToString
                            ln += 1
                            i += 1
                            aecn += 1
                        Else
                            ' A face with voids lists its outer bound followed by one FACE_BOUND
                            ' per hole.
                            RData(ln) = "#" & i.ToString & "=ADVANCED_FACE('',(#" & efb(n, fn).ToString
                            For hole As Integer = 0 To f.Holes.Length - 1
                                RData(ln) += (",#" & efbh(n, f.Holes(hole).FeatureAssoc).ToString)
                            Next
                            RData(ln) += ("),#" & (sbiel + aecn).ToString & ",.T.);")
                            FaceIdList(n) += "," & i.ToString
                            ln += 1
                            i += 1
                            aecn += 1
                        End If

                        f = Nothing

                    Next

                    FaceIdList(n) = Mid(FaceIdList(n), 2)
                End If
            Next

            ES = "25"

            Call StatusUpdate(eTotCount.ToString & " " & Lang.Translate("written"), True)

            ES = "26"

            ' A trial expiry at this point also abandons the export before writing; the FnPt
            ' values only record which branch ran.
            If AppSettings.isTimeExpired Then
                Try
                    AppErrs.FnPt = 1111
                    Call StatusUpdate(Lang.Translate("Trial Session-Time Expired", ""), False)
                    Exit Sub
                Catch exNms As Exception
                    AppErrs.FnPt = 2222
                End Try
                Exit Sub
            End If

            Call StatusUpdate(Lang.Translate("Writing Bodies", "..."), True)

            ' This reserves room for at most one CLOSED_SHELL per body.
            If RData.Length < ln + Bodies.Length Then ReDim Preserve RData(RData.Length + Bodies.Length + 10000)

            ES = "27"

            Dim beID(PartsBodyIdList.Length - 1) As Integer
            j = 0
            nBodies = 0

            ES = "28"

            For n As Integer = 0 To Bodies.Length - 1
                If BodiesDisplay(n).Representation <> "SUPPRESSED" Then
                    ' Bodies that are Nothing or have no features get no shell and are not counted
                    ' in j or nBodies.
                    If IsNothing(Bodies(n)) Then Continue For
                    If IsNothing(Bodies(n).Feature) Then Continue For
                    If Bodies(n).Feature.Length = 0 Then Continue For

                    Dim feats() As String = FaceIdList(n).Split(sp)

                    RData(ln) = "#" & i.ToString & "=CLOSED_SHELL('',("
                    For f As Integer = 0 To feats.Length - 1
                        RData(ln) += ("#" & feats(f) & ",")
                    Next
                    ' Mid drops the trailing comma left by the loop before the list is closed.
                    RData(ln) = Mid(RData(ln), 1, Len(RData(ln)) - 1) & "));"
                    ' beID(j) is the id of the j-th written shell, which is matched by position to
                    ' the j-th solid line.
                    beID(j) = i
                    j += 1
                    i += 1
                    ln += 1
                    nBodies += 1
                End If
            Next

            ES = "29"

            '== Write the Data to file

            RData(ln) = "ENDSEC;"
            ln += 1
            RData(ln) = "END-ISO-10303-21;"

            ' This completes the open solid lines at the start of RData with their shell ids.
            For n As Integer = 0 To PartsBodyIdList.Length - 1
                RData(n) += beID(n).ToString & ");"
            Next

            ' ln now indexes the END-ISO line, so the array is trimmed to exactly the lines
            ' written.
            ReDim Preserve RData(ln)

            ES = "30"

            If AppSettings.isTimeExpired Then TrialProcessExpired() : Exit Sub

            ' When the caller passes OutputData as Nothing, a file is written; anything else is
            ' replaced by a Byte array.
            If OutputData Is Nothing Then

                ' StreamWriter(path) creates or overwrites the file. The header in Data goes
                ' first, then one line per RData entry.
                SWStream = New IO.StreamWriter(FileName)

                SWStream.Write(Data)

                For n As Integer = 0 To RData.Length - 1
                    SWStream.WriteLine(RData(n))
                Next
            Else
                '== Write to byte array

                Dim SWStack As New Stopwatch
                SWStack.Start()

                ' The in-memory form is encoded with AppInfo.SysEncoding and ends every line with
                ' CR LF.
                Dim OutputL As List(Of Byte) = New List(Of Byte)(AppInfo.SysEncoding.GetBytes(Data))

                For n As Integer = 0 To RData.Length - 1
                    Dim ar1 As Byte() = AppInfo.SysEncoding.GetBytes(RData(n) & vbCrLf)

                    For m As Integer = 0 To ar1.Length - 1
                        OutputL.Add(ar1(m))
                    Next
                Next

                OutputData = OutputL.ToArray

                SWStack.Stop()

                Dim TimeTakenBA As Double = (SWStack.Elapsed.TotalMilliseconds)

            End If

            ES = "31"

            ' This converts the geometry back from the export unit to the working unit once the
            ' output has been produced.
            ModifyUnits(CFG.STPExportUnit, CFG.WorkUnits, f.MeshSource.OBJ)

            ES = "32"
            ' The size message divides the byte count by one million, so 2,500,000 bytes shows as
            ' 2.5 MB. For a file, the stream is flushed first so that BaseStream.Length is
            ' current.
            If OutputData IsNot Nothing Then

                If nBodies > 1 Then
                    Call StatusUpdate(Lang.Translate("Wrote", " ") & nBodies.ToString & " " & Lang.Translate("Bodies", " (") & Format((CType(OutputData, Byte()).Length) / 1000000.0F, "###,###,###,###,###,###,##0.0") & " MB )", True)
                Else
                    Call StatusUpdate(Lang.Translate("Wrote 1 Body", " (") & Format((CType(OutputData, Byte()).Length) / 1000000.0F, "###,###,###,###,###,###,##0.0") & " MB )", True)

                End If
            Else

                SWStream.Flush()
                If nBodies > 1 Then
                    Call StatusUpdate(Lang.Translate("Wrote", " ") & nBodies.ToString & " " & Lang.Translate("Bodies", " (") & Format((SWStream.BaseStream.Length) / 1000000.0F, "###,###,###,###,###,###,##0.0") & " MB )", True)
                Else
                    Call StatusUpdate(Lang.Translate("Wrote 1 Body", " (") & Format((SWStream.BaseStream.Length) / 1000000.0F, "###,###,###,###,###,###,##0.0") & " MB )", True)

                End If
            End If

            ES = "33"
            If SWStream IsNot Nothing Then
                SWStream.Close()
                SWStream.Dispose()
            End If

            RData = Nothing
            vectors = Nothing
            ldi = Nothing
            Edind = Nothing
            ind = Nothing
            ec = Nothing
            eac = Nothing
            efb = Nothing
            ES = "34"
        Catch ex As Exception
            ' The step marker names the stage that failed, for example "STPExport_Err19" while
            ' edge loops are being written, before the exception is rethrown to the caller.
            AppErrs.FnName = "STPExport_Err" & ES
            Call StatusUpdate("#ERR@" & ES, True)
            Throw (ex)
        Finally
            ' The timer is stopped and unhooked on every exit path, including the early Exit Sub
            ' statements.
            If Me.updateTimer IsNot Nothing Then
                Me.updateTimer.Stop()
                RemoveHandler Me.updateTimer.Tick, AddressOf Me.updateTimer_Tick
                Me.updateTimer = Nothing
            End If
        End Try

        Try
            If Me.updateTimer IsNot Nothing Then
                Me.updateTimer.Stop()
                Me.updateTimer = Nothing
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

#End Region

End Class

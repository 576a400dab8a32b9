Option Compare Text

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Documents
Imports System.Media
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Collections.Concurrent


Partial Public Class f
    Inherits Window

#Region " 3D Methods "


    ''' <summary>
    ''' Builds a mesh from the ASCII STL lines returned by GetXArrowData, scaled by Scale. Each
    ''' vertex line adds its own position, index and normal, so no positions are shared and each
    ''' triangle's three indices are consecutive. Every vertex takes the normal from the most recent
    ''' facet normal line, and lines holding neither keyword are skipped.
    ''' </summary>
    Private Function GetArrowMesh(ByVal Scale As Double) As MeshGeometry3D
        Dim STLData As ArrayList
        Dim S() As String

        STLData = GetXArrowData()

        Dim MG As New MeshGeometry3D()
        Dim P1 As New Point3D
        Dim Norm As New Vector3D(1, 1, 1)
        Dim X, I As Integer
        Dim T As String

        With MG
            I = 0
            For X = 0 To STLData.Count - 1
                T = CStr(STLData(X))
                T = T.ToLower()
                ' Double.Parse follows the current culture, so under comma-decimal settings the
                ' STL's dots are swapped for commas first; the flag must match that culture or the
                ' parses below fail.
                If _intlCommaDelim Then T = T.Replace(".", ",")

                If InStr(1, T, "normal") > 0 Then
                    ' A line such as "facet normal 0 0 1" splits into facet, normal, 0, 0, 1, so
                    ' S(2) to S(4) are the components, each rounded to 8 decimals.
                    S = T.Split(New [Char]() {CChar(" ")}, StringSplitOptions.RemoveEmptyEntries)

                    Norm = New Vector3D(System.Math.Round(Double.Parse(S(2)), 8), System.Math.Round(Double.Parse(S(3)), 8), System.Math.Round(Double.Parse(S(4)), 8))

                ElseIf InStr(1, T, "vertex") > 0 Then
                    ' "vertex 1 2 3" gives x, y, z in S(1) to S(3). The x offset is subtracted
                    ' before scaling, so with Scale 2 an x of 1 becomes (1 - 0.03937) * 2 =
                    ' 1.92126.
                    S = T.Split(New [Char]() {CChar(" ")}, StringSplitOptions.RemoveEmptyEntries)

                    'center X
                    P1 = New Point3D((Double.Parse(S(1)) - 0.03937) * Scale, Double.Parse(S(2)) * Scale, Double.Parse(S(3)) * Scale)

                    .Positions.Add(P1)
                    .TriangleIndices.Add(I)
                    .Normals.Add(Norm)

                    I += 1

                End If
            Next
        End With

        Return MG


    End Function

    ''' <summary>
    ''' Rebuilds ErrorPointer from categories 1 to 23 of Issues: Issues(I).AL holds Point3D tips and
    ''' Issues(100 + I).AL holds labels at the same positions. For any non-empty category the array
    ''' must reach index 100 + I, and the label list must be at least as long as the tip list.
    ''' Returns the arrow count, which equals ErrorPointer's length; when no category has entries it
    ''' returns 0 and ErrorPointer is left Nothing.
    ''' </summary>
    Private Function GenerateIssueArrows(ByRef Issues() As IntegerArrayList) As Integer

        'returns the number of error indicators created
        'call this whenever the list of failures may change!
        Dim ErrCtr, X, I As Integer
        Dim Cpoint, RefPoint, CenterPoint As Point3D
        If Issues Is Nothing Then Return 0

        ' RefPoint and CenterPoint go to CenterRotation and are then used for sizing; its result
        ' Cpoint is the point the arrows aim at.
        Cpoint = CenterRotation(RefPoint, CenterPoint)

        Dim NLen As Double = Point3D.Subtract(RefPoint, Cpoint).Length
        Dim Blen As Double = Point3D.Subtract(RefPoint, CenterPoint).Length
        ' Arrow size is a fifteenth of the RefPoint to CenterPoint distance, e.g. a distance of 30
        ' gives arrows of size 2.
        Dim Bsize As Double = Blen / 15

        'create an error indictor for each I
        Dim B1 As New SolidColorBrush(Colors.Red)
        Dim B2 As New SolidColorBrush(Colors.Pink)

        B1.Opacity = 0.85F
        B2.Opacity = 0.75

        Dim SM As New SpecularMaterial(B2, 100.0)
        Dim DM As New DiffuseMaterial(B1)
        Dim MG As New MaterialGroup()

        MG.Children.Add(SM)
        MG.Children.Add(DM)

        ' Back faces get a fainter red of their own; a new brush is made so the front
        ' DiffuseMaterial keeps its 0.85 opacity.
        B1 = New SolidColorBrush(Colors.Red)
        B1.Opacity = 0.25
        DM = New DiffuseMaterial(B1)

        Dim MGb As New MaterialGroup
        MGb.Children.Add(DM)

        ' Old arrows are dropped, so the count and the array both start from zero on every call.
        ErrorPointer = Nothing

        ErrCtr = 0

        For I = 1 To 23
            If Issues(I) Is Nothing OrElse Issues(I).AL.Count = 0 Then Continue For

            If ErrorPointer Is Nothing Then
                ' ReDim takes an upper bound: 3 existing arrows plus 4 new give bound 3 + 4 - 1 =
                ' 6, a length of 7, and Preserve keeps the first 3.
                ReDim ErrorPointer(Issues(I).AL.Count - 1)
            Else
                ReDim Preserve ErrorPointer(ErrorPointer.Length + Issues(I).AL.Count - 1)
            End If


            For X = 0 To Issues(I).AL.Count - 1
                ErrorPointer(ErrCtr) = New ErrorIndicator
                With ErrorPointer(ErrCtr)
                    .Size = Bsize
                    .TipPoint = CType(Issues(I).AL(X), Point3D)
                    ' The start sits Size beyond the tip on the line from Cpoint through the tip,
                    ' so the arrow lies outside the point and aims back toward Cpoint. With Cpoint
                    ' at the origin, tip (10,0,0) and Size 2, the start is (12,0,0).
                    Dim Temp As Vector3D = Point3D.Subtract(.TipPoint, Cpoint)
                    Temp.Normalize()
                    Temp = Vector3D.Multiply(.Size, Temp)
                    .StartPoint = Point3D.Add(.TipPoint, Temp)
                    .ReferencePoint = .StartPoint
                    .Visible = True
                    .Material = MG
                    .BackMaterial = MGb
                    ' Type keeps the category number, and Tag takes the label at the same index X
                    ' from the parallel list.
                    .Type = I
                    .Tag = CStr(Issues(100 + I).AL(X))
                End With

                ErrCtr += 1

            Next


        Next

        Return ErrCtr


    End Function

#End Region


    ''' <summary>
    ''' Returns Nothing when no surface mesh is loaded. Otherwise only slots 4 and 104 of a 105-slot
    ''' array are filled, in hit order: slot 4 with the centroid of each reported facet and slot 104
    ''' with its B&lt;body&gt;F&lt;facet&gt; label. A facet reported by several edges appears once
    ''' per report.
    ''' </summary>
    Private Function CheckForOverlaps() As IntegerArrayList()
        Dim TF As Boolean
        Dim R As Integer
        Dim S() As String
        Dim I As Integer
        Dim S1() As String

        If Not _SurfaceMeshLoaded Then Return Nothing

        'run appropriate overlap algorithm based on
        'the PAR setting
        If Integer.TryParse(CFG.MaxProcessors, R) Then
            If R > 1 Then
                TF = True
            Else
                TF = False
            End If
        Else
            TF = False
        End If

        ' TF is set only when MaxProcessors parses as an integer above 1; text, 1 or less select
        ' the serial search.
        If TF Then
            S = Overlaps_PAR()
        Else
            S = Overlaps_SER()

        End If

        Dim Node As Integer
        Dim Component As Integer

        Dim RetVal(104) As IntegerArrayList

        RetVal(4) = New IntegerArrayList
        RetVal(104) = New IntegerArrayList

        For I = 0 To S.Length - 1
            'parse the S for B? F? and E?
            S1 = S(I).ToLower.Split(New [Char]() {CChar("b"), CChar("f"), CChar("e")}, StringSplitOptions.RemoveEmptyEntries)

            ' Lowercasing and splitting on b, f and e with empty entries removed turns "B3F12E7"
            ' into 3, 12, 7; only the body and facet numbers are kept.
            Node = CInt(S1(0))
            Component = CInt(S1(1))

            ' Slot 4 is a category GenerateIssueArrows reads, with slot 104 supplying its labels.
            RetVal(4).AL.Add(Bodies(Node).Feature(Component).Centroid)
            RetVal(104).AL.Add("B" + CStr(Node) + "F" + CStr(Component))


        Next

        S = Nothing

        Return RetVal

    End Function

    ''' <summary>
    ''' Tests every used edge against every facet of each body shown as FULL by solving the segment
    ''' and plane intersection directly. Returns B&lt;body&gt;F&lt;facet&gt;E&lt;edge&gt; for each
    ''' hit. Results grow in blocks of 10000 and are trimmed at the end.
    ''' </summary>
    Private Function Overlaps_NEW_DEL() As String()

        Dim I, X, K1 As Integer
        Dim J As Integer
        Dim RetVal(10000) As String
        Dim RetCtr As Integer = 0


        Dim StatusCtr As Integer = 0

        AssociateEdges()
        AssociateVertices()

        Dim pi As windowStat
        ' The status window stays open through the search; its abort flag is polled inside the
        ' edge loop.
        pi = New windowStat(LANG, Not Me.Opacity = 0)
        Dim totalSteps As Integer = 0
        totalSteps = Edges.Length
        pi.Owner = Me
        pi.progressStatus.Maximum = totalSteps
        pi.ResetValue()

        pi.WindowTitle = "Pierced Facets checking"

        pi.Show()

        Dim EDGE() As EdgeData    'describes the edge as a segment and its bounding sphere

        ' Edges without UseEdge keep default values, so their zero Radius makes the scan below
        ' skip them.
        ReDim EDGE(Edges.Length - 1)
        For X = 0 To Edges.Length - 1
            If Not Edges(X).UseEdge Then Continue For
            With EDGE(X)
                .P0 = Vertices(Edges(X).P(0)).Location
                .P1 = Vertices(Edges(X).P(1)).Location
                .Segment = Point3D.Subtract(.P1, .P0)
                .Radius = .Segment.Length / 2
                ' The sphere centred at the midpoint with half the length as radius encloses the
                ' whole segment.
                .Center = Point3D.Add(.P0, Vector3D.Multiply(0.5, .Segment))
                .index = X
            End With
        Next

        'loop thru all the facets of each body.
        'loop thru all the edges.


        For J = 0 To Bodies.Length - 1
            If BodiesDisplay(J).Representation Is Nothing Then Continue For
            If Not BodiesDisplay(J).Representation.ToUpper = "FULL" Then Continue For
            ' FACET is rebuilt for each body, and every edge, from any body, is tested against the
            ' current body's facets.
            Dim FACET(Bodies(J).Feature.Length - 1) As FacetUV   'define the plane geom

            For I = 0 To Bodies(J).Feature.Length - 1

                With FACET(I)
                    ' EdgeFlip picks the facet corner from an edge: P(0) when set, P(1) otherwise.
                    ' Corners come from the first, second and last edges, so only the triangle V0,
                    ' V1, Vx is tested.
                    If Bodies(J).Feature(I).EdgeFlip(0) Then
                        .V0 = Vertices(Edges(Bodies(J).Feature(I).Edge(0)).P(0)).Location
                    Else
                        .V0 = Vertices(Edges(Bodies(J).Feature(I).Edge(0)).P(1)).Location
                    End If
                    If Bodies(J).Feature(I).EdgeFlip(1) Then
                        .V1 = Vertices(Edges(Bodies(J).Feature(I).Edge(1)).P(0)).Location
                    Else
                        .V1 = Vertices(Edges(Bodies(J).Feature(I).Edge(1)).P(1)).Location
                    End If
                    If Bodies(J).Feature(I).EdgeFlip(Bodies(J).Feature(I).Edge.Length - 1) Then
                        .Vx = Vertices(Edges(Bodies(J).Feature(I).Edge(Bodies(J).Feature(I).Edge.Length - 1)).P(0)).Location
                    Else
                        .Vx = Vertices(Edges(Bodies(J).Feature(I).Edge(Bodies(J).Feature(I).Edge.Length - 1)).P(1)).Location
                    End If

                    .U = Point3D.Subtract(.V1, .V0)
                    .V = Point3D.Subtract(.Vx, .V0)

                    .Ctr = Bodies(J).Feature(I).Centroid
                    ' This facet sphere, centred at the centroid and reaching V0, serves only the
                    ' quick rejection below.
                    .Radius = Point3D.Subtract(.Ctr, .V0).Length
                    .edgeIndices = Bodies(J).Feature(I).Edge

                End With
            Next


            For X = 0 To EDGE.Length - 1

                StatusCtr += 1


                ' Every 100 edges an empty Background-priority action is run through the
                ' dispatcher, letting queued higher-priority work such as input and rendering run
                ' first, so an abort click can register.
                If StatusCtr Mod 100 = 0 Then

                    'update the status
                    System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub()
                                                                                                                                           End Sub))
                End If
                ' Abort leaves only the current body's edge loop; later bodies still build FACET
                ' but leave this loop on their first edge.
                If pi.abort Then Exit For

                If EDGE(X).Radius <= 0 Then Continue For
                Dim RADIUS As Double = EDGE(X).Radius

                For I = 0 To FACET.Length - 1

                    If Point3D.Subtract(EDGE(X).Center, FACET(I).Ctr).Length >= (RADIUS + FACET(I).Radius) Then Continue For 'bail because there lies no overlap!

                    If FACET(I).edgeIndices.Contains(EDGE(X).index) Then Continue For  'bail because the edge cannot overlap with any of its facets
                    K1 += 1

                    ' Solves a·U + b·V − t·Segment = P0 − V0. The rows of Mtrx are U, V and
                    ' −Segment, and Vector3D.Multiply treats B as a row vector, so B times the
                    ' inverse gives (a, b, t) in V.X, V.Y, V.Z. A singular matrix means the edge
                    ' is parallel to the plane or the facet is degenerate.
                    Dim Mtrx As New Matrix3D

                    Mtrx.M11 = FACET(I).U.X
                    Mtrx.M12 = FACET(I).U.Y
                    Mtrx.M13 = FACET(I).U.Z

                    Mtrx.M21 = FACET(I).V.X
                    Mtrx.M22 = FACET(I).V.Y
                    Mtrx.M23 = FACET(I).V.Z

                    Mtrx.M31 = -EDGE(X).Segment.X
                    Mtrx.M32 = -EDGE(X).Segment.Y
                    Mtrx.M33 = -EDGE(X).Segment.Z

                    Mtrx.M44 = 1

                    If Not Mtrx.HasInverse Then Continue For

                    Dim B As New Vector3D(EDGE(X).P0.X - FACET(I).V0.X, EDGE(X).P0.Y - FACET(I).V0.Y, EDGE(X).P0.Z - FACET(I).V0.Z)
                    Mtrx.Invert()
                    Dim V As Vector3D = Vector3D.Multiply(B, Mtrx)

                    ' With V0 at the origin, U=(1,0,0), V=(0,1,0), P0=(0.25,0.25,-1) and Segment
                    ' (0,0,2), the solution is a=0.25, b=0.25, t=0.5; this passes every test below
                    ' and is recorded.
                    If V.Z < 0 Then Continue For  'this edge does not pierce the facet (so alpha is too small)
                    If V.Z > 1 Then Continue For  'no surface intersects this edge at this point
                    If V.X > 1 Then Continue For 'also does not pierce
                    If V.X < 0 Then Continue For
                    If V.Y > 1 Then Continue For 'also no intersect
                    If V.Y < 0 Then Continue For 'also no piercing
                    'can't have more than 100% of u AND v, otherwise none surface intersect.
                    If V.X + V.Y > 1 Then Continue For

                    ' Capacity grows by 10000 slots whenever the next write would pass the end.
                    If RetCtr > RetVal.Length - 1 Then ReDim Preserve RetVal(RetVal.Length + 10000)
                    RetVal(RetCtr) = "B" + J.ToString + "F" + I.ToString + "E" + X.ToString
                    RetCtr += 1
                Next

            Next


        Next

        ' The upper bound is count - 1, so with no hits the bound is -1 and an empty array is
        ' returned.
        ReDim Preserve RetVal(RetCtr - 1)

        pi.Close()
        pi = Nothing
        Return RetVal

    End Function

    ''' <summary>
    ''' Tests each edge against the facets of its own associated body using Pluecker line tests.
    ''' Returns B&lt;body&gt;F&lt;facet&gt;E&lt;edge&gt; at most once per edge and facet. After a
    ''' message it returns Nothing if BodiesDisplay is missing.
    ''' </summary>
    Private Function Overlaps_NEW_Pluecker() As String()

        Dim I, J, X, K, I2, Trip_Node, Trip_Comp, Row, BodyNum As Integer
        Dim RetVal(10000) As String
        Dim RetCtr As Integer = 0

        Dim Pi As windowStat
        If BodiesDisplay Is Nothing Then
            MsgBox("Body Association missing. Please report.")
            Return Nothing
        End If

        'Associate Edges - Body Assoc is contained in it.
        AssociateEdges()
        Pi = New windowStat(LANG, Not Me.Opacity = 0)
        Pi.Owner = Me
        Pi.progressStatus.Maximum = 100
        Pi.ResetValue()

        Pi.WindowTitle = "Pierced Facets checking"

        Pi.Show()
        Dim sw As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch
        sw.Start()

        ' UseEdge flags are saved here, cleared below for edges of bodies out of range or not
        ' FULL, and restored before returning.
        Dim TruncatThis(Edges.Length - 1) As Boolean   'this array stores the original UseEdge flags

        For X = 0 To Edges.Length - 1
            TruncatThis(X) = Edges(X).UseEdge
        Next

        'put the logic for only applying PF checks to lines whose facets are FULLbody-surfaced.
        For X = 0 To Edges.Length - 1
            BodyNum = Edges(X).AssocBody
            ' OrElse keeps BodiesDisplay from being indexed with an out-of-range body number.
            If BodyNum >= Bodies.Length OrElse Not BodiesDisplay(BodyNum).Representation = "FULL" Then
                Edges(X).UseEdge = False
            End If
        Next

        ' Each edge gets a line in both directions, EP from P(1) to P(0) and EPR from P(0) to
        ' P(1), so a facet can use either side according to its EdgeFlip.
        Dim EP(Edges.Length - 1) As Pluecker
        Dim EPR(Edges.Length - 1) As Pluecker

        For X = 0 To Edges.Length - 1
            EP(X) = New Pluecker(Vertices(Edges(X).P(1)).Location, Vertices(Edges(X).P(0)).Location)
        Next

        For X = 0 To Edges.Length - 1
            EPR(X) = New Pluecker(Vertices(Edges(X).P(0)).Location, Vertices(Edges(X).P(1)).Location)
        Next

        ' One bounding sphere per facet: centred at the centroid, with radius to the first vertex
        ' of its first edge.
        Dim SR(Bodies.Length - 1) As SphereRep
        Dim SphrRadLen As Double
        For BodyNum = 0 To Bodies.Length - 1
            Row = Bodies(BodyNum).Feature.Length - 1
            SR(BodyNum).Center = New Point3D(Row) {}
            SR(BodyNum).Radius = New Double(Row) {}
            For J = 0 To Bodies(BodyNum).Feature.Length - 1
                With Bodies(BodyNum).Feature(J)
                    SR(BodyNum).Center(J) = .Centroid
                    SphrRadLen = Point3D.Subtract(Vertices(Edges(.Edge(0)).P(0)).Location, .Centroid).Length
                    SR(BodyNum).Radius(J) = SphrRadLen
                End With
            Next
        Next

        Dim StartPt As Point3D
        Dim EndPt As Point3D
        Dim Testpt As Point3D
        Dim Testvec As Vector3D
        Dim EdgeVec As Vector3D

        Dim FeatEdge() As Integer

        Dim Piercer_Facet_EPR As Pluecker
        Dim PF_EPR_a1 As Pluecker
        Dim PF_EPR_a2 As Pluecker

        Dim SendToResults As String

        Dim lowerredim As Integer
        Dim upperredim As Integer


        ' Edges are scanned in 100 chunks of Edges.Length \ 100, with the last chunk taking the
        ' remainder. For 1050 edges, chunk 0 is 0 to 9 and chunk 99 is 990 to 1049. Below 100
        ' edges the size is 0, so chunks 0 to 98 are empty and chunk 99 covers every edge.
        For I = 0 To 99

            If I > 0 Then lowerredim += Edges.Length \ 100
            upperredim = lowerredim + Edges.Length \ 100 - 1
            If I = 99 Then upperredim = Edges.Length - 1

            ' An empty Background action per chunk lets pending window work, including the abort
            ' button, run.
            System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub()
                                                                                                                                   End Sub))

            For J = lowerredim To upperredim

                ' Abort ends only this chunk; every later chunk stops at its first edge.
                If Pi.abort Then Exit For

                FeatEdge = Edges(J).AssocFeats.ToArray
                ' -1 never matches a facet index, so no facet is skipped as the edge's own. A list
                ' of one is padded with -1.
                If FeatEdge Is Nothing OrElse FeatEdge.Length = 0 Then
                    FeatEdge = New Integer() {-1, -1}
                ElseIf FeatEdge.Length = 1 Then
                    FeatEdge = New Integer() {FeatEdge(0), -1}
                End If
                ' Only facets of the edge's own body are tested.
                BodyNum = Edges(J).AssocBody


                'define the edge line
                Trip_Node = Edges(J).P(0)
                Trip_Comp = Edges(J).P(1)

                StartPt = Vertices(Trip_Node).Location
                EndPt = Vertices(Trip_Comp).Location

                Testpt = New Point3D((StartPt.X + EndPt.X) / 2, (StartPt.Y + EndPt.Y) / 2, (StartPt.Z + EndPt.Z) / 2)
                EdgeVec = Point3D.Subtract(EndPt, StartPt)
                ' SphrRadLen is reused as the edge's half length, the radius of a sphere around
                ' its midpoint.
                SphrRadLen = EdgeVec.Length / 2


                For K = 0 To Bodies(BodyNum).Feature.Length - 1

                    Testvec = Point3D.Subtract(Testpt, SR(BodyNum).Center(K))

                    If Testvec.Length > SR(BodyNum).Radius(K) + SphrRadLen Then GoTo SphereTurnedFalse


                    ' Facets that own this edge are skipped, because an edge always touches its
                    ' own facets.
                    If FeatEdge(0) = K OrElse FeatEdge(1) = K Then GoTo SphereTurnedFalse

                    With Bodies(BodyNum).Feature(K)


                        ' Facet edges are read three at a time, each triple being one triangle.
                        ' The first triangle the edge line passes through jumps to FacetPierced,
                        ' so a facet is reported once at most per edge.
                        For I2 = 0 To .Edge.Length - 1 Step 3

                            Dim Idx As Integer

                            If .EdgeFlip(I2) Then
                                Piercer_Facet_EPR = EPR(.Edge(I2))
                            Else
                                Piercer_Facet_EPR = EP(.Edge(I2))
                            End If


                            Idx = I2 + 1
                            If .EdgeFlip(Idx) Then
                                PF_EPR_a1 = EPR(.Edge(Idx))
                            Else
                                PF_EPR_a1 = EP(.Edge(Idx))
                            End If

                            Idx = I2 + 2

                            If .EdgeFlip(Idx) Then
                                PF_EPR_a2 = EPR(.Edge(Idx))
                            Else
                                PF_EPR_a2 = EP(.Edge(Idx))
                            End If

                            If TriangleLineIntersect(Piercer_Facet_EPR, PF_EPR_a1, PF_EPR_a2, EP(J)) Then GoTo FacetPierced

                        Next


                    End With

                    ' No triangle was hit, so recording is skipped; the labels below all lead on
                    ' to the next facet.
                    GoTo NoPiercing

FacetPierced:
                    'facet and edge
                    SendToResults = "B" + BodyNum.ToString + "F" + K.ToString + "E" + J.ToString


                    If RetCtr > RetVal.Length - 1 Then ReDim Preserve RetVal(RetVal.Length + 10000)
                    RetVal(RetCtr) = SendToResults
                    RetCtr += 1
NoPiercing:
SphereTurnedFalse:
                Next

            Next

        Next

        'restore the UseEdge flags for the edges that were masked for this operation
        For X = 0 To TruncatThis.Length - 1
            Edges(X).UseEdge = TruncatThis(X)
        Next
        TruncatThis = Nothing
        ' Trimming to count - 1 gives an empty array when nothing was found.
        ReDim Preserve RetVal(RetCtr - 1)

        sw.Stop()
        Dim TotalTime As Long = sw.ElapsedMilliseconds

        Pi.Close()
        Pi = Nothing

        Return RetVal

    End Function

    Private Function Overlaps_NEW_Moeller_NotYetFunctional() As String()

        Dim I, J, BodyIdx As Integer
        Dim RetVal(10000) As String
        Dim RetCtr As Integer = 0

        AssociateEdges()
        AssociateVertices()
        UpdateFeatureVertices()

        Dim Pi As windowStat
        Pi = New windowStat(LANG, Not Me.Opacity = 0)

        Dim totalIterations As Long = 0

        For BodyIdx = 0 To Bodies.Length - 1
            totalIterations += Bodies(BodyIdx).Feature.Length
        Next
        ' The progress maximum is half the square of the total facet count over all bodies, e.g.
        ' two bodies of 100 facets give 200² \ 2 = 20000.
        totalIterations = CLng(System.Math.Pow(totalIterations, 2)) \ 2

        Pi.Owner = Me
        Pi.progressStatus.Maximum = totalIterations
        Pi.ResetValue()

        Pi.WindowTitle = "Pierced Facets checking"

        Pi.Show()

        Dim SW As New System.Diagnostics.Stopwatch()
        SW.Start()
        For BodyIdx = 0 To Bodies.Length - 1

            Dim TriListA(Bodies(BodyIdx).Feature.Length - 1) As Triangle
            Dim SWA As New System.Diagnostics.Stopwatch()
            SWA.Start()
            For I = 0 To TriListA.Length - 1

                With Bodies(BodyIdx).Feature(I)
                    TriListA(I) = New Triangle(Vertices(.VertexPoints(0)).Location, Vertices(.VertexPoints(1)).Location, Vertices(.VertexPoints(2)).Location)
                End With
            Next
            SWA.Stop()
            Dim A_EleTimeMsec As Long = SWA.ElapsedMilliseconds


            SW.Stop()
            SW.Restart()

            Dim PegA As Integer = 0
            For I = 0 To TriListA.Length - 2

                PegA += 1
                ' Every 100 rows the dispatcher is pumped and abort is checked; abort leaves only
                ' this body's loop.
                If PegA Mod 100 = 0 Then
                    System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub()
                                                                                                                                           End Sub))
                    If Pi.abort Then Exit For
                End If
                Dim StartJ As Integer = I + 1
                ' Starting J at I + 1 tests each pair once and never a facet against itself.
                For J = StartJ To TriListA.Length - 1
                    If TriListA(I).IsProximate(TriListA(J)) Then
                        If TriListA(I).Pierces(TriListA(J)) Then GoTo JAM2
                    End If
                    ' Non-hits jump past the recording; JAM2 is reached only from a Pierces hit.
                    GoTo JAM1
JAM2:

                    If RetCtr > RetVal.Length - 1 Then ReDim Preserve RetVal(RetVal.Length + 10000)
                    RetVal(RetCtr) = "B" + BodyIdx.ToString + "F" + I.ToString + "E0"
                    RetCtr += 1
JAM1:
                Next

            Next

        Next


        SW.Stop()
        Dim TotalTime As Long = SW.ElapsedMilliseconds


        ReDim Preserve RetVal(RetCtr - 1)

        Pi.Close()
        Pi = Nothing
        Return RetVal

    End Function

End Class

' Builds STEP-style text for a part export and orders edge records into connected chains, working
' over the shared Bodies and BodiesDisplay arrays and skipping any body whose display
' Representation is SUPPRESSED. Graphical_OLD writes the context entities #10 to #36 plus one
' eight-entity colour style chain per shown body. Through ManifoldHash it hands back the entity
' ids the caller must give each body's solid. GetNumberOfHoles counts voids over the same shown
' bodies. The SortConnectedEdges variants follow each record's next-node link from the first
' record to produce ordered "id,edge" pairs. Option Compare Text makes the "SUPPRESSED" tests
' case-insensitive.
Option Compare Text

Imports System.Windows.Media.Media3D

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns text starting with DATA; that references solid ids it does not define itself;
    ''' ManifoldHash is resized and filled here, so its incoming contents are discarded, and Origin
    ''' is expected as nine comma-separated numbers: point, first vector, second vector.
    ''' </summary>
    Private Function Graphical_OLD(ByRef ManifoldHash() As Integer, Optional ByRef Origin As String = "", Optional ByRef LayerAssignment As Integer = 1) As String
        'The function returns the graphical representation of the FindBodies data and optionaly also the Manifold hash id included.

        Dim iBody As Integer
        Dim Spl() As String

        Try
            ' Only the text before the first dot is used later, as the REPRESENTATION_CONTEXT
            ' name; a Nothing file name makes Split throw and the name falls back to None.
            Spl = UseFileName.Split(".")
        Catch ex As Exception
            Spl = {"None"}
        End Try

        ' Tolerance literal built from the rounding setting, e.g. RoundInputDecimals = 4 gives
        ' (4-1)*-1 = -3, formatted "-003", so the text is 1.E-003.
        Dim ConnaxExtent As String = "1.E" & Format((CFG.RoundInputDecimals - 1) * -1, "000")

        'Check number of defined manifolds.
        Dim NumMan As Integer
        ' Counts shown bodies; this count fixes the size of every id block allocated below.
        For iBody = 0 To Bodies.Length - 1
            If BodiesDisplay(iBody).Representation <> "SUPPRESSED" Then
                NumMan = NumMan + 1
            End If
        Next
        ' With zero shown bodies this becomes an empty array and the id lists written below come
        ' out as empty parentheses.
        ReDim ManifoldHash(NumMan - 1)

        Dim b As Integer
        b = 0
        For iBody = 0 To Bodies.Length - 1
            If BodiesDisplay(iBody).Representation <> "SUPPRESSED" Then
                ' Solid ids are placed after all style chains, e.g. two shown bodies use styles
                ' 37..52, so ManifoldHash is {53, 54}.
                ManifoldHash(b) = 37 + NumMan * 8 + b
                b = b + 1
            End If
        Next
        b = 0
        Dim ManifoldRep(NumMan - 1) As Integer
        For iBody = 0 To Bodies.Length - 1
            If BodiesDisplay(iBody).Representation <> "SUPPRESSED" Then
                ' Each shown body owns eight consecutive ids from 37 + b*8, matching StartID in
                ' the style loop; the first of them is that body's STYLED_ITEM.
                ManifoldRep(b) = 37 + b * 8
                b = b + 1
            End If
        Next

        Dim Pointorg As Point3D
        Dim Vector1org As Vector3D
        Dim Vector2org As Vector3D
        Try
            Dim orgDirArray() As String = Origin.Split(",")
            ' Any count other than nine falls back to the global origin with X as the first vector
            ' and Z as the second.
            If Not orgDirArray.Length = 9 Then
                Pointorg = New Point3D(0, 0, 0)
                Vector1org = New Vector3D(1, 0, 0)
                Vector2org = New Vector3D(0, 0, 1)
            Else
                ' Each part is converted to Double implicitly; a non-numeric part throws and the
                ' Catch resets all three values, so a partly assigned origin is not kept.
                Pointorg.X = orgDirArray(0)
                Pointorg.Y = orgDirArray(1)
                Pointorg.Z = orgDirArray(2)
                Vector1org.X = orgDirArray(3)
                Vector1org.Y = orgDirArray(4)
                Vector1org.Z = orgDirArray(5)
                Vector2org.X = orgDirArray(6)
                Vector2org.Y = orgDirArray(7)
                Vector2org.Z = orgDirArray(8)
            End If
        Catch ex As Exception
            Pointorg = New Point3D(0, 0, 0)
            Vector1org = New Vector3D(1, 0, 0)
            Vector2org = New Vector3D(0, 0, 1)
        End Try
        Graphical_OLD = ""
        Graphical_OLD &= "DATA;" & vbNewLine

        Graphical_OLD &= "#10=SHAPE_REPRESENTATION_RELATIONSHIP('None','None',#22,#11);" & vbNewLine
        ' #11 lists the solid id of each shown body from ManifoldHash, in body order, so this loop
        ' must walk bodies exactly as the ManifoldHash loop did.
        Graphical_OLD &= "#11=ADVANCED_BREP_SHAPE_REPRESENTATION('None',("

        b = 0
        For iBody = 0 To Bodies.Length - 1
            If BodiesDisplay(iBody).Representation <> "SUPPRESSED" Then
                If b > 0 Then Graphical_OLD &= ","
                Graphical_OLD &= "#" & ManifoldHash(b).ToString
                b = b + 1
            End If
        Next

        Graphical_OLD &= "),#28);" & vbNewLine
        Graphical_OLD &= "#12=SHAPE_DEFINITION_REPRESENTATION(#13,#22);" & vbNewLine
        Graphical_OLD &= "#13=PRODUCT_DEFINITION_SHAPE('','',#14);" & vbNewLine
        Graphical_OLD &= "#14=PRODUCT_DEFINITION(' ','',#16,#15);" & vbNewLine
        Graphical_OLD &= "#15=PRODUCT_DEFINITION_CONTEXT('part definition',#21,'design');" & vbNewLine
        Graphical_OLD &= "#16=PRODUCT_DEFINITION_FORMATION_WITH_SPECIFIED_SOURCE(' ',' ',#18,.NOT_KNOWN.);" & vbNewLine
        Graphical_OLD &= "#17=PRODUCT_RELATED_PRODUCT_CATEGORY('part','',(#18));" & vbNewLine
        Graphical_OLD &= "#18=PRODUCT('None','None',' ',(#19));" & vbNewLine
        Graphical_OLD &= "#19=PRODUCT_CONTEXT(' ',#21,'mechanical');" & vbNewLine
        Graphical_OLD &= "#20=APPLICATION_PROTOCOL_DEFINITION('international standard','automotive_design',2001,#21);" & vbNewLine
        Graphical_OLD &= "#21=APPLICATION_CONTEXT('core data for automotive mechanical design processes');" & vbNewLine

        Graphical_OLD &= "#22=SHAPE_REPRESENTATION('None',(#23),#28);" & vbNewLine
        Graphical_OLD &= "#23=AXIS2_PLACEMENT_3D('',#24,#25,#26);" & vbNewLine
        ' Replace turns a locale decimal comma into the decimal point the file format needs; the
        ' pattern keeps at least one decimal, so 0 is written as 0.0.
        Graphical_OLD &= "#24=CARTESIAN_POINT('',(" & Format(Pointorg.X, "#0.0#####").Replace(",", ".") & "," & Format(Pointorg.Y, "#0.0#####").Replace(",", ".") & "," & Format(Pointorg.Z, "#0.0#####").Replace(",", ".") & "));" & vbNewLine
        ' The placement's axis #25 takes the second origin vector, while the reference direction
        ' #26 takes the first.
        Graphical_OLD &= "#25=DIRECTION('',(" & Format(Vector2org.X, "#0.0#####").Replace(",", ".") & "," & Format(Vector2org.Y, "#0.0#####").Replace(",", ".") & "," & Format(Vector2org.Z, "#0.0#####").Replace(",", ".") & "));" & vbNewLine
        Graphical_OLD &= "#26=DIRECTION('',(" & Format(Vector1org.X, "#0.0#####").Replace(",", ".") & "," & Format(Vector1org.Y, "#0.0#####").Replace(",", ".") & "," & Format(Vector1org.Z, "#0.0#####").Replace(",", ".") & "));" & vbNewLine
        ' #27 points at the STYLED_ITEM heading each body's style chain, not at the solid itself.
        Graphical_OLD &= "#27=MECHANICAL_DESIGN_GEOMETRIC_PRESENTATION_REPRESENTATION('',("


        b = 0
        For iBody = 0 To Bodies.Length - 1
            If BodiesDisplay(iBody).Representation <> "SUPPRESSED" Then
                If b > 0 Then Graphical_OLD &= ","
                Graphical_OLD &= "#" & ManifoldRep(b).ToString
                b = b + 1
            End If
        Next

        Graphical_OLD &= "),#28);" & vbNewLine
        Graphical_OLD &= "#28=(" & vbNewLine
        Graphical_OLD &= "GEOMETRIC_REPRESENTATION_CONTEXT(3)" & vbNewLine
        Graphical_OLD &= "GLOBAL_UNCERTAINTY_ASSIGNED_CONTEXT((#29))" & vbNewLine
        Graphical_OLD &= "GLOBAL_UNIT_ASSIGNED_CONTEXT((#35,#31,#30))" & vbNewLine
        ' The file name stem becomes the context name; a name with extra dots keeps only its first
        ' segment.
        Graphical_OLD &= "REPRESENTATION_CONTEXT('" & Spl(0) & "','TOP_LEVEL_ASSEMBLY_PART')" & vbNewLine
        Graphical_OLD &= ");" & vbNewLine

        ' #29 binds the tolerance text to the length unit #35.
        Graphical_OLD &= "#29=UNCERTAINTY_MEASURE_WITH_UNIT(LENGTH_MEASURE(" & ConnaxExtent & "),#35," & vbNewLine
        Graphical_OLD &= "'DISTANCE_ACCURACY_VALUE','Maximum Tolerance applied to model');" & vbNewLine

        Dim UnitOption As String
        Dim UnitNameOption As String
        UnitOption = ""
        UnitNameOption = ""

        ' An unrecognised unit string leaves both options empty, giving SI_UNIT(,); "m" gives an
        ' empty prefix, SI_UNIT(,.METRE.).
        Select Case CFG.STPExportUnit.ToLower
            Case "mm"
                UnitOption = ".MILLI."
                UnitNameOption = ".METRE."
            Case "cm"
                UnitOption = ".CENTI."
                UnitNameOption = ".METRE."
            Case "dm"
                UnitOption = ".DECI."
                UnitNameOption = ".METRE."
            Case "m"
                UnitOption = ""
                UnitNameOption = ".METRE."
            Case "in"
                UnitOption = ".MILLI."
                UnitNameOption = ".METRE."
            Case "ft"
                UnitOption = ".MILLI."
                UnitNameOption = ".METRE."
        End Select

        Graphical_OLD &= "#30=(" & vbNewLine
        Graphical_OLD &= "NAMED_UNIT(*)" & vbNewLine
        Graphical_OLD &= "SI_UNIT($,.STERADIAN.)" & vbNewLine
        Graphical_OLD &= "SOLID_ANGLE_UNIT()" & vbNewLine
        Graphical_OLD &= ");" & vbNewLine
        Graphical_OLD &= "#31=(" & vbNewLine
        Graphical_OLD &= "CONVERSION_BASED_UNIT('DEGREE',#33)" & vbNewLine
        Graphical_OLD &= "NAMED_UNIT(#32)" & vbNewLine
        Graphical_OLD &= "PLANE_ANGLE_UNIT()" & vbNewLine
        Graphical_OLD &= ");" & vbNewLine
        Graphical_OLD &= "#32=DIMENSIONAL_EXPONENTS(0.,0.,0.,0.,0.,0.,0.);" & vbNewLine
        Graphical_OLD &= "#33=PLANE_ANGLE_MEASURE_WITH_UNIT(PLANE_ANGLE_MEASURE(0.0174532925),#34);" & vbNewLine
        Graphical_OLD &= "#34=(" & vbNewLine
        Graphical_OLD &= "NAMED_UNIT(*)" & vbNewLine
        Graphical_OLD &= "PLANE_ANGLE_UNIT()" & vbNewLine
        Graphical_OLD &= "SI_UNIT($,.RADIAN.)" & vbNewLine
        Graphical_OLD &= ");" & vbNewLine
        Graphical_OLD &= "#35=(" & vbNewLine
        Graphical_OLD &= "LENGTH_UNIT()" & vbNewLine
        Graphical_OLD &= "NAMED_UNIT(*)" & vbNewLine
        Graphical_OLD &= "SI_UNIT(" & UnitOption & "," & UnitNameOption & ")" & vbNewLine
        Graphical_OLD &= ");" & vbNewLine

        ' The layer's identifier and its "Layer n" label both come from LayerAssignment, and the
        ' layer groups the same solid ids as #11.
        Graphical_OLD &= "#36=PRESENTATION_LAYER_ASSIGNMENT('" & LayerAssignment.ToString & "','Layer " & LayerAssignment.ToString & "',("
        b = 0
        For iBody = 0 To Bodies.Length - 1
            If BodiesDisplay(iBody).Representation <> "SUPPRESSED" Then
                If b > 0 Then Graphical_OLD &= ","
                Graphical_OLD &= "#" & ManifoldHash(b).ToString
                b = b + 1
            End If
        Next

        Graphical_OLD &= "));" & vbNewLine

        ' StartID must begin at 37 and grow by exactly eight per shown body to stay equal to
        ' ManifoldRep; adding or removing an entity in this chain means changing the multiplier 8
        ' in the ManifoldRep and ManifoldHash formulas too.
        Dim StartID As Integer = 37
        b = 0
        For iBody = 0 To Bodies.Length - 1
            If BodiesDisplay(iBody).Representation <> "SUPPRESSED" Then
                Graphical_OLD &= "#" & StartID & "=STYLED_ITEM('',(#" & (StartID + 1).ToString & "),#" & ManifoldHash(b).ToString & ");" & vbNewLine
                StartID = StartID + 1
                Graphical_OLD &= "#" & StartID & "=PRESENTATION_STYLE_ASSIGNMENT((#" & (StartID + 1).ToString & "));" & vbNewLine
                StartID = StartID + 1
                Graphical_OLD &= "#" & StartID & "=SURFACE_STYLE_USAGE(.BOTH.,#" & (StartID + 1).ToString & ");" & vbNewLine
                StartID = StartID + 1
                Graphical_OLD &= "#" & StartID & "=SURFACE_SIDE_STYLE('',(#" & (StartID + 1).ToString & "));" & vbNewLine
                StartID = StartID + 1
                Graphical_OLD &= "#" & StartID & "=SURFACE_STYLE_FILL_AREA(#" & (StartID + 1).ToString & ");" & vbNewLine
                StartID = StartID + 1
                Graphical_OLD &= "#" & StartID & "=FILL_AREA_STYLE('',(#" & (StartID + 1).ToString & "));" & vbNewLine
                StartID = StartID + 1
                Graphical_OLD &= "#" & StartID & "=FILL_AREA_STYLE_COLOUR('',#" & (StartID + 1).ToString & ");" & vbNewLine
                StartID = StartID + 1
                ' Colour channels are divided by 255 to fall in 0..1, e.g. R = 255 gives 1.0 and R
                ' = 51 gives 0.2; the name uses the shown-body index b, not iBody.
                Graphical_OLD &= "#" & StartID & "=COLOUR_RGB('Custom" & b.ToString & "'," & Format(Bodies(iBody).Color.R / 255, "0.0######").Replace(",", ".") & "," & Format(Bodies(iBody).Color.G / 255, "0.0######").Replace(",", ".") & "," & Format(Bodies(iBody).Color.B / 255, "0.0######").Replace(",", ".") & ");" & vbNewLine
                StartID = StartID + 1
                b = b + 1
            End If

        Next

        Return Graphical_OLD

    End Function

    ''' <summary>
    ''' Sums the hole count of each feature flagged as having voids, counting only bodies that are
    ''' not suppressed.
    ''' </summary>
    Private Function GetNumberOfHoles() As Integer
        Dim b, i As Integer
        Dim NumberOfHoles As Integer = 0
        For b = 0 To Bodies.Length - 1
            If BodiesDisplay(b).Representation <> "SUPPRESSED" Then
                For i = 0 To Bodies(b).Feature.Length - 1
                    If Bodies(b).Feature(i).FeatureHasVoids Then
                        NumberOfHoles = NumberOfHoles + Bodies(b).Feature(i).Holes.Length
                    End If
                Next
            End If
        Next
        Return NumberOfHoles
    End Function

    ''' <summary>
    ''' Each input string holds four seven-character fields: start node at 1, next node at 8, then
    ''' the two values written out as "a,b" at 15 and 22; the first record is taken as the chain's
    ''' first link, so an empty array throws.
    ''' </summary>
    Private Function SortConnectedEdges_OLD(ByVal StringArray() As String, Optional ByVal RemoveDuplicates As Boolean = True) As String()
        'The procedure will make sure to sort out according to actual connectivity between nodes.
        'This will alow for chainning.
        'This procedure will fail if there are 2 edges to one node...
        'RemoveDuplicates
        Dim SortedArray As New ArrayList
        Dim ReturnValueArray(StringArray.Length - 1) As String

        Dim CurNode As Integer
        Dim iData As Integer
        Dim Iterations As Integer
        Dim DataChanged As Boolean

        Iterations = 0
        'The first one is added.
        With SortedArray
            ' The first record is placed first regardless of connectivity, and the walk below
            ' continues from its next node.
            .Add(CInt(Mid(StringArray(0), 15, 7)).ToString & "," & CInt(Mid(StringArray(0), 22, 7)).ToString)
            'The rest is included in a temporary array that has been testet (At least 1 successful iteration).
            Dim TempArrayStringArray As New ArrayList
            For iData = 0 To StringArray.Length - 1
                TempArrayStringArray.Add(StringArray(iData))
            Next

            Dim SearchNode As Integer
            SearchNode = CInt(Mid(StringArray(0), 8, 7))
            iData = 0

            ' Forward walk: each pass takes the first record whose start equals SearchNode,
            ' appends its pair and moves to its next node, e.g. records 1→2, 2→3, 3→1 give three
            ' pairs and stop once the count equals the input length; already-used records are
            ' still scanned.
            Do
                Iterations = Iterations + 1
                DataChanged = False
                For iData = 0 To TempArrayStringArray.Count - 1
                    If CInt(Mid(TempArrayStringArray(iData).ToString, 1, 7)) = SearchNode Then
                        .Add(CInt(Mid(TempArrayStringArray(iData).ToString, 15, 7)).ToString & "," & CInt(Mid(TempArrayStringArray(iData).ToString, 22, 7)).ToString)
                        SearchNode = CInt(Mid(TempArrayStringArray(iData).ToString, 8, 7))
                        DataChanged = True
                        Exit For
                    End If
                Next
            Loop Until SortedArray.Count = StringArray.Length Or DataChanged = False

            'Try it in reverse
            Dim TestWent As Boolean = False
            If SortedArray.Count = StringArray.Length Then
                TestWent = True

            End If

            ' When the forward walk stops short, the list is rebuilt by walking backwards,
            ' matching each record's next-node field against the current start node.
            If Not TestWent Then
                Iterations = 0
                SortedArray.Clear()
                .Add(CInt(Mid(StringArray(0), 15, 7)).ToString & "," & CInt(Mid(StringArray(0), 22, 7)).ToString)
                Dim SearchNode2 As Integer
                ' The reverse walk begins from the first record's start field, so it finds the
                ' link that leads into it.
                SearchNode2 = CInt(Mid(StringArray(0), 1, 7))
                Do
                    Iterations = Iterations + 1
                    DataChanged = False
                    For iData = 0 To TempArrayStringArray.Count - 1
                        If CInt(Mid(TempArrayStringArray(iData).ToString, 8, 7)) = SearchNode2 Then
                            .Add(CInt(Mid(TempArrayStringArray(iData).ToString, 15, 7)).ToString & "," & CInt(Mid(TempArrayStringArray(iData).ToString, 22, 7)).ToString)
                            SearchNode2 = CInt(Mid(TempArrayStringArray(iData).ToString, 1, 7))
                            DataChanged = True
                            Exit For
                        End If
                    Next
                Loop Until SortedArray.Count = StringArray.Length Or DataChanged = False
            End If
        End With

        ' A walk that never reaches the input length leaves this array shorter than the input.
        ReDim ReturnValueArray(SortedArray.Count - 1)
        For iData = 0 To SortedArray.Count - 1
            ReturnValueArray(iData) = CStr(SortedArray(iData))
        Next

        ' A short chain is reported through StatusUpdate with a translated message; the partial
        ' result is still returned.
        If SortedArray.Count <> StringArray.Length Then
            StatusUpdate(LANG.Translate("Missmatch in Edge Connectivity Detected. Please report issue together with geometry to", " support@vendor.example"), True)
        End If

        ' Keeps only the first pair for each left value together with its right value, e.g.
        ' "5,9","6,2","5,7" becomes "5,9","6,2".
        If RemoveDuplicates Then
            Dim Sep() As Char = {","}
            SortedArray.Clear()
            Dim Exploded() As String
            Dim RightSide As New ArrayList
            For iData = 0 To ReturnValueArray.Length - 1
                Exploded = ReturnValueArray(iData).Split(Sep)
                If Not SortedArray.Contains(Exploded(0)) Then
                    SortedArray.Add(Exploded(0))
                    RightSide.Add(Exploded(1))
                End If
            Next

            ReDim ReturnValueArray(SortedArray.Count - 1)
            For iData = 0 To SortedArray.Count - 1
                ReturnValueArray(iData) = CStr(SortedArray(iData)) & "," & CStr(RightSide(iData))
            Next
        End If

        Return ReturnValueArray

    End Function

    ''' <summary>
    ''' The pairs follow next-node links instead of the input order, taking fields as in
    ''' SortConnectedEdges_OLD; an empty array throws at StringArray(0) inside the Try and yields an
    ''' empty result.
    ''' </summary>
    Private Function SortConnectedEdges(ByVal StringArray() As String, Optional ByVal RemoveDuplicates As Boolean = True) As String()

        ' Assuming all StringArray has at least length of  1

        ' New logic
        Dim Connectivity As New Dictionary(Of Integer, Integer())
        'Index=EdgeStart
        Dim Node As Integer
        Dim EdgeStart As Integer
        Dim UniqueMan As Integer
        Dim EdgeEnd As Integer

        ' The last field is read from column 22 to the end of the string, so it may be longer than
        ' seven characters.
        For Each s As String In StringArray
            EdgeStart = CInt(Mid(s, 1, 7))
            Node = CInt(Mid(s, 8, 7))
            UniqueMan = CInt(Mid(s, 15, 7))
            EdgeEnd = CInt(Mid(s, 22))

            ' If several records share a start node, only the first is kept, so later branches
            ' from that node are ignored.
            If Not Connectivity.ContainsKey(EdgeStart) Then
                Connectivity.Add(EdgeStart, New Integer() {Node, UniqueMan, EdgeEnd})
            End If
        Next

        Dim CorrectEdgeOrder As New List(Of Integer())

        Dim IterationCheck As New Dictionary(Of Integer, Boolean)

        ' A next node that is not any record's start makes the Connectivity lookup throw; the
        ' empty Catch ends the walk there, keeping the pairs gathered so far.
        Try
            Node = CInt(Mid(StringArray(0), 1, 7))
            CorrectEdgeOrder.Add(New Integer() {Connectivity(Node)(1), Connectivity(Node)(2)})
            ' For links 1→2, 2→3, 3→1 the walk adds the pairs of 1, 2 and 3, then exits when node
            ' 1 comes up again, because it is already marked as visited.
            Do
                IterationCheck.Add(Node, True)
                If Connectivity.ContainsKey(Node) Then
                    Node = Connectivity(Node)(0)
                    If IterationCheck.ContainsKey(Node) Then
                        Exit Do
                    End If
                    CorrectEdgeOrder.Add(New Integer() {Connectivity(Node)(1), Connectivity(Node)(2)})
                End If
            Loop Until IterationCheck.ContainsKey(Node) OrElse Not Connectivity.ContainsKey(Node)

        Catch ex As Exception

        End Try

        Dim EdgeString As New List(Of String)
        Dim UniqueManifoldID As Integer
        Dim NextEdge As Integer

        For Each Data As Integer() In CorrectEdgeOrder

            UniqueManifoldID = Data(0)
            NextEdge = Data(1)

            EdgeString.Add(UniqueManifoldID & "," & NextEdge)

        Next

        Dim NumElements As Integer = EdgeString.Count
        Dim NumString As Integer = StringArray.Length

        Return EdgeString.ToArray

    End Function

    ''' <summary>
    ''' Same walk as the string overload, but each array holds start, next node and the two output
    ''' values at indexes 0 to 3, so no column parsing is needed.
    ''' </summary>
    Private Function SortConnectedEdges(ByVal Data As List(Of Integer()), Optional ByVal RemoveDuplicates As Boolean = True) As String()

        ' Assuming all StringArray has at least length of  1

        ' New logic
        Dim Connectivity As New Dictionary(Of Integer, Integer())
        'Index=EdgeStart
        Dim Node As Integer

        ' Duplicate start nodes again keep only their first entry.
        For Each s As Integer() In Data
            If Not Connectivity.ContainsKey(s(0)) Then
                Connectivity.Add(s(0), New Integer() {s(1), s(2), s(3)})
            End If
        Next

        Dim CorrectEdgeOrder As New List(Of Integer())

        Dim IterationCheck As New Dictionary(Of Integer, Boolean)

        Dim Iterations As Integer
        ' An empty list throws at Data(0) and returns an empty array; Iterations adds a bound of
        ' one pass per distinct start node on top of the visited-node check.
        Try
            Node = Data(0)(0)
            CorrectEdgeOrder.Add(New Integer() {Connectivity(Node)(1), Connectivity(Node)(2)})
            Do
                Iterations += 1
                IterationCheck.Add(Node, True)
                If Connectivity.ContainsKey(Node) Then
                    Node = Connectivity(Node)(0)
                    If IterationCheck.ContainsKey(Node) Then
                        Exit Do
                    End If
                    CorrectEdgeOrder.Add(New Integer() {Connectivity(Node)(1), Connectivity(Node)(2)})
                End If
            Loop Until IterationCheck.ContainsKey(Node) OrElse Not Connectivity.ContainsKey(Node) OrElse Iterations > Connectivity.Count

        Catch ex As Exception

        End Try

        Dim EdgeString As New List(Of String)
        Dim UniqueManifoldID As Integer
        Dim NextEdge As Integer

        ' Each pair becomes "value,edge", in the order the walk reached it.
        For Each ReturnedData In CorrectEdgeOrder

            UniqueManifoldID = ReturnedData(0)
            NextEdge = ReturnedData(1)

            EdgeString.Add(UniqueManifoldID & "," & NextEdge)

        Next

        IterationCheck.ContainsKey(Node)

        Return EdgeString.ToArray

    End Function

End Class

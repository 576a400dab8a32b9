' Builds the opening of a STEP DATA section for one part: the shape and product entities, the
' placement of the part origin, a representation context with its length, angle and solid-angle
' units, one layer assignment and one colour style chain per body. Bodies whose display
' representation is SUPPRESSED are skipped in every loop, and all loops walk Bodies in the same
' order, so the k-th kept body always pairs with ManifoldHash(k) and ManifoldShapeHash(k).
' Entities #10 to #34 have fixed numbers, later ones are counted upward in UseHash, and the ids
' handed back in ManifoldHash start just after the last entity written here.
Option Compare Text

Imports System.Windows.Media.Media3D
Imports InStep.modMeshClasses

Partial Public Class f
    Inherits System.Windows.Window


    ''' <summary>
    ''' Returns the STEP text and, through ByRef, fills ManifoldHash with one entity id per kept
    ''' body; Origin is expected as nine comma-separated numbers: point, X direction, Z direction.
    ''' </summary>
    Private Function Graphical(ByRef ManifoldHash() As Integer, Optional ByRef Origin As String = "", Optional ByRef LayerAssignment As Integer = 1, Optional ByVal PartName As String = "") As String
        Dim i, k As Integer
        Dim Trenner() As Char = {"."c}
        Dim UseFolders As String()
        Dim Trenner2() As Char = {","c}

        Try
            ' UseFolders(0) is the file name up to its first dot, e.g. "bracket.v2.stp" gives
            ' "bracket"; if UseFileName is Nothing the call throws and "None" is used instead.
            UseFolders = UseFileName.Split(Trenner)
        Catch ex As Exception
            UseFolders = {"None"}
        End Try

        Dim origPoint As Point3D
        Dim origX, origZ As Vector3D
        Dim PrecisionString As String

        ' Tolerance is 10 to the power of -(RoundInputDecimals - 1), e.g. 4 decimals gives
        ' Format(-3,"000") = "-003", so "1.E-003".
        PrecisionString = "1.E" & Format(-1 * (CFG.RoundInputDecimals - 1), "000")
        Dim Elements As Integer = 0

        For i = 0 To Bodies.Length - 1
            ' Option Compare Text makes this comparison case-insensitive, so "suppressed" is
            ' excluded too; Elements sizes both id arrays.
            If BodiesDisplay(i).Representation <> "SUPPRESSED" Then Elements += 1
        Next


        Dim UnitString As String = ""
        Dim UnitLengthString As String = ""
        Dim UnitName As String = ""
        Dim LengthFactor As Integer = 0
        Dim ConversionFactor As Double = 1.0

        Dim useMicro As Boolean = False

        ' Inch and foot are written as a conversion-based unit on top of millimetre, which adds
        ' four entities; LengthFactor = 4 shifts every later id by that amount.
        Select Case CFG.STPExportUnit.ToLower
            Case "mm"
                UnitString = ".MILLI."
                UnitLengthString = ".METRE."
            Case "cm"
                UnitString = ".CENTI."
                UnitLengthString = ".METRE."
            Case "dm"
                UnitString = ".DECI."
                UnitLengthString = ".METRE."
            Case "m"
                UnitString = ""
                UnitLengthString = ".METRE."
            Case "in"
                UnitName = "INCH"
                UnitString = ".MILLI."
                UnitLengthString = ".METRE."
                useMicro = True
                LengthFactor = 4
                ConversionFactor = 25.4
            Case "ft"
                UnitName = "FOOT"
                UnitString = ".MILLI."
                UnitLengthString = ".METRE."
                useMicro = True
                LengthFactor = 4
                ConversionFactor = 304.8
        End Select

        ' With no kept bodies this yields a zero-length array and every id list below is written
        ' as "()".
        ReDim ManifoldHash(Elements - 1)

        k = 0

        'Assign Hashs for the Manifolds
        For i = 0 To Bodies.Length - 1
            If BodiesDisplay(i).Representation <> "SUPPRESSED" Then
                ' Ids follow all styling entities: with 2 kept bodies in mm, 37 + 16 + k gives #53
                ' and #54; in inches, #57 and #58.
                ManifoldHash(k) = 37 + (Elements * 8) + k + LengthFactor
                k += 1
            End If
        Next

        k = 0

        Dim ManifoldShapeHash(Elements - 1) As Integer

        For i = 0 To Bodies.Length - 1
            If BodiesDisplay(i).Representation <> "SUPPRESSED" Then
                ' These equal the STYLED_ITEM ids written in the colour loop, whose chains start
                ' at 37 + LengthFactor and take eight ids per body, e.g. #37 and #45 in mm.
                ManifoldShapeHash(k) = 37 + (k * 8) + LengthFactor
                k += 1
            End If
        Next

        Dim WStix() As String

        Try
            WStix = Origin.Split(Trenner2)
            ' Only exactly nine values are used; any other count, or a value CDbl rejects (caught
            ' below), gives the identity placement at the origin.
            If WStix.Length = 9 Then
                origPoint.X = CDbl(WStix(0))
                origPoint.Y = CDbl(WStix(1))
                origPoint.Z = CDbl(WStix(2))
                origX.X = CDbl(WStix(3))
                origX.Y = CDbl(WStix(4))
                origX.Z = CDbl(WStix(5))
                origZ.X = CDbl(WStix(6))
                origZ.Y = CDbl(WStix(7))
                origZ.Z = CDbl(WStix(8))
            Else
                origPoint = New Point3D(0, 0, 0)
                origX = New Vector3D(1, 0, 0)
                origZ = New Vector3D(0, 0, 1)
            End If
        Catch ex As Exception
            origPoint = New Point3D(0, 0, 0)
            origX = New Vector3D(1, 0, 0)
            origZ = New Vector3D(0, 0, 1)
        End Try


        Dim ou As String = ""

        ou &= "DATA;" & vbNewLine
        ' #10 relates the placement representation #22 to the B-rep representation #11, which
        ' lists every kept body's manifold id.
        ou &= "#10=SHAPE_REPRESENTATION_RELATIONSHIP('None','None',#22,#11);" & vbNewLine
        ou &= "#11=ADVANCED_BREP_SHAPE_REPRESENTATION('None',("

        k = 0
        Dim bFirstRun As Boolean = False

        For i = 0 To Bodies.Length - 1
            If BodiesDisplay(i).Representation <> "SUPPRESSED" Then
                If bFirstRun Then ou &= ","
                ou &= "#" & ManifoldHash(k).ToString
                bFirstRun = True
                k += 1
            End If
        Next

        ou &= "),#28);" & vbNewLine

        ou &= "#12=SHAPE_DEFINITION_REPRESENTATION(#13,#22);" & vbNewLine
        ou &= "#13=PRODUCT_DEFINITION_SHAPE('','',#14);" & vbNewLine
        ou &= "#14=PRODUCT_DEFINITION(' ','',#16,#15);" & vbNewLine
        ou &= "#15=PRODUCT_DEFINITION_CONTEXT('part definition',#21,'design');" & vbNewLine
        ou &= "#16=PRODUCT_DEFINITION_FORMATION_WITH_SPECIFIED_SOURCE(' ',' ',#18,.NOT_KNOWN.);" & vbNewLine
        ou &= "#17=PRODUCT_RELATED_PRODUCT_CATEGORY('part','',(#18));" & vbNewLine
        ou &= "#18=PRODUCT('" & PartName & "','" & PartName & "',' ',(#19));" & vbNewLine
        ou &= "#19=PRODUCT_CONTEXT(' ',#21,'mechanical');" & vbNewLine
        ou &= "#20=APPLICATION_PROTOCOL_DEFINITION('international standard','automotive_design',2001,#21);" & vbNewLine
        ou &= "#21=APPLICATION_CONTEXT('core data for automotive mechanical design processes');" & vbNewLine
        ou &= "#22=SHAPE_REPRESENTATION('None',(#23),#28);" & vbNewLine
        ou &= "#23=AXIS2_PLACEMENT_3D('',#24,#25,#26);" & vbNewLine
        ' Replacing commas keeps a decimal point on cultures that format with a decimal comma;
        ' "#0.0#####" always prints at least one decimal.
        ou &= "#24=CARTESIAN_POINT('',(" & Format(origPoint.X, "#0.0#####").Replace(",", ".") & "," & Format(origPoint.Y, "#0.0#####").Replace(",", ".") & "," & Format(origPoint.Z, "#0.0#####").Replace(",", ".") & "));" & vbNewLine
        ' AXIS2_PLACEMENT_3D takes the axis (Z) before the reference direction (X), so origZ is
        ' written to #25 and origX to #26.
        ou &= "#25=DIRECTION('',(" & Format(origZ.X, "#0.0#####").Replace(",", ".") & "," & Format(origZ.Y, "#0.0#####").Replace(",", ".") & "," & Format(origZ.Z, "#0.0#####").Replace(",", ".") & "));" & vbNewLine
        ou &= "#26=DIRECTION('',(" & Format(origX.X, "#0.0#####").Replace(",", ".") & "," & Format(origX.Y, "#0.0#####").Replace(",", ".") & "," & Format(origX.Z, "#0.0#####").Replace(",", ".") & "));" & vbNewLine

        ' #27 lists the STYLED_ITEM ids from ManifoldShapeHash, tying each colour chain to the
        ' context #28.
        ou &= "#27=MECHANICAL_DESIGN_GEOMETRIC_PRESENTATION_REPRESENTATION('',("

        k = 0
        bFirstRun = False

        For i = 0 To Bodies.Length - 1
            If BodiesDisplay(i).Representation <> "SUPPRESSED" Then
                If bFirstRun Then ou &= ","
                ou &= "#" & ManifoldShapeHash(k).ToString
                bFirstRun = True
                k += 1
            End If
        Next

        ou &= "),#28);" & vbNewLine

        ' Complex entity: #35 is always the length unit (SI or conversion-based), #31 the degree
        ' and #30 the steradian.
        ou &= "#28=(" & vbNewLine
        ou &= "GEOMETRIC_REPRESENTATION_CONTEXT(3)" & vbNewLine
        ou &= "GLOBAL_UNCERTAINTY_ASSIGNED_CONTEXT((#29))" & vbNewLine
        ou &= "GLOBAL_UNIT_ASSIGNED_CONTEXT((#35,#31,#30))" & vbNewLine
        ou &= "REPRESENTATION_CONTEXT('" & UseFolders(0) & "','TOP_LEVEL_ASSEMBLY_PART')" & vbNewLine
        ou &= ");" & vbNewLine
        ' The tolerance is expressed in #35, the same length unit the context assigns.
        ou &= "#29=UNCERTAINTY_MEASURE_WITH_UNIT(LENGTH_MEASURE(" & PrecisionString & "),#35," & vbNewLine
        ou &= "'DISTANCE_ACCURACY_VALUE','Maximum Tolerance applied to model');" & vbNewLine

        'Define External Hashs representing the Unit
        Dim UseHash As Integer = 30
        ou &= "#" & UseHash & "=(" & vbNewLine
        ou &= "NAMED_UNIT(*)" & vbNewLine
        ou &= "SI_UNIT($,.STERADIAN.)" & vbNewLine
        ou &= "SOLID_ANGLE_UNIT()" & vbNewLine
        ou &= ");" & vbNewLine
        UseHash += 1
        ou &= "#" & UseHash & "=(" & vbNewLine
        ou &= "CONVERSION_BASED_UNIT('DEGREE',#33)" & vbNewLine
        ou &= "NAMED_UNIT(#32)" & vbNewLine
        ou &= "PLANE_ANGLE_UNIT()" & vbNewLine
        ou &= ");" & vbNewLine
        UseHash += 1
        ou &= "#" & UseHash & "=DIMENSIONAL_EXPONENTS(0.,0.,0.,0.,0.,0.,0.);" & vbNewLine
        UseHash += 1
        ' #33 ends with a reference to #34, so UseHash is incremented before finishing the line
        ' and #34 (radian) is written next.
        ou &= "#" & UseHash & "=PLANE_ANGLE_MEASURE_WITH_UNIT(PLANE_ANGLE_MEASURE(0.0174532925),#"
        UseHash += 1
        ou &= CStr(UseHash) & ");" & vbNewLine
        ou &= "#" & UseHash & "=(" & vbNewLine
        ou &= "NAMED_UNIT(*)" & vbNewLine
        ou &= "PLANE_ANGLE_UNIT()" & vbNewLine
        ou &= "SI_UNIT($,.RADIAN.)" & vbNewLine
        ou &= ");" & vbNewLine
        UseHash += 1

        ' Micro chain: #35 is the named unit pointing to #36 (length exponents) and #38 (25.4 or
        ' 304.8 millimetre via #39); #37 is an unused zero exponent set; UseHash ends at 40
        ' instead of 36.
        If useMicro Then
            ou &= "#" & UseHash & "=(" & vbNewLine
            ou &= "CONVERSION_BASED_UNIT('" & UnitName & "',#" & (UseHash + 3).ToString & ")" & vbNewLine
            ou &= "LENGTH_UNIT()" & vbNewLine
            ou &= "NAMED_UNIT(#" & (UseHash + 1).ToString & ")" & vbNewLine
            ou &= ");" & vbNewLine
            UseHash += 1
            ou &= "#" & UseHash & "=DIMENSIONAL_EXPONENTS(1.,0.,0.,0.,0.,0.,0.);" & vbNewLine
            UseHash += 1
            ou &= "#" & UseHash & "=DIMENSIONAL_EXPONENTS(0.,0.,0.,0.,0.,0.,0.);" & vbNewLine
            UseHash += 1
            ' "###.0" prints 25.4 and 304.8 with one decimal.
            ou &= "#" & UseHash & "=LENGTH_MEASURE_WITH_UNIT(LENGTH_MEASURE(" & Format(ConversionFactor, "###.0") & "),#" & (UseHash + 1).ToString & ");" & vbNewLine
            UseHash += 1
            ou &= "#" & UseHash & "=(" & vbNewLine
            ou &= "LENGTH_UNIT()" & vbNewLine
            ou &= "NAMED_UNIT(*)" & vbNewLine
            ou &= "SI_UNIT(" & UnitString & "," & UnitLengthString & ")" & vbNewLine
            ou &= ");" & vbNewLine
            UseHash += 1
        Else
            ou &= "#" & UseHash & "=(" & vbNewLine
            ou &= "LENGTH_UNIT()" & vbNewLine
            ou &= "NAMED_UNIT(*)" & vbNewLine
            ou &= "SI_UNIT(" & UnitString & "," & UnitLengthString & ")" & vbNewLine
            ou &= ");" & vbNewLine
            UseHash += 1
        End If

        'Assign Layer to the Part and Group
        ou &= "#" & UseHash & "=PRESENTATION_LAYER_ASSIGNMENT('" & LayerAssignment.ToString & "','Layer " & LayerAssignment.ToString & "',("
        UseHash += 1

        ' The layer holds the same manifold ids as #11; its own id is 36, or 40 for inch and foot.
        k = 0
        bFirstRun = False
        For i = 0 To Bodies.Length - 1
            If BodiesDisplay(i).Representation <> "SUPPRESSED" Then
                If bFirstRun Then ou &= ","
                ou &= "#" & ManifoldHash(k).ToString
                bFirstRun = True
                k += 1
            End If
        Next

        ou &= "));" & vbNewLine

        'Color Definition
        k = 0
        For i = 0 To Bodies.Length - 1
            If BodiesDisplay(i).Representation <> "SUPPRESSED" Then
                ' Each body gets a chain of eight consecutive entities, each pointing to the next,
                ' ending in its colour; with mm and two bodies these are #37–#44 and #45–#52.
                ou &= "#" & UseHash & "=STYLED_ITEM('',(#" & (UseHash + 1).ToString & "),#" & ManifoldHash(k).ToString & ");" & vbNewLine
                UseHash += 1
                ou &= "#" & UseHash & "=PRESENTATION_STYLE_ASSIGNMENT((#" & (UseHash + 1).ToString & "));" & vbNewLine
                UseHash += 1
                ou &= "#" & UseHash & "=SURFACE_STYLE_USAGE(.BOTH.,#" & (UseHash + 1).ToString & ");" & vbNewLine
                UseHash += 1
                ou &= "#" & UseHash & "=SURFACE_SIDE_STYLE('',(#" & (UseHash + 1).ToString & "));" & vbNewLine
                UseHash += 1
                ou &= "#" & UseHash & "=SURFACE_STYLE_FILL_AREA(#" & (UseHash + 1).ToString & ");" & vbNewLine
                UseHash += 1
                ou &= "#" & UseHash & "=FILL_AREA_STYLE('',(#" & (UseHash + 1).ToString & "));" & vbNewLine
                UseHash += 1
                ou &= "#" & UseHash & "=FILL_AREA_STYLE_COLOUR('',#" & (UseHash + 1).ToString & ");" & vbNewLine
                UseHash += 1
                ' Channel bytes are scaled to 0–1, e.g. 128 gives 0.5019608; names use the
                ' kept-body index k, not i.
                ou &= "#" & UseHash & "=COLOUR_RGB('Custom" & k.ToString & "'," & Format(Bodies(i).Color.R / 255, "0.0######").Replace(",", ".") & "," & Format(Bodies(i).Color.G / 255, "0.0######").Replace(",", ".") & "," & Format(Bodies(i).Color.B / 255, "0.0######").Replace(",", ".") & ");" & vbNewLine
                UseHash += 1
                k += 1
            End If
        Next
        ' Only the header, unit, layer and colour entities are returned; the body geometry is
        ' written at the ids handed back in ManifoldHash.
        Return ou
    End Function

End Class

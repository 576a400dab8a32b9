' Builds a GDML XML document for the loaded model in a MemoryStream and then either writes it to
' FileName or hands the bytes back through Output. Bodies drawn as "FULL" set the world box size.
' The sections follow in a fixed order: define, materials, solids, structure, setup. Vertices are
' defined once as positions named "v" plus their array index, and each facet of a tessellated
' solid refers to those names. Elements, materials and per-body volume settings come from the
' three class fields, which are read directly. Option Compare Text makes string tests such as the
' "FULL" check ignore case.
Option Compare Text

Imports System.IO


Partial Public Class f
    Inherits System.Windows.Window

    Private GDMLMat As windowGDML.Materials()
    ''' <summary>
    ''' Elements to export; each entry becomes one &lt;element&gt; block, in array order.
    ''' </summary>
    Private GDMLEl As windowGDML.Elements()
    ''' <summary>
    ''' Holds the world settings (size, material and solid reference) and the Solids array, which
    ''' maps a body index to a volume name and material.
    ''' </summary>
    Private GDMLBod As windowGDML.PhyStructure

#Region "File Format Related Functions"

#Region "GDML Format"

    ''' <summary>
    ''' FileName is only read. When Output is Nothing the document goes to the file; otherwise
    ''' Output is replaced with the document's bytes and no file is written.
    ''' </summary>
    Private Sub SaveGDML(ByRef FileName As String, Optional ByRef Output As Object = Nothing)
        'see examples : Fermilab GDML Vol04
        Dim strm As New MemoryStream
        ' b, r, c and d are reused as loop bounds across the sections, i collects one output line,
        ' and j holds the vertex indices of one facet.
        Dim b As Integer, r As Integer, i As String = "", c As Integer, j() As Integer
        Dim overallMax As New System.Windows.Media.Media3D.Point3D(Double.MinValue, Double.MinValue, Double.MinValue), overallMin As New System.Windows.Media.Media3D.Point3D(Double.MaxValue, Double.MaxValue, Double.MaxValue)
        Dim SizeX As String
        Dim Position As String, d As Integer
        r = Bodies.Length - 1
        For b = 0 To r
            If BodiesDisplay(b).Representation = "FULL" Then
                With Bodies(b)
                    'find overall Min/Max 
                    'Page 401 GDML (last line) : The bounding box of the world volume, must enclose all other solids;otherwise errors will be issued.
                    If .ExtentMax.X > overallMax.X Then overallMax.X = .ExtentMax.X
                    If .ExtentMax.Y > overallMax.Y Then overallMax.Y = .ExtentMax.Y
                    If .ExtentMax.Z > overallMax.Z Then overallMax.Z = .ExtentMax.Z
                    If .ExtentMin.X < overallMin.X Then overallMin.X = .ExtentMin.X
                    If .ExtentMin.Y < overallMin.Y Then overallMin.Y = .ExtentMin.Y
                    If .ExtentMin.Z < overallMin.Z Then overallMin.Z = .ExtentMin.Z
                End With
            End If
        Next
        ' Holds the unit string from CFG.WorkUnits, not a size. It is used as the unit for every
        ' vertex position and as lunit for every solid.
        SizeX = CFG.WorkUnits
        ' The default world box is centred on the origin and is 1.2 times twice the largest distance
        ' of the bodies from the origin on each axis. For example, X from -5 to 15 gives
        ' 2 * 15 * 1.2 = 36, written as "0036.0000".
        Dim spanX As Double = 2 * Math.Max(Math.Abs(overallMax.X), Math.Abs(overallMin.X))
        Dim spanY As Double = 2 * Math.Max(Math.Abs(overallMax.Y), Math.Abs(overallMin.Y))
        Dim spanZ As Double = 2 * Math.Max(Math.Abs(overallMax.Z), Math.Abs(overallMin.Z))
        ' The "0000.0000" format pads to four integer digits and keeps any longer ones; invariant
        ' culture keeps the decimal point a dot whatever the user's locale.
        Position = " x=" & Chr(34) & (spanX * 1.2).ToString("0000.0000", System.Globalization.CultureInfo.InvariantCulture) & Chr(34) & " y=" & Chr(34) & (spanY * 1.2).ToString("0000.0000", System.Globalization.CultureInfo.InvariantCulture) & Chr(34) & " z=" & Chr(34) & (spanZ * 1.2).ToString("0000.0000", System.Globalization.CultureInfo.InvariantCulture) & Chr(34)
        ' A user-set world size is used only when all three sizes are nonzero and each one is
        ' strictly larger than the origin-centred span of the bodies. Otherwise the scaled default box stays.
        If GDMLBod.World.SizeX * GDMLBod.World.SizeY * GDMLBod.World.SizeZ <> 0 Then
            If GDMLBod.World.SizeX > spanX AndAlso GDMLBod.World.SizeY > spanY AndAlso GDMLBod.World.SizeZ > spanZ Then
                ' User sizes are written with plain invariant formatting and without the 1.2
                ' margin.
                Position = " x=" & Chr(34) & GDMLBod.World.SizeX.ToString(System.Globalization.CultureInfo.InvariantCulture) & Chr(34) & " y=" & Chr(34) & GDMLBod.World.SizeY.ToString(System.Globalization.CultureInfo.InvariantCulture) & Chr(34) & " z=" & Chr(34) & GDMLBod.World.SizeZ.ToString(System.Globalization.CultureInfo.InvariantCulture) & Chr(34)
            End If
        End If

        'add Header
        AddToMemoryStream(strm, "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>" & vbNewLine)
        AddToMemoryStream(strm, "<gdml xmlns:gdml=" & Chr(34) & "http://cern.ch/2001/Schemas/GDML" & Chr(34) & " " & vbNewLine & _
                          "      xmlns:xsi=" & Chr(34) & "http://www.w3.org/2001/XMLSchema-instance" & Chr(34) & " " & vbNewLine & _
                          "      xsi:noNamespaceSchemaLocation=" & Chr(34) & "http://service-spi.web.cern.ch/service-spi/app/releases/GDML/schema/gdml.xsd" & Chr(34) & " >" & vbNewLine)

        'add <Define>
        AddToMemoryStream(strm, " <define>" & vbNewLine)
        r = Vertices.Length - 1
        For b = 0 To r
            i = "  <position name=" & Chr(34) & "v" & b.ToString & Chr(34)
            i &= " unit=" & Chr(34) & SizeX & Chr(34)
            i &= " x=" & Chr(34) & Vertices(b).Location.X.ToString(System.Globalization.CultureInfo.InvariantCulture) & Chr(34)
            i &= " y=" & Chr(34) & Vertices(b).Location.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & Chr(34)
            i &= " z=" & Chr(34) & Vertices(b).Location.Z.ToString(System.Globalization.CultureInfo.InvariantCulture) & Chr(34)
            i &= " />"
            AddToMemoryStream(strm, i & vbNewLine)
        Next
        ' t0 and r0 are a zero translation and rotation. Every physvol refers to them, so each
        ' body sits where its vertex coordinates put it.
        AddToMemoryStream(strm, "  <position name=" & Chr(34) & "t0" & Chr(34) & " unit=" & Chr(34) & "mm" & Chr(34) & " x=" & Chr(34) & "0" & Chr(34) & " y=" & Chr(34) & "0" & Chr(34) & " z=" & Chr(34) & "0" & Chr(34) & " />" & vbNewLine)
        AddToMemoryStream(strm, "  <rotation name=" & Chr(34) & "r0" & Chr(34) & " unit=" & Chr(34) & "radian" & Chr(34) & " x=" & Chr(34) & "0" & Chr(34) & " y=" & Chr(34) & "0" & Chr(34) & " z=" & Chr(34) & "0" & Chr(34) & " />" & vbNewLine)
        AddToMemoryStream(strm, " </define>" & vbNewLine)

        'add Materials
        AddToMemoryStream(strm, " <materials>" & vbNewLine)
        AddToMemoryStream(strm, "  <define>" & vbNewLine)
        ' Defines a named density quantity inside the materials section.
        AddToMemoryStream(strm, "   <quantity type=" & Chr(34) & "density" & Chr(34) & " name=" & Chr(34) & "universe_mean_density" & Chr(34) & " value=" & Chr(34) & "1.e-25" & Chr(34) & " unit=" & Chr(34) & "g/cm3" & Chr(34) & " />" & vbNewLine)
        AddToMemoryStream(strm, "  </define>" & vbNewLine)
        r = GDMLEl.Length - 1
        For b = 0 To r
            With GDMLEl(b)
                ' Z and formula are written only when they are non-empty strings.
                i = "" : If .zVal <> "" Then i &= " Z=" & Chr(34) & .zVal.ToString & Chr(34)
                If .Formula <> "" Then i &= " formula=" & Chr(34) & .Formula.ToString & Chr(34)
                AddToMemoryStream(strm, "  <element" & i & " name=" & Chr(34) & .Name.ToString & Chr(34) & " >" & vbNewLine)
                If .usr IsNot Nothing Then
                    If .usr.Count > 0 Then
                        For d = 0 To .usr.Count - 1
                            ' Each usr pair is written as a raw tag: Item1 is the tag name and
                            ' Item2 is attribute text inserted as given.
                            AddToMemoryStream(strm, "   <" & .usr(d).Item1.ToString & " " & .usr(d).Item2.ToString & " />" & vbNewLine)
                        Next
                    End If
                End If
                AddToMemoryStream(strm, "   <atom value=" & Chr(34) & .atomVal & Chr(34) & " />" & vbNewLine)
                AddToMemoryStream(strm, "  </element>" & vbNewLine)
            End With
        Next
        ' A one-entry array writes no materials, since index 0 is skipped.
        If GDMLMat.Length > 1 Then
            r = GDMLMat.Length - 1
            For b = 1 To r
                With GDMLMat(b)
                    AddToMemoryStream(strm, "  <material ")
                    If .zVal <> "" Then AddToMemoryStream(strm, "Z=" & Chr(34) & .zVal.ToString() & Chr(34) & " ")
                    If .Formula <> "" Then AddToMemoryStream(strm, "formula=" & Chr(34) & .Formula & Chr(34) & " ")
                    AddToMemoryStream(strm, "name=" & Chr(34) & .Name.ToString & Chr(34) & " >" & vbNewLine)
                    If .usr IsNot Nothing Then
                        If .usr.Count > 0 Then
                            For d = 0 To .usr.Count - 1
                                AddToMemoryStream(strm, "   <" & .usr(d).Item1.ToString & " " & .usr(d).Item2.ToString & " />" & vbNewLine)
                            Next
                        End If
                    End If
                    If .dVal <> "" Then AddToMemoryStream(strm, "   <D value=" & Chr(34) & .dVal.ToString & Chr(34) & " />" & vbNewLine)
                    If .atomVal <> "" Then AddToMemoryStream(strm, "   <atom value=" & Chr(34) & .atomVal.ToString & Chr(34) & " />" & vbNewLine)
                    If .fract IsNot Nothing Then
                        For d = 0 To .fract.Length - 1
                            ' Fraction values use invariant culture, so a value such as 0.7 is
                            ' written with a dot.
                            AddToMemoryStream(strm, "   <fraction n=" & Chr(34) & .fract(d).Fraction.ToString(System.Globalization.CultureInfo.InvariantCulture) & Chr(34) & " ref=" & Chr(34) & .fract(d).Ref.ToString & Chr(34) & " />" & vbNewLine)
                        Next
                    End If
                    AddToMemoryStream(strm, "  </material>" & vbNewLine)

                End With
            Next
        End If
        AddToMemoryStream(strm, " </materials>" & vbNewLine)

        'add Solids/Surfaces
        r = Bodies.Length - 1
        For b = 0 To r
            If b = 0 Then
                AddToMemoryStream(strm, " <solids>" & vbNewLine)
                AddToMemoryStream(strm, "  <box aunit=" & Chr(34) & "radian" & Chr(34) & " lunit=" & Chr(34) & SizeX & Chr(34) & " name=" & Chr(34) & "WorldBox" & Chr(34) & Position & "/>" & vbNewLine)
            End If
            AddToMemoryStream(strm, "  <tessellated aunit=" & Chr(34) & "radian" & Chr(34) & " lunit=" & Chr(34) & SizeX & Chr(34) & " name=" & Chr(34) & Bodies(b).Name.ToString & Chr(34) & " >" & vbNewLine)

            With Bodies(b)
                For c = 0 To .Feature.Length - 1
                    i = "   <triangular"
                    ' j gets one slot per edge. Filling it with -1 keeps Contains from matching a
                    ' real vertex 0 in an unused slot.
                    ReDim j(.Feature(c).Edge.Length - 1)
                    For d = 0 To j.Length - 1 : j(d) = -1 : Next
                    d = 0
                    ' Each edge adds its two endpoints, P(1) then P(0), or P(0) then P(1) when
                    ' flipped, and skips any vertex already listed. Edges (0,1),(1,2),(2,0)
                    ' unflipped give 1,0,2; all flipped give 0,1,2, the opposite winding.
                    For r2 = 0 To .Feature(c).Edge.Length - 1
                        If .Feature(c).EdgeFlip(r2) Then
                            'FLIP (for normals toward outside)
                            If Not j.Contains(Edges(.Feature(c).Edge(r2)).P(0)) Then j(d) = Edges(.Feature(c).Edge(r2)).P(0) : d += 1
                            If Not j.Contains(Edges(.Feature(c).Edge(r2)).P(1)) Then j(d) = Edges(.Feature(c).Edge(r2)).P(1) : d += 1
                        Else
                            If Not j.Contains(Edges(.Feature(c).Edge(r2)).P(1)) Then j(d) = Edges(.Feature(c).Edge(r2)).P(1) : d += 1
                            If Not j.Contains(Edges(.Feature(c).Edge(r2)).P(0)) Then j(d) = Edges(.Feature(c).Edge(r2)).P(0) : d += 1
                        End If
                    Next
                    ' Trims j to the d distinct vertices found.
                    ReDim Preserve j(d - 1)

                    For r2 = 0 To j.Length - 1
                        ' Attributes are numbered from vertex1 upward, in the order built above.
                        i &= " vertex" & (r2 + 1).ToString & "=" & Chr(34) & "v" & j(r2).ToString & Chr(34) & " "
                    Next
                    i &= "/>"

                    AddToMemoryStream(strm, i & vbNewLine)

                Next
            End With

            AddToMemoryStream(strm, "  </tessellated>" & vbNewLine)
        Next

        AddToMemoryStream(strm, " </solids>" & vbNewLine)

        'add logical array
        AddToMemoryStream(strm, " <structure>" & vbNewLine)
        ' With no Solids mapping, a single entry is made for body 0, using material "G4_Al" and
        ' the body's own name.
        If GDMLBod.Solids Is Nothing Then
            ReDim GDMLBod.Solids(0)
            With GDMLBod.Solids(0)
                .MaterialRef = "G4_Al"
                .Name = Bodies(0).Name
                .SolidRef = ""
            End With
        End If
        ' c is the last Solids index. Bodies beyond the Solids array use that entry's material
        ' together with their own body name.
        c = GDMLBod.Solids.Length - 1
        r = Bodies.Length - 1
        For b = 0 To r
            If BodiesDisplay(b).Representation = "FULL" Then
                If b > GDMLBod.Solids.Length - 1 Then
                    AddToMemoryStream(strm, "  <volume name=" & Chr(34) & Bodies(b).Name.ToString & "_vol" & Chr(34) & " >" & vbNewLine)
                    AddToMemoryStream(strm, "   <materialref ref=" & Chr(34) & GDMLBod.Solids(c).MaterialRef.ToString & Chr(34) & " />" & vbNewLine)
                    AddToMemoryStream(strm, "   <solidref ref=" & Chr(34) & Bodies(b).Name.ToString & Chr(34) & " />" & vbNewLine)
                    AddToMemoryStream(strm, "  </volume>" & vbNewLine)
                Else
                    AddToMemoryStream(strm, "  <volume name=" & Chr(34) & GDMLBod.Solids(b).Name.ToString & "_vol" & Chr(34) & " >" & vbNewLine)
                    AddToMemoryStream(strm, "   <materialref ref=" & Chr(34) & GDMLBod.Solids(b).MaterialRef.ToString & Chr(34) & " />" & vbNewLine)
                    AddToMemoryStream(strm, "   <solidref ref=" & Chr(34) & GDMLBod.Solids(b).Name.ToString & Chr(34) & " />" & vbNewLine)
                    AddToMemoryStream(strm, "  </volume>" & vbNewLine)
                End If
            End If
        Next

        AddToMemoryStream(strm, "  <volume name=" & Chr(34) & "World" & Chr(34) & " >" & vbNewLine)
        AddToMemoryStream(strm, "   <materialref ref=" & Chr(34) & GDMLBod.World.MaterialRef.ToString & Chr(34) & " />" & vbNewLine)
        AddToMemoryStream(strm, "   <solidref ref=" & Chr(34) & GDMLBod.World.SolidRef.ToString & Chr(34) & " />" & vbNewLine)

        r = Bodies.Length - 1
        For b = 0 To r
            If BodiesDisplay(b).Representation = "FULL" Then
                If b > GDMLBod.Solids.Length - 1 Then
                    AddToMemoryStream(strm, "   <physvol>" & vbNewLine)
                    AddToMemoryStream(strm, "    <volumeref ref=" & Chr(34) & Bodies(b).Name.ToString & "_vol" & Chr(34) & " />" & vbNewLine)
                    AddToMemoryStream(strm, "    <positionref ref=" & Chr(34) & "t0" & Chr(34) & " />" & vbNewLine)
                    AddToMemoryStream(strm, "    <rotationref ref=" & Chr(34) & "r0" & Chr(34) & " />" & vbNewLine)
                    AddToMemoryStream(strm, "   </physvol>" & vbNewLine)
                Else
                    AddToMemoryStream(strm, "   <physvol>" & vbNewLine)
                    AddToMemoryStream(strm, "    <volumeref ref=" & Chr(34) & GDMLBod.Solids(b).Name.ToString & "_vol" & Chr(34) & " />" & vbNewLine)
                    AddToMemoryStream(strm, "    <positionref ref=" & Chr(34) & "t0" & Chr(34) & " />" & vbNewLine)
                    AddToMemoryStream(strm, "    <rotationref ref=" & Chr(34) & "r0" & Chr(34) & " />" & vbNewLine)
                    AddToMemoryStream(strm, "   </physvol>" & vbNewLine)
                End If
            End If
        Next

        AddToMemoryStream(strm, "  </volume>" & vbNewLine)

        AddToMemoryStream(strm, " </structure>" & vbNewLine)

        AddToMemoryStream(strm, " <setup name=" & Chr(34) & "Default" & Chr(34) & " version=" & Chr(34) & "1.0" & Chr(34) & " >" & vbNewLine)
        AddToMemoryStream(strm, "  <world ref=" & Chr(34) & "World" & Chr(34) & " />" & vbNewLine)
        AddToMemoryStream(strm, " </setup>" & vbNewLine)

        'end
        AddToMemoryStream(strm, "</gdml>" & vbNewLine)

        ' The whole document is already built at this point. If the time check passes,
        ' TrialProcessExpired runs and neither the file nor Output is written.
        If AppSettings.isTimeExpired Then
            TrialProcessExpired()
            Exit Sub
        End If

        If Output Is Nothing Then
            ' FileMode.Create replaces any existing file. The buffer is sized to the whole
            ' document, and WriteThrough asks the system to write it straight through its cache.
            Using myFS As New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.None, CInt(strm.Length), FileOptions.WriteThrough)
            strm.WriteTo(myFS)
            ' The "#" format groups digits, so 12345 bytes shows as "12,345".
            StatusUpdate(LANG.Translate("Wrote", " ") & Format(strm.Length, "###,###,###,###,###,###,###") & " " & LANG.Translate("bytes"), True)
            myFS.Close() : myFS.Dispose()
            End Using
        Else
            ' ToArray returns the stream's bytes as a new array, no matter where the stream's
            ' position is.
            Output = strm.ToArray
            StatusUpdate(LANG.Translate("Wrote", " ") & strm.Length.ToString & " " & LANG.Translate("bytes"), True)
        End If
        strm = Nothing

    End Sub

#End Region

#End Region

End Class

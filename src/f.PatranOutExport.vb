' Writes the volume mesh to a PATRAN neutral text file as fixed-width packets: a title and summary
' header, one node packet per vertex, one element packet per exported element, named-component
' packets grouping vertices and elements by zone, and an end packet. SaveOUT writes every section
' in one call when SaveStep is -1, or one section per call for steps 0 to 5. Steps -1 and 0 create
' or overwrite the file and steps 1 to 5 append, so staged calls must start with step 0 and go in
' ascending order. Elements are numbered 1, 2, … over those with Type >= 34, and the volume zone
' packets rebuild that same numbering to refer to them. The two fields decide whether zone packets
' are written and how decimal commas are handled.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices
Imports InStep.modExtSettings
Imports InStep.eLib.eLibConst
Imports InStep.AppOpt
Imports System.Windows
Imports InStep.moduleLANG
Imports InStep.moduleVSP3
Imports InStep.modFileIO
Imports InStep.modMeshClasses
Imports InStep.modUnits
Imports InStep.MainWindow
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Animation

Partial Public Class f
    Inherits System.Windows.Window

    ''' <summary>
    ''' When True, the face zone and volume zone packets of step 4 are not written.
    ''' </summary>
    Private _noSurfaceMesh As Boolean
    ''' <summary>
    ''' When True, commas in the formatted coordinates are replaced by periods before writing.
    ''' </summary>
    Private _intlCommaDelim As Boolean

    Private Sub SaveOUT(ByRef FileName As String, Optional ByVal SaveStep As Integer = -1)
        '
        ' SaveOUT: Saves the Volume Mesh in a PATRAN format .OUT file.
        '
        Dim SW As StreamWriter
        Dim n As Integer
        Dim m As Integer
        Dim i As Integer
        Dim j As Integer

        Dim p1 As Point3D
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
        Dim Xstr As String
        Dim Ystr As String
        Dim Zstr As String
        Dim InputAccuracy As Integer
        Dim Midsides As Boolean
        Dim CR As String
        Dim SurfaceElements As Boolean
        Dim ActuatorDisk As Boolean
        Dim VolumeZones As Boolean
        Dim k As Integer
        Dim MM As Integer

        If SaveStep < 1 Then
            If CFG.VolumeMeshMidsideNodes.ToLower = "remove" Then
                RemoveMidNodes()
            End If
            ' Steps -1 and 0 start a new file, after optionally removing midside nodes; every
            ' later step reopens the same file in append mode and closes it again at the end.
            SW = New StreamWriter(FileName, False, AppInfo.SysEncoding)
            StatusUpdate(LANG.Translate("Writing OUT File", "... "), False)
        Else
            SW = New StreamWriter(FileName, True, AppInfo.SysEncoding)
        End If


        ' Keeps only the tail of a long path for the title line: Mid$ from position Len-50 returns
        ' 51 characters, so a 60-character path keeps characters 10 to 60.
        Dim s As String = UsePath & "\" & UseFileName
        If s.Length > 50 Then
            s = Mid$(s, Len(s) - 50)
        End If

        'Save PATRAN header
        Dim MaxZone As Integer
        Dim DoFaceZones As Boolean
        Dim SaveFaceZoneName As String
        Dim ZoneName As String

        InputAccuracy = CFG.RoundInputDecimals
        Midsides = True
        CR = vbCrLf

        SurfaceElements = False
        ActuatorDisk = False
        VolumeZones = True

        DoFaceZones = Not _noSurfaceMesh

        MainWindow.Cursor = System.Windows.Input.Cursors.Wait

        If SaveStep = -1 Or SaveStep = 0 Then

            ' Packet 25 header; the title text follows on its own line.
            SW.Write("25       0       0       1       0       0       0       0       0") : SW.Write(CR)
            SW.Write("P3/PATRAN Neutral File from: ") : SW.Write(s) : SW.Write(CR)
            m = 0
            If Not VolMesh.Element Is Nothing Then
                If SurfaceElements = False Then
                    For n = 0 To VolMesh.Element.Length - 1
                        ' Counts only elements with Type >= 34, the same test step 2 uses to
                        ' decide what it writes, so the summary count matches the element packets.
                        If VolMesh.Element(n).Type >= 34 Then
                            m = m + 1
                        End If
                    Next n

                Else
                    m = VolMesh.Element.Length - 1

                End If
            Else
                m = -1
            End If
            ' Packet 26 summary with node and element counts; each value is right-aligned in an
            ' 8-character field by Space(8 - length), so a count longer than 8 digits makes Space
            ' fail.
            SW.Write("26       0       0       1" & Space(8 - VolMesh.Vertex.Length.ToString.Length) & VolMesh.Vertex.Length.ToString & Space(8 - m.ToString.Length) & m.ToString & "       0       0      -1") : SW.Write(CR)

            Dim NowT As Date = Now
            SW.Write(Format$(NowT.Month, "00") & "/" & Format$(NowT.Day, "00") & "/" & Format$(NowT.Year, "0000") & "  " & Format$(NowT.Hour, "00") & ":" & Format$(NowT.Minute, "00") & ":" & Format$(NowT.Second, "00") & "      3.0") : SW.Write(CR)
        End If
        StatusUpdate("", False)

        ' Node section: each vertex gives a header line, one coordinate line and a fixed second
        ' data line.
        If SaveStep = -1 Or SaveStep = 1 Then
            For n = 0 To VolMesh.Vertex.Length - 1
                ' Node IDs are 1-based (n + 1), right-aligned in 8 columns.
                SW.WriteLine(" 1" & Space(8 - (n + 1).ToString.Length) & (n + 1).ToString & "       0       2       0       0       0       0       0")

                p1 = Point3Ds.CPt3D(VolMesh.Vertex(n).Loc)
                ' Coordinates are rounded to CFG.RoundInputDecimals before formatting.
                X = Math.Round(p1.X, InputAccuracy) : Y = Math.Round(p1.Y, InputAccuracy) : Z = Math.Round(p1.Z, InputAccuracy)
                ' Negative values get one fewer mantissa digit so the minus sign keeps the width
                ' equal: 1.5 gives "1.500000E+0" and -1.5 gives "-1.50000E+0", both 11 characters.
                If X >= 0.0# Then
                    Xstr = Format$(X, "0.000000E+0")
                Else
                    Xstr = Format$(X, "0.00000E+0")
                End If
                If Y >= 0.0# Then
                    Ystr = Format$(Y, "0.000000E+0")
                Else
                    Ystr = Format$(Y, "0.00000E+0")
                End If
                If Z >= 0.0# Then
                    Zstr = Format$(Z, "0.000000E+0")
                Else
                    Zstr = Format$(Z, "0.00000E+0")
                End If
                ' Inserts four zeros after the eighth character to widen the mantissa:
                ' "1.500000E+0" becomes "1.5000000000E+0" and "-1.50000E+0" becomes
                ' "-1.500000000E+0", both 15 characters.
                Xstr = Mid$(Xstr, 1, 8) & "0000" & Mid$(Xstr, 9)
                Ystr = Mid$(Ystr, 1, 8) & "0000" & Mid$(Ystr, 9)
                Zstr = Mid$(Zstr, 1, 8) & "0000" & Mid$(Zstr, 9)
                If _intlCommaDelim Then
                    SW.Write(" " & Xstr.Replace(",", ".") & " " & Ystr.Replace(",", ".") & " " & Zstr.Replace(",", ".") & " ")
                    SW.Write(CR)
                Else
                    SW.Write(" " & Xstr & " " & Ystr & " " & Zstr & " ")
                    SW.Write(CR)
                End If

                SW.Write("1G       6       0       0  000000 ")
                SW.Write(CR)
            Next n
        End If
        StatusUpdate("", False)

        If (SaveStep = -1 Or SaveStep = 2) AndAlso Not VolMesh.Element Is Nothing Then
            m = 0
            For n = 0 To VolMesh.Element.Length - 1
                ' By default every stored index of the element is written; the Select below may
                ' shorten this.
                MM = VolMesh.Element(n).VIndices.Length - 1
                ' k is written as the shape value in the element header and i as the node count on
                ' the second line.
                Select Case VolMesh.Element(n).Type
                    Case modMeshClasses.Elements.eType.Tri3
                        k = 3
                        i = 3
                    Case modMeshClasses.Elements.eType.Quad4
                        k = 4
                        i = 4
                    Case modMeshClasses.Elements.eType.Tetra4
                        k = 5
                        i = 4
                    Case modMeshClasses.Elements.eType.Pyramid5
                        k = 7
                        i = 5
                    Case modMeshClasses.Elements.eType.Wedge6
                        k = 7
                        i = 6
                    Case modMeshClasses.Elements.eType.Hex8
                        k = 8
                        i = 8
                    Case modMeshClasses.Elements.eType.Tri6
                        k = 3
                        i = 3
                        ' Midsides is set True above, so quadratic types write only their corner
                        ' nodes: a Tri6 writes indices 0 to 2 and a Hex20 writes indices 0 to 7.
                        If Midsides Then MM = 2
                    Case modMeshClasses.Elements.eType.Quad8
                        k = 4
                        i = 4
                        If Midsides Then MM = 3
                    Case modMeshClasses.Elements.eType.Tetra10
                        k = 5
                        i = 4
                        If Midsides Then MM = 3
                    Case modMeshClasses.Elements.eType.Pyramid13, 314
                        k = 9
                        i = 5
                        If Midsides Then MM = 5
                    Case modMeshClasses.Elements.eType.Wedge15
                        k = 7
                        i = 6
                        If Midsides Then MM = 5
                    Case modMeshClasses.Elements.eType.Hex20
                        k = 8
                        i = 8
                        If Midsides Then MM = 7
                End Select

                ' m restarts at 0 and counts only the elements written here, giving the
                ' consecutive element IDs that the volume zone section rebuilds with ElemNo.
                If VolMesh.Element(n).Type >= 34 Or SurfaceElements Then
                    m = m + 1
                    ' Element packet header: packet 2, running element ID m, shape value k, and
                    ' two data cards.
                    SW.Write(" 2" & Space(8 - m.ToString.Length) & m.ToString & "       " & k.ToString & "       2       0       0       0       0       0")
                    SW.Write(CR)
                    SW.Write("       " & i.ToString & "       1       1       0 0.000000000E+00 0.000000000E+00 0.000000000E+00")
                    SW.Write(CR)
                    ' Vertex indices are written as stored in VIndices, each right-aligned in an
                    ' 8-character field, all on one line.
                    For j = 0 To MM
                        SW.Write(Space(8 - VolMesh.Element(n).VIndices(j).ToString.Length) & VolMesh.Element(n).VIndices(j).ToString)
                    Next j
                    SW.Write(CR)
                End If
            Next n
        End If
        MaxZone = 0

        StatusUpdate("", False)

        ' Once the trial period has expired, the zone and end packets are not written.
        If AppSettings.isTimeExpired Then
            TrialProcessExpired()
            Exit Sub
        End If

        If SaveStep = -1 Or SaveStep = 3 Then
            If ActuatorDisk Then
                'Actuator disks and rotors
                SW.Write(" 5       1       1       4       0       0       0       0       0")
                SW.Write(CR)
                SW.Write(" 0.000000000E+00 0.000000000E+00 0.000000000E+00 0.000000000E+00 0.000000000E+00")
                SW.Write(CR)

                SW.Write(" 0.100000000E+01 0.707106769E+00 0.707106769E+00 0.000000000E+00 0.707106769E+00")
                SW.Write(CR)
                SW.Write(" 0.707106769E+00 0.000000000E+00-0.707106769E+00 0.707106769E+00 0.000000000E+00")
                SW.Write(CR)
                SW.Write(" 0.000000000E+00 0.000000000E+00 0.100000000E+01")
                SW.Write(CR)
            End If
        End If


        If SaveStep = -1 Or SaveStep = 4 Then
            'Face zones
            If DoFaceZones Then
                ' Without names, one default zone "Body0" is assumed, so vertices tagged 0 form
                ' the only face zone.
                If VolMeshNames Is Nothing Then VolMeshNames = New String() {"Body0"}
                For n = 0 To VolMeshNames.Length - 1
                    StatusUpdate("", False)
                    ' Unnamed entries produce no face zone, but they still reserve their index n,
                    ' so vertex tags keep matching name positions.
                    If Not VolMeshNames(n) = "" Then
                        m = 0
                        For i = 0 To VolMesh.Vertex.Length - 1
                            ' A vertex belongs to face zone n when its Tag equals the name index
                            ' n.
                            If VolMesh.Vertex(i).Tag = n Then
                                m = m + 1
                            End If
                        Next i

                        MaxZone = MaxZone + 1

                        ' Packet 21 header: the value count is 2*m because each member takes a
                        ' type field and an ID field, and the card count is 1 + ceiling(2m/10),
                        ' one name line plus lines of ten fields; for m = 7, 14 values give
                        ' (14+9)\10 = 2, so 3 cards.
                        SW.Write("21" & Space(8 - MaxZone.ToString.Length) & MaxZone.ToString & Space(8 - (2 * m).ToString.Length) & (2 * m).ToString & Space(8 - (1 + ((2 * m + 9) \ 10)).ToString.Length) & (1 + ((2 * m + 9) \ 10)).ToString & "       0       0       0       0       0")
                        SW.Write(CR)

                        ' Face zone names are written in upper case, whereas volume zone names
                        ' keep their case.
                        SaveFaceZoneName = VolMeshNames(n).ToUpper
                        SW.Write(SaveFaceZoneName)
                        SW.Write(CR)

                        'suddivido la sequenza di vertici in piu' righe da 80 caratteri (max)
                        ZoneName = ""
                        For i = 0 To VolMesh.Vertex.Length - 1
                            If VolMesh.Vertex(i).Tag = n Then
                                ' Each member is a 16-character pair: type 5 in 8 columns, then
                                ' the 1-based node ID in 8 columns.
                                ZoneName = ZoneName & "       5" & Space(8 - (i + 1).ToString.Length) & (i + 1).ToString
                            End If
                        Next i
                        ' Pads the last line to a full 80 characters with zero fields; for 7
                        ' members the 112 characters leave 32 on the last line, so six "0" fields
                        ' bring the total to 160, which is two lines and matches the card count
                        ' above.
                        Select Case ZoneName.Length Mod 80
                            Case 16
                                ZoneName = ZoneName & "       0       0       0       0       0       0       0       0"
                            Case 32
                                ZoneName = ZoneName & "       0       0       0       0       0       0"
                            Case 48
                                ZoneName = ZoneName & "       0       0       0       0"
                            Case 64
                                ZoneName = ZoneName & "       0       0"
                        End Select
                        ' Mid$ is 1-based, hence i + 1; each pass writes one 80-character card,
                        ' and an empty member list writes no lines.
                        For i = 0 To ZoneName.Length - 1 Step 80
                            SW.Write(Mid$(ZoneName, i + 1, 80))
                            SW.Write(CR)
                        Next i

                    End If
                Next n

                'Volume zones
                If VolumeZones AndAlso Not VolMesh.Element Is Nothing Then
                    Dim ZoneGenericName As String
                    ' Every name index gets a volume zone, including empty names, which fall back
                    ' to "BODY" plus the index.
                    For n = 0 To VolMeshNames.Length - 1
                        If Not VolMeshNames(n) = "" Then
                            ZoneGenericName = VolMeshNames(n)
                        Else
                            ZoneGenericName = "BODY" & n.ToString
                        End If
                        m = 0
                        For i = 0 To VolMesh.Element.Length - 1
                            ' An element written in step 2 belongs to volume zone n when its ID equals n.
                            If VolMesh.Element(i).ID = n And (VolMesh.Element(i).Type >= 34 Or SurfaceElements) Then m = m + 1
                        Next

                        MaxZone = MaxZone + 1

                        ' Same header layout as the face zones, continuing the zone numbering
                        ' MaxZone from where the face zones stopped.
                        SW.Write("21" & Space(8 - MaxZone.ToString.Length) & MaxZone.ToString & Space(8 - (2 * m).ToString.Length) & (2 * m).ToString & Space(8 - (1 + ((2 * m + 9) \ 10)).ToString.Length) & (1 + ((2 * m + 9) \ 10)).ToString & "       0       0       0       0       0")
                        SW.Write(CR)

                        SW.Write(ZoneGenericName)
                        SW.Write(CR)

                        'suddivido la sequenza di Elementi in piu' righe da 80 caratteri (max)
                        ZoneName = ""
                        ' ElemNo repeats step 2's numbering by counting every exported element in
                        ' the same order, so it holds the element ID written there even for
                        ' elements outside this zone.
                        Dim ElemNo As Integer = 0
                        For i = 0 To VolMesh.Element.Length - 1
                            If VolMesh.Element(i).Type >= 34 Or SurfaceElements Then ElemNo = ElemNo + 1
                            If VolMesh.Element(i).ID = n And (VolMesh.Element(i).Type >= 34 Or SurfaceElements) Then
                                ' Volume type code per element family: " 9" for tetrahedra, "11"
                                ' for pyramids and wedges, "12" for hexahedra.
                                Dim ZoneTypeID As String = "  "
                                Select Case VolMesh.Element(i).Type
                                    Case modMeshClasses.Elements.eType.Tetra4, modMeshClasses.Elements.eType.Tetra10
                                        ZoneTypeID = " 9"
                                    Case modMeshClasses.Elements.eType.Pyramid5, modMeshClasses.Elements.eType.Pyramid13
                                        ZoneTypeID = "11"
                                    Case modMeshClasses.Elements.eType.Wedge6, modMeshClasses.Elements.eType.Wedge15
                                        ZoneTypeID = "11"
                                    Case modMeshClasses.Elements.eType.Hex8, modMeshClasses.Elements.eType.Hex20
                                        ZoneTypeID = "12"
                                    Case Else
                                        ' Any other exported type shows a message, and Exit For
                                        ' ends the scan for this zone, so its later elements are
                                        ' not listed.
                                        MsgBox(LANG.Translate("Error in Volume Mesh assignment. Please report issue", "."))
                                        Exit For
                                End Select
                                ' Each entry is 16 characters: six spaces plus the 2-character
                                ' type code, then the element ID in 8 columns, matching the
                                ' 80-character padding below.
                                ZoneName = ZoneName & "      " & ZoneTypeID & Space(8 - ElemNo.ToString.Length) & ElemNo.ToString
                            End If
                        Next i
                        Select Case ZoneName.Length Mod 80
                            Case 16
                                ZoneName = ZoneName & "       0       0       0       0       0       0       0       0"
                            Case 32
                                ZoneName = ZoneName & "       0       0       0       0       0       0"
                            Case 48
                                ZoneName = ZoneName & "       0       0       0       0"
                            Case 64
                                ZoneName = ZoneName & "       0       0"
                        End Select
                        For i = 0 To ZoneName.Length - 1 Step 80
                            SW.Write(Mid$(ZoneName, i + 1, 80))
                            SW.Write(CR)
                        Next i
                    Next n
                End If
            End If
        End If

        If AppSettings.isTimeExpired Then
            TrialProcessExpired()
            Exit Sub
        End If

        If SaveStep = -1 Or SaveStep = 5 Then
            ' Packet 99 marks the end of the file.
            SW.Write("99       0       0       1       0       0       0       0       0")
            SW.Write(CR)
            ' Flushing first makes BaseStream.Length include all buffered text, so the reported
            ' byte count is the full file size.
            SW.Flush()
            StatusUpdate(LANG.Translate("Wrote", " ") & SW.BaseStream.Length.ToString & " " & LANG.Translate("bytes"), True)
        End If

        ' Every step that completes closes its writer here, which lets the next staged call reopen
        ' the file for appending.
        SW.Close()

        MainWindow.Cursor = Nothing
    End Sub


End Class

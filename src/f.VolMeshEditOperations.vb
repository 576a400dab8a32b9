' Edits the loaded volume mesh in place: it reorders solid-element vertices to meet face-angle
' limits, drops the extra nodes of quadratic elements, scales, translates, rotates and offsets
' vertices, builds face keys, exports tagged vertex temperatures, and removes the elements around
' a chosen vertex. Every routine reads or writes the shared VolMesh Vertex and Element arrays.
' Element VIndices are 1-based, so code subtracts 1 before indexing Vertex and adds it back before
' storing. Menu handlers first check the mesh-loaded flag (two of them also a license flag), then
' prompt through dialogs and report through MsgBox or StatusUpdate, with text passed through
' LANG.Translate.
Option Compare Text

Imports System.Windows.Media.Media3D
Imports System.IO

Partial Public Class f
   Inherits System.Windows.Window

#Region "Variables"

#End Region


   ' Change Face/Shell and Solid Element Vertex Order So the angles are within the specified limits
   Private Sub FaceAngleFix()
      ' This routine modifies the ordering of the mesh Vindices for the 
      ' elements so that the quality criteria are met
      ' Criteria: minimum and maximum face angle per element type (from the settings)

      ' We will not modify Shell Elements, Plane Elements or Linear Elements (Rods)
      '    or of course Contact Elements (which are not in the Vol Mesh)


      Dim A, B, C As Integer
      ' Working copy of the element's VIndices shifted to 0-based; it is also reused to hold each
      ' candidate ordering during the search.
      Dim TheVIndices() As Integer
      ' Filled by Checker; entry 0 is always compared with a minimum limit and entry 1 with a
      ' maximum limit.
      Dim FaceAngles() As Double
      Dim FaceQualLims As Double()

      ' Limits in degrees, in (min, max) pairs for Tetra, Pyra, Penta and Hexa; the Select Case
      ' below reads pair k at indices 2k and 2k+1.
      FaceQualLims = {CFG.minAngleTetra, CFG.maxAngleTetra, _
                      CFG.minAnglePyra, CFG.maxAnglePyra, _
                      CFG.minAnglePenta, CFG.maxAnglePenta, _
                      CFG.minAngleHexa, CFG.maxAngleHexa}

      ' Converted to radians in place, e.g. 30 becomes 30/180*π ≈ 0.5236; the comparisons below
      ' use these radian values directly against the angles returned by Checker.
      For A = 0 To FaceQualLims.Length - 1
         FaceQualLims(A) = FaceQualLims(A) / 180.0 * Math.PI
      Next

      Dim Checker As New VolMeshCheck
      Dim FailedList As New ArrayList

      StatusUpdate(LANG.Translate("Checking for Element Face angles outside of range", "... "), False)

      Dim ElementsPerPercent As Integer, NextTest As Integer, PercentComplete As Integer
      ' Integer division gives one status step per tenth of the elements, e.g. 2500 elements give
      ' a step of 250, reported at 250, 500 and so on as 10%, 20%. With fewer than 10 elements the
      ' step is 0, so only A = 0 matches and only 10% is shown.
      ElementsPerPercent = VolMesh.Element.Length \ 10
      NextTest = ElementsPerPercent
      PercentComplete = 0

      For A = 0 To VolMesh.Element.Length - 1
         If A = NextTest Then
            NextTest = NextTest + ElementsPerPercent
            PercentComplete = PercentComplete + 1
            ' The first report uses the two-argument call; later ones use the three-argument
            ' overload with 3.
            If PercentComplete > 1 Then
               StatusUpdate((PercentComplete * 10).ToString & "%", False, 3)
            Else
               StatusUpdate("10%", False)
            End If
         End If

         With VolMesh.Element(A)
            ' Cloned so that shifting to 0-based does not alter the stored element unless a
            ' passing order is found.
            TheVIndices = CType(.VIndices.Clone, Integer())

            For B = 0 To TheVIndices.Length - 1
               TheVIndices(B) -= 1
            Next

            ' Only the four linear solid types are handled; any other type, including the XX
            ' variants and shell types, passes through unchanged.
            Select Case .Type
               Case ElemType.Tetra
                  FaceAngles = Checker.TetraFaceAngle(New Point3D() {Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(0)).Loc), _
                                                                     Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(1)).Loc), _
                                                                     Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(2)).Loc), _
                                                                     Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(3)).Loc)})
                  ' Only elements outside either limit are searched; elements already within both
                  ' limits keep their order.
                  If FaceAngles(0) < FaceQualLims(0) _
                  OrElse FaceAngles(1) > FaceQualLims(1) Then
                     ' C counts elements that failed this check, whether or not a passing order is
                     ' found below.
                     C = C + 1
                     ' Each ordering returned by Permute is evaluated in turn, and the loop stops
                     ' at the first one within both limits.
                     Dim V As List(Of Integer()) = Checker.Permute(TheVIndices)
                     For B = 0 To V.Count - 1
                        TheVIndices = V.Item(B)
                        FaceAngles = Checker.TetraFaceAngle(New Point3D() {Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(0)).Loc), _
                                                                           Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(1)).Loc), _
                                                                           Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(2)).Loc), _
                                                                           Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(3)).Loc)})
                        If FaceAngles(0) >= FaceQualLims(0) AndAlso _
                           FaceAngles(1) <= FaceQualLims(1) Then
                           Exit For
                        End If
                     Next
                     ' When a For loop runs to completion B ends at V.Count, so B < V.Count means
                     ' Exit For was taken and V.Item(B) is the passing order; otherwise the
                     ' element keeps its original VIndices.
                     If B < V.Count Then
                        TheVIndices = V.Item(B)
                        For B = 0 To TheVIndices.Length - 1
                           ' The chosen order is shifted back to 1-based in place, so the array
                           ' stored in VIndices is the one held in the list V.
                           TheVIndices(B) += 1
                        Next
                        .VIndices = TheVIndices
                     End If
                  End If

               Case ElemType.Pyra
                  ' Same search as the Tetra case, with five vertices and the limits at indices 2
                  ' and 3.
                  FaceAngles = Checker.PyraFaceAngle(New Point3D() {Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(0)).Loc), _
                                                                    Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(1)).Loc), _
                                                                    Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(2)).Loc), _
                                                                    Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(3)).Loc), _
                                                                    Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(4)).Loc)})
                  If FaceAngles(0) < FaceQualLims(2) _
                  OrElse FaceAngles(1) > FaceQualLims(3) Then
                     C = C + 1
                     Dim V As List(Of Integer()) = Checker.Permute(TheVIndices)
                     For B = 0 To V.Count - 1
                        TheVIndices = V.Item(B)
                        FaceAngles = Checker.PyraFaceAngle(New Point3D() {Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(0)).Loc), _
                                                                          Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(1)).Loc), _
                                                                          Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(2)).Loc), _
                                                                          Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(3)).Loc), _
                                                                          Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(4)).Loc)})
                        If FaceAngles(0) >= FaceQualLims(2) AndAlso _
                           FaceAngles(1) <= FaceQualLims(3) Then
                           Exit For
                        End If
                     Next
                     If B < V.Count Then
                        TheVIndices = V.Item(B)
                        For B = 0 To TheVIndices.Length - 1
                           TheVIndices(B) += 1
                        Next
                        .VIndices = TheVIndices
                     End If
                  End If

               Case ElemType.Penta
                  ' Same search with six vertices and the limits at indices 4 and 5.
                  FaceAngles = Checker.PentaFaceAngle(New Point3D() {Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(0)).Loc), _
                                                                     Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(1)).Loc), _
                                                                     Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(2)).Loc), _
                                                                     Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(3)).Loc), _
                                                                     Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(4)).Loc), _
                                                                     Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(5)).Loc)})
                  If FaceAngles(0) < FaceQualLims(4) _
                  OrElse FaceAngles(1) > FaceQualLims(5) Then
                     C = C + 1
                     Dim V As List(Of Integer()) = Checker.Permute(TheVIndices)
                     For B = 0 To V.Count - 1
                        TheVIndices = V.Item(B)
                        FaceAngles = Checker.PentaFaceAngle(New Point3D() {Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(0)).Loc), _
                                                                           Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(1)).Loc), _
                                                                           Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(2)).Loc), _
                                                                           Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(3)).Loc), _
                                                                           Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(4)).Loc), _
                                                                           Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(5)).Loc)})
                        If FaceAngles(0) >= FaceQualLims(4) AndAlso _
                           FaceAngles(1) <= FaceQualLims(5) Then
                           Exit For
                        End If
                     Next
                     If B < V.Count Then
                        TheVIndices = V.Item(B)
                        For B = 0 To TheVIndices.Length - 1
                           TheVIndices(B) += 1
                        Next
                        .VIndices = TheVIndices
                     End If
                  End If

               Case ElemType.Hexa
                  ' Same search with eight vertices and the limits at indices 6 and 7.
                  FaceAngles = Checker.HexaFaceAngle(New Point3D() {Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(0)).Loc), _
                                                                    Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(1)).Loc), _
                                                                    Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(2)).Loc), _
                                                                    Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(3)).Loc), _
                                                                    Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(4)).Loc), _
                                                                    Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(5)).Loc), _
                                                                    Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(6)).Loc), _
                                                                    Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(7)).Loc)})
                  If FaceAngles(0) < FaceQualLims(6) _
                  OrElse FaceAngles(1) > FaceQualLims(7) Then
                     C = C + 1
                     Dim V As List(Of Integer()) = Checker.Permute(TheVIndices)
                     For B = 0 To V.Count - 1
                        TheVIndices = V.Item(B)
                        FaceAngles = Checker.HexaFaceAngle(New Point3D() {Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(0)).Loc), _
                                                                          Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(1)).Loc), _
                                                                          Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(2)).Loc), _
                                                                          Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(3)).Loc), _
                                                                          Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(4)).Loc), _
                                                                          Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(5)).Loc), _
                                                                          Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(6)).Loc), _
                                                                          Point3Ds.CPt3D(VolMesh.Vertex(TheVIndices(7)).Loc)})
                        If FaceAngles(0) >= FaceQualLims(6) AndAlso _
                           FaceAngles(1) <= FaceQualLims(7) Then
                           Exit For
                        End If
                     Next
                     If B < V.Count Then
                        TheVIndices = V.Item(B)
                        For B = 0 To TheVIndices.Length - 1
                           TheVIndices(B) += 1
                        Next
                        .VIndices = TheVIndices
                     End If
                  End If

            End Select
         End With

      Next
      StatusUpdate()

      ' Reports the count of elements that failed the first check.
      If C > 0 Then
         StatusUpdate(LANG.Translate("Modified", " ") & C & " " & LANG.Translate("element orders"))
      Else
         StatusUpdate(LANG.Translate("No Elements modified"))
      End If
   End Sub


   ' Change all Solid/Shell Element types to a linear type
   Private Sub LinearizeElements()
      ' Each quadratic type maps to its linear counterpart and ReDim Preserve keeps only the
      ' leading VIndices entries, so the result depends on the corner vertices being listed first;
      ' vertices themselves stay in VolMesh.Vertex.
      Dim A, C As Integer
      With VolMesh
         For A = 0 To .Element.Length - 1
            With .Element(A)
               Select Case .Type
                  Case ElemType.TriaX
                     .Type = ElemType.Tria
                     ' Upper bound 2 leaves three entries, e.g. {4,9,2,7,1,8} becomes {4,9,2}; the
                     ' other cases keep 4, 4, 5, 6 and 8 entries.
                     ReDim Preserve .VIndices(2)
                     C = C + 1
                  Case ElemType.QuadX
                     .Type = ElemType.Quad
                     ReDim Preserve .VIndices(3)
                     C = C + 1
                  Case ElemType.TetraXX
                     .Type = ElemType.Tetra
                     ReDim Preserve .VIndices(3)
                     C = C + 1
                  Case ElemType.PyraXX
                     .Type = ElemType.Pyra
                     ReDim Preserve .VIndices(4)
                     C = C + 1
                  Case ElemType.PentaXX
                     .Type = ElemType.Penta
                     ReDim Preserve .VIndices(5)
                     C = C + 1
                  Case ElemType.HexaXX
                     .Type = ElemType.Hexa
                     ReDim Preserve .VIndices(7)
                     C = C + 1
               End Select
            End With
         Next
      End With
      ' C counts only elements whose type was converted.
      If C > 0 Then
         StatusUpdate(LANG.Translate("Linearized", " ") & _
                      C.ToString & " " & _
                      LANG.Translate("elements"))
      Else
         StatusUpdate(LANG.Translate("No non-Linear elements found"))
      End If
   End Sub

   ' Reorder the IndexArray so that the first value is the lowest number
   '  and return a string that represents the array - face array identifier (use as a dictionary key)
   Private Function AddMeshFace(ByRef IndexArray() As Integer) As String
      Dim A, N As Integer
      Dim TStr As String
      Dim TStr1 As String
      N = IndexArray.Length - 1
      Dim T(N) As String
      For A = 0 To N
         ' Each entry is the value zero-padded to nine digits followed by its original position,
         ' e.g. value 5 at position 0 gives 0000000050. The fixed width makes string order match
         ' numeric order for non-negative values below 10^9, and the position stays one digit for
         ' up to ten entries.
         T(A) = Format(IndexArray(A), "000000000") & A.ToString
      Next
      ' Equal values are ordered by their position digit.
      Array.Sort(T)
      ' TStr collects the sorted values and TStr1 the original positions in sorted order.
      TStr = Mid(T(0), 1, 9)
      TStr1 = Mid(T(0), 10)
      For A = 1 To N
         TStr &= Mid(T(A), 1, 9)
         TStr1 &= Mid(T(A), 10)
      Next
      ' Parsing as an integer drops a leading 0 position; for three entries a 0 is always
      ' prefixed, so positions 102 become 0102 while positions 012 become 012.
      Dim B As Integer = Integer.Parse(TStr1)
      If N = 2 Then
         TStr1 = "0" & B.ToString
      Else
         TStr1 = B.ToString
      End If
      ' Example: {5,3,9} returns 000000003000000005000000009 followed by 0102. IndexArray is read
      ' here but not changed.
      Return TStr & TStr1
   End Function


   ' My custom function to directly scale the Volume Mesh's point values (not sure if there is an equivalent GeoAPI function or not)
   Private Sub ScaleVolMesh(ByVal ScaleFactor As Double, ByVal Center As Point3D)
      ' Each vertex moves along its offset from Center: new = Center + (old − Center) ×
      ' ScaleFactor, computed in Double and stored as Single. E.g. Center (1,0,0), factor 2 and
      ' vertex (2,0,0) give (3,0,0); a factor of 0 collapses all vertices onto Center.
      Dim A As Integer
      Dim V As Vector3D
      With VolMesh
         For A = 0 To .Vertex.Length - 1
            With .Vertex(A)
               V = New Vector3D(.Loc.X - Center.X, .Loc.Y - Center.Y, .Loc.Z - Center.Z)
               .Loc = New Point3Ds(CSng(Center.X + V.X * ScaleFactor), _
                                   CSng(Center.Y + V.Y * ScaleFactor), _
                                   CSng(Center.Z + V.Z * ScaleFactor))
            End With
         Next
      End With
   End Sub

   ''' <summary>
   ''' Overload that scales about the origin in Single arithmetic, so (2,0,0) with factor 2 becomes
   ''' (4,0,0).
   ''' </summary>
   Private Sub ScaleVolMesh(ByVal ScaleFactor As Single)
      Dim A As Integer
      With VolMesh
         For A = 0 To .Vertex.Length - 1
            With .Vertex(A)
               .Loc = New Point3Ds(.Loc.X * ScaleFactor, _
                                   .Loc.Y * ScaleFactor, _
                                   .Loc.Z * ScaleFactor)
            End With
         Next
      End With
   End Sub

   ' My custom function to directly translate the Volume Mesh's point values
   Private Sub TranslateVolMesh(ByVal TranslateVector As Vector3D)
      ' Each component is cast to Single before it is added, so the offset is rounded to single
      ' precision.
      Dim A As Integer
      With VolMesh
         For A = 0 To .Vertex.Length - 1
            With .Vertex(A)
               .Loc = New Point3Ds(.Loc.X + CSng(TranslateVector.X), _
                                   .Loc.Y + CSng(TranslateVector.Y), _
                                   .Loc.Z + CSng(TranslateVector.Z))
            End With
         Next
      End With
   End Sub

   ' My custom function to directly rotate the Volume Mesh's point values
   Private Sub RotateVolMesh(ByVal RotateVector As Vector3D, ByVal CenterPoint As Point3D)
      Dim A As Integer

      ' WPF Quaternion takes its angle in degrees, so the components of RotateVector are degrees
      ' about the X, Y and Z axes.
      Dim QX As New Quaternion(New Vector3D(1, 0, 0), RotateVector.X)
      Dim QY As New Quaternion(New Vector3D(0, 1, 0), RotateVector.Y)
      Dim QZ As New Quaternion(New Vector3D(0, 0, 1), RotateVector.Z)
      Dim Q As New Quaternion
      ' Rotations do not commute, so changing this multiplication order changes the result
      ' whenever more than one axis has a nonzero angle.
      Q = Quaternion.Multiply(QX, QY)
      Q = Quaternion.Multiply(Q, QZ)
      Dim M As Matrix3D = Matrix3D.Identity
      ' RotateAt makes M rotate about CenterPoint rather than the origin; every vertex is then
      ' transformed by this one matrix.
      M.RotateAt(Q, CenterPoint)

      With VolMesh
         For A = 0 To .Vertex.Length - 1
            With .Vertex(A)
               Dim P As New Point3D(.Loc.X, .Loc.Y, .Loc.Z)
               P = Point3D.Multiply(P, M)
               ' The rotated point, computed in Double, is stored back as Single.
               .Loc = New Point3Ds(CSng(P.X), CSng(P.Y), CSng(P.Z))
            End With
         Next
      End With
   End Sub

   ''' <summary>
   ''' Reads a chosen punch file, keeps values from lines whose first field contains TEMP, and
   ''' writes a CSV with coordinates and value for each tagged vertex that has a matching entry.
   ''' </summary>
   Private Sub ExtractSurfacePressureData() Handles mnu_ExtractTemperature.Click
      ' Open the PCH
      'INPUT=SOLID NODE XYZ TEMP XXSURFACETEMPS.PCH
      '1 X [m]
      '2 1.49344E-01
      '(creates file containing a line when the result "TEMP" is found as the 2nd word as follows:
      ' "TEMP",This. IntData, ThisVert.IntData TempInfo.DblData )
      '5600 Y[m] Z[m] TEMP[K]
      '5601 1.48723E-01 -5.81303E-18 -1.72138E-02 3.03000E+02

      If Not _VolMeshLoaded Then
         MsgBox(LANG.Translate("This function requires a finite element mesh to be loaded"))
         Exit Sub
      End If

      Dim OP As New Microsoft.Win32.OpenFileDialog
      OP.Filter = "PCH Files(*.pch)|*.pch|All Files(*.*)|*.*"
      OP.CheckFileExists = True
      ' Cancelling returns False and ends the routine before any file is read.
      If OP.ShowDialog() = False Then Exit Sub
      Dim DataDict As New Dictionary(Of Integer, Double)
      Dim SR As New StreamReader(OP.FileName, AppInfo.SysEncoding)
      Dim Parts() As String
      Dim A As Integer
      Do
         ' Fields are split on spaces with empty entries removed, so runs of spaces act as one
         ' separator.
         Parts = SR.ReadLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
         ' The third field becomes the key and the fourth the value; Dictionary.Add throws if the
         ' same key appears twice.
         If Parts.Length >= 4 AndAlso InStr(Parts(0).ToUpper, "TEMP") > 0 Then
            DataDict.Add(CInt(Parts(2)), CDbl(Parts(3)))
         End If
      Loop Until SR.EndOfStream
      SR.Close()

      Dim SAS As New Microsoft.Win32.SaveFileDialog
      SAS.Filter = "Comma Separated Values (*.csv)|*.csv|All Files(*.*)|*.*"
      SAS.FilterIndex = 1
      SAS.OverwritePrompt = True
      If SAS.ShowDialog() = False Then Exit Sub
      Dim SW As New StreamWriter(SAS.FileName)
      ' Header sections precede the rows: a name, the spatial field names, and a column header
      ' line.
      SW.WriteLine("[Name]")
      SW.WriteLine("SurfaceTemps")
      SW.WriteLine("[Spatial Fields]")
      SW.WriteLine("X, Y, Z")
      SW.WriteLine("[Data]")
      SW.WriteLine("X [m] ,Y [m],Z [m],T [K]")
      ' Keys are matched against the 0-based vertex position A, and only vertices with Tag above
      ' zero are written, so vertices lacking either are left out of the file.
      For A = 0 To VolMesh.Vertex.Length - 1
         Dim D As Double
         If VolMesh.Vertex(A).Tag > 0 AndAlso _
            DataDict.TryGetValue(A, D) Then
            SW.WriteLine(VolMesh.Vertex(A).Loc.X.ToString & "," & _
                         VolMesh.Vertex(A).Loc.Y.ToString & "," & _
                         VolMesh.Vertex(A).Loc.Z.ToString & "," & _
                         D.ToString)
         End If
      Next
      SW.Close()
      MsgBox(LANG.Translate("Done"))
   End Sub

   Private Sub translateVolMeshAlongNormals() Handles mnu_OffsetShellElements.Click
      ' Without the license flag the routine ends silently.
      If Not _FELicenseOK Then Exit Sub
      Try
         If Not _VolMeshLoaded Then
            MsgBox(LANG.Translate("This function requires a finite element mesh to be loaded"))
            Exit Sub
         End If

         ' The prompt is prefilled with the zero vector's text.
         Dim TStr As String = InputBox(LANG.Translate("Translation Vector to apply to all volume meshes", " :"), _
                                       LANG.Translate("Volume Mesh Translation"), (New Vector3D(0, 0, 0)).ToString)

         Dim P As Vector3D
         Try
            P = Vector3D.Parse(TStr)
         Catch ex As Exception
            MsgBox(LANG.Translate("Input not understood", "."), MsgBoxStyle.Critical, LANG.Translate("Unable to parse data"))
            Exit Sub
         End Try

         ' Only the length of the entered vector is used, not its direction: 3,4,0 gives 5, so
         ' each vertex moves by 5 times its normal. A length is never negative, so the move always
         ' follows the normals' own direction, and a zero vector leaves the mesh unchanged.
         Dim MAG As Double = P.Length

         Dim A As Integer, B As Integer
         Dim NormVect() As Vector3D
         ReDim NormVect(0)
         ' GetVolMeshVertexNormals fills NormVect and B; NormVect is indexed in step with
         ' VolMesh.Vertex below, and B is only shown in the final message.
         GetVolMeshVertexNormals(NormVect, B)
         For A = 0 To NormVect.Length - 1
            ' Vertices whose normal has zero length are left where they are.
            If NormVect(A).Length > 0 Then
               Dim V As Point3D
               With VolMesh.Vertex(A)
                  V = Point3D.Add(Point3Ds.CPt3D(VolMesh.Vertex(A).Loc), _
                                  Vector3D.Multiply(MAG, NormVect(A)))
                  .Loc = Point3Ds.CPt3Ds(V)
               End With
            End If
         Next
         MsgBox(LANG.Translate("Done", "(" & B.ToString & ")"))

      Catch ex As Exception
         ' Any exception from the steps above is passed to ErrorHandling with this routine's
         ' label.
         ErrorHandling(ex.Message, "ToolTranslateVolAlongNormals", ex)
      End Try
   End Sub

   Private Sub DeleteVertexLocation() Handles mnu_DelVertexAndElements.Click
      If Not _FELicenseOK Then Exit Sub
      If Not _VolMeshLoaded Then
         MsgBox(LANG.Translate("This function requires a finite element mesh to be loaded"))
         Exit Sub
      End If

      ' Find closest Vertex to coordinate entered and remove all elements attached to it
      '  (useful when a boundary node that is part of a solid element is perturbed
      Dim B As Point3D = New Point3D(0, 0, 0)
      Dim C As String

      C = InputBox(LANG.Translate("Location of Vertex to delete (including any elements attached to it", "):"), LANG.Translate("Delete Vertex/Elements"), B.ToString)
      ' InputBox also returns an empty string on Cancel, so either ends the routine.
      If C = "" Then Exit Sub
      Dim P As Point3Ds
      Try
         B = Point3D.Parse(C)
         P = Point3Ds.CPt3Ds(B)
      Catch ex As Exception
         MsgBox(LANG.Translate("Input not understood", "."), MsgBoxStyle.Critical, LANG.Translate("Unable to parse data"))
         Exit Sub
      End Try
      ' Distances between P and each Vertex
      Dim Dist(VolMesh.Vertex.Length - 1) As Double
      ' Maps each distance to the first vertex that has it; a later vertex at exactly the same
      ' distance is not recorded, so ties resolve to the lowest index.
      Dim SDD As New Dictionary(Of Double, Integer)
      Dim A As Integer
      Dim I1 As Integer, I2 As Integer, J As Integer
      For A = 0 To VolMesh.Vertex.Length - 1
         Dist(A) = (Point3Ds.Subtract(P, VolMesh.Vertex(A).Loc)).Length
         If Not SDD.ContainsKey(Dist(A)) Then SDD.Add(Dist(A), A)
      Next
      ' Sorting puts the smallest distance at Dist(0), and SDD still maps that value back to its
      ' vertex.
      Array.Sort(Dist)
      ' The confirmation appears only when the nearest vertex is more than 10 units away, since
      ' OrElse skips the MsgBox otherwise; e.g. a nearest distance of 12.34 prompts with 12.3, and
      ' Cancel leaves the mesh untouched.
      If Not (Dist(0) > 10) OrElse _
         MsgBox(LANG.Translate("Distance to closest Vertex is large", "(" & Math.Round(Dist(0), 1) & ")"), MsgBoxStyle.OkCancel, LANG.Translate("Continue", "?")) <> MsgBoxResult.Cancel Then
         I2 = SDD(Dist(0))
         SDD.Clear()

         ' Sized for the case of keeping every element; I1 tracks the last filled slot.
         Dim ElementDummy(VolMesh.Element.Length - 1) As modMeshClasses.Elements
         I1 = -1
         J = 0
         For A = 0 To VolMesh.Element.Length - 1
            ' Elements that do not reference I2 are copied, and J counts those dropped. Vertices
            ' themselves are never removed. VIndices are 1-based, so vertex I2 stands as I2 + 1.
            If Not VolMesh.Element(A).VIndices.Contains(I2 + 1) Then
               I1 += 1
               ElementDummy(I1) = New modMeshClasses.Elements
               ' Only VIndices, Type and ID are carried into the new Elements objects.
               ElementDummy(I1).VIndices = CType(VolMesh.Element(A).VIndices.Clone, Integer())
               ElementDummy(I1).Type = VolMesh.Element(A).Type
               ElementDummy(I1).ID = VolMesh.Element(A).ID
            Else
               J = J + 1
            End If
         Next
         ' Trims to the kept count; if every element was dropped, I1 is -1 and the array becomes
         ' empty.
         ReDim Preserve ElementDummy(I1)
         VolMesh.Element = ElementDummy
         ' J is shown with a minus sign as the number of elements removed.
         MsgBox(LANG.Translate("Done", "(-" & J.ToString & ")"))
      End If
   End Sub

End Class

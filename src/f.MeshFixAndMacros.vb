' Works on the volume mesh held in VolMesh in three ways. A geometric helper returns, for one
' vertex of a Tetra4, Pyramid5, Wedge6 or Hex8 element, a cross product built from vertices on the
' far side of that element. A checking workflow lists the elements flagged by
' CheckVolumeMeshQuality in a windowStatText dialog, whose buttons route through
' FindAndFixButtonClickEvent to permutation repair, iterative vertex pushing or CSV export; those
' paths bracket their mesh work between OffsetVertexIndicesToZero and OffsetVertexIndicesToOne. A
' macro runner reads a command file and hands each valid command to RunMacroCommand, which shares
' the Messages text and _fileIOerrors with SaveMessages and ClearMessages. Option Compare Text
' makes the plain string comparisons here case-insensitive, including the Select Case on macro
' command names.
Option Compare Text

Imports LogicNP.CryptoLicensing
Imports System.Math
Imports System.Windows.Media.Effects
Imports Microsoft.Win32
Imports System.Globalization

Partial Public Class f
    Inherits System.Windows.Window

#Region "Utility Functions"

    ''' <summary>
    ''' For a given element and vertex index within the element's index list, 
    ''' returns the normal opposing the vertex (i.e. the normal from the facet that is not directly connected to the vertex.
    ''' </summary>
    Private Function GetOpposingFaceNormal(ByVal Element As modMeshClasses.Elements, ByVal VertexIndex As Integer) _
    As modMeshClasses.Vector3Ds
        ' Each branch subtracts one from the stored vertex indices before reading VolMesh.Vertex,
        ' so this expects the mesh in its one-based index state, not between
        ' OffsetVertexIndicesToZero and OffsetVertexIndicesToOne. The result is
        ' CrossProduct(SubtractS(A, B), SubtractS(A, C)) for three vertices A, B, C that exclude
        ' the requested one, and nothing here normalises it.
        Select Case Element.Type
            ' For vertex k the other three vertices are used, e.g. vertex 0 uses 1, 3 and 2, the
            ' face that does not contain it.
            Case modMeshClasses.Elements.eType.Tetra4 'Tetrahedron
                Select Case VertexIndex
                    Case 0
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(1) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(3) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(1) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(2) - 1).Loc))
                    Case 1
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(2) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(3) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(2) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(0) - 1).Loc))
                    Case 2
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(3) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(1) - 1).Loc))
                    Case 3
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(1) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(2) - 1).Loc))
                    Case Else
                        Return Nothing
                End Select
            ' For base vertex k (0 to 3) the points are base vertices (k+1) mod 4 and (k+3) mod 4
            ' plus vertex 4, e.g. k = 0 gives 1, 4, 3; for vertex 4 the points are base vertices
            ' 0, 1 and 3.
            Case modMeshClasses.Elements.eType.Pyramid5 'Pyramid
                Select Case VertexIndex
                    Case 0
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(1) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(4) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(1) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(3) - 1).Loc))
                    Case 1
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(2) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(4) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(2) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(0) - 1).Loc))
                    Case 2
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(3) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(4) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(3) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(1) - 1).Loc))
                    Case 3
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(4) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(2) - 1).Loc))
                    Case 4
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(1) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(3) - 1).Loc))
                    Case Else
                        Return Nothing
                End Select
            ' Vertex k and its partner k+3 share one result built from (k+1) mod 3, that vertex's
            ' partner three above it, and (k+2) mod 3, e.g. 0 and 3 both give 1, 4, 2, points on
            ' the quad side containing neither.
            Case modMeshClasses.Elements.eType.Wedge6 'Prism
                Select Case VertexIndex
                    Case 0, 3
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(1) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(4) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(1) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(2) - 1).Loc))
                    Case 1, 4
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(2) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(5) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(2) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(0) - 1).Loc))
                    Case 2, 5
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(3) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(1) - 1).Loc))
                    Case Else
                        Return Nothing
                End Select
            ' Vertex k and k+4 (k from 0 to 3) share one result built from bottom vertex (k+1) mod
            ' 4, the vertex four above it, and bottom vertex (k+3) mod 4, e.g. 0 and 4 both give
            ' 1, 5, 3.
            Case modMeshClasses.Elements.eType.Hex8 'Hexahedron
                Select Case VertexIndex
                    Case 0, 4
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(1) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(5) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(1) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(3) - 1).Loc))
                    Case 1, 5
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(2) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(6) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(2) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(0) - 1).Loc))
                    Case 2, 6
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(3) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(7) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(3) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(1) - 1).Loc))
                    Case 3, 7
                        Return modMeshClasses.Vector3Ds.CrossProduct( _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(4) - 1).Loc), _
                            modMeshClasses.Point3Ds.SubtractS(VolMesh.Vertex(Element.VIndices(0) - 1).Loc, _
                                                              VolMesh.Vertex(Element.VIndices(2) - 1).Loc))
                    Case Else
                        Return Nothing
                End Select
            ' Any other element type, like any index outside the ranges above, gets Nothing
            ' instead of an exception.
            Case Else
                Return Nothing
        End Select
    End Function
#End Region

#Region "Check and Fix Mesh Issues"

    ''' <summary>
    ''' Prepares a summary report of the issues and offers to fix them or to export the list.
    ''' </summary>
    Private Sub FindAndFixVolMeshIssues()
        ' Item1 holds the flagged element indices and Item2 one point per element at the same
        ' position, shown below as its centroid; the report loop relies on that pairing.
        Dim CheckResult As Tuple(Of List(Of Integer), List(Of modMeshClasses.Point3Ds)) = CheckVolumeMeshQuality(True, True)

        Dim StringWindow As New windowStatText
        Dim DisplayString As String = ""
        Dim nnn As Integer, TypeName As String

        ' An empty result still opens the window with this single line and the fix buttons, which
        ' then loop over no elements.
        If CheckResult.Item1.Count = 0 Then
            DisplayString = "No Issue Elements"
        Else
            For nnn = 0 To CheckResult.Item1.Count - 1
                TypeName = modMeshClasses.Elements.GetTypeName(VolMesh.Element(CheckResult.Item1(nnn)))
                ' A line reads like "Element 42 (<type name>) ;Centroid at <point>", with the name
                ' from GetTypeName.
                DisplayString += "Element " & CheckResult.Item1(nnn) & " (" & TypeName & ") ;" &
                                 "Centroid at " & CheckResult.Item2(nnn).ToString & vbCrLf
            Next
        End If

        ' The report is put in a TextBox so it can be selected and copied as text rather than
        ' shown as a bare string.
        Dim TextBox As New System.Windows.Controls.TextBox : TextBox.AcceptsReturn = True : TextBox.Text = DisplayString
        StringWindow.scrollViewer.Content = TextBox
        System.Windows.Controls.Grid.SetRowSpan(StringWindow.scrollViewer, 1)
        StringWindow.BaseGrid.Visibility = System.Windows.Visibility.Visible
        StringWindow.Button1.Content = "Fix All (Permutations)"
        StringWindow.Button1.ToolTip = "Fix All Issues by running through Permutations of the" & vbCrLf &
                                       "Vertex Indices to see if a different order fixes the issue"
        StringWindow.Button2.Content = "Fix All (Iterative)"
        StringWindow.Button2.ToolTip = "Fix All Issues by first trying to run a Vertex Permutation" & vbCrLf &
                                       "and if that does not fix the issue then to move each Vertex location" & vbCrLf &
                                       "by an incremental distance to see if that resolves the issue"
        StringWindow.Button3.Content = "Export"
        StringWindow.Button3.ToolTip = "Exports the list of issues to a CSV file"
        StringWindow.Button4.Content = "Close"
        ' Button 4 is the Close button and is also the cancel button; the handler's case 4 does no
        ' further work.
        StringWindow.CancelButton = 4
        ' The window keeps the flagged element list as its DataTag; the handler below expects a
        ' List(Of Integer) as its Indices argument.
        StringWindow.DataTag = CheckResult.Item1
        AddHandler StringWindow.ButtonClick, AddressOf FindAndFixButtonClickEvent
        StringWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Handles the summary window's buttons: 1 tries vertex permutations, 2 tries a permutation and
    ''' then incremental vertex pushes, 3 exports a CSV, 4 closes.
    ''' </summary>
    Private Sub FindAndFixButtonClickEvent(ByVal BtnNum As Integer, ByVal Indices As Object)
        ' Anything other than a List(Of Integer) turns the whole handler into a no-op.
        Dim Elements As List(Of Integer) = TryCast(Indices, List(Of Integer))
        If Elements IsNot Nothing Then
            Dim ElemCntr As Integer
            Dim nnn As Integer, mmm As Integer

            Select Case BtnNum
                Case 1 'Fix using Permutations
                    Dim StringWindow As New windowStatText
                    Dim DisplayString As String = ""
                    ' The permutation fix runs with zero-based vertex indices, and they are
                    ' shifted back before the result window opens; ResultList holds one flag per
                    ' entry of Elements, in the same order.
                    OffsetVertexIndicesToZero()
                    Dim ResultList As New List(Of Boolean)(FixElementByPermutations(Elements))
                    For ElemCntr = 0 To Elements.Count - 1
                        DisplayString += "Element " & Elements(ElemCntr) & IIf(ResultList(ElemCntr), " Fixed", " Not Fixed").ToString & vbCrLf
                    Next
                    StringWindow.scrollViewer.Content = DisplayString
                    OffsetVertexIndicesToOne()
                    StringWindow.ShowDialog()

                Case 2 'Iterative Fix: permutation first, then incremental vertex pushes
                    Dim TestPushSize, StepDistance As Single, TestDist As Double
                    Dim FixDistance As Single
                    ' Both inputs are parsed under the current culture; invalid text exits before
                    ' any index offset, so the mesh is left as it was.
                    If Not Single.TryParse(InputBox("Total Push Distance:", "Define distance to test-push Vertices", "0.001"), TestPushSize) Then
                        MsgBox(LANG.Translate("Input not understood")) : Exit Sub
                    End If
                    ' A zero step is refused because the push loop below would then never advance
                    ' TestDist toward TestPushSize.
                    If Not Single.TryParse(InputBox("Incremental Distance:", "Define step size to test-push Vertices", "0.00001"), StepDistance) OrElse StepDistance = 0 Then
                        MsgBox(LANG.Translate("Input not understood")) : Exit Sub
                    End If
                    ' Zero-based indices let VolMesh.Vertex be indexed directly with VIndices
                    ' below, and FindVolVertexUseBy is called before the neighbour search reads
                    ' each vertex's UsedBy list; both are undone after the loop.
                    OffsetVertexIndicesToZero()
                    FindVolVertexUseBy()
                    Dim StringWindow As New windowStatText
                    Dim DisplayString As String = ""
                    ' Show rather than ShowDialog keeps the window open while the loop appends one
                    ' line per element and scrolls to it.
                    StringWindow.Show()
                    For ElemCntr = 0 To Elements.Count - 1
                        Dim FixType As Integer = 0
                        Dim SingleElement As New List(Of Integer)
                        SingleElement.Add(Elements(ElemCntr))
                        ' Each element is tried on its own, first by permutation; the push search
                        ' runs only when that fails.
                        Dim PermResult As New List(Of Boolean)(FixElementByPermutations(SingleElement))
                        If PermResult(0) Then
                            FixType = 1
                        Else
                            'Collect the elements sharing a vertex with this element
                            Dim Neighbours As New List(Of Integer)
                            For nnn = 0 To VolMesh.Element(Elements(ElemCntr)).VIndices.Length - 1
                                Dim UsedBy As List(Of Integer) = TryCast(VolMesh.Vertex(VolMesh.Element(Elements(ElemCntr)).VIndices(nnn)).UsedBy, List(Of Integer))
                                For mmm = 0 To UsedBy.Count - 1
                                    ' Excluding the element itself and skipping repeats means a
                                    ' neighbour touching two of its vertices appears once, e.g.
                                    ' UsedBy lists 5, 7 and 7, 9 give Neighbours 7, 9 when the
                                    ' element is 5.
                                    If UsedBy(mmm) <> Elements(ElemCntr) AndAlso Not Neighbours.Contains(UsedBy(mmm)) Then
                                        Neighbours.Add(UsedBy(mmm))
                                    End If
                                Next
                            Next
                            'Remember which neighbours were good before pushing
                            Dim NeighbourOK As New List(Of Boolean)
                            For nnn = 0 To Neighbours.Count - 1
                                ' Neighbours that already fail CheckElement are recorded as
                                ' failing, so the acceptance test below only demands that
                                ' neighbours which passed before still pass.
                                NeighbourOK.Add(CheckElement(VolMesh.Element(Neighbours(nnn)), True, True))
                            Next
                            'Remember the original vertex locations
                            Dim OriginalLocs As New List(Of modMeshClasses.Point3Ds)
                            For nnn = 0 To VolMesh.Element(Elements(ElemCntr)).VIndices.Length - 1
                                ' These are written back only if no trial distance is accepted.
                                OriginalLocs.Add(VolMesh.Vertex(VolMesh.Element(Elements(ElemCntr)).VIndices(nnn)).Loc)
                            Next
                            Dim PushFixed As Boolean = False
                            ' With the defaults 0.001 and 0.00001, TestDist runs 1E-5, 2E-5 and
                            ' upward to about 1E-3, roughly 100 trials; this loop does not restore
                            ' the recorded locations between trials.
                            For TestDist = StepDistance To TestPushSize Step StepDistance
                                Dim PushResult As New List(Of Boolean)(FixElementByVertexPush(SingleElement, CSng(TestDist)))
                                ' A push that fixes the element is kept only if every previously
                                ' passing neighbour still passes; otherwise the next, larger
                                ' distance is tried.
                                If PushResult(0) Then
                                    Dim PrevGood As New List(Of Integer)
                                    For mmm = 0 To NeighbourOK.Count - 1
                                        If NeighbourOK(mmm) Then
                                            PrevGood.Add(Neighbours(mmm))
                                        End If
                                    Next
                                    Dim AllGood As Boolean = True
                                    For mmm = 0 To PrevGood.Count - 1
                                        If Not CheckElement(VolMesh.Element(PrevGood(mmm)), True, True) Then
                                            AllGood = False
                                            Exit For
                                        End If
                                    Next
                                    If AllGood Then
                                        PushFixed = True
                                        ' FixDistance is read only when FixType is 2, so it is set
                                        ' only on acceptance.
                                        FixDistance = CSng(TestDist)
                                        Exit For
                                    End If
                                End If
                            Next
                            If PushFixed Then
                                FixType = 2
                            Else
                                'Restore the original vertex locations
                                For nnn = 0 To VolMesh.Element(Elements(ElemCntr)).VIndices.Length - 1
                                    ' Reached when no distance was accepted, including when a push
                                    ' fixed the element but broke a previously passing neighbour
                                    ' at every distance.
                                    VolMesh.Vertex(VolMesh.Element(Elements(ElemCntr)).VIndices(nnn)).Loc = OriginalLocs(nnn)
                                Next
                            End If
                        End If
                        ' FixType 0 means neither method worked, 1 permutation, 2 push; the
                        ' 0.###E0 format prints a distance of 2E-05 as 2E-5.
                        If FixType > 0 Then
                            DisplayString += "Element " & Elements(ElemCntr) & IIf(FixType = 1, " Fixed by Permutation", " Fixed by Push (" & Format(FixDistance, "0.###E0") & ")").ToString & vbCrLf
                        Else
                            DisplayString += "Element " & Elements(ElemCntr) & " Not Fixed" & vbCrLf
                        End If
                        StringWindow.scrollViewer.Content = DisplayString
                        StringWindow.scrollViewer.ScrollToBottom()
                    Next
                    ' Undoes, in reverse order, the UsedBy lists and the zero-based offset made
                    ' before the loop.
                    RemoveVolVertexUseBy()
                    OffsetVertexIndicesToOne()

                Case 3 'Export
                    Dim svDlg As New Microsoft.Win32.SaveFileDialog()
                    svDlg.FilterIndex = 1
                    svDlg.Filter = "Comma Separated Values (*.csv)|*.csv|All Files (*.*)|*.*"
                    svDlg.OverwritePrompt = True
                    svDlg.AddExtension = True
                    svDlg.DefaultExt = ".csv"
                    svDlg.Title = "Export Error Locations"
                    ' Cancelling exits before the index offset, so nothing needs undoing.
                    If svDlg.ShowDialog = False Then
                        Exit Sub
                    End If
                    ' Write File
                    Dim objWriter As New IO.StreamWriter(svDlg.FileName)
                    ' Centroids are generated per element while indices are zero-based, and
                    ' removed once the file has been written.
                    OffsetVertexIndicesToZero()
                    For ElemCntr = 0 To Elements.Count - 1
                        GenerateVolumeMeshCentroids(Elements(ElemCntr))
                        With VolMesh.Element(Elements(ElemCntr))
                            objWriter.Write("Element," & Elements(ElemCntr).ToString())
                            ' Coordinates use the invariant culture so the decimal separator is a
                            ' point and never clashes with the CSV comma; a row looks like
                            ' Element,12,Centroid (X/Y/Z):,1.5,0.25,-3,Type:,<type name>.
                            objWriter.Write(",Centroid (X/Y/Z):," & .Centroid.X.ToString(CultureInfo.InvariantCulture) & "," & .Centroid.Y.ToString(CultureInfo.InvariantCulture) & "," & .Centroid.Z.ToString(CultureInfo.InvariantCulture))
                            objWriter.Write(",Type:," & modMeshClasses.Elements.GetTypeName(VolMesh.Element(Elements(ElemCntr))))
                            objWriter.WriteLine()
                        End With
                    Next
                    OffsetVertexIndicesToOne()
                    objWriter.Close()
                    RemoveVolumeMeshCentroids()
                    StatusUpdate(LANG.Translate("Done"), True)

                Case 4 'Close
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs a user-chosen macro file command by command, then reports whether any command failed.
    ''' </summary>
    Private Sub RunMacroDialog()
        Dim CmdDialog As New OpenFileDialog()

        ' The same license gate as in RunMacroCommand; failing it here avoids opening the file
        ' dialog at all.
        If Not (_DesignLicenseOK OrElse _FELicenseOK) Then
            MsgBox("This function requires a Design or FE license to function.", MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' Sets en-US formatting on the current thread and does not reset it here; this is what
        ' lets the round command's Double.Parse read a point as the decimal separator.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US", True)
        Dim CmdFileFilter As String = "InStep Macro Command Files(*.imc)|*.imc|Text Files(*.txt)|*.txt|All Files(*.*)|*.*"
        CmdDialog.Filter = CmdFileFilter
        CmdDialog.Multiselect = False
        CmdDialog.CheckFileExists = True

        ' ShowDialog returns a nullable Boolean, and only a confirmed selection goes on.
        If CmdDialog.ShowDialog() Then
            Try
                Dim CommandList As New modCmdMacro.Macro(CmdDialog.FileName)
                Dim n As Integer
                Dim ErrFlag As Boolean = False

                ' A load failure exits before HideGUI(False), but no command has run at that
                ' point.
                If CommandList.FailedToLoad Then
                    MsgBox("Failed to load macro file")
                    Exit Sub
                Else
                    For n = 0 To CommandList.Commands.Count - 1
                        With CommandList.Commands(n)
                            ' Commands whose isValid is False are skipped and do not set ErrFlag.
                            If .isValid Then
                                ' RunMacroCommand is called for every valid command, even after
                                ' an earlier command has returned False.
                                ErrFlag = (Not RunMacroCommand(.type, .file, .bool)) OrElse ErrFlag
                            End If
                        End With
                    Next n
                End If
                ' Restores the interface in case a nogui command hid it; this runs whether or not
                ' commands failed, but not when an exception reaches the Catch.
                HideGUI(False)
                If ErrFlag Then MsgBox("Error(s) occured in macro execution.", MsgBoxStyle.Information)
            Catch ex As Exception
                ' RunMacroCommand catches its own exceptions, so this handles failures from
                ' loading the macro or from the code around the loop.
                MsgBox("Error in macro file: " & ex.Message())
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Utility function to return the parent folder of a given file.
    ''' </summary>
    Private Function GetParentPath(ByVal file As String) As String
        ' Splitting on backslashes and joining all but the last segment gives the folder with a
        ' trailing backslash, e.g. C:\data\part.stl gives C:\data\; empty segments are dropped, so
        ' runs of backslashes collapse and leading ones disappear.
        Dim strings As String() = file.Split(New Char() {"\"c}, StringSplitOptions.RemoveEmptyEntries)

        Dim res As String = ""
        For n As Integer = 0 To strings.Length - 2
            res += strings(n) & "\"
        Next

        ' Empty input has no segments and comes back as given; a bare name like part.stl has one
        ' segment and gives an empty string, which the macro callers replace with CurDir().
        If strings.Length > 0 Then
            Return res
        Else
            Return file
        End If
    End Function

#End Region

#Region "Macro Command"

    ''' <summary>
    ''' Returns True for every command finished without an exception, including unknown names, which
    ''' fall into the empty Case Else; any exception, such as a malformed number or a missing units
    ''' parameter, gives False so RunMacroDialog can set its error flag.
    ''' </summary>
    Private Function RunMacroCommand(ByVal CommandType As String, ByVal ReferenceString As String, ByVal ReferenceBool As Boolean) As Boolean
        Try
            'Locks licensed methods
            If Not (_DesignLicenseOK OrElse _FELicenseOK) Then
                Return False
            End If

            ' Option Compare Text makes this match case-insensitive, so LOAD and load select the
            ' same branch.
            Select Case CommandType
                Case "load"     'Loads a model without displaying a dialog
                    ' Dir returns bare file names, so the folder of the pattern is taken here and
                    ' prefixed afterwards.
                    Dim parent As String = GetParentPath(ReferenceString)

                    Dim fileNameList As New List(Of String)
                    ' Dir with a pattern returns the first match, and each later Dir() call
                    ' without arguments returns the next one, ending with an empty string; e.g.
                    ' C:\m\*.stl might give a.stl, then b.stl.
                    Dim name As String = Dir(ReferenceString, FileAttribute.Normal)
                    If name <> "" Then fileNameList.Add(name)
                    Do
                        name = Dir()
                        If name <> "" Then fileNameList.Add(name)
                    Loop Until name = ""

                    ' A pattern without a folder uses the current directory, and a trailing
                    ' backslash is ensured before joining, e.g. C:\m\ and a.stl make C:\m\a.stl.
                    If parent = "" Then parent = CurDir()
                    If Not Mid(parent, Len(parent), 1) = "\" Then parent &= "\"

                    For n As Integer = 0 To fileNameList.Count - 1
                        fileNameList(n) = parent & fileNameList(n)
                    Next

                    ' All matches go to mnuImport in one call, together with the macro's Boolean
                    ' value.
                    Dim input As New Tuple(Of List(Of String), Boolean)(fileNameList, ReferenceBool)
                    mnuImport(Nothing, Nothing, input)

                Case "loadsave" 'Loads models and auto-saves matching models.
                    ' The text after the last comma is the export extension and everything before
                    ' it, commas included, is the file pattern: C:\in\a,b*.step,stl gives the
                    ' pattern C:\in\a,b*.step and the extension stl. Without any comma both take
                    ' the whole string.
                    Dim parameters As String() = ReferenceString.Split(CChar(","))
                    Dim exportExtension As String = parameters(parameters.Length - 1)
                    Dim fileString As String = parameters(0)
                    If parameters.Length > 2 Then
                        For n As Integer = 1 To parameters.Length - 2
                            fileString &= "," & parameters(n)
                        Next
                    End If

                    Dim parent As String = GetParentPath(fileString)
                    Dim files As New List(Of String)
                    Dim name As String = Dir(fileString, FileAttribute.Normal)
                    If name <> "" Then files.Add(name)
                    Do
                        name = Dir()
                        If name <> "" Then files.Add(name)
                    Loop Until name = ""

                    If parent = "" Then parent = CurDir()
                    If Not Mid(parent, Len(parent), 1) = "\" Then parent &= "\"
                    For n As Integer = 0 To files.Count - 1
                        files(n) = parent & files(n)
                    Next

                    ' A missing leading dot is added, so stl and .stl act the same.
                    If Not Mid(exportExtension, 1, 1) = "." Then exportExtension = "." & exportExtension
                    Dim exportFiles As New List(Of String)(files)
                    For n As Integer = 0 To exportFiles.Count - 1
                        ' Each output path keeps the input's folder and name with its extension
                        ' text swapped, e.g. C:\in\part.step with .stl becomes C:\in\part.stl;
                        ' Replace changes every occurrence of that extension text within the name.
                        exportFiles(n) = My.Computer.FileSystem.GetParentPath(exportFiles(n)) & "\" & _
                        My.Computer.FileSystem.GetName(exportFiles(n)).Replace(My.Computer.FileSystem.GetFileInfo(exportFiles(n)).Extension, exportExtension)
                    Next

                    ' Files are imported and exported one at a time, with False as the flag, so
                    ' each export directly follows its own import; exportFiles(n) matches files(n)
                    ' by position.
                    For n As Integer = 0 To files.Count - 1
                        Dim impFile As New List(Of String)
                        impFile.Add(files(n))
                        Dim impInput As New Tuple(Of List(Of String), Boolean)(impFile, False)
                        mnuImport(Nothing, Nothing, impInput)

                        Dim expFile As New List(Of String)
                        expFile.Add(exportFiles(n))
                        Dim expInput As New Tuple(Of List(Of String), Boolean)(expFile, False)
                        mnuExport(Nothing, Nothing, expInput)
                    Next

                Case "save"
                    Dim expFile As New List(Of String)
                    expFile.Add(ReferenceString)
                    ' Unlike loadsave, save passes the macro's own Boolean through to mnuExport.
                    Dim expInput As New Tuple(Of List(Of String), Boolean)(expFile, ReferenceBool)
                    mnuExport(Nothing, Nothing, expInput)

                Case "msg"
                    SaveMessages(ReferenceString)
                Case "ifemsg"
                    ' ifemsg saves the messages and clears the errors only when file I/O errors
                    ' were recorded; ifnemsg does the same only when none were, and ifneclr clears
                    ' the messages only when none were.
                    If Not _fileIOerrors = "" Then
                        SaveMessages(ReferenceString)
                        ClearErrors()
                    End If
                Case "ifnemsg"
                    If _fileIOerrors = "" Then
                        SaveMessages(ReferenceString)
                        ClearErrors()
                    End If
                Case "ifneclr"
                    If _fileIOerrors = "" Then
                        ClearMessages()
                    End If
                Case "clr"
                    ClearMessages()
                Case "clrerr"
                    ClearErrors()
                Case "smsg"
                    SaveMessages(ReferenceString)

                Case "comb"
                    ' CInt accepts numeric text and rounds it; non-numeric text throws, and the
                    ' command then reports False.
                    tlbCombineFeatures(Nothing, Nothing, CInt(ReferenceString))

                Case "round"
                    ' Double.Parse uses the thread culture that RunMacroDialog set to en-US;
                    ' normals and areas are recomputed with -1 because rounding moves vertices.
                    RoundVerticesToValue(Double.Parse(ReferenceString))
                    CalculateNormalsAndAreas(-1)

                Case "units"
                    ' Two comma-separated values are expected; empty entries are dropped, so a,,b
                    ' still yields two, while fewer than two throws and the command returns False.
                    Dim params As String() = ReferenceString.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    ModifyUnits(params(0), params(1))

                Case "nogui"
                    HideGUI(True)

                Case "exit"
                    ' This branch returns True after requesting the close, and the loop in
                    ' RunMacroDialog carries on with any remaining commands.
                    Close()

                Case Else

            End Select

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the contents of the Messages window to a text file.
    ''' </summary>
    ''' <param name="FileName">Converted to string with possible options of '-1' (uses the last export file name with '_log.txt' in place of its extension), or 'Name' designating the output name</param>
    ''' <remarks>Macro Use Only</remarks>
    Private Sub SaveMessages(ByVal FileName As String)
        Try
            'Set up the file name
            Dim tempName As String = ""
            If FileName = "-1" Then
                tempName = _fileExportName
                ' Mid is one-based: a dot four characters from the end marks a three-letter
                ' extension, so four characters are cut, as C:\out\part.stl becomes
                ' C:\out\part_log.txt; otherwise five are cut, as model.step becomes
                ' model_log.txt.
                If Mid(tempName, Len(tempName) - 3, 1) = "." Then
                    tempName = Mid(tempName, 1, Len(tempName) - 4)
                Else
                    tempName = Mid(tempName, 1, Len(tempName) - 5)
                End If
                tempName &= "_log.txt"
            Else
                tempName = FileName
            End If
            'Write the File
            Dim ToWriteFile As New IO.StreamWriter(tempName)
            ' Writes the whole Messages text, replacing any existing file at that path.
            ToWriteFile.Write(StatusWindow.Text)
            ToWriteFile.Close()

        Catch ex As Exception
            ' Rethrowing lets RunMacroCommand's Catch turn a write failure into a False result.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Clears the text in the Messages window.
    ''' </summary>
    ''' <remarks>Macro Use Only</remarks>
    Private Sub ClearMessages()
        ' Used by the clr and ifneclr macro commands; recorded file I/O errors are cleared
        ' separately, through ClearErrors.
        StatusWindow.Text = ""
    End Sub

#End Region

End Class

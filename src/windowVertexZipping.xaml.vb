' Shows a dialog for choosing a distance tolerance for vertex zipping, either as a list of vertex
' pairs with their distances (PopulateList) or as a bar histogram of distances
' (PopulateHistogram). Every shortcut, whether a histogram bar, the Max label or the Min label,
' only writes text into txtTolerance, and its TextChanged handler is the one place that parses
' that text into _tol. When the window closes, the three read-only properties report the tolerance
' and which button ended the dialog.
Imports System.Windows

Class windowVertexZipping
    ''' <summary>
    ''' Holds the last text that parsed as a number, so unparseable input leaves the previous value
    ''' in place.
    ''' </summary>
    Dim _tol As Double = 1.0E-03
    ''' <summary>
    ''' With these defaults, closing the window without pressing a button reports no apply and an
    ''' abort.
    ''' </summary>
    Dim _apply As Boolean = False
    Dim _abort As Boolean = True

    ReadOnly Property ToleranceValue() As Double
        Get
            Return _tol
        End Get
    End Property
    ReadOnly Property ApplyData() As Boolean
        Get
            Return _apply
        End Get
    End Property
    ReadOnly Property AbortOperation() As Boolean
        Get
            Return _abort
        End Get
    End Property

    ''' <summary>
    ''' Pairs NonManifolds(i) with Matches(i) by position, and entries past the end of Matches are
    ''' listed as unmatched. Both lists hold indexes into Vertices.
    ''' </summary>
    Public Sub PopulateList(NonManifolds As Generic.List(Of Integer), Matches As Generic.List(Of Integer), Vertices() As Vertex)
        Dim lb As New Controls.ListView
        ' These start as sentinels, so they keep these values when no pair is matched.
        Dim maxDist As Double = Double.MinValue
        Dim minDist As Double = Double.MaxValue
        For i = 0 To NonManifolds.Count - 1
            If i < Matches.Count Then
                'there is a match
                Dim lbMatch As New Controls.ListViewItem
                With lbMatch
                    Dim p0 As Media.Media3D.Point3D = Vertices(NonManifolds(i)).Location
                    Dim p1 As Media.Media3D.Point3D = Vertices(Matches(i)).Location
                    Dim LenV As Double = Media.Media3D.Point3D.Subtract(p0, p1).Length
                    .Content = "Index " & NonManifolds(i) & " -> " & Matches(i) & " Dist: " & Format(LenV, "0.000E0")
                    .ToolTip = "Vertex " & NonManifolds(i) & " at location " & vbCrLf & p0.ToString & vbCrLf & "Closest to Vertex " & Matches(i) & " at location " & vbCrLf & p1.ToString & vbCrLf & "Distance Vector Length " & vbCrLf & LenV.ToString
                    If LenV > maxDist Then
                        maxDist = LenV
                    End If
                    If LenV < minDist Then
                        minDist = LenV
                    End If
                End With
                lb.Items.Add(lbMatch)
            Else
                'no match
                Dim lbMatch As New Controls.ListViewItem
                With lbMatch
                    Dim p0 As Media.Media3D.Point3D = Vertices(NonManifolds(i)).Location
                    .Content = "Index " & NonManifolds(i) & " -> " & "None Found"
                    .ToolTip = "Vertex " & NonManifolds(i) & " at location " & vbCrLf & p0.ToString & vbCrLf & "Does not have an unused closest neighbor"
                End With
                lb.Items.Add(lbMatch)
            End If
        Next
        ' maxDist is still MinValue only when nothing matched, and 0.01 is used then. Otherwise
        ' the tolerance is set 1% above the largest distance so every listed pair falls within it,
        ' for example a max of 2.0E-3 gives 2.0200E-3.
        If maxDist > Double.MinValue Then
            lblMax.Content = "(Max: " & Format(maxDist, "0.0000E0") & ")"
            txtTolerance.Text = Format(maxDist * 1.01, "0.0000E0")
        Else
            txtTolerance.Text = "0.01"
        End If
        ' Without matches the Min label keeps its previous content.
        If minDist < Double.MaxValue Then
            lblMin.Content = "(Min: " & Format(minDist, "0.0000E0") & ")"
        End If
        scrollViewer.Content = lb
    End Sub

    ''' <summary>
    ''' Does nothing when DataList is Nothing or empty. Item1 of each entry is used as a base-10
    ''' exponent (the hover text shows 10^Item1), and the initial tolerance is 1% above Min.
    ''' </summary>
    Public Sub PopulateHistogram(DataList As Generic.List(Of Tuple(Of Single, Integer)), Max As Single, Min As Single, MaxCount As Integer)
        Dim cnv As New Controls.Canvas
        cnv.Height = 220
        cnv.Width = 220
        If DataList IsNot Nothing AndAlso DataList.Count >= 1 Then
            Dim sb As New Media.SolidColorBrush(Media.Colors.Black)
            ' Spreads the bars over 200 of the 220 canvas units, so 50 bins give 4 units each with
            ' a 3.96 stroke, leaving a small gap.
            Dim factor As Double = 200 / DataList.Count
            For i = 0 To DataList.Count - 1
                Dim x As New Shapes.Line
                x.Stroke = sb
                x.StrokeThickness = 0.99 * factor
                x.X1 = i * factor
                x.X2 = i * factor
                x.Y1 = 200
                ' Scales the bar so MaxCount reaches 180 units above the baseline at 200; a count
                ' of 10 with MaxCount 20 gives Y2 = 110.
                x.Y2 = 200 - ((DataList(i).Item2 * 180) / MaxCount)
                ' The tag keeps the bin's exponent, its count and its position, which the hover
                ' and click handlers read back.
                x.Tag = New Tuple(Of Single, Integer, Integer)(DataList(i).Item1, DataList(i).Item2, i)
                AddHandler x.MouseEnter, AddressOf HistogramItemHoverEnter
                AddHandler x.MouseLeave, AddressOf HistogramItemHoverLeave
                AddHandler x.MouseDown, AddressOf HistogramItemClick
                cnv.Children.Add(x)
            Next
            lblMax.Content = "(Max: " & Format(Max, "0.0000E0") & ")"
            lblMin.Content = "(Min: " & Format(Min, "0.0000E0") & ")"
            txtTolerance.Text = Format(Min * 1.01, "0.0000E0")
            scrollViewer.Content = cnv
        End If
    End Sub

    ''' <summary>
    ''' Stretches the 220×220 canvas to fill the viewer; list content is left alone.
    ''' </summary>
    Private Sub ScrollViewerResize() Handles scrollViewer.SizeChanged
        Dim cnv As Controls.Canvas = TryCast(scrollViewer.Content, Controls.Canvas)
        If cnv IsNot Nothing Then
            Dim h As Double = scrollViewer.ActualHeight
            Dim w As Double = scrollViewer.ActualWidth
            cnv.LayoutTransform = New Media.ScaleTransform(w / 220, h / 220)
        End If
    End Sub

    Private Sub HistogramItemHoverEnter(sender As Object, e As Input.MouseEventArgs)
        Dim cnv As Controls.Canvas = TryCast(scrollViewer.Content, Controls.Canvas)
        If cnv IsNot Nothing Then
            ' Removes at most one existing tooltip label and leaves the loop at once, because the
            ' collection has just been changed.
            For Each lb In cnv.Children
                Dim label As Controls.Label = TryCast(lb, Controls.Label)
                If label IsNot Nothing Then
                    cnv.Children.Remove(label)
                    Exit For
                End If
            Next
            Dim trans As Media.ScaleTransform = TryCast(cnv.LayoutTransform, Media.ScaleTransform)
            Dim fx As Double = 1
            Dim fy As Double = 1
            If trans IsNot Nothing Then
                fx = trans.ScaleX
                fy = trans.ScaleY
            End If
            Dim lbl As New Controls.Label
            lbl.Background = New Media.SolidColorBrush(Media.Colors.White)
            ' Inverts the canvas scale so the label's text keeps its natural size.
            lbl.LayoutTransform = New Media.ScaleTransform((1 / fx), (1 / fy))
            Controls.Canvas.SetTop(lbl, 20)
            Controls.Canvas.SetLeft(lbl, 100)
            Dim x As Shapes.Line = TryCast(sender, Shapes.Line)
            If x IsNot Nothing Then
                Dim data As Tuple(Of Single, Integer, Integer) = TryCast(x.Tag, Tuple(Of Single, Integer, Integer))
                If data IsNot Nothing Then
                    ' The first bin starts at zero; each later bin spans one tenth of a decade, so
                    ' an exponent of -2 shows about 0.008 < 0.010.
                    If data.Item3 = 0 Then
                        lbl.Content = "0.0<" & Format(10 ^ data.Item1, "###,###,###.000") & " (Count: " & data.Item2.ToString & ")"
                    Else
                        lbl.Content = Format(10 ^ (data.Item1 - 0.1), "###,###,###.000") & "<" & Format(10 ^ (data.Item1), "###,###,###.000") & " (Count: " & data.Item2.ToString & ")"
                    End If
                    cnv.Children.Add(lbl)
                End If
            End If
        End If
    End Sub
    Private Sub HistogramItemHoverLeave(sender As Object, e As Input.MouseEventArgs)
        Dim cnv As Controls.Canvas = TryCast(scrollViewer.Content, Controls.Canvas)
        If cnv IsNot Nothing Then
            For Each lb In cnv.Children
                Dim label As Controls.Label = TryCast(lb, Controls.Label)
                If label IsNot Nothing Then
                    cnv.Children.Remove(label)
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub HistogramItemClick(sender As Object, e As Input.MouseEventArgs)
        Dim x As Shapes.Line = TryCast(sender, Shapes.Line)
        If x IsNot Nothing Then
            Dim data As Tuple(Of Single, Integer, Integer) = TryCast(x.Tag, Tuple(Of Single, Integer, Integer))
            If data IsNot Nothing Then
                ' Uses the bin's upper bound, converted to text; TextChanged then updates _tol.
                txtTolerance.Text = 10 ^ data.Item1
            End If
        End If
    End Sub

    Private Sub UpdateTol() Handles txtTolerance.TextChanged
        Dim d As Double
        ' Parses with the current culture; on failure the box turns coral and _tol keeps its old
        ' value.
        If Double.TryParse(txtTolerance.Text, d) Then
            _tol = d
            txtTolerance.Background = Nothing
        Else
            txtTolerance.Background = New Media.SolidColorBrush(Media.Colors.Coral)
        End If
    End Sub

    Private Sub OkClicked() Handles btnOk.Click
        ' OK is the only path that sets ApplyData to True.
        _apply = True
        _abort = False
        Me.Close()
    End Sub
    Private Sub CancelClicked() Handles btnCancel.Click
        ' Cancel and Abort set the same flags, so callers cannot tell them apart.
        _apply = False
        _abort = True
        Me.Close()
    End Sub
    Private Sub AbortClicked() Handles btnAbort.Click
        _apply = False
        _abort = True
        Me.Close()
    End Sub
    Private Sub lblMaxClicked() Handles lblMax.MouseDown
        Dim p As String
        ' Recovers the number by stripping the "(Max: …)" wrapper written by PopulateList or
        ' PopulateHistogram.
        p = lblMax.Content.ToString.Replace("(Max: ", "")
        p = p.Replace(")", "")
        txtTolerance.Text = p
    End Sub
    Private Sub lblMinClicked() Handles lblMin.MouseDown
        Dim p As String
        ' Same stripping as for the Max label, using the "(Min: …)" wrapper.
        p = lblMin.Content.ToString.Replace("(Min: ", "")
        p = p.Replace(")", "")
        txtTolerance.Text = p
    End Sub

    Private Sub windowVertexZipping_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Captions come from the MsgBoxResult enum names, giving "Ok" and "Cancel".
        btnOk.Content = MsgBoxResult.Ok.ToString
        btnCancel.Content = MsgBoxResult.Cancel.ToString
    End Sub
End Class

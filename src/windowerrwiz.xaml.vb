' Shows a list of mesh error indicators, gives details for the selected one, and pushes marker
' visibility and a rotation center back to the owner window. The constructor copies the indicator
' array and fills the list. Loaded captures the owner and its current rotate center, then
' preselects the first rows. Clicks, Next and Prev route through ItemsSelected to
' UpdateSelectedItem, which writes the detail text and calls UpdateVisibility; that sets each
' indicator's Visible flag and hands the whole array to winMain.ErrorMarkers. Closing hides every
' marker, restores the saved center and raises events; a separate button exports a text report
' grouped by error type.
Imports System.Reflection
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Input
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class windowErrWiz

    ''' <summary>
    ''' Array index of the indicator last put in focus by UpdateVisibility; for a multi-selection it
    ''' is the first selected row's index.
    ''' </summary>
    Private SelectedItem As Integer
    ''' <summary>
    ''' Indicator array shown by this window, indexed by the Tag of each list row. The constructor
    ''' fills it with a Clone, so it is a different array object from the caller's.
    ''' </summary>
    Private ErrIndicators() As modMeshClasses.ErrorIndicator

    ''' <summary>
    ''' Raised on every scroll bar change; handlers read the new value through IndicatorSize.
    ''' </summary>
    Public Event IndicatorSizeChanged()
    Public Event WindowClosed()
    Public Event LauchFixer()
    Public Event ToggleIndicators()

    ''' <summary>
    ''' Set from Owner in Loaded; Owner must be assigned before the window is shown.
    ''' </summary>
    Private winMain As f
    ''' <summary>
    ''' originalCenter is read from the owner in Loaded and written back on close; newCenter holds
    ''' the TipPoint of the last single selection.
    ''' </summary>
    Private originalCenter, newCenter As Point3D
    ''' <summary>
    ''' Set by UpdateSelectedItem and cleared by UpdateVisibility, so the owner's rotate center
    ''' changes only once per single selection.
    ''' </summary>
    Private updateCenter As Boolean = False

    Private _showFullList As Boolean = False

    ''' <summary>
    ''' Copied into ErrTitle only in Loaded, so it must be set before the window is shown.
    ''' </summary>
    Public Header As String = ("Error Detection")
    ''' <summary>
    ''' Read only by EnableFixer. The constructors call EnableFixer before a caller can set this, so
    ''' UpdateData must be called after setting it.
    ''' </summary>
    Public FixerAvailable As Boolean = False
    ''' <summary>
    ''' Holds the checkbox state at the moment ToggleIndicators is raised; Closing forces it to
    ''' False first.
    ''' </summary>
    Public ShowIndicators As Boolean = False

#Region "General Properties"
    Private _lang As moduleLANG.LanguageData

#End Region

#Region "Initialization Code"

    ''' <summary>
    ''' Builds the window with no indicators: the list stays empty and the fixer button stays
    ''' disabled.
    ''' </summary>
    Public Sub New(ByRef LanguageObject As moduleLANG.LanguageData)

        ' This call is required by the designer.
        InitializeComponent()
        _lang = LanguageObject
        EnableFixer()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Builds the window for the given indicators and shows the first page of up to 100 of them.
    ''' </summary>
    Public Sub New(ByRef LanguageObject As moduleLANG.LanguageData, ByVal Errs() As modMeshClasses.ErrorIndicator)

        ' This call is required by the designer.
        InitializeComponent()
        ' A Nothing argument leaves ErrIndicators as Nothing; the later steps all check for that.
        If Errs IsNot Nothing Then ErrIndicators = DirectCast(Errs.Clone, modMeshClasses.ErrorIndicator())
        _lang = LanguageObject
        EnableFixer()
        Try
            ' A Nothing sender makes PopulateList build only the first page. A failure here shows
            ' a message, and the window is still created.
            If ErrIndicators IsNot Nothing Then PopulateList(Nothing, Nothing)
        Catch ex As Exception
            MsgBox(("Error Populating Error List. Please report."))
        End Try

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Re-evaluates the fixer button after a caller changes FixerAvailable.
    ''' </summary>
    Public Sub UpdateData()
        EnableFixer()
    End Sub
#End Region

#Region "Window Functions"

    ''' <summary>
    ''' Size exposed in the range 1 to 200, stored on the scroll bar as a hundred times that value.
    ''' </summary>
    Public Property IndicatorSize() As Double
        Get
            ' For example, a scroll value of 150 gives 1.5.
            Return scrollSize.Value * 0.01F
        End Get
        Set(ByVal value As Double)
            ' Clamps before scaling. Setting 0.5 stores about 100 and reads back as 1; setting 250
            ' stores about 20000 and reads back as 200.
            Dim newvalue As Double = value
            If newvalue < 1 Then newvalue = 1
            If newvalue > 200 Then newvalue = 200
            scrollSize.Value = newvalue / 0.01F
        End Set
    End Property

    ''' <summary>
    ''' Runs once the window is shown, after a constructor has already filled the list.
    ''' </summary>
    Private Sub windowErrWiz_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' If the owner is not of that type, only a message appears, and originalCenter stays at
        ' its default.
        winMain = TryCast(Owner, f)
        If winMain IsNot Nothing Then
            originalCenter = winMain.SetRotateCenter
        Else
            MsgBox(_lang.Translate("Error Loading Data. Please report", "."))
        End If
        Try
            ' Preselects rows 0 through 9 at most, e.g. only 0 to 3 when there are four rows. Any
            ' multi-row selection makes UpdateSelectedItem show every selected marker.
            If ListErrs.Items.Count > 0 Then
                For i As Integer = 0 To Math.Min(ListErrs.Items.Count - 1, 9)
                    If Not ListErrs.SelectedItems.Contains(ListErrs.Items(i)) Then ListErrs.SelectedItems.Add(ListErrs.Items(i))
                Next
                ' Applies the preselection to the detail text and the markers. Any exception here
                ' is swallowed, so the title and translations below are still applied.
                UpdateSelectedItem(ListErrs, Nothing)
            End If
        Catch ex As Exception

        End Try
        ' Translation runs after the title is set; UpdateLanguage passes the window itself to
        ' LanguageEquivalent as well.
        ErrTitle.Text = Header
        UpdateLanguage()
    End Sub

    ''' <summary>
    ''' Hides the markers and restores the center before Close; the Closing handler then does the
    ''' same steps again.
    ''' </summary>
    Private Sub BtnErrClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnErrClose.Click
        If ErrIndicators IsNot Nothing Then
            UpdateVisibility(-2)
            winMain.SetRotateCenter = originalCenter
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Runs for every way of closing, including the close button and closing from the owner.
    ''' </summary>
    Private Sub windowErrWiz_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' ShowIndicators is cleared before ToggleIndicators is raised, so handlers that read it
        ' see False.
        chkShowIndicators.IsEnabled = False
        ShowIndicators = False
        RaiseEvent ToggleIndicators()
        If ErrIndicators IsNot Nothing Then
            UpdateVisibility(-2)
            winMain.SetRotateCenter = originalCenter
        End If
        ' Raised last, after the markers are hidden and the original center is restored.
        RaiseEvent WindowClosed()
    End Sub

#End Region

#Region "List Functions"

    ''' <summary>
    ''' Moves the single selection one row down and runs the same path as a mouse click.
    ''' </summary>
    Private Sub BtnErrNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnErrNext.Click
        Dim pos As Integer = ListErrs.SelectedIndex
        ' The type test stops Next from landing on the trailing Show More button, which is not a
        ' ListBoxItem.
        If pos < ListErrs.Items.Count - 1 AndAlso TypeOf ListErrs.Items(pos + 1) Is ListBoxItem Then
            ListErrs.SelectedIndex = pos + 1
            ItemsSelected(ListErrs.SelectedItem, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' No type test is needed here because the Show More button is only ever the last row.
    ''' </summary>
    Private Sub BtnErrPrev_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnErrPrev.Click
        Dim pos As Integer = ListErrs.SelectedIndex
        If pos > 0 Then
            ListErrs.SelectedIndex = pos - 1
            ItemsSelected(ListErrs.SelectedItem, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Writes every indicator in the array, including those not yet paged into the list, to a text
    ''' file chosen by the user.
    ''' </summary>
    Private Sub BtnErrSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnErrSave.Click
        Dim SFile As New SaveFileDialog
        Dim j, prevtype As Integer
        prevtype = 0
        Dim FileName As String = winMain.UseFileName
        Try
            ' Drops the last four characters of the current file name, so "part.abc" proposes
            ' "part_ErrReport.txt". A name shorter than four characters makes Mid throw, which the
            ' Catch below reports.
            SFile.FileName = Mid(FileName, 1, FileName.Length - 4) & "_ErrReport.txt"
            SFile.Filter = "Text Files(*.txt)|*.txt|All Files(*.*)|*.*"
            SFile.AddExtension = True
            SFile.OverwritePrompt = True
            SFile.Title = _lang.Translate("Export Error Report")

            ' On cancel nothing is written; append is False, so an existing file is replaced after
            ' the overwrite prompt.
            If SFile.ShowDialog Then
                Using tempFile As New StreamWriter(SFile.FileName, False)
                tempFile.WriteLine("################## File Report #################################")
                tempFile.WriteLine("## Application: " & AppInfo.AppName & " " & AppInfo.AppVer & " (" & AppInfo.AppBuild & ")")
                tempFile.WriteLine("## By: " & System.Environment.UserName)
                tempFile.WriteLine("## Date: " & DateAndTime.Today.ToString)
                tempFile.WriteLine("## File: " & winMain.UseFileName)
                tempFile.WriteLine("################################################################")
                tempFile.WriteLine()
                tempFile.WriteLine(winMain.GetFileContentInfo)

                ' A section header is written each time the type differs from the previous entry.
                ' prevtype starts at 0, so the first entry always starts a section, and a type
                ' that reappears after another type gets a second header.
                For j = 0 To ErrIndicators.Length - 1
                    With ErrIndicators(j)
                        If .Type <> prevtype Then
                            prevtype = .Type
                            tempFile.WriteLine()
                            Select Case .Type
                                ' Types 2 and 22 start a section with only a blank line and write
                                ' no entries below.
                                Case 2, 22
                                Case 1
                                    tempFile.WriteLine("### Degenerate Features ###")
                                Case 20
                                    tempFile.WriteLine("### Unused Edges ###")
                                Case 21
                                    tempFile.WriteLine("### Open Edges ###")
                                Case 23
                                    tempFile.WriteLine("### Overused Edges ###")
                                Case 3
                                    tempFile.WriteLine("### Zero Length Edges ###")
                                Case 4
                                    tempFile.WriteLine("### Pierced Facets ###")
                            End Select
                        End If
                        ' Each line carries the TipPoint in Point3D's default text form; only the
                        ' label depends on the type.
                        Select Case .Type
                            Case 1
                                'Marker is a feature, not a point
                                tempFile.WriteLine("Centroid : " & .TipPoint.ToString)
                            Case 20, 21, 23
                                'Marker is an edge
                                tempFile.WriteLine("Edge Center : " & .TipPoint.ToString)
                            Case 3
                                'Marker is a collapsed vertex
                                tempFile.WriteLine("Collapsed Coordinates : " & .TipPoint.ToString)
                            Case 4
                                tempFile.WriteLine("Centroid of Pierced Facet : " & .TipPoint.ToString)
                            Case 2, 22
                        End Select
                    End With
                Next

                tempFile.Close()
                End Using
            End If
        Catch ex As Exception
            MsgBox(_lang.Translate("Error Exporting Error Report", ". ") & ex.Message)
        End Try
    End Sub

#End Region

#Region "Indicator Size Events"
    Private Sub scrollSize_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles scrollSize.ValueChanged
        RaiseEvent IndicatorSizeChanged()
    End Sub

    ''' <summary>
    ''' Mirrors the checkbox into ShowIndicators and lets the owner react through ToggleIndicators.
    ''' </summary>
    Private Sub chkShowIndicators_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkShowIndicators.Click
        ShowIndicators = chkShowIndicators.IsChecked
        RaiseEvent ToggleIndicators()
    End Sub
#End Region

#Region "Fix Degeneracies"

    ''' <summary>
    ''' The button is enabled only when FixerAvailable is True and the array exists and has at least
    ''' one element.
    ''' </summary>
    Private Sub EnableFixer()
        If FixerAvailable Then
            If ErrIndicators IsNot Nothing Then
                If ErrIndicators.Length > 0 Then
                    BtnFixer.IsEnabled = True
                Else
                    BtnFixer.IsEnabled = False
                End If
            Else
                BtnFixer.IsEnabled = False
            End If

        Else
            BtnFixer.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Performs no fix itself; handlers of LauchFixer do the work.
    ''' </summary>
    Private Sub BtnFixer_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnFixer.Click
        'This function will just raise a LauchFixer event for the main window to capture
        RaiseEvent LauchFixer()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from index 0 up to FinalIndex. It is called with a Nothing sender for the
    ''' first page, and as the Click handler of the Show More button for larger pages.
    ''' </summary>
    Private Sub PopulateList(ByVal sender As Object, ByVal args As RoutedEventArgs)
        'Find out how many points to show.  If not an error getting to this point, will just show either beginning segment or all errors
        Me.Cursor = Input.Cursors.Wait
        Dim i As Integer
        ' One running number per listed type, in the order 1, 20, 21, 23, 3, 4, so rows read
        ' "Degeneracy 1", "Degeneracy 2" and so on.
        Dim ErrCounter(5) As Integer
        If ErrIndicators IsNot Nothing Then
            ' The counters restart at 1 on every rebuild, so a row keeps the same number after
            ' Show More.
            For i = 0 To ErrCounter.Length - 1 : ErrCounter(i) = 1 : Next
            Dim but As Button = TryCast(sender, Button)

            Dim FinalIndex As Integer
            ' Without a button, indices 0 to 99 are scanned. Types 2, 22 and unknown types still
            ' use up places in that range, so the first page can show fewer than 100 rows.
            If but Is Nothing Then
                FinalIndex = Math.Min(ErrIndicators.Length - 1, 99)
            ElseIf but IsNot Nothing AndAlso but.Tag IsNot Nothing Then
                ' The button's Tag is the previous FinalIndex. With 2500 indicators, the pages end
                ' at 99, 1099, 2099, and then at 2499 (the cap), where no button is added.
                FinalIndex = (CInt(but.Tag) + 1000)
                FinalIndex = Math.Min(ErrIndicators.Length - 1, FinalIndex)
            Else
                FinalIndex = ErrIndicators.Length - 1
            End If
            ' Clearing also removes the old Show More button and the selection.
            ListErrs.Items.Clear()

            With ListErrs
                For i = 0 To FinalIndex
                    Dim errTypeString As New ListBoxItem
                    Select Case ErrIndicators(i).Type
                        ' These types get no row, but their array index is still skipped over, so
                        ' a row's Tag can differ from its row position.
                        Case 2, 22
                            Continue For
                        Case 1
                            errTypeString.Content = _lang.Translate("Degeneracy", " ") & ErrCounter(0).ToString : ErrCounter(0) += 1
                        Case 20
                            errTypeString.Content = _lang.Translate("Unused Edge", " ") & ErrCounter(1).ToString : ErrCounter(1) += 1
                        Case 21
                            errTypeString.Content = _lang.Translate("Unattached Edge", " ") & ErrCounter(2).ToString : ErrCounter(2) += 1
                        Case 23
                            errTypeString.Content = _lang.Translate("Overattached Edge", " ") & ErrCounter(3).ToString : ErrCounter(3) += 1
                        Case 3
                            errTypeString.Content = _lang.Translate("Zero Length Edge", " ") & ErrCounter(4).ToString : ErrCounter(4) += 1
                        Case 4
                            errTypeString.Content = _lang.Translate("Pierced Facet", " ") & ErrCounter(5).ToString : ErrCounter(5) += 1
                        Case Else
                            Continue For
                    End Select
                    ' The array index in Tag is how UpdateSelectedItem and UpdateVisibility find
                    ' the indicator from a row.
                    errTypeString.Tag = i
                    AddHandler errTypeString.PreviewMouseLeftButtonDown, AddressOf ItemsSelected
                    .Items.Add(errTypeString)
                Next
                ' The button appears only while some array elements lie past FinalIndex.
                If FinalIndex < ErrIndicators.Length - 1 Then
                    Dim ShowMore As New Button
                    ShowMore.Content = " Show More "
                    ShowMore.Margin = New Thickness(3)
                    ShowMore.Width = 100
                    ShowMore.HorizontalAlignment = Windows.HorizontalAlignment.Center
                    ShowMore.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
                    ' Read back by the next PopulateList call to extend the range by 1000.
                    ShowMore.Tag = FinalIndex
                    AddHandler ShowMore.Click, AddressOf PopulateList
                    .Items.Add(ShowMore)
                End If

            End With
            ' Tests the array length, not the row count: a single indicator gets its row selected
            ' at once.
            If ErrIndicators.Length = 1 Then ListErrs.SelectedIndex = 0
            Me.Cursor = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles a mouse press on a row, and is also called directly by Next and Prev with the row as
    ''' sender.
    ''' </summary>
    Private Sub ItemsSelected(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Try
            ' Equality tests need an exact match, so Ctrl+Shift falls through to the plain
            ' single-select branch.
            If Keyboard.Modifiers = ModifierKeys.Control Then
                If Not ListErrs.SelectedItems.Contains(sender) Then ListErrs.SelectedItems.Add(sender) Else ListErrs.SelectedItems.Remove(sender)
            ElseIf Keyboard.Modifiers = ModifierKeys.Shift Then
                'Select the range between the last selected item and the clicked item
                Dim j, i1, i2 As Integer
                ' i1 is the row of the most recently added selected item, and i2 is the clicked
                ' row. For example, last selected row 8 and a click on row 3 select rows 3 to 8.
                For j = 0 To ListErrs.Items.Count - 1
                    If ListErrs.Items(j).Equals(ListErrs.SelectedItems((ListErrs.SelectedItems.Count - 1))) Then i1 = j : Exit For
                Next
                For j = 0 To ListErrs.Items.Count - 1
                    If ListErrs.Items(j).Equals(sender) Then i2 = j : Exit For
                Next
                ' Swaps so the range loop below always counts upward.
                If i1 > i2 Then Dim Temp As Integer = i1 : i1 = i2 : i2 = Temp
                For j = i1 To i2
                    If Not ListErrs.SelectedItems.Contains(ListErrs.Items(j)) Then ListErrs.SelectedItems.Add(ListErrs.Items(j))
                Next
            Else
                'Set the selected item.  This clears all previous selections
                ListErrs.SelectedItem = sender
            End If

            ' Any exception, such as Shift with nothing selected yet, is swallowed, and the detail
            ' refresh is skipped.
            UpdateSelectedItem(ListErrs, Nothing)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes the detail text for the current selection and forwards the choice to
    ''' UpdateVisibility: -1 for zero or several rows, or the array index for one row.
    ''' </summary>
    Private Sub UpdateSelectedItem(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        'Displays Point Data
        Dim LB As ListView = DirectCast(sender, ListView)
        Dim strTag As String
        txtErrDetails.Text = ""
        ' Zero or several rows leave updateCenter unchanged, so the owner's rotate center does not
        ' move.
        If LB.SelectedItems.Count > 1 Then
            txtErrDetails.Text = _lang.Translate("Multiple Selections")
            UpdateVisibility(-1)
            Exit Sub
        ElseIf LB.SelectedItems.Count = 0 Then
            txtErrDetails.Text = _lang.Translate("Select item on left to see details")
            UpdateVisibility(-1)
            Exit Sub
        Else
            ' The single selected row must be a ListBoxItem whose Tag is an array index set in
            ' PopulateList.
            Dim newIndex As Integer = CInt(DirectCast(LB.SelectedItem, ListBoxItem).Tag)
            With ErrIndicators(newIndex)

                ' With a "b" anywhere in the tag (any case), the text after the first "f" is kept,
                ' e.g. "b3f17" gives "17"; otherwise only the first character is dropped, e.g.
                ' "x42" gives "42". With a "b" but no "f", InStr gives 0 and Mid returns the whole
                ' tag.
                If InStr(.Tag.ToLower, "b", CompareMethod.Text) > 0 Then
                    strTag = Mid(.Tag, InStr(.Tag.ToLower, "f", CompareMethod.Text) + 1)
                Else
                    strTag = Mid(.Tag, 2)
                End If

                ' Coordinates use the "0.00000E0" format, so 12.5 appears as 1.25000E1. Types 2
                ' and 22 leave the text empty.
                Select Case .Type
                    Case 1
                        'Marker is a feature, not a point
                        txtErrDetails.Text = _lang.Translate("Feature is collapsed and has zero Surface Area", ".") & vbNewLine & _lang.Translate("Centroid of Feature is at", " (") & Format(.TipPoint.X, "0.00000E0") & "/" & Format(.TipPoint.Y, "0.00000E0") & "/" & Format(.TipPoint.Z, "0.00000E0") & ")" & vbNewLine _
                        & _lang.Translate("If the automatic healing function is set under Settings>Import>Remove Degeneracies (Auto) issues like these") & vbNewLine _
                        & _lang.Translate("can be removed during import in some cases. Otherwise manual removal is recommended to prevent the resultant") & vbNewLine _
                        & _lang.Translate("file from producing issues during import", ".") & vbNewLine _
                        & _lang.Translate("Problematic Feature", " : ") & strTag
                    Case 20
                        'Marker is an edge
                        txtErrDetails.Text = _lang.Translate("Edge is not being used and has not been marked for exclusion during export", ".") & vbNewLine _
                        & _lang.Translate("Verify that there are no issues in the underlying geometry", ".") & vbNewLine _
                        & _lang.Translate("Center of the edge is at", " :") & vbNewLine _
                        & "(" & Format(.TipPoint.X, "0.00000E0") & "/" & Format(.TipPoint.Y, "0.00000E0") & "/" & Format(.TipPoint.Z, "0.00000E0") & ")" & vbNewLine _
                        & _lang.Translate("Problematic Edge", " : ") & strTag
                    Case 21
                        txtErrDetails.Text = _lang.Translate("Edge is only attached to a single Facet", ".") & vbNewLine _
                        & _lang.Translate("Free floating edges like this indicate that the body does not") & vbNewLine _
                        & _lang.Translate("form a solid shape and will likely cause issues during import into a CAD application", ".") & vbNewLine _
                        & _lang.Translate("If multiple edges form a hole, the missing shape can be closed through the use of the hole sewing tool", ".") & vbNewLine _
                        & _lang.Translate("Closing the holes will lead to these errors being resolved. In some cases, the entire facet is attached") & vbNewLine _
                        & _lang.Translate("only by means of a single edge. In these cases the facet should be removed in order to allow the remaining body to be closed", ".") & vbNewLine _
                        & _lang.Translate("Problematic Edge", " : ") & strTag
                    Case 23
                        txtErrDetails.Text = _lang.Translate("This edge is shared by more than two Facets", ".") & vbNewLine _
                        & _lang.Translate("This indicates that the edge either merges two bodies together") & vbNewLine _
                        & _lang.Translate("or that the attached facet is invalid and should be removed. Check if the region shows signs of this scenario", ".") & vbNewLine _
                        & _lang.Translate("The center point of the edge is at", ":") & vbNewLine _
                        & "(" & Format(.TipPoint.X, "0.00000E0") & "/" & Format(.TipPoint.Y, "0.00000E0") & "/" & Format(.TipPoint.Z, "0.00000E0") & ")" & vbNewLine _
                        & _lang.Translate("Problematic Edge", " : ") & strTag
                    Case 3
                        'Marker is a collapsed vertex
                        txtErrDetails.Text = _lang.Translate("This edge has zero length and the vertices that form it should have been collapsed", ".") & vbNewLine _
                        & _lang.Translate("The location of the issue is at", ":") & vbNewLine _
                        & "(" & Format(.TipPoint.X, "0.00000E0") & "/" & Format(.TipPoint.Y, "0.00000E0") & "/" & Format(.TipPoint.Z, "0.00000E0") & ")" & vbNewLine _
                        & _lang.Translate("Problematic Edge", " : ") & strTag
                    Case 4
                        txtErrDetails.Text = _lang.Translate("This Facet is being intersected by another facet", ".") & vbNewLine _
                        & _lang.Translate("The Centroid of the pierced facet is at", " :") & vbNewLine _
                        & "(" & Format(.TipPoint.X, "0.00000E0") & "/" & Format(.TipPoint.Y, "0.00000E0") & "/" & Format(.TipPoint.Z, "0.00000E0") & ")" & vbNewLine _
                        & _lang.Translate("Problematic Facet", " : ") & strTag
                    Case 2, 22
                End Select
                ' The center is stored here but applied in UpdateVisibility, which then clears the
                ' flag.
                newCenter = .TipPoint
                updateCenter = True
            End With
            UpdateVisibility(newIndex)
        End If
    End Sub

    ''' <summary>
    ''' Takes -2 to hide everything, -1 to show the selected rows, or an array index to show just
    ''' that one. Each path rewrites every Visible flag before the array is handed to the owner.
    ''' </summary>
    Private Sub UpdateVisibility(ByVal SelectedError As Integer)
        Dim i As Integer

        ' -2 is used only on close; it ignores the list selection.
        If SelectedError = -2 Then
            'Toggle all defects to invisible for the main window
            For i = 0 To ErrIndicators.Length - 1
                ErrIndicators(i).Visible = False
            Next
        ElseIf SelectedError = -1 Then
            'Multiple items are selected, toggle them all to visible
            Dim itemindex As Integer
            ' Clears every flag first, so markers from an earlier selection disappear.
            For i = 0 To ErrIndicators.Length - 1
                ErrIndicators(i).Visible = False
            Next
            For i = 0 To ListErrs.SelectedItems.Count - 1
                itemindex = DirectCast(ListErrs.SelectedItems(i), ListBoxItem).Tag
                ErrIndicators(itemindex).Visible = True
            Next
            ' With nothing selected, SelectedItem keeps its previous value.
            If ListErrs.SelectedItems.Count > 0 Then
                itemindex = DirectCast(ListErrs.SelectedItems(0), ListBoxItem).Tag
                SelectedItem = itemindex
            End If
        Else
            'Single item is selected, toggle it to visible
            For i = 0 To ErrIndicators.Length - 1
                ' Exactly one element ends up visible, provided SelectedError is a valid index.
                With ErrIndicators(i)
                    If i = SelectedError Then
                        .Visible = True
                    Else
                        .Visible = False
                    End If
                End With
            Next
            SelectedItem = SelectedError
        End If
        ' The whole array is reassigned on every call, including -2, so the owner always gets the
        ' current flags.
        winMain.ErrorMarkers = ErrIndicators
        ' Consumes the center that UpdateSelectedItem stored, so a later -1 or -2 call does not
        ' move it again.
        If updateCenter Then
            winMain.SetRotateCenter = newCenter
            updateCenter = False
        End If
        ' For several rows or none, Next stays on and Prev goes off, whatever rows are selected.
        If SelectedError = -1 Then
            BtnErrNext.IsEnabled = True : BtnErrPrev.IsEnabled = False
        ElseIf ListErrs.SelectedIndex >= ListErrs.Items.Count - 1 AndAlso ListErrs.Items.Count > 1 Then
            BtnErrNext.IsEnabled = False : BtnErrPrev.IsEnabled = True
        ElseIf ListErrs.SelectedIndex = 0 AndAlso ListErrs.Items.Count > 1 Then
            BtnErrPrev.IsEnabled = False : BtnErrNext.IsEnabled = True
        ElseIf ListErrs.Items.Count = 1 Then
            BtnErrNext.IsEnabled = False : BtnErrPrev.IsEnabled = False
        Else
            BtnErrNext.IsEnabled = True : BtnErrPrev.IsEnabled = True
        End If
    End Sub

#End Region

#Region "Translate Language Code"
    ''' <summary>
    ''' Hands each labelled control, and the window itself, to LanguageEquivalent; it is called only
    ''' once, from Loaded.
    ''' </summary>
    Private Sub UpdateLanguage()
        Dim LangTranslation As New moduleLANG.LanguageEquivalent(_lang)
        LangTranslation.Equivalent(BtnErrClose)
        LangTranslation.Equivalent(BtnErrNext)
        LangTranslation.Equivalent(BtnErrPrev)
        LangTranslation.Equivalent(BtnErrSave)
        LangTranslation.Equivalent(BtnFixer)
        LangTranslation.Equivalent(lblSize)
        LangTranslation.Equivalent(chkShowIndicators)
        LangTranslation.Equivalent(Me)
    End Sub
#End Region

End Class

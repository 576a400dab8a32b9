' Shows a panel of checkboxes for the user to pick from, and reports back through public fields
' whether the dialog was cancelled, whether issue mode was ticked and whether deconsolidation was
' chosen. The options constructor shows or hides the select-all, issue-mode and deconsolidate
' boxes, and chooses single or multiple selection. In single-select mode, a Loaded handler wires
' each child checkbox to a click handler that clears the other boxes. OK and Cancel set their
' flags before closing, and the Closing handler treats any other kind of close as a cancel, so
' callers read isCancel after the window has closed.
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for windowListSelection.xaml
''' </summary>
Partial Public Class windowListSelection
    Inherits System.Windows.Window

    ''' <summary>
    ''' Becomes True through Cancel or through any close not made by a button. OK resets it to
    ''' False.
    ''' </summary>
    Public isCancel As Boolean = False
    'private variables assigned by the constructor
    Private buttonPressed As Boolean = False

    Private _lang As moduleLANG.LanguageData
    ''' <summary>
    ''' Stays True when the language-only constructor is used. The options constructor sets it from
    ''' Options(3).
    ''' </summary>
    Private allowMultiSelect As Boolean = True
    Private showOptions As Boolean = True

    Public Sub New(ByVal Lang As moduleLANG.LanguageData)
        ' This call is required by the designer.
        InitializeComponent()
        'Assign the Variables
        _lang = Lang
        'Update the Language Items
        updateLangItems()
    End Sub

    Public Sub New(ByVal Lang As moduleLANG.LanguageData, ByVal Options() As Boolean)
        ' This call is required by the designer.
        InitializeComponent()
        '
        '0 - Select All
        '1 - Issue Mode Visibility
        '2 - Deconsolidate Visibility
        '3 - allowMultiSelect Allow Multi Select (Checkboxes)
        '
        'Assign the Variables
        _lang = Lang
        'Update the Language Items
        updateLangItems()

        ' Each option is checked against the array length, so a null or short array leaves the
        ' missing features hidden. For example, {True, False} shows only select-all and makes the
        ' list single-select.
        If Options IsNot Nothing AndAlso Options.Length > 0 AndAlso Options(0) = True Then
            chkAll.Visibility = Windows.Visibility.Visible
        Else
            chkAll.Visibility = Windows.Visibility.Collapsed
        End If
        If Options IsNot Nothing AndAlso Options.Length > 1 AndAlso Options(1) = True Then
            chkIssueMode.Visibility = Windows.Visibility.Visible
        Else
            chkIssueMode.Visibility = Windows.Visibility.Collapsed
        End If
        If Options IsNot Nothing AndAlso Options.Length > 2 AndAlso Options(2) = True Then
            chkDeconsolidate.Visibility = Windows.Visibility.Visible
        Else
            chkDeconsolidate.Visibility = Windows.Visibility.Collapsed
        End If
        If Options IsNot Nothing AndAlso Options.Length > 3 AndAlso Options(3) = True Then
            allowMultiSelect = True
        Else
            allowMultiSelect = False
        End If
        'Add a Loaded Event
        If allowMultiSelect = False Then AddHandler stackPanel.Loaded, AddressOf StackPanelLoaded
    End Sub

    Public Property ShowDeconsolidation() As Boolean
        Get
            ' IsVisible is False until the window is actually shown, even when Visibility is
            ' Visible, so the stored Visibility is read.
            Return chkDeconsolidate.Visibility = Windows.Visibility.Visible
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                chkDeconsolidate.Visibility = Windows.Visibility.Visible
            Else
                chkDeconsolidate.Visibility = Windows.Visibility.Collapsed
            End If
        End Set
    End Property

    Public Property SetDeConsolidation() As Boolean
        Get
            ' IsChecked is a Nullable(Of Boolean), so reading Value assumes the box has a definite
            ' checked state.
            Return chkDeconsolidate.IsChecked.Value
        End Get
        Set(ByVal value As Boolean)
            chkDeconsolidate.IsChecked = value
        End Set
    End Property

    Public isIssueMode As Boolean = False

    Private Sub windowListSelection_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        'If the Window is being closed by means other than the buttons, set ISCancel
        If buttonPressed = False Then isCancel = True
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        isCancel = True
        buttonPressed = True
        Me.Close()
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        isCancel = False
        buttonPressed = True
        Me.Close()
    End Sub

    Private Sub updateLangItems()
        Dim LangEquivalent As New moduleLANG.LanguageEquivalent(_lang)

        LangEquivalent.Equivalent(btnOk)
        LangEquivalent.Equivalent(btnCancel)
    End Sub

    Private Sub chkIssueMode_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkIssueMode.Click
        ' The field is updated only on clicks, so it stays False if the box is never clicked.
        isIssueMode = chkIssueMode.IsChecked.Value
    End Sub

    Private Sub chkAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkAll.Click
        Try
            Dim sPan = stackPanel
            If sPan Is Nothing Then Exit Sub
            Dim i As New Integer

            If chkAll.IsChecked = True Then
                For i = 0 To sPan.Children.Count - 1
                    ' Children that are not checkboxes give Nothing here and are left untouched.
                    Dim tChk = TryCast(sPan.Children(i), CheckBox)
                    If tChk IsNot Nothing Then
                        tChk.IsChecked = True
                    End If
                Next
            Else
                For i = 0 To sPan.Children.Count - 1
                    Dim tChk = TryCast(sPan.Children(i), CheckBox)
                    If tChk IsNot Nothing Then
                        tChk.IsChecked = False
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Wires only the children present at load time, so a checkbox added afterwards gets no
    ''' single-select handler.
    ''' </summary>
    Private Sub StackPanelLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        'This adds the unclick event
        Dim temp_StackPanel As StackPanel = TryCast(sender, StackPanel)
        If temp_StackPanel IsNot Nothing Then
            For x As Integer = 0 To temp_StackPanel.Children.Count - 1
                AddHandler TryCast(temp_StackPanel.Children(x), CheckBox).Click, AddressOf StackPanelChildClicked
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lets StackPanelChildClicked ignore any clicks that arrive while it is still resetting the
    ''' boxes.
    ''' </summary>
    Private _preventChkUpdate As Boolean = False

    Private Sub StackPanelChildClicked(sender As Object, e As System.Windows.RoutedEventArgs)
        If _preventChkUpdate = False Then
            If allowMultiSelect = False Then
                ' Clearing every box and then rechecking the sender leaves exactly one box
                ' checked, whatever state the click left it in. Clicking the box that is already
                ' checked therefore keeps it checked instead of clearing it.
                _preventChkUpdate = True
                'Uncheck all checkboxes in the stackpanel
                With stackPanel
                    For x As Integer = 0 To .Children.Count - 1
                        Dim temp_chk = TryCast(.Children(x), CheckBox)
                        If temp_chk IsNot Nothing Then
                            temp_chk.IsChecked = False
                        End If
                    Next
                End With

                'Now update the checkbox that's being clicked so always checked
                TryCast(sender, CheckBox).IsChecked = True
                _preventChkUpdate = False
            End If
        End If
    End Sub

End Class

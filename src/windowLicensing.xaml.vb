''' <summary>
''' What the user did in windowLicensing, as the caller compares it: above None the licence changed.
''' </summary>
Public Enum UserAction
    None = 0
End Enum

''' <summary>
''' Shows the licence state and lets the user activate a key (through keyLoader), go on in demo
''' or free mode, or quit. The caller reads the choice from UserAction, UseDemo and UseFreeMode.
''' </summary>
Partial Public Class windowLicensing

    ''' <summary>
    ''' CloseApp (-9) asks the program to close; None: closed without a choice; above None the
    ''' licence changed (ProceedFEOEM: going on with an OEM FE licence held on this machine).
    ''' </summary>
    Public Enum LicenseActivationAction
        CloseApp = -9
        None = 0
        ProceedFEOEM = 1
        ActivatedKey = 2
        ActivatedNewPurchase = 3
    End Enum

    Private _lang As moduleLANG.LanguageData
    Private _kL As keyLoader
    Private _action As LicenseActivationAction = LicenseActivationAction.None
    Private _useDemo As Boolean = False
    Private _useFree As Boolean = False
    Private _keyActivated As Boolean = False

    Public Sub New(Lang As moduleLANG.LanguageData)
        InitializeComponent()
        _lang = Lang
        _kL = New keyLoader()
        _kL.Load()
        ShowState()
    End Sub

    ''' <summary>
    ''' Activates LicenseKey without showing the window; keyActivated gives the outcome.
    ''' ShowResult: the outcome is also shown in a message box.
    ''' </summary>
    Public Sub New(LicenseKey As String, ShowResult As Boolean)
        InitializeComponent()
        _keyActivated = ActivateGivenKey(LicenseKey)
        If ShowResult Then MsgBox(Tr(If(_keyActivated, "Activation was successful", "Activation Failed")) & vbCrLf & lblState.Text)
    End Sub

    Public ReadOnly Property UserAction As LicenseActivationAction
        Get
            Return _action
        End Get
    End Property

    Public ReadOnly Property UseDemo As Boolean
        Get
            Return _useDemo
        End Get
    End Property

    Public ReadOnly Property UseFreeMode As Boolean
        Get
            Return _useFree
        End Get
    End Property

    Public ReadOnly Property keyActivated As Boolean
        Get
            Return _keyActivated
        End Get
    End Property

    ''' <summary>
    ''' Only the activation is offered: demo, free mode and continue are hidden.
    ''' </summary>
    Public Property ShowActivationOnly As Boolean
        Get
            Return btnDemo.Visibility <> Visibility.Visible
        End Get
        Set(value As Boolean)
            btnDemo.Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
            btnFree.Visibility = btnDemo.Visibility
            If value Then btnContinue.Visibility = Visibility.Collapsed
        End Set
    End Property

    Private Function Tr(s As String) As String
        If _lang Is Nothing Then Return AppLang.Trans(s)
        Return _lang.Translate(s)
    End Function

    Private Sub ShowState()
        Dim state As String
        Select Case _kL.GetLicenseStatusValue()
            Case 1 : state = "Basic License found"
            Case 2 : state = "Design License found"
            Case 3 : state = "FE License found"
            Case 4 : state = "Command-Line only Design License found"
            Case -1 : state = "License information could not be read"
            Case Else : state = "No Valid License found"
        End Select
        lblState.Text = Tr(state) & If(_kL.IsFreeTrial, " (" & Tr("Trial") & ")", "") & vbCrLf &
            Tr("Machine ID") & ": X" & _kL.GetLocalMachine(True) & "X"
        btnContinue.Visibility = If(_kL.IsOnshapeFE AndAlso Not ShowActivationOnly, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Activates a key through a new keyLoader; True when the licence service accepted it.
    ''' </summary>
    Private Function ActivateGivenKey(LicenseKey As String) As Boolean
        _kL = New keyLoader()
        _kL.Key = If(LicenseKey, "").Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "")
        Dim ok As Boolean = False
        If Not _kL.IsValidKey Then
            lblState.Text = Tr("Please check License Key entered. There do no appear to be sufficient characters present")
        ElseIf Not _kL.CheckIfValidForActivation(keyLoader.GetCurrentLicenseLevel(), Nothing) Then
            lblState.Text = Tr("License pre-requisites have not been met")
        Else
            ok = _kL.ActivateKey(_kL.IsNodeLocked, True)
            lblState.Text = Tr(If(ok, "Activation was successful", "License Activation Failed")) & " (" & _kL.KeyStatus.ToString & ")" &
                vbCrLf & Tr("Machine ID") & ": X" & _kL.GetLocalMachine(True) & "X"
        End If
        Return ok
    End Function

    Private Sub btnActivate_Click(sender As Object, e As RoutedEventArgs) Handles btnActivate.Click
        If Not ActivateGivenKey(txtKey.Text) Then Exit Sub
        _keyActivated = True
        _action = If(_kL.IsOnshapeFE30, LicenseActivationAction.ActivatedNewPurchase, LicenseActivationAction.ActivatedKey)
        Me.Close()
    End Sub

    Private Sub btnDemo_Click(sender As Object, e As RoutedEventArgs) Handles btnDemo.Click
        _useDemo = True
        Me.Close()
    End Sub

    Private Sub btnFree_Click(sender As Object, e As RoutedEventArgs) Handles btnFree.Click
        _useFree = True
        Me.Close()
    End Sub

    Private Sub btnContinue_Click(sender As Object, e As RoutedEventArgs) Handles btnContinue.Click
        _action = LicenseActivationAction.ProceedFEOEM
        Me.Close()
    End Sub

    Private Sub btnQuit_Click(sender As Object, e As RoutedEventArgs) Handles btnQuit.Click
        _action = LicenseActivationAction.CloseApp
        Me.Close()
    End Sub

End Class

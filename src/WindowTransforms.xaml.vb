' Shows the current translation (X, Y, Z), rotation (X, Y, Z) and uniform scale values, with seven
' lock check boxes, one per degree of freedom. Constructors store starting values and an optional
' lock array, UpdateValues adds deltas to the stored values, and UpdateFields pushes everything
' into the controls. Check box clicks write back into the lock array that Locked exposes. On load
' the language data is applied, and F1 opens a help page.
Imports System.Windows.Input

Public Class windowTransforms
    ''' <summary>
    ''' Index order is 0 to 2 for translate X, Y, Z, 3 to 5 for rotate X, Y, Z and 6 for scale, so
    ''' the array needs at least seven elements.
    ''' </summary>
    Private _lock() As Boolean
    ''' <summary>
    ''' Returns the same array the window writes into, so a caller holding it sees later clicks.
    ''' </summary>
    Public Property Locked() As Boolean()
        Get
            Return _lock
        End Get
        Set(value As Boolean())
            _lock = value
        End Set
    End Property
    ''' <summary>
    ''' Both arrays need at least three elements, indices 0 to 2, because UpdateFields reads all
    ''' three.
    ''' </summary>
    Private _trans() As Double
    Private _rot() As Double
    Private _uscale As Double
    Private _lang As LanguageData

    Public Sub New(ByRef LanguageObject As LanguageData)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        'The window always shows lock values for a view-only translate and enabled values for Scale and Rotate
        _lock = {False, False, False, True, True, True, True}  'Translations are unlocked, others are locked
        ' ReDim with upper bound 2 gives three zeroed elements.
        ReDim _trans(2)
        ReDim _rot(2)
        _uscale = 1.0
        _lang = LanguageObject
        UpdateFields()

    End Sub


    Public Sub New(ByRef Translations() As Double, ByRef Rotations() As Double, ByRef UniformScale As Double, ByRef LanguageObject As LanguageData)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        'The window always shows lock values for a view-only translate and enabled values for Scale and Rotate
        _lock = {False, False, False, True, True, True, True}  'Translations are unlocked, others are locked
        ' Arrays are kept by reference, so Increment later changes the caller's arrays as well.
        _trans = Translations
        _rot = Rotations
        _uscale = UniformScale
        _lang = LanguageObject
        UpdateFields()

    End Sub

    Public Sub New(ByRef Translations() As Double, ByRef Rotations() As Double, ByRef UniformScale As Double, ByRef LockDOF() As Boolean, ByRef LanguageObject As LanguageData)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        _trans = Translations
        _rot = Rotations
        _uscale = UniformScale
        ' Kept by reference, so check box clicks change the caller's array directly.
        _lock = LockDOF
        _lang = LanguageObject
        UpdateFields()

    End Sub

    ''' <summary>
    ''' Inputs are deltas added element-wise; scale is added as Scale minus 1, so 1.0 with Scale 1.2
    ''' gives 1.2, then Scale 0.9 gives 1.1 rather than a product.
    ''' </summary>
    Public Sub UpdateValues(ByVal Translations() As Double, ByRef Rotations() As Double, ByRef Scale As Double)
        _trans = Increment(Translations, _trans)
        _rot = Increment(Rotations, _rot)
        _uscale += (Scale - 1)
        UpdateFields()
    End Sub
    ''' <summary>
    ''' Leaves the stored scale unchanged.
    ''' </summary>
    Public Sub UpdateValues(ByVal Translations() As Double, ByRef Rotations() As Double)
        _trans = Increment(Translations, _trans)
        _rot = Increment(Rotations, _rot)
        UpdateFields()
    End Sub
    ''' <summary>
    ''' Leaves rotation and scale unchanged.
    ''' </summary>
    Public Sub UpdateValues(ByVal Translations() As Double)
        _trans = Increment(Translations, _trans)
        UpdateFields()
    End Sub

    Private Sub UpdateFields()
        LockTx.IsChecked = _lock(0)
        LockTy.IsChecked = _lock(1)
        LockTz.IsChecked = _lock(2)
        LockRx.IsChecked = _lock(3)
        LockRy.IsChecked = _lock(4)
        LockRz.IsChecked = _lock(5)
        LockS.IsChecked = _lock(6)

        TransX.Text = _trans(0).ToString
        TransY.Text = _trans(1).ToString
        TransZ.Text = _trans(2).ToString

        RotX.Text = _rot(0).ToString
        RotY.Text = _rot(1).ToString
        RotZ.Text = _rot(2).ToString

        ' Relies on implicit conversion of the Double to text.
        Scale.Text = _uscale
    End Sub

    ''' <summary>
    ''' Loops over ResultArray's length, so IncrementArray must be at least that long; extra
    ''' elements are ignored, and ResultArray is changed in place and also returned.
    ''' </summary>
    Private Function Increment(ByVal IncrementArray() As Double, ByVal ResultArray() As Double) As Double()
        For i As Integer = 0 To ResultArray.Length - 1
            ResultArray(i) += IncrementArray(i)
        Next
        Return ResultArray
    End Function

    ''' <summary>
    ''' Handled on Click, so only user clicks write back; UpdateFields setting IsChecked does not
    ''' raise Click.
    ''' </summary>
    Private Sub LockTx_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LockTx.Click
        _lock(0) = LockTx.IsChecked.Value
    End Sub

    Private Sub LockTy_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LockTy.Click
        _lock(1) = LockTy.IsChecked.Value
    End Sub

    Private Sub LockTz_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LockTz.Click
        _lock(2) = LockTz.IsChecked.Value
    End Sub

    Private Sub LockRx_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LockRx.Click
        _lock(3) = LockRx.IsChecked.Value
    End Sub

    Private Sub LockRy_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LockRy.Click
        _lock(4) = LockRy.IsChecked.Value
    End Sub

    Private Sub LockRz_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LockRz.Click
        _lock(5) = LockRz.IsChecked.Value
    End Sub

    Private Sub LockS_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LockS.Click
        _lock(6) = LockS.IsChecked.Value
    End Sub

    ''' <summary>
    ''' Runs from Loaded, and does nothing when no language data was given.
    ''' </summary>
    Private Sub UpdateLanguage()
        If Not _lang Is Nothing Then
            Dim leq As New LanguageEquivalent(_lang)
            leq.Equivalent(Me.LockTx)
            leq.Equivalent(Me.lblValue)
            leq.Equivalent(Me)
        End If
    End Sub

    Private Sub windowTransforms_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then
            Try
                ' Using disposes the Process object after Start, while the browser it launched
                ' keeps running.
                Using Browser As New Process
                Dim Help As New ProcessStartInfo("http://www.vendor-help.example/instep/help/hlpdynamictransform.htm")
                Help.UseShellExecute = True
                Help.WindowStyle = ProcessWindowStyle.Normal
                Browser.StartInfo = Help
                Browser.Start()
                End Using
            Catch ex As Exception
                MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))
            End Try
        End If
    End Sub

    Private Sub windowTransforms_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdateLanguage()
    End Sub
End Class

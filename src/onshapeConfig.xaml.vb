' Collects faceting tolerances: an angle tolerance returned in degrees and three lengths returned
' in millimetres. Each value is read from a text box and scaled by the unit picked in its paired
' combo box. Text boxes are checked as they change, and the OK button is enabled only while all
' four parse as numbers. Callers set the properties, show the window, then read isAccept and the
' properties after it closes. The upload-as-ZIP checkbox is loaded from and saved to application
' settings independently of OK or Cancel.
Option Compare Text

Public Class onshapeConfig
    ''' <summary>
    ''' Stays False unless OK is pressed, so closing the window any other way reads as rejected.
    ''' </summary>
    Private _isOK As Boolean = False
    Private Sub onshapeConfig_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Call initSettings()
    End Sub
    ' parameters 
    Public Property AngleTol As Double
        Get
            Dim retVal As Double
            Dim dTmp As Double
            Dim dMultiplier As Double
            ' the defined angle tolerance
            Dim cbi As ComboBoxItem = CType(Me.comboAngleTol.SelectedItem, ComboBoxItem)
            ' Option Compare Text makes this comparison case-insensitive; with a "rad" tag, 0.5
            ' becomes 0.5 × 180/π ≈ 28.65 degrees, while any other tag is taken as degrees
            ' already.
            If cbi.Tag.ToString() = "rad" Then
                dMultiplier = 180.0 / Math.PI
            Else : dMultiplier = 1.0
            End If
            If Double.TryParse(Me.txtAngleTol.Text, dTmp) Then
                retVal = dTmp * dMultiplier
            Else
                ' Unparsable text falls back to 20 degrees without applying the multiplier.
                retVal = 20
            End If
            Return retVal
        End Get
        Set(value As Double)
            ' Writes the number as given without touching the unit combo, so the getter
            ' reinterprets it in whatever unit is currently selected.
            txtAngleTol.Text = value.ToString
        End Set
    End Property
    Public Property ChordTol As Double
        Get
            Dim retVal As Double
            Dim dTmp As Double
            Dim strUnit As String
            Dim dMultiplier As Double
            ' the defined chord tolerance
            Dim cbi As ComboBoxItem = CType(Me.comboChordTol.SelectedItem, ComboBoxItem)
            strUnit = cbi.Tag.ToString()
            ' Lengths are normalised to millimetres, e.g. 2 with a "cm" tag gives 20.
            dMultiplier = UnitConversion(strUnit)
            If Double.TryParse(Me.txtChordTol.Text, dTmp) Then
                retVal = dTmp * dMultiplier
            Else
                ' The fallback is already in millimetres and skips the multiplier.
                retVal = 0.01
            End If
            Return retVal
        End Get
        Set(value As Double)
            txtChordTol.Text = value.ToString
        End Set
    End Property
    Public Property MinFacetWidth As Double
        Get
            Dim retVal As Double
            Dim dTmp As Double
            Dim strUnit As String
            Dim dMultiplier As Double
            ' the defined minimum facet width
            Dim cbi As ComboBoxItem = CType(Me.comboMinWidth.SelectedItem, ComboBoxItem)
            strUnit = cbi.Tag.ToString()
            dMultiplier = UnitConversion(strUnit)
            If Double.TryParse(Me.txtMinWidth.Text, dTmp) Then
                retVal = dTmp * dMultiplier
            Else
                retVal = 0.001
            End If
            Return retVal
        End Get
        Set(value As Double)
            txtMinWidth.Text = value.ToString
        End Set
    End Property
    Public Property MaxFacetWidth As Double
        Get
            Dim retVal As Double
            Dim dTmp As Double
            Dim strUnit As String
            Dim dMultiplier As Double
            ' the defined maximum facet width
            Dim cbi As ComboBoxItem = CType(Me.comboMaxWidth.SelectedItem, ComboBoxItem)
            strUnit = cbi.Tag.ToString()
            dMultiplier = UnitConversion(strUnit)
            If Double.TryParse(Me.txtMaxWidth.Text, dTmp) Then
                retVal = dTmp * dMultiplier
            Else
                retVal = 0.01
            End If
            Return retVal
        End Get
        Set(value As Double)
            txtMaxWidth.Text = value.ToString
        End Set
    End Property
    Public ReadOnly Property isAccept As Boolean
        Get
            Return _isOK
        End Get
    End Property
    Private Sub btnOk_Click() Handles btnOk.Click
        _isOK = True
        Me.Close()
    End Sub
    Private Sub btnCancel_Click() Handles btnCancel.Click
        _isOK = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Shared by all four text boxes: an invalid box turns pink and disables OK at once, while a
    ''' valid one re-checks all four so OK stays off while any other box is still invalid.
    ''' </summary>
    Private Sub checkValueChanged(sender As Object, e As TextChangedEventArgs) Handles txtAngleTol.TextChanged, txtChordTol.TextChanged, _
        txtMaxWidth.TextChanged, txtMinWidth.TextChanged
        Dim tb As TextBox = TryCast(sender, TextBox)
        If Not tb Is Nothing Then
            Dim dTmp As Double
            ' check to see if the input is validate, if not, highlight the textbox with red
            ' The OK button will also be disabled
            If Not Double.TryParse(tb.Text, dTmp) Then
                tb.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Pink)
                btnOk.IsEnabled = False
            Else
                tb.Background = Nothing
                btnOk.IsEnabled = Double.TryParse(txtAngleTol.Text, dTmp) AndAlso Double.TryParse(txtChordTol.Text, dTmp) AndAlso _
                    Double.TryParse(txtMaxWidth.Text, dTmp) AndAlso Double.TryParse(txtMinWidth.Text, dTmp)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Gives the factor that turns a length in the named unit into millimetres, e.g. "ft" gives
    ''' 304.8; matching ignores case.
    ''' </summary>
    Private Function UnitConversion(UnitName As String) As Double
        Select Case UnitName.ToLower
            Case "m"
                Return 1000
            Case "mm"
                Return 1
            Case "cm"
                Return 10
            Case "in"
                Return 25.4
            Case "ft"
                Return 304.8
            Case "yd"
                Return 914.4
        End Select
    End Function
    Private Sub initSettings()
        Try
            ' Any failure reading the setting is swallowed, leaving the checkbox in its initial
            ' state.
            Me.chkUploadZIP.IsChecked = My.Settings.onshape_upload_as_zip
        Catch ex As Exception

        End Try
    End Sub

    Private Sub chkUploadZIP_Click(sender As Object, e As RoutedEventArgs) Handles chkUploadZIP.Click
        ' Saved on each click, so the choice persists even if the dialog is cancelled.
        My.Settings.onshape_upload_as_zip = chkUploadZIP.IsChecked.Value
        My.Settings.Save()
    End Sub
End Class

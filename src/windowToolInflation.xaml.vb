' Shows a WPF dialog where the user picks one inflation setting: a constant (a typed value, or a
' factor of the smallest edge or of the closest proximity), a local factor (shortest edge or
' surface area), or a global vector (uniform, or a point and normal). The three mode buttons and
' their sub-options are kept in step by hand in each click handler, which also enables only the
' text box that feeds the chosen option. While a box's text can't be used, its background turns
' LightCoral. On Apply or OK, CollectData packs the checked option into Selection as a tag string
' plus a Vector3D, and UserApply is raised. The host passes a LanguageData to the constructor and
' then feeds SetMinEdge, SetMinDist and SetUnits, whose label texts go through that object.
Option Explicit On
Option Infer Off
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports System.Windows

Public Class windowToolInflation

    ''' <summary>
    ''' Result of the latest Apply or OK. It is Nothing when CollectData rejected the active field,
    ''' so UserApply handlers must check it before reading the tag or vector.
    ''' </summary>
    Public Selection As Tuple(Of String, Vector3D)
    Private _selection As Tuple(Of String, Vector3D)
    ''' <summary>
    ''' Raised by both Apply and OK, each time after Selection has been refreshed. With OK, the
    ''' window closes right after the handlers return.
    ''' </summary>
    Public Event UserApply()
    Private _minEdgeLen As Double
    ''' <summary>
    ''' A value of -1 or below marks the proximity as unavailable. The click handlers then keep
    ''' Closest Proximity disabled or switch away from it.
    ''' </summary>
    Private _minEdgeDist As Double
    ''' <summary>
    ''' Assigned in the constructor. SetMinEdge, SetMinDist and the F1 error box call Translate on
    ''' it, so they depend on a language object having been passed in.
    ''' </summary>
    Private _lang As LanguageData

    ''' <summary>
    ''' Shows the unit text beside the inputs; the getter hands back whatever the label currently
    ''' holds, as text.
    ''' </summary>
    Public Property SetUnits As String
        Get
            Return lblUnits.Content.ToString
        End Get
        Set(ByVal value As String)
            lblUnits.Content = value
        End Set
    End Property

    Public Property SetMinEdge As Double
        Get
            Return _minEdgeLen
        End Get
        Set(ByVal value As Double)
            _minEdgeLen = value
            ' The value is shown in scientific form. For example, 0.0125 formats as 1.250e-2,
            ' giving a label such as "Smallest Edge (1.250e-2) X Factor" after translation.
            radSmallestValue.Content = _lang.Translate("Smallest Edge", " (") & Format(value, "0.000e0") & ") X " & _lang.Translate("Factor")
        End Set
    End Property

    Public Property SetMinDist As Double
        Get
            Return _minEdgeDist
        End Get
        Set(ByVal value As Double)
            _minEdgeDist = value
            radSmallestDist.Content = _lang.Translate("Closest Proximity", " (") & Format(value, "0.000e0") & ") X " & _lang.Translate("Factor")
            ' Callers set this after Show and on each body change, so a checked Closest Proximity
            ' falls back to Value here once the distance is -1 or below.
            If _minEdgeDist <= -1 AndAlso radSmallestDist.IsChecked = True Then Call radConstant_Click(Me, Nothing)
        End Set
    End Property

    Public ReadOnly Property PreventCross As Boolean
        Get
            ' Read straight from the check box whenever it is queried. It is not captured in
            ' Selection, so a caller reads it while handling UserApply.
            Return chkPreventCrossing.IsChecked.Value
        End Get
    End Property

    Public WriteOnly Property SelectionUpdate As Integer
        Set(ByVal value As Integer)
        End Set
    End Property

    Public WriteOnly Property HeaderUpdate As String
        Set(ByVal value As String)
            Title = value
        End Set
    End Property

    ''' <summary>
    ''' The language object must not be Nothing for the setters to work, since they translate their
    ''' label text through it.
    ''' </summary>
    Sub New(ByRef LanguageObject As LanguageData)

        ' This call is required by the designer.
        InitializeComponent()

        ' No setter can have run yet, so _minEdgeDist still holds the Double default of 0. The
        ' first branch therefore runs and the dialog opens on Closest Proximity; a later
        ' SetMinDist of -1 or below moves it to Value.
        If _minEdgeDist > -1 Then
            Call radSmallestDist_Click(Me, Nothing)
        Else
            Call radLocal_Click(Me, Nothing)
        End If

        ' Both default factors are written with the current culture's decimal separator. This
        ' matches Double.TryParse in the validators and in CollectData, which also read with the
        ' current culture.
        txtSmallest.Text = 0.45.ToString
        txtClosest.Text = 0.45.ToString
        ' Assigned after the click handlers above, which is possible because none of them uses
        ' _lang.
        _lang = LanguageObject

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click

        ' Selection is set before the event so that handlers see the new choice. The window then
        ' closes even if Selection came back as Nothing.
        Selection = CollectData()
        RaiseEvent UserApply()
        Me.Close()

    End Sub

    ''' <summary>
    ''' Same as OK but leaves the window open, so the user can apply several settings in a row.
    ''' </summary>
    Private Sub btnApply_Click(sender As Object, e As RoutedEventArgs) Handles btnApply.Click

        Selection = CollectData()
        RaiseEvent UserApply()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    Private Sub txtConstant_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtConstant.TextChanged

        Dim val As Double

        ' OrElse means Parse only runs once TryParse has succeeded. For example, "abc" and "0"
        ' turn coral while "0.5" turns white. CollectData itself only checks that the text parses.
        If Double.TryParse(txtConstant.Text, val) = False OrElse Double.Parse(txtConstant.Text) = 0 Then
            txtConstant.Background = New SolidColorBrush(Colors.LightCoral)
        Else
            txtConstant.Background = New SolidColorBrush(Colors.White)
        End If

    End Sub

    Private Sub txtEdgeF_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtEdgeF.TextChanged

        Dim val As Double

        ' Same rule as the constant box: the text must parse and be non-zero to show white.
        If Double.TryParse(txtEdgeF.Text, val) = False OrElse Double.Parse(txtEdgeF.Text) = 0 Then
            txtEdgeF.Background = New SolidColorBrush(Colors.LightCoral)
        Else
            txtEdgeF.Background = New SolidColorBrush(Colors.White)
        End If

    End Sub

    Private Sub txtSmallest_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtSmallest.TextChanged

        Dim val As Double

        ' Same parse-and-non-zero rule, applied to the smallest-edge factor.
        If Double.TryParse(txtSmallest.Text, val) = False OrElse Double.Parse(txtSmallest.Text) = 0 Then
            txtSmallest.Background = New SolidColorBrush(Colors.LightCoral)
        Else
            txtSmallest.Background = New SolidColorBrush(Colors.White)
        End If

    End Sub

    Private Sub txtClosest_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtClosest.TextChanged

        Dim val As Double

        ' Same parse-and-non-zero rule, applied to the closest-proximity factor.
        If Double.TryParse(txtClosest.Text, val) = False OrElse Double.Parse(txtClosest.Text) = 0 Then
            txtClosest.Background = New SolidColorBrush(Colors.LightCoral)
        Else
            txtClosest.Background = New SolidColorBrush(Colors.White)
        End If

    End Sub

    Private Sub txtSurfF_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtSurfF.TextChanged

        Dim val As Double

        ' Same parse-and-non-zero rule, applied to the surface-area factor.
        If Double.TryParse(txtSurfF.Text, val) = False OrElse Double.Parse(txtSurfF.Text) = 0 Then
            txtSurfF.Background = New SolidColorBrush(Colors.LightCoral)
        Else
            txtSurfF.Background = New SolidColorBrush(Colors.White)
        End If

    End Sub

    Private Sub txtVector_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtVector.TextChanged

        Try
            ' Semicolons become commas, so "1;0;0" is checked like "1,0,0". The parsed vector is
            ' discarded here; only whether parsing throws matters.
            Vector3D.Parse(txtVector.Text.Replace(";", ","))
            txtVector.Background = New SolidColorBrush(Colors.White)
        Catch ex As Exception
            txtVector.Background = New SolidColorBrush(Colors.LightCoral)
        End Try

    End Sub

    Private Sub txtToPlane_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtToPlane.TextChanged

        Try
            ' Parentheses act as separators and empty pieces are dropped. For example,
            ' "(0;0;0)(0;0;1)" yields "0;0;0" and "0;0;1".
            Dim planeData As String() = txtToPlane.Text.Split(New Char() {"("c, ")"c}, StringSplitOptions.RemoveEmptyEntries)

            ' There must be exactly two pieces, the point first and the normal second; anything
            ' else is marked invalid without trying to parse.
            If planeData.Length <> 2 Then

                txtToPlane.Background = New SolidColorBrush(Colors.LightCoral)
                Exit Sub

            End If

            ' The point is parsed only to prove it is well formed.
            Vector3D.Parse(planeData(0).Replace(";", ","))
            Dim normal As Vector3D = Vector3D.Parse(planeData(1).Replace(";", ","))

            ' A zero normal gives no direction, so it is rejected even though it parses.
            If normal.X = 0 AndAlso normal.Y = 0 AndAlso normal.Z = 0 Then
                txtToPlane.Background = New SolidColorBrush(Colors.LightCoral)
                Exit Sub
            End If

            txtToPlane.Background = New SolidColorBrush(Colors.White)
        Catch ex As Exception
            txtToPlane.Background = New SolidColorBrush(Colors.LightCoral)
        End Try

    End Sub

    ''' <summary>
    ''' Each sub-option sits in its own GroupName, apart from the Mode group, so WPF does not keep a
    ''' parent and its children in step. Every click handler therefore sets all three Mode buttons,
    ''' all sub-options and all text boxes itself. Choosing Constant falls back to Closest Proximity
    ''' with only txtClosest editable, or to Value when SetMinDist is -1 or below.
    ''' </summary>
    Private Sub radConstant_Click(sender As Object, e As RoutedEventArgs) Handles radConstant.Click

        ' With no proximity available, the Value handler is used instead, receiving the same
        ' sender and event args.
        If _minEdgeDist <= -1 Then
            Call radValue_Click(sender, e)
            Exit Sub
        End If

        radConstant.IsChecked = True
        radLocal.IsChecked = False
        radVector.IsChecked = False

        radValue.IsChecked = False
        radValue.IsEnabled = True
        radSmallestValue.IsChecked = False
        radSmallestValue.IsEnabled = True
        radSmallestDist.IsChecked = True
        radSmallestDist.IsEnabled = True
        radShortestEdge.IsChecked = False
        radShortestEdge.IsEnabled = False
        radSurfaceArea.IsChecked = False
        radSurfaceArea.IsEnabled = False
        radUniformVector.IsChecked = False
        radUniformVector.IsEnabled = False
        radVectorToPlane.IsChecked = False
        radVectorToPlane.IsEnabled = False
        txtConstant.IsEnabled = False
        txtSmallest.IsEnabled = False
        txtClosest.IsEnabled = True
        txtEdgeF.IsEnabled = False
        txtSurfF.IsEnabled = False
        txtVector.IsEnabled = False
        txtToPlane.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Local mode starts on Shortest Edge with txtEdgeF editable. Surface Area stays enabled as the
    ''' other local choice, and all constant and vector options are disabled.
    ''' </summary>
    Private Sub radLocal_Click(sender As Object, e As RoutedEventArgs) Handles radLocal.Click

        radConstant.IsChecked = False
        radLocal.IsChecked = True
        radVector.IsChecked = False

        radValue.IsChecked = False
        radValue.IsEnabled = False
        radSmallestValue.IsChecked = False
        radSmallestValue.IsEnabled = False
        radSmallestDist.IsChecked = False
        radSmallestDist.IsEnabled = False
        radShortestEdge.IsChecked = True
        radShortestEdge.IsEnabled = True
        radSurfaceArea.IsChecked = False
        radSurfaceArea.IsEnabled = True
        radUniformVector.IsChecked = False
        radUniformVector.IsEnabled = False
        radVectorToPlane.IsChecked = False
        radVectorToPlane.IsEnabled = False
        txtConstant.IsEnabled = False
        txtSmallest.IsEnabled = False
        txtClosest.IsEnabled = False
        txtEdgeF.IsEnabled = True
        txtSurfF.IsEnabled = False
        txtVector.IsEnabled = False
        txtToPlane.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Vector mode starts on Uniform Vector with txtVector editable. To Plane stays enabled as the
    ''' alternative.
    ''' </summary>
    Private Sub radVector_Click(sender As Object, e As RoutedEventArgs) Handles radVector.Click

        radConstant.IsChecked = False
        radLocal.IsChecked = False
        radVector.IsChecked = True

        radValue.IsChecked = False
        radValue.IsEnabled = False
        radSmallestValue.IsChecked = False
        radSmallestValue.IsEnabled = False
        radSmallestDist.IsChecked = False
        radSmallestDist.IsEnabled = False
        radShortestEdge.IsChecked = False
        radShortestEdge.IsEnabled = False
        radSurfaceArea.IsChecked = False
        radSurfaceArea.IsEnabled = False
        radUniformVector.IsChecked = True
        radUniformVector.IsEnabled = True
        radVectorToPlane.IsChecked = False
        radVectorToPlane.IsEnabled = True
        txtConstant.IsEnabled = False
        txtSmallest.IsEnabled = False
        txtClosest.IsEnabled = False
        txtEdgeF.IsEnabled = False
        txtSurfF.IsEnabled = False
        txtVector.IsEnabled = True
        txtToPlane.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Choosing this sub-option also forces the Constant mode button on, because the sub-options do
    ''' not share a group with the mode buttons.
    ''' </summary>
    Private Sub radValue_Click(sender As Object, e As RoutedEventArgs) Handles radValue.Click

        radConstant.IsChecked = True
        radLocal.IsChecked = False
        radVector.IsChecked = False

        radValue.IsChecked = True
        radValue.IsEnabled = True
        radSmallestValue.IsChecked = False
        radSmallestValue.IsEnabled = True

        ' Closest Proximity remains selectable only while a proximity value above -1 is known. For
        ' example, after SetMinDist(-1) it is disabled here.
        If _minEdgeDist > -1 Then

            radSmallestDist.IsChecked = False
            radSmallestDist.IsEnabled = True

        Else

            radSmallestDist.IsChecked = False
            radSmallestDist.IsEnabled = False

        End If

        radShortestEdge.IsChecked = False
        radShortestEdge.IsEnabled = False
        radSurfaceArea.IsChecked = False
        radSurfaceArea.IsEnabled = False
        radUniformVector.IsChecked = False
        radUniformVector.IsEnabled = False
        radVectorToPlane.IsChecked = False
        radVectorToPlane.IsEnabled = False
        txtConstant.IsEnabled = True
        txtSmallest.IsEnabled = False
        txtClosest.IsEnabled = False
        txtEdgeF.IsEnabled = False
        txtSurfF.IsEnabled = False
        txtVector.IsEnabled = False
        txtToPlane.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Selects the smallest-edge factor under Constant mode, making only txtSmallest editable. The
    ''' same proximity check as in radValue_Click decides whether Closest Proximity stays enabled.
    ''' </summary>
    Private Sub radSmallestValue_Click(sender As Object, e As RoutedEventArgs) Handles radSmallestValue.Click

        radConstant.IsChecked = True
        radLocal.IsChecked = False
        radVector.IsChecked = False

        radValue.IsChecked = False
        radValue.IsEnabled = True
        radSmallestValue.IsChecked = True
        radSmallestValue.IsEnabled = True

        If _minEdgeDist > -1 Then

            radSmallestDist.IsChecked = False
            radSmallestDist.IsEnabled = True

        Else

            radSmallestDist.IsChecked = False
            radSmallestDist.IsEnabled = False

        End If

        radShortestEdge.IsChecked = False
        radShortestEdge.IsEnabled = False
        radSurfaceArea.IsChecked = False
        radSurfaceArea.IsEnabled = False
        radUniformVector.IsChecked = False
        radUniformVector.IsEnabled = False
        radVectorToPlane.IsChecked = False
        radVectorToPlane.IsEnabled = False
        txtConstant.IsEnabled = False
        txtSmallest.IsEnabled = True
        txtClosest.IsEnabled = False
        txtEdgeF.IsEnabled = False
        txtSurfF.IsEnabled = False
        txtVector.IsEnabled = False
        txtToPlane.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Selects Shortest Edge and puts Local mode on, leaving the same controls enabled as
    ''' radLocal_Click does.
    ''' </summary>
    Private Sub radShortestEdge_Click(sender As Object, e As RoutedEventArgs) Handles radShortestEdge.Click

        radConstant.IsChecked = False
        radLocal.IsChecked = True
        radVector.IsChecked = False

        radValue.IsChecked = False
        radValue.IsEnabled = False
        radSmallestValue.IsChecked = False
        radSmallestValue.IsEnabled = False
        radSmallestDist.IsChecked = False
        radSmallestDist.IsEnabled = False
        radShortestEdge.IsChecked = True
        radShortestEdge.IsEnabled = True
        radSurfaceArea.IsChecked = False
        radSurfaceArea.IsEnabled = True
        radUniformVector.IsChecked = False
        radUniformVector.IsEnabled = False
        radVectorToPlane.IsChecked = False
        radVectorToPlane.IsEnabled = False
        txtConstant.IsEnabled = False
        txtSmallest.IsEnabled = False
        txtClosest.IsEnabled = False
        txtEdgeF.IsEnabled = True
        txtSurfF.IsEnabled = False
        txtVector.IsEnabled = False
        txtToPlane.IsEnabled = False

    End Sub

    ''' <summary>
    ''' This handler also runs from the constructor, where it sets the dialog's starting state.
    ''' </summary>
    Private Sub radSmallestDist_Click(sender As Object, e As RoutedEventArgs) Handles radSmallestDist.Click

        radConstant.IsChecked = True
        radLocal.IsChecked = False
        radVector.IsChecked = False

        radValue.IsChecked = False
        radValue.IsEnabled = True
        radSmallestValue.IsChecked = False
        radSmallestValue.IsEnabled = True
        radSmallestDist.IsChecked = True
        radSmallestDist.IsEnabled = True
        radShortestEdge.IsChecked = False
        radShortestEdge.IsEnabled = False
        radSurfaceArea.IsChecked = False
        radSurfaceArea.IsEnabled = False
        radUniformVector.IsChecked = False
        radUniformVector.IsEnabled = False
        radVectorToPlane.IsChecked = False
        radVectorToPlane.IsEnabled = False
        txtConstant.IsEnabled = False
        txtSmallest.IsEnabled = False
        txtClosest.IsEnabled = True
        txtEdgeF.IsEnabled = False
        txtSurfF.IsEnabled = False
        txtVector.IsEnabled = False
        txtToPlane.IsEnabled = False


    End Sub

    ''' <summary>
    ''' Selects Surface Area under Local mode; txtSurfF becomes the only editable box, and Shortest
    ''' Edge stays enabled so the user can switch back.
    ''' </summary>
    Private Sub radSurfaceArea_Click(sender As Object, e As RoutedEventArgs) Handles radSurfaceArea.Click

        radConstant.IsChecked = False
        radLocal.IsChecked = True
        radVector.IsChecked = False

        radValue.IsChecked = False
        radValue.IsEnabled = False
        radSmallestValue.IsChecked = False
        radSmallestValue.IsEnabled = False
        radSmallestDist.IsChecked = False
        radSmallestDist.IsEnabled = False
        radShortestEdge.IsChecked = False
        radShortestEdge.IsEnabled = True
        radSurfaceArea.IsChecked = True
        radSurfaceArea.IsEnabled = True
        radUniformVector.IsChecked = False
        radUniformVector.IsEnabled = False
        radVectorToPlane.IsChecked = False
        radVectorToPlane.IsEnabled = False
        txtConstant.IsEnabled = False
        txtSmallest.IsEnabled = False
        txtClosest.IsEnabled = False
        txtEdgeF.IsEnabled = False
        txtSurfF.IsEnabled = True
        txtVector.IsEnabled = False
        txtToPlane.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Selects To Plane under Vector mode; only txtToPlane is editable, and Uniform Vector stays
    ''' enabled.
    ''' </summary>
    Private Sub radVectorToPlane_Click(sender As Object, e As RoutedEventArgs) Handles radVectorToPlane.Click

        radConstant.IsChecked = False
        radLocal.IsChecked = False
        radVector.IsChecked = True

        radValue.IsChecked = False
        radValue.IsEnabled = False
        radSmallestValue.IsChecked = False
        radSmallestValue.IsEnabled = False
        radSmallestDist.IsChecked = False
        radSmallestDist.IsEnabled = False
        radShortestEdge.IsChecked = False
        radShortestEdge.IsEnabled = False
        radSurfaceArea.IsChecked = False
        radSurfaceArea.IsEnabled = False
        radUniformVector.IsChecked = False
        radUniformVector.IsEnabled = True
        radVectorToPlane.IsChecked = True
        radVectorToPlane.IsEnabled = True
        txtConstant.IsEnabled = False
        txtSmallest.IsEnabled = False
        txtClosest.IsEnabled = False
        txtEdgeF.IsEnabled = False
        txtSurfF.IsEnabled = False
        txtVector.IsEnabled = False
        txtToPlane.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Selects Uniform Vector under Vector mode and leaves the same controls enabled as
    ''' radVector_Click does.
    ''' </summary>
    Private Sub radUniformVector_Click(sender As Object, e As RoutedEventArgs) Handles radUniformVector.Click

        radConstant.IsChecked = False
        radLocal.IsChecked = False
        radVector.IsChecked = True

        radValue.IsChecked = False
        radValue.IsEnabled = False
        radSmallestValue.IsChecked = False
        radSmallestValue.IsEnabled = False
        radSmallestDist.IsChecked = False
        radSmallestDist.IsEnabled = False
        radShortestEdge.IsChecked = False
        radShortestEdge.IsEnabled = False
        radSurfaceArea.IsChecked = False
        radSurfaceArea.IsEnabled = False
        radUniformVector.IsChecked = True
        radUniformVector.IsEnabled = True
        radVectorToPlane.IsChecked = False
        radVectorToPlane.IsEnabled = True
        txtConstant.IsEnabled = False
        txtSmallest.IsEnabled = False
        txtClosest.IsEnabled = False
        txtEdgeF.IsEnabled = False
        txtSurfF.IsEnabled = False
        txtVector.IsEnabled = True
        txtToPlane.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Walks the mode buttons, then the checked sub-option, and parses only the text box that feeds
    ''' it. The result is a tag string and a Vector3D. If that text fails to parse, the box is
    ''' coloured LightPink and Nothing is returned.
    ''' </summary>
    Private Function CollectData() As Tuple(Of String, Vector3D)

        Dim selString As String = ""
        Dim selValue As Vector3D = New Vector3D()

        ' IsChecked is a nullable Boolean, and an unset value counts as False in these tests.
        If radConstant.IsChecked Then

            If radValue.IsChecked Then

                selString = "const_value"
                Dim dblConst As Double

                If Double.TryParse(txtConstant.Text, dblConst) Then
                    ' The scalar is copied into all three components so that every option fits the
                    ' same tuple shape. For example, 2.5 becomes (2.5, 2.5, 2.5).
                    selValue = New Vector3D(dblConst, dblConst, dblConst)
                Else

                    ' Returning here leaves selString unused, so the caller receives Nothing
                    ' rather than a partial result.
                    txtConstant.Background = New SolidColorBrush(Colors.LightPink)
                    Return Nothing

                End If

            ElseIf radSmallestValue.IsChecked Then

                selString = "const_factor"
                Dim dblConst As Double

                If Double.TryParse(txtSmallest.Text, dblConst) Then
                    ' Holds the factor itself; the smallest edge length is not multiplied in here.
                    selValue = New Vector3D(dblConst, dblConst, dblConst)
                Else

                    txtSmallest.Background = New SolidColorBrush(Colors.LightPink)
                    Return Nothing

                End If


            ElseIf radSmallestDist.IsChecked Then

                selString = "const_closefactor"
                Dim dblConst As Double

                If Double.TryParse(txtClosest.Text, dblConst) Then
                    ' Holds the proximity factor only, with the same three-way copy as the other
                    ' constants.
                    selValue = New Vector3D(dblConst, dblConst, dblConst)
                Else

                    txtClosest.Background = New SolidColorBrush(Colors.LightPink)
                    Return Nothing

                End If

            End If

        ElseIf radLocal.IsChecked Then

            If radShortestEdge.IsChecked Then

                selString = "local_edge"
                Dim dblConst As Double

                If Double.TryParse(txtEdgeF.Text, dblConst) Then
                    ' The edge factor is stored three times, like the constant options.
                    selValue = New Vector3D(dblConst, dblConst, dblConst)
                Else

                    txtEdgeF.Background = New SolidColorBrush(Colors.LightPink)
                    Return Nothing

                End If

            ElseIf radSurfaceArea.IsChecked Then

                selString = "local_surface"
                Dim dblConst As Double

                If Double.TryParse(txtSurfF.Text, dblConst) Then
                    ' The surface factor is stored three times, like the constant options.
                    selValue = New Vector3D(dblConst, dblConst, dblConst)
                Else

                    txtSurfF.Background = New SolidColorBrush(Colors.LightPink)
                    Return Nothing

                End If

            End If

        ElseIf radVector.IsChecked Then

            ' The tag is set before the sub-option is checked. If neither vector sub-option is
            ' checked, the result is "global_vector" with a zero vector.
            selString = "global_vector"

            If radUniformVector.IsChecked Then

                Try

                    ' The vector is used as typed, with semicolons accepted as separators.
                    selValue = Vector3D.Parse(txtVector.Text.Replace(";", ","))

                Catch ex As Exception

                    txtVector.Background = New SolidColorBrush(Colors.LightPink)
                    Return Nothing

                End Try

            ElseIf radVectorToPlane.IsChecked Then

                Try

                    ' Here semicolons are replaced before splitting. For example, "(1;2;3)(0;0;1)"
                    ' gives "1,2,3" and "0,0,1".
                    Dim planeData As String() = txtToPlane.Text.Replace(";", ",").Split(New Char() {"("c, ")"c}, StringSplitOptions.RemoveEmptyEntries)
                    ' The plane point is folded into the tag after a semicolon, in the point's
                    ' ToString text. Its normal goes into the vector.
                    selString = "global_vector;" & Vector3D.Parse(planeData(0)).ToString
                    ' If the input has only one part, indexing the second part throws, and the
                    ' Catch below marks the box.
                    selValue = Vector3D.Parse(planeData(1))

                Catch ex As Exception

                    txtToPlane.Background = New SolidColorBrush(Colors.LightPink)
                    Return Nothing

                End Try

            End If

        End If

        ' If no mode button is checked, the tuple carries an empty tag and a zero vector.
        Return New Tuple(Of String, Vector3D)(selString, selValue)

    End Function

    ''' <summary>
    ''' Does nothing until a language object exists. Each listed control, plus the window itself, is
    ''' handed to LanguageEquivalent to translate its text.
    ''' </summary>
    Private Sub UpdateLanguage()

        If Not _lang Is Nothing Then

            Dim LangEquiv As New LanguageEquivalent(_lang)

            LangEquiv.Equivalent(radConstant)
            LangEquiv.Equivalent(radLocal)
            LangEquiv.Equivalent(radShortestEdge)
            LangEquiv.Equivalent(radSmallestDist)
            LangEquiv.Equivalent(radSmallestValue)
            LangEquiv.Equivalent(radSurfaceArea)
            LangEquiv.Equivalent(radUniformVector)
            LangEquiv.Equivalent(radValue)
            LangEquiv.Equivalent(radVector)
            LangEquiv.Equivalent(radVectorToPlane)

            LangEquiv.Equivalent(Me)
            LangEquiv.Equivalent(btnApply)
            LangEquiv.Equivalent(btnCancel)
            LangEquiv.Equivalent(btnOk)


        End If

    End Sub

    ''' <summary>
    ''' F1 opens the help page through the shell's default handler, so no browser is named in code.
    ''' </summary>
    Private Sub windowToolInflation_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown

        If e.Key = Input.Key.F1 Then

            Try

                Dim helpProcess As New Process
                Dim helpInfo As New ProcessStartInfo("http://www.help-site.example/instep/help/hlpinflatesurface.htm")
                helpInfo.UseShellExecute = True
                helpInfo.WindowStyle = ProcessWindowStyle.Normal
                helpProcess.StartInfo = helpInfo
                helpProcess.Start()

            Catch ex As Exception

                ' Any failure to start the shell is shown as a translated error box with the
                ' exception text.
                MsgBox(_lang.Translate("Operation Failed", ":") & ex.Message, MsgBoxStyle.Critical, _lang.Translate("Error"))

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Translation runs once the window is loaded, after the constructor has stored _lang.
    ''' </summary>
    Private Sub windowToolInflation_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        UpdateLanguage()

    End Sub

End Class

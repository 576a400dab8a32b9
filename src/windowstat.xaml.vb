Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class windowStat

  ' Public Data
  Public CancelRequest As Boolean

  ' Private Data
  Private _lang As LanguageData
  Private _CLOption As commandLine = Nothing

  ''' <summary>
  ''' Starting at minus the step makes the first console call print 1%, then 12%, 23%, because the
  ''' test below is strictly greater than.
  ''' </summary>
  Private _prevCLUpdate As Integer = -_CLUpdateStep
  Private _progressStatusValue As Integer = 0
  Const _CLUpdateStep As Integer = 10

  Public Sub New(ByRef LanguageObject As LanguageData, ByVal visibility As Boolean)

        ' Hide by default
    Me.Visibility = Windows.Visibility.Hidden

    ' This call is required by the designer.
    InitializeComponent()

    ' Apply visibility
    If visibility = False Then

            ' Hide the Window
      Me.Visibility = Windows.Visibility.Hidden

    Else

            ' Show the Window
      Me.Visibility = Windows.Visibility.Visible

    End If

        ' Set Language
    _lang = LanguageObject

  End Sub

  Public Property CommandLineInterface() As commandLine
    Get
      Return _CLOption
    End Get
    Set(value As commandLine)
      _CLOption = value
    End Set
  End Property

  Public Property WindowTitle() As String
    Get
      Return Me.Title
    End Get
    Set(ByVal value As String)
      Me.Title = value
    End Set
  End Property

  Public Property CancelButtonHeight() As Double
    Get
      ' ActualHeight stays 0 until the window has been laid out.
      Return Me.cancelButton.ActualHeight
    End Get
    Set(ByVal value As Double)
      Me.cancelButton.Height = value
    End Set
  End Property

  Public Property CancelButtonIsEnabled() As Boolean
    Get
      Return Me.cancelButton.IsEnabled
    End Get
    Set(ByVal value As Boolean)
      Me.cancelButton.IsEnabled = value
    End Set
  End Property

  Public Property ProgressIsIndeterminate() As Boolean
    Get
      Return Me.progressStatus.IsIndeterminate
    End Get
    Set(value As Boolean)
      progressStatus.IsIndeterminate = value
    End Set
  End Property

  ''' <summary>
  ''' The caller only learns of this through the c argument of the increment methods.
  ''' </summary>
  Private Sub cancelButton_Click(sender As Object, e As RoutedEventArgs) Handles cancelButton.Click
    Me.CancelRequest = True
    Me.cancelButton.IsEnabled = False
  End Sub

  ''' <summary>
  ''' Any cancel set before the window loads is discarded here.
  ''' </summary>
  Private Sub windowStat_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    ' Reset Cancel
    CancelRequest = False

    ' Apply Language
    UpdateLanguage()

  End Sub

  ''' <summary>
  ''' Without a command line this advances the bar by one and returns the cancel flag in c; in
  ''' console mode c is left untouched.
  ''' </summary>
  Public Sub IncrementValue(ByRef c As Boolean)

    If _CLOption Is Nothing Then

      ' Increment
      Me.progressStatus.Value += 1

      ' Create a Progress Bar Label
      Dim label As Label = New Label
      ' For example 5 gives "05%" and 42 gives "42%".
      label.Content = Format(Me.progressStatus.Value, "#00") + "%"

      ' Create the Visual Brush
      Dim lVB As VisualBrush = New VisualBrush
      lVB.Stretch = System.Windows.Media.Stretch.Uniform
      lVB.AlignmentX = AlignmentX.Center
      lVB.AlignmentY = AlignmentY.Center
      ' The label becomes the bar's foreground brush, so the percentage is painted inside the
      ' filled part.
      lVB.Visual = label

      ' Add to the progress bar.
      Me.progressStatus.Foreground = lVB

      ' Return cancel
      c = CancelRequest

    Else

      ' Increment local value.
      _progressStatusValue += 1

      ' Check if we've stepped by CLUpdateStep
      If _progressStatusValue > _prevCLUpdate + _CLUpdateStep Then
        _prevCLUpdate = _progressStatusValue
        _CLOption.WriteLine(_prevCLUpdate.ToString() + "%")
      End If

    End If

  End Sub

  ''' <summary>
  ''' There is no console branch here. The bar's Maximum is 100, so one call fills it.
  ''' </summary>
  Public Sub IncrementValueX100(ByRef c As Boolean)

    ' Increment
    Me.progressStatus.Value += 100

    ' Return cancel
    c = CancelRequest

  End Sub

  Public Sub IncrementValueX1000(ByRef c As Boolean)

    ' Increment
    Me.progressStatus.Value += 1000

    ' Return cancel
    c = CancelRequest

  End Sub

  ''' <summary>
  ''' Only reports cancel and leaves IsIndeterminate unchanged.
  ''' </summary>
  Public Sub ShowIndeterminate(ByRef c As Boolean)

    ' Return cancel
    c = CancelRequest

  End Sub

  ''' <summary>
  ''' The console counter is not reset, so console percentages carry on from where they were.
  ''' </summary>
  Public Sub ResetValue()

    ' Reset Progress
    Me.progressStatus.Value = 0

  End Sub

  ''' <summary>
  ''' Advances the bar by one step (the window only, never the console); the pierced-facet checks
  ''' invoke it on the dispatcher at Background priority between batches of work.
  ''' </summary>
  Public Sub BackgroundPierceFacet()
    Dim c As Boolean
    If _CLOption Is Nothing Then IncrementValue(c)
  End Sub

  ''' <summary>
  ''' True once the cancel button has been pressed.
  ''' </summary>
  Public ReadOnly Property Cancelled() As Boolean
    Get
      Return CancelRequest
    End Get
  End Property

  ''' <summary>
  ''' Same flag as Cancelled: the check loops stop when it is set.
  ''' </summary>
  Public ReadOnly Property abort() As Boolean
    Get
      Return CancelRequest
    End Get
  End Property

  Public Sub CloseWindow()
    Close()
  End Sub

  Private Sub UpdateLanguage()

    ' Without language data the XAML texts remain.
    If _lang IsNot Nothing Then

      ' Create Language Map.
      Dim LE As LanguageEquivalent = New LanguageEquivalent(_lang)

      ' Equate available objects.
      LE.Equivalent(Me.cancelButton)
      LE.Equivalent(Me.lblProcess)
      LE.Equivalent(Me)

    End If

  End Sub

End Class

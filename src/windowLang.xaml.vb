' A WPF window for choosing how the application's language is loaded, imported, exported or
' auto-translated, showing English as current and the UI culture as detected. Each of the four
' action buttons raises its own event and then closes the window, so the owner subscribes before
' showing it. Button captions and tooltips are saved at construction, replaced through
' LanguageEquivalent when SetLanguage is assigned or the window loads, restored by clicking the
' current label, and translated by clicking the detected label. Reset deletes the language file
' and sets RestartApplication for the caller to read.
Imports System.Windows.Application

Public Class windowLang

  Private _lang As LanguageData
  ''' <summary>
  ''' Indices 0–3 hold the four buttons' XAML captions and 4–7 their tooltips, in the same button
  ''' order that lblCurTxt_MouseDown uses to restore them.
  ''' </summary>
  Private _origTxt(7) As String
  Public UpdateLang As Boolean = False
  Public RestartApplication As Boolean = False

  Public Property CurrentLanguage() As String
    Get
      Return lblCurrent.Content.ToString
    End Get
    Set(value As String)
      lblCurrent.Content = value
    End Set
  End Property

  Public Property DetectedLanguage() As String
    Get
      Return lblDetected.Content.ToString
    End Get
    Set(value As String)
      lblDetected.Content = value
    End Set
  End Property

  Public Sub New(ByRef UserLanguage As System.Globalization.CultureInfo)
    MyBase.New()
    ' This call is required by the designer.
    InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.
    _origTxt(0) = btnExportLang.Content.ToString
    _origTxt(1) = btnImportTXT.Content.ToString
    _origTxt(2) = btnSelLang.Content.ToString
    _origTxt(3) = btnAuto.Content.ToString
    ' ToolTip.ToString throws if a button has no tooltip in XAML, so each of the four needs one.
    _origTxt(4) = btnExportLang.ToolTip.ToString
    _origTxt(5) = btnImportTXT.ToolTip.ToString
    _origTxt(6) = btnSelLang.ToolTip.ToString
    _origTxt(7) = btnAuto.ToolTip.ToString
  End Sub

  Public Property SetLanguage() As LanguageData
    Get
      Return _lang
    End Get
    Set(value As LanguageData)
      _lang = value
      ' Assigning applies the translation at once, and Loaded applies it again, so a value set
      ' before the window opens takes effect either way.
      UpdateLanguage()
    End Set
  End Property

  Private Sub UpdateLanguage()
    ' With no language data, the XAML texts stay unchanged.
    If _lang IsNot Nothing Then
      Dim updateText As New LanguageEquivalent(_lang)
      updateText.Equivalent(btnExportLang)
      updateText.Equivalent(btnImportTXT)
      updateText.Equivalent(btnSelLang)
      updateText.Equivalent(btnAuto)
      updateText.Equivalent(Me)
    End If
  End Sub

  Public Sub AutoUpdateLanuage()
    ' The handler ignores its arguments, so passing Nothing for the mouse event args works.
    lblDetTxt_MouseDown(Me, Nothing)
  End Sub

  ' Event raised to load the XML language with btnSelLang
  Public Event LoadLanguageXML()
  ' Event raised to import the TXT language with btnImportTXT
  Public Event ImportLanguageTXT()
  ' Event raised to export the TXT language with btnExportLang
  Public Event ExportLanguageTXT()
  ' Event raised to translate the language automatically with btnAuto
  Public Event AutoTranslate()

  ' Private function to raise Load Language XML event
  Private Sub SelectLangXML() Handles btnSelLang.Click
    ' Raise the LoadLanguageXML event
    RaiseEvent LoadLanguageXML()
    ' RaiseEvent runs the subscribed handlers before returning, so they finish before the window
    ' closes.
    Me.Close()
  End Sub

  ' Private function to raise Export Language TXT event
  Private Sub ExportLang() Handles btnExportLang.Click
    ' Raise the ExportLanguageTXT event
    RaiseEvent ExportLanguageTXT()
    Me.Close()
  End Sub

  ' Private function to raise Import Language TXT event
  Private Sub ImportLangTXT() Handles btnImportTXT.Click
    ' Raise the ImportLanguageTXT event
    RaiseEvent ImportLanguageTXT()
    Me.Close()
  End Sub

  ' Private function to raise AutoTranslate event
  Private Sub AutoTranslateLang() Handles btnAuto.Click
    ' Raise the AutoTranslate event
    RaiseEvent AutoTranslate()
    Me.Close()
  End Sub

  Private Sub ResetLanguage() Handles btnReset.Click
    Try
      ' FileLocation is read before the prompt, so a Nothing _lang goes straight to the Catch
      ' without asking.
      Dim delLanguage As String = _lang.FileLocation
      If MsgBox("Delete userLanguage.xml in " + AppInfo.AppPath + "?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
      ' With AllDialogs the user can cancel in the shell dialog, which throws into the Catch and
      ' leaves RestartApplication False.
      My.Computer.FileSystem.DeleteFile(delLanguage, Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
      MsgBox(AppLang.Trans("Please restart the application"), MsgBoxStyle.Critical)
      RestartApplication = True
      Me.Close()
    Catch ex As Exception
      MsgBox(ex.Message)
    End Try
  End Sub

  Private Sub windowLang_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    UpdateLanguage()
    ' Only the first space-separated word of NativeName is shown, with its first letter
    ' capitalized; "français (France)" becomes "Français".
    Dim nativeName As String() = System.Globalization.CultureInfo.CurrentUICulture.NativeName.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    lblCurTxt.Content = "English"
    lblCurTxt.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Blue)
    lblDetTxt.Content = Mid(nativeName(0), 1, 1).ToUpper + Mid(nativeName(0), 2)
    lblDetTxt.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Blue)

  End Sub

  Private Sub lblCurTxt_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblCurTxt.MouseDown
    btnExportLang.Content = _origTxt(0)
    btnImportTXT.Content = _origTxt(1)
    btnSelLang.Content = _origTxt(2)
    btnAuto.Content = _origTxt(3)
    btnExportLang.ToolTip = _origTxt(4)
    btnImportTXT.ToolTip = _origTxt(5)
    btnSelLang.ToolTip = _origTxt(6)
    btnAuto.ToolTip = _origTxt(7)
  End Sub

  Private Sub lblDetTxt_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblDetTxt.MouseDown
    Dim langPair As String = "en|"
    ' The pair always translates from English into the culture's first tag, e.g. "de-DE" gives
    ' "en|de".
    Dim cultID As String() = System.Globalization.CultureInfo.CurrentUICulture.Name.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)

    langPair += cultID(0)
    ' Update waitcursor
    Me.Cursor = System.Windows.Input.Cursors.Wait
    ' Translation starts from the buttons' current texts, not from _origTxt.
    Dim updateText As New LanguageEquivalent(_lang)
    btnExportLang.Content = updateText.TranslateText(btnExportLang.Content.ToString, langPair)
    btnImportTXT.Content = updateText.TranslateText(btnImportTXT.Content.ToString, langPair)
    btnSelLang.Content = updateText.TranslateText(btnSelLang.Content.ToString, langPair)
    btnAuto.Content = updateText.TranslateText(btnAuto.Content.ToString, langPair)
    btnExportLang.ToolTip = updateText.TranslateText(btnExportLang.ToolTip.ToString, langPair)
    btnImportTXT.ToolTip = updateText.TranslateText(btnImportTXT.ToolTip.ToString, langPair)
    btnSelLang.ToolTip = updateText.TranslateText(btnSelLang.ToolTip.ToString, langPair)
    btnAuto.ToolTip = updateText.TranslateText(btnAuto.ToolTip.ToString, langPair)
    ' Setting Nothing returns the window to the cursor it inherits.
    Me.Cursor = Nothing
  End Sub

End Class

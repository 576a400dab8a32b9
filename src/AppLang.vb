' Translates English UI phrases through one shared language data instance, which either
' constructor replaces for every caller. Trans returns the translation when TryTranslate finds
' one, and the English phrase unchanged when none is loaded or found; the overloads add fixed text
' around the result.
Imports System.Threading.Thread
Imports System.Windows

Public Class AppLang

    Private Shared Language As moduleLANG.LanguageData
    Public Sub New(ByVal UserLanguageData As moduleLANG.LanguageData)
        Language = UserLanguageData
    End Sub
    Public Sub New(ByVal FileName As String)
        Language = New moduleLANG.LanguageData(AppInfo.AppPath & FileName)
    End Sub
    Public Shared ReadOnly Property UserLanguage As String
        Get
            ' Unlike Trans, this has no Nothing check, so one of the constructors must have run
            ' first.
            Return Language.UserLanguage
        End Get
    End Property
    Public Shared Function Trans(ByVal EnglishPhrase As String) As String
        Dim tStr As String = ""
        If Language Is Nothing Then Return EnglishPhrase
        If Language.TryTranslate(EnglishPhrase, tStr) Then Return tStr Else Return EnglishPhrase
    End Function
    Public Shared Function Trans(ByVal EnglishPhrase As String, ByVal CharactersAddedToEnd As String) As String
        Return Trans(EnglishPhrase) & CharactersAddedToEnd
    End Function
    Public Shared Function Trans(ByVal EnglishPhrase As String, ByVal CharactersAddedToBeginning As String, ByVal CharactersAddedToEnd As String) As String
        Return CharactersAddedToBeginning & Trans(EnglishPhrase) & CharactersAddedToEnd
    End Function


End Class

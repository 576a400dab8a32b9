Imports System.Reflection

''' <summary>
''' The start-up and settings layer: app.ini through ExternalFileIO, settings.ini through AppCFG
''' and the language file through moduleLANG.LanguageData and AppLang.
''' </summary>
Public Class StartupTests

    ''' <summary>
    ''' A new directory is made for each call, so repeated calls with the same file name still give
    ''' distinct, not-yet-existing paths. The directories are left behind.
    ''' </summary>
    Private Shared Function TempFile(name As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "instep-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return Path.Combine(dir, name)
    End Function

    <Fact>
    Public Sub AppIni_ValueWrittenIsReadBack_MissingKeyIsNotFound()
        Dim file As String = TempFile("app.ini")
        ' The file is written through one constructor form and, after Save, read back through a
        ' second instance.
        Dim ini As New ExternalFileIO(file, False, True)
        ini.SetValue("Run_ErrorCheck", True, "main")
        ini.SetValue("Command_Vals", "-h", "main")
        ini.Save()

        Dim back As New ExternalFileIO(file, True)
        Dim check As Boolean = False
        Dim vals As String = ""
        ' TryGet fills a Boolean for one key and a String for the other, converting to the type of
        ' the variable it is given.
        Assert.True(back.TryGet("Run_ErrorCheck", check))
        Assert.True(check)
        Assert.True(back.TryGet("Command_Vals", vals))
        Assert.Equal("-h", vals)
        Dim missing As String = "unchanged"
        ' A missing key returns False and leaves the variable passed in untouched.
        Assert.False(back.TryGet("Load_GUI", missing))
        Assert.Equal("unchanged", missing)
    End Sub

    ''' <summary>AppCFG keeps its data in shared fields: each case starts as a fresh program does.</summary>
    Private Shared Sub ResetAppCFG()
        ' The private shared fields are found by name, so renaming any of them makes GetField
        ' return Nothing and the SetValue call throw.
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
        GetType(AppCFG).GetField("CFG_Data", flags).SetValue(Nothing, New Dictionary(Of String, Dictionary(Of String, String)))
        GetType(AppCFG.Main).GetField("_defaults", flags).SetValue(Nothing, Nothing)
        GetType(AppCFG.Onshape).GetField("_defaults", flags).SetValue(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub SettingsIni_NewFileGetsDefaults_ExistingFileFallsBackForMissingKey()
        ' AppCFG state is shared, so the whole test holds a lock on its type to keep other code
        ' that locks it from running in between.
        SyncLock GetType(AppCFG)
            ResetAppCFG()
            Dim newFile As String = TempFile("settings.ini")
            ' Loading a path that does not exist creates the file and gives the default units mm
            ' and millimeter.
            AppCFG.Load(newFile)
            Assert.True(IO.File.Exists(newFile))
            Assert.Equal("mm", AppCFG.Main.WorkUnits)
            Assert.Equal("millimeter", AppCFG.Main.WorkUnitName)

            ResetAppCFG()
            Dim oldFile As String = TempFile("settings.ini")
            ' The existing file sets only work_unit, with leading spaces and a space before "=";
            ' it still reads as "cm", while WorkUnitName falls back to its default instead of
            ' following the unit.
            IO.File.WriteAllText(oldFile, "<cfg_main>" & vbCrLf & "   work_unit =cm" & vbCrLf & "</cfg_main>" & vbCrLf &
                                 "<cfg_onshape>" & vbCrLf & "</cfg_onshape>" & vbCrLf)
            AppCFG.Load(oldFile)
            Assert.Equal("cm", AppCFG.Main.WorkUnits)
            Assert.Equal("millimeter", AppCFG.Main.WorkUnitName)

            ' A system with a decimal comma reads the defaults it wrote as the same numbers.
            Dim culture = Threading.Thread.CurrentThread.CurrentCulture
            ' The culture is restored in Finally so that later tests on this thread do not run
            ' under a decimal comma.
            Try
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                ResetAppCFG()
                ' A fresh path makes AppCFG write its defaults and read them back under de-DE.
                AppCFG.Load(TempFile("settings.ini"))
                Assert.Equal(0.1, AppCFG.Onshape.ChordTolerance)
                Assert.Equal(10.0, AppCFG.Onshape.MaxFacetWidth)
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
        End SyncLock
    End Sub

    <Fact>
    Public Sub LanguageFile_KnownEntryIsTranslated_MissingOneStaysEnglish()
        Dim file As String = TempFile("userLanguage.xml")
        IO.File.WriteAllText(file, "<?xml version=""1.0""?><lang><def type=""trans""><v>de-de</v></def>" &
                             "<dat type=""lang""><o>Save</o><t>Speichern</t></dat></lang>")
        Dim data As New moduleLANG.LanguageData(file)
        ' Trans and UserLanguage are used as shared members, so building the AppLang instance is
        ' what loads data into them.
        Dim lang As New AppLang(data)
        Assert.Equal("de-de", AppLang.UserLanguage)
        Assert.Equal("Speichern", AppLang.Trans("Save"))
        Assert.Equal("Open file", AppLang.Trans("Open file"))
        ' TranslationFound is False after the last lookup missed, even though an earlier lookup
        ' succeeded.
        Assert.False(data.TranslationFound)
    End Sub
End Class

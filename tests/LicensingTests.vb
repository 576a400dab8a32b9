''' <summary>
''' Licence checks through keyLoader, joined as Application.xaml.vb joins it (getLicenseStatus,
''' the GUI check, CheckForLocalLicenseFile). With the licence service stand-in nothing passes.
''' </summary>
Public Class LicensingTests

    ''' <summary>
    ''' Each call writes a new temp file under a GUID name, holding a "#" heading line and then the
    ''' key line, so the loader has to find the key past that first line.
    ''' </summary>
    Private Shared Function WriteLicFile(keyText As String) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "lic_" & Guid.NewGuid().ToString("N") & ".dat")
        File.WriteAllText(path, "# FE permanent licence" & vbCrLf & keyText & vbCrLf)
        Return path
    End Function

    <Fact>
    Public Sub NoKey_LevelZero_GuiAndCommandLineRefused()
        ' No file name is given, so Load finds no key and every status check below reports the
        ' unlicensed state.
        Dim kL As New keyLoader(Nothing)
        kL.Load()
        Dim lvl As Integer = kL.GetLicenseStatusValue()
        Assert.Equal(0, lvl)
        ' Command-line conversion needs level 2 (Application._minLicForCmd).
        Assert.True(lvl < 2)
        Assert.False(kL.IsBasic)
        Assert.False(kL.IsGUIEnabled)
        Assert.False(kL.LicenseCanBeUsed)
        Assert.NotEqual(keyLoader.ActivationStatus.Activated, kL.KeyStatus)
    End Sub

    <Fact>
    Public Sub LicFile_WellFormedKey_ActivationRefused_LevelStaysZero()
        ' The key text is 150 "A", one space and 150 "B", which is 301 characters.
        Dim lic As String = WriteLicFile(New String("A"c, 150) & " " & New String("B"c, 150))
        Try
            Dim licPath As String = "", licName As String = ""
            Dim finder As New keyLoader(Nothing)
            ' CheckForLocalFile reports the given path as found and returns it in licName, which
            ' is then passed to the second loader as its licence file.
            Assert.True(finder.CheckForLocalFile(lic, licPath, licName))
            Assert.Equal(lic, licName)

            Dim tLoader As New keyLoader(Nothing, licName)
            Assert.True(tLoader.KeyIsAvailable)
            ' The stored key is 300 characters, so the space between the two halves is not kept.
            Assert.Equal(300, tLoader.Key.Length)
            Dim status As keyLoader.ActivationStatus? = Nothing
            ' The status is passed by reference and is filled in even when activation is refused,
            ' which is why status.Value can be read next.
            Assert.False(tLoader.ActivateKey(False, False, status))
            Assert.NotEqual(keyLoader.ActivationStatus.Activated, status.Value)
            ' These are shared values, and a refused activation leaves them at level 0 and
            ' features {-1}.
            Assert.Equal(0, keyLoader.GetCurrentLicenseLevel())
            Assert.Equal({-1}, keyLoader.CurrentLicenseFeatures())
        Finally
            File.Delete(lic)
        End Try
    End Sub

    <Fact>
    Public Sub LicFile_ShortKey_RefusedAsInvalid()
        ' Eight characters is too short for IsValidKey, so activation fails with LicenseInvalid
        ' rather than another refusal status, whichever flags are passed.
        Dim lic As String = WriteLicFile("SHORTKEY")
        Try
            Dim tLoader As New keyLoader(Nothing, lic)
            Assert.False(tLoader.IsValidKey)
            Assert.False(tLoader.ActivateKey(True, True))
            Assert.Equal(keyLoader.ActivationStatus.LicenseInvalid, tLoader.KeyStatus)
            Assert.Equal(0, tLoader.GetLicenseStatusValue())
        Finally
            File.Delete(lic)
        End Try
    End Sub

End Class

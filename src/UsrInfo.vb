''' <summary>
''' Turns the currently loaded CryptoLicensing license into plain strings: a code for its enabled
''' features, a user name and an email taken from its user data, and the local machine code. Each
''' shared function reads the license from f.cryptoKeyLoader on its own, so they share no state and
''' can be called in any order. The name and email functions split the user data on both '#' and '='
''' and pick pieces by fixed position, so they rely on the field order in that text.
''' </summary>
Public Class UsrInfo
    Public Shared Function GetCurrentUserFeatures() As String
        Dim user As LogicNP.CryptoLicensing.CryptoLicense = f.cryptoKeyLoader
        ' The "00" prefix is kept even when no feature is present. Each present feature then
        ' appends its two-digit number in ascending order. For example, Features 2 and 10 give
        ' "000210", so the result is always 2 + 2×(feature count) characters long.
        Dim usrPriviledges = "00"

        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature1, False) Then
            usrPriviledges = usrPriviledges & "01"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature2, False) Then
            usrPriviledges = usrPriviledges & "02"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature3, False) Then
            usrPriviledges = usrPriviledges & "03"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature4, False) Then
            usrPriviledges = usrPriviledges & "04"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature5, False) Then
            usrPriviledges = usrPriviledges & "05"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature6, False) Then
            usrPriviledges = usrPriviledges & "06"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature7, False) Then
            usrPriviledges = usrPriviledges & "07"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature8, False) Then
            usrPriviledges = usrPriviledges & "08"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature9, False) Then
            usrPriviledges = usrPriviledges & "09"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature10, False) Then
            usrPriviledges = usrPriviledges & "10"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature11, False) Then
            usrPriviledges = usrPriviledges & "11"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature12, False) Then
            usrPriviledges = usrPriviledges & "12"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature13, False) Then
            usrPriviledges = usrPriviledges & "13"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature14, False) Then
            usrPriviledges = usrPriviledges & "14"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature15, False) Then
            usrPriviledges = usrPriviledges & "15"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature16, False) Then
            usrPriviledges = usrPriviledges & "16"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature17, False) Then
            usrPriviledges = usrPriviledges & "17"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature18, False) Then
            usrPriviledges = usrPriviledges & "18"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature19, False) Then
            usrPriviledges = usrPriviledges & "19"
        End If
        If user.IsFeaturePresent(LogicNP.CryptoLicensing.LicenseFeatures.Feature20, False) Then
            usrPriviledges = usrPriviledges & "20"
        End If


        ' With all twenty features present this is "00" followed by "01" through "20", 42
        ' characters.
        Return usrPriviledges

    End Function

    Public Shared Function GetCurrentUserName() As String
        Dim user As LogicNP.CryptoLicensing.CryptoLicense = f.cryptoKeyLoader
        Dim lic_user = "na"
        Dim lic_data As String() = user.UserData.Split(New Char() {"#"c, "="c}, StringSplitOptions.RemoveEmptyEntries)
        ' Fewer than two pieces means there is no value after the first key, and the result is an
        ' empty string.
        If lic_data.Length > 1 Then
            ' Spaces become underscores, for example "John Doe" gives "John_Doe".
            lic_user = lic_data(1).Replace(" ", "_")
        Else
            lic_user = ""
        End If

        Return lic_user

    End Function

    Public Shared Function GetCurrentUserEmail() As String
        Dim user As LogicNP.CryptoLicensing.CryptoLicense = f.cryptoKeyLoader
        Dim lic_email = "na"
        Dim lic_data As String() = user.UserData.Split(New Char() {"#"c, "="c}, StringSplitOptions.RemoveEmptyEntries)
        ' Index 3 needs at least four pieces, that is, two key/value pairs before it.
        If lic_data.Length > 3 Then
            lic_email = lic_data(3)
            lic_email = Trim(lic_email)

            lic_email = lic_email.Replace("@", "_AT_")
            lic_email = lic_email.Replace(".", "_DOT_")
        Else
            ' Missing email data gives the fixed text "no_email" rather than an empty string,
            ' unlike the name function.
            lic_email = "no_email"
        End If
        Return lic_email

    End Function

    Public Shared Function GetCurrentUserHash() As String
        Dim user As LogicNP.CryptoLicensing.CryptoLicense = f.cryptoKeyLoader
        ' The library's machine code string is returned without any change.
        Dim local_machine_code = user.GetLocalMachineCodeAsString()
        Return local_machine_code
    End Function

End Class

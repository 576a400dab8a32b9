' Stand-in for the outside library LogicNP.CryptoLicensing, which can't be had here.
' It stands for a licence service and always refuses: no key is ever valid.
Namespace Global.LogicNP.CryptoLicensing
    Public Class CryptoLicense
    End Class
    Public Enum LicenseFeatures
        Feature1 = 1
    End Enum
    Public Enum LicenseStatus
        NotValidated = 0
        Valid = 1
    End Enum
    Public Enum LicenseStorageMode
        None = 0
        CurrentUser = 1
    End Enum
End Namespace

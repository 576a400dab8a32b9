''' <summary>
''' Loads, checks and activates the program's licence key through CryptoLicense.
''' </summary>
Public Class keyLoader
End Class

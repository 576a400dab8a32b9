Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Class containing functions for encryption/decryption
''' </summary>
Public Class crypto


  Public Enum Service As Integer
    DES
    AES
    RC2
    TrippleDES
  End Enum

#Region "File Encryption"
  ''' <summary>
  ''' Encrypt a file using DES
  ''' </summary>
  ''' <param name="sInputFilename">Filename to encrypt</param>
  ''' <param name="sOutputFilename">Encrypted output file</param>
  ''' <param name="sKey">Encryption key - 8 chars</param>
  Public Sub EncryptFile(ByVal sInputFilename As String, _
  ByVal sOutputFilename As String, _
  ByVal sKey As String)

    Dim fsInput As New FileStream(sInputFilename, FileMode.Open, FileAccess.Read)
    Dim fsEncrypted As New FileStream(sOutputFilename, FileMode.Create, FileAccess.Write)
    Try
      Dim DES As New DESCryptoServiceProvider()
      DES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
      DES.IV = ASCIIEncoding.ASCII.GetBytes(sKey)
      Dim desencrypt As ICryptoTransform = DES.CreateEncryptor()
      Dim cryptostream As New CryptoStream(fsEncrypted, desencrypt, CryptoStreamMode.Write)
      Dim bytearrayinput(CInt(fsInput.Length - 1)) As Byte
      fsInput.Read(bytearrayinput, 0, bytearrayinput.Length)
      cryptostream.Write(bytearrayinput, 0, bytearrayinput.Length)
      cryptostream.Close()
    Finally
      fsInput.Close()
      fsEncrypted.Close()
    End Try

  End Sub

  ''' <summary>
  ''' Encrypt a file using the specified service [DES, RC2, TDES, AES]
  ''' </summary>
  ''' <param name="sInputFilename">Filename to encrypt</param>
  ''' <param name="sOutputFilename">Encrypted output file</param>
  ''' <param name="sKey">Encryption key - length dependent on service used</param>
  ''' <param name="EncryptionService">One of the Service enums [DES, RC2, TDES, AES]</param>
  ''' <remarks>Key lengths are restricted as follows
  ''' <list type="bullet">
  ''' <item>
  ''' DES = 8 chars
  ''' </item>
  ''' <item>
  ''' RC2 = 5-16
  ''' </item>
  ''' <item>
  ''' TDES = 16-24
  ''' </item>
  ''' <item>
  ''' AES = 16,24,32
  ''' </item>
  ''' </list>
  ''' </remarks>
  Public Sub EncryptFile(ByVal sInputFilename As String, _
    ByVal sOutputFilename As String, _
    ByVal sKey As String, _
    ByVal EncryptionService As crypto.Service)

    Dim Algo As ICryptoTransform

    Select Case EncryptionService
      Case Service.AES
        Dim AES As New AesCryptoServiceProvider()
        AES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        AES.IV = KeyToIV(sKey, AES.BlockSize)
        Algo = AES.CreateEncryptor()

      Case Service.RC2
        Dim RC2 As New RC2CryptoServiceProvider
        RC2.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        RC2.IV = KeyToIV(sKey, RC2.BlockSize)
        Algo = RC2.CreateEncryptor()

      Case Service.TrippleDES
        Dim TDES As New TripleDESCryptoServiceProvider
        TDES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        TDES.IV = KeyToIV(sKey, TDES.BlockSize)
        Algo = TDES.CreateEncryptor()

      Case Else
        ' default to DES
        Dim DES As New DESCryptoServiceProvider
        DES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        DES.IV = ASCIIEncoding.ASCII.GetBytes(sKey)
        Algo = DES.CreateEncryptor()

    End Select
    Dim fsInput As FileStream = _
        New FileStream(sInputFilename, FileMode.Open, FileAccess.Read)
    Dim fsEncrypted As FileStream = _
        New FileStream(sOutputFilename, FileMode.Create, FileAccess.Write)
    Try
      Dim cryptostream As New CryptoStream(fsEncrypted, Algo, CryptoStreamMode.Write)
      Dim bytearrayinput(CInt(fsInput.Length - 1)) As Byte
      fsInput.Read(bytearrayinput, 0, bytearrayinput.Length)
      cryptostream.Write(bytearrayinput, 0, bytearrayinput.Length)
      cryptostream.Close()
    Finally
      fsInput.Close()
      fsEncrypted.Close()
    End Try

  End Sub

  ' these functions could be modified to return the encrypted bytes etc

  ''' <summary>
  ''' Encrypt a file IN PLACE - DES
  ''' </summary>
  ''' <param name="Filename">Filename to encrypt</param>
  ''' <param name="sKey">Encryption key</param>
  ''' <remarks>
  ''' Note - does not create a seperate file when encrypting - provide the same name for the decrypted file.
  ''' </remarks>
  Public Sub EncryptFile(ByVal Filename As String, _
  ByVal sKey As String)

    Dim fsInput As New FileStream(Filename, FileMode.Open, FileAccess.Read)
    Dim bytearrayinput(CInt(fsInput.Length - 1)) As Byte
    fsInput.Read(bytearrayinput, 0, bytearrayinput.Length)
    fsInput.Close()

    Dim DES As New DESCryptoServiceProvider()
    DES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
    DES.IV = ASCIIEncoding.ASCII.GetBytes(sKey)
    Dim fsEncrypted As New FileStream(Filename, FileMode.Create, FileAccess.Write)
    Dim desencrypt As ICryptoTransform = DES.CreateEncryptor()
    Dim cryptostream As New CryptoStream(fsEncrypted, desencrypt, CryptoStreamMode.Write)
    cryptostream.Write(bytearrayinput, 0, bytearrayinput.Length)
    cryptostream.Close()
    fsEncrypted.Close()

  End Sub

  ''' <summary>
  ''' Encrypt a file IN PLACE - Using the specified service [DES, RC2, TDES, AES]
  ''' </summary>
  ''' <param name="Filename">Filename to encrypt</param>
  ''' <param name="sKey">Key</param>
  ''' <param name="EncryptionService">One of the Service enums [DES, RC2, TDES, AES]</param>
  ''' <remarks>Note - does not create a seperate file when encrypting - provide the same name for the decrypted file.<para></para>
  ''' <list type="bullet">
  ''' <Item>Key lengths are restricted as follows 
  ''' DES = 8 chars
  ''' RC2 = 5-16
  ''' TDES = 16-24
  ''' AES = 16,24,32
  ''' </Item>
  ''' </list></remarks>
  Public Sub EncryptFile(ByVal Filename As String, _
    ByVal sKey As String, _
    ByVal EncryptionService As crypto.Service)

    Dim fsInput As New FileStream(Filename, FileMode.Open, FileAccess.Read)
    Dim bytearrayinput(CInt(fsInput.Length - 1)) As Byte
    fsInput.Read(bytearrayinput, 0, bytearrayinput.Length)
    fsInput.Close()

    Dim Algo As ICryptoTransform

    Select Case EncryptionService
      Case Service.AES
        Dim AES As New AesCryptoServiceProvider()
        AES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        AES.IV = KeyToIV(sKey, AES.BlockSize)
        Algo = AES.CreateEncryptor()

      Case Service.RC2
        Dim RC2 As New RC2CryptoServiceProvider
        RC2.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        RC2.IV = KeyToIV(sKey, RC2.BlockSize)
        Algo = RC2.CreateEncryptor

      Case Service.TrippleDES
        Dim TDES As New TripleDESCryptoServiceProvider
        TDES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        TDES.IV = KeyToIV(sKey, TDES.BlockSize)
        Algo = TDES.CreateEncryptor

      Case Else
        ' default to DES
        Dim DES As New DESCryptoServiceProvider()
        DES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        DES.IV = ASCIIEncoding.ASCII.GetBytes(sKey)
        Algo = DES.CreateEncryptor
    End Select

    Dim fsEncrypted As New FileStream(Filename, FileMode.Create, FileAccess.Write)
    Dim cryptostream As New CryptoStream(fsEncrypted, Algo, CryptoStreamMode.Write)
    cryptostream.Write(bytearrayinput, 0, bytearrayinput.Length)
    cryptostream.Close()
    fsEncrypted.Close()

  End Sub

  ''' <summary>
  ''' Decrypt a file using DES
  ''' </summary>
  ''' <param name="sInputFilename">Filename to decrypt</param>
  ''' <param name="sOutputFilename">Decrypted file</param>
  ''' <param name="sKey">8 char key</param>
  Public Sub DecryptFile(ByVal sInputFilename As String, _
ByVal sOutputFilename As String, _
ByVal sKey As String)

    Dim DES As New DESCryptoServiceProvider()
    'A 64 bit key and IV is required for this provider.
    'Set secret key For DES algorithm.
    DES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
    'Set initialization vector.
    DES.IV = ASCIIEncoding.ASCII.GetBytes(sKey)

    Dim fsread As New FileStream(sInputFilename, FileMode.Open, FileAccess.Read)
    Dim desdencrypt As ICryptoTransform = DES.CreateDecryptor()
    Dim cryptostreamDecr As New CryptoStream(fsread, desdencrypt, CryptoStreamMode.Read)
    Try
      Dim fsDecrypted As New FileStream(sOutputFilename, FileMode.Create, FileAccess.Write)
      Try
        CopyStream(cryptostreamDecr, fsDecrypted)
        fsDecrypted.Flush()
      Finally
        fsDecrypted.Close()
      End Try
      cryptostreamDecr.Close()
    Finally
      fsread.Close()
    End Try

  End Sub

  ''' <summary>
  ''' Decrypt a file using the specified service [DES, RC2, TDES, AES]
  ''' </summary>
  ''' <param name="sInputFilename">Filename to decrypt</param>
  ''' <param name="sOutputFilename">Decrypted file</param>
  Public Sub DecryptFile(ByVal sInputFilename As String, _
    ByVal sOutputFilename As String, _
    ByVal sKey As String, _
    ByVal DecryptionService As crypto.Service)

    Dim Algo As ICryptoTransform = Nothing

    Select Case DecryptionService
      Case Service.AES
        Dim AES As New AesCryptoServiceProvider()
        AES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        AES.IV = KeyToIV(sKey, AES.BlockSize)
        Algo = AES.CreateDecryptor()

      Case Service.RC2
        Dim RC2 As New RC2CryptoServiceProvider
        RC2.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        RC2.IV = KeyToIV(sKey, RC2.BlockSize)
        Algo = RC2.CreateDecryptor()

      Case Service.TrippleDES
        Dim TDES As New TripleDESCryptoServiceProvider
        TDES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        TDES.IV = KeyToIV(sKey, TDES.BlockSize)
        Algo = TDES.CreateDecryptor()

      Case Else
        ' default to DES
        Dim DES As New DESCryptoServiceProvider
        DES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        DES.IV = ASCIIEncoding.ASCII.GetBytes(sKey)
        Algo = DES.CreateDecryptor()

    End Select

    Dim fsread As New FileStream(sInputFilename, FileMode.Open, FileAccess.Read)
    Try
      Dim cryptostreamDecr As New CryptoStream(fsread, Algo, CryptoStreamMode.Read)
      Dim fsDecrypted As New FileStream(sOutputFilename, FileMode.Create, FileAccess.Write)
      CopyStream(cryptostreamDecr, fsDecrypted)
      fsDecrypted.Flush()
      fsDecrypted.Close()
      cryptostreamDecr.Close()
    Finally
      fsread.Close()
    End Try

  End Sub

  ''' <summary>
  ''' Decrypt a file that was encrypted in place - using the specified service [DES, RC2, TDES, AES]
  ''' </summary>
  ''' <param name="Filename">Filename to decrypt</param>
  ''' <param name="DecryptionService">One of the Service enums [DES, RC2, TDES, AES]</param>
  Public Sub DecryptFile(ByVal Filename As String, _
    ByVal sKey As String, _
    ByVal DecryptionService As crypto.Service)

    Dim Algo As ICryptoTransform = Nothing

    Select Case DecryptionService
      Case Service.AES
        Dim AES As New AesCryptoServiceProvider()
        AES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        AES.IV = KeyToIV(sKey, AES.BlockSize)
        Algo = AES.CreateDecryptor()

      Case Service.RC2
        Dim RC2 As New RC2CryptoServiceProvider
        RC2.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        RC2.IV = KeyToIV(sKey, RC2.BlockSize)
        Algo = RC2.CreateDecryptor()

      Case Service.TrippleDES
        Dim TDES As New TripleDESCryptoServiceProvider
        TDES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        TDES.IV = KeyToIV(sKey, TDES.BlockSize)
        Algo = TDES.CreateDecryptor()

      Case Else
        ' default to DES
        Dim DES As New DESCryptoServiceProvider
        DES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        DES.IV = ASCIIEncoding.ASCII.GetBytes(sKey)
        Algo = DES.CreateDecryptor()

    End Select

    Dim fread As New FileStream(Filename, FileMode.Open, FileAccess.Read)
    Dim cryptostreamDecr As New CryptoStream(fread, Algo, CryptoStreamMode.Read)

    Dim msDecrypted As New MemoryStream
    CopyStream(cryptostreamDecr, msDecrypted)
    fread.Close()

    Dim fsDecrypted As New FileStream(Filename, FileMode.Create, FileAccess.Write)
    msDecrypted.WriteTo(fsDecrypted)
    fsDecrypted.Flush()
    fsDecrypted.Close()

  End Sub
#End Region

  <DllImport("KERNEL32.DLL", EntryPoint:="RtlZeroMemory")> _
  Public Shared Function ZeroMemory(ByRef Destination As String, _
ByVal Length As Integer) As Boolean
  End Function

  <DllImport("KERNEL32.DLL", EntryPoint:="RtlZeroMemory")> _
  Private Shared Sub ZeroMemory(ByVal Destination As IntPtr, _
ByVal Length As Integer)
  End Sub

  Private Shared Function KeyToIV(ByVal sKey As String, ByVal BlockSize As Integer) As Byte()
    Dim bKey() As Byte = ASCIIEncoding.ASCII.GetBytes(sKey)
    Dim bIV(BlockSize \ 8 - 1) As Byte
    Array.Copy(bKey, bIV, Math.Min(bKey.Length, bIV.Length))
    Return bIV
  End Function

  Private Shared Sub CopyStream(ByVal Source As Stream, ByVal Target As Stream)
    Dim buffer(4095) As Byte
    Dim count As Integer = Source.Read(buffer, 0, buffer.Length)
    Do While count > 0
      Target.Write(buffer, 0, count)
      count = Source.Read(buffer, 0, buffer.Length)
    Loop
  End Sub

  Public Function GenerateKey(ByVal EncryptionService As crypto.Service, ByVal asHex As Boolean) As String

    Dim key As String = ""

    Select Case EncryptionService
      Case Service.AES
        ' calls GenerateAESKey, default 128 bits
        key = GenerateAESKey(asHex)
      Case Service.RC2
        key = GenerateRC2Key(asHex)
      Case Service.TrippleDES
        key = GenerateTDESKey(asHex)
      Case Else
        ' default to DES
        key = GenerateDESKey(asHex)
    End Select

    Return key

  End Function

  Public Function GenerateKey(ByVal EncryptionService As crypto.Service, ByVal asHex As Boolean, ByVal KeyLength As Integer) As String

    Dim key As String = ""

    Select Case EncryptionService
      Case Service.AES
        If KeyLength = 128 Then
          key = GenerateAESKey(asHex, crypto.KeySizeAES.B128)
        Else
          key = GenerateAESKey(asHex, crypto.KeySizeAES.B256)
        End If

      Case Service.RC2
        Select Case KeyLength
          Case 40
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B40)
          Case 48
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B48)
          Case 56
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B56)
          Case 64
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B64)
          Case 72
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B72)
          Case 80
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B80)
          Case 88
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B88)
          Case 96
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B96)
          Case 104
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B104)
          Case 112
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B112)
          Case 120
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B120)
          Case Else '128
            key = GenerateRC2Key(asHex, crypto.KeySizeRC2.B128)
        End Select
      Case Service.TrippleDES
        If KeyLength = 128 Then
          key = GenerateTDESKey(asHex, crypto.KeySizeTDES.B128)
        Else
          key = GenerateTDESKey(asHex, crypto.KeySizeTDES.B192)
        End If

      Case Else
        ' default to DES
        key = GenerateDESKey(asHex)
    End Select

    Return key

  End Function

  Public Enum KeySizeAES As Integer
    B128 = 128
    B256 = 256
  End Enum

  Public Enum KeySizeRC2 As Integer
    B40 = 40
    B48 = 48
    B56 = 56
    B64 = 64
    B72 = 72
    B80 = 80
    B88 = 88
    B96 = 96
    B104 = 104
    B112 = 112
    B120 = 120
    B128 = 128
  End Enum

  Public Enum KeySizeTDES As Integer
    B128 = 128
    B192 = 192
  End Enum

  Private Shared Function GenerateDESKey(ByVal asHex As Boolean) As String
    Dim key As String
    Dim DES As DESCryptoServiceProvider = _
     CType( _
       System.Security.Cryptography.DES.Create(), _
         DESCryptoServiceProvider _
     )
    DES.KeySize = 64
    If asHex Then
      Dim bTemp() As Byte = DES.Key
      Dim x As Integer
      Dim sTemp As String = ""
      For x = 0 To bTemp.Length - 1
        sTemp += bTemp(x).ToString("X2")
      Next
      key = sTemp
    Else
      ' The key is read back through ASCII, so each byte keeps its low seven bits.
      key = ASCIIEncoding.ASCII.GetString(Array.ConvertAll(DES.Key, Function(b) CByte(b And 127)))
    End If
    Return key
  End Function

  Private Shared Function GenerateAESKey(ByVal asHex As Boolean, _
    Optional ByVal KeySize As KeySizeAES = KeySizeAES.B128) As String
    Dim key As String
    Dim AES As AesCryptoServiceProvider = _
     CType( _
       System.Security.Cryptography.Aes.Create(), _
         AesCryptoServiceProvider _
     )
    AES.KeySize = KeySize
    If asHex Then
      Dim bTemp() As Byte = AES.Key
      Dim x As Integer
      Dim sTemp As String = ""
      For x = 0 To bTemp.Length - 1
        sTemp += bTemp(x).ToString("X2")
      Next
      key = sTemp
    Else
      ' The key is read back through ASCII, so each byte keeps its low seven bits.
      key = ASCIIEncoding.ASCII.GetString(Array.ConvertAll(AES.Key, Function(b) CByte(b And 127)))
    End If
    Return key
  End Function

  Private Shared Function GenerateRC2Key(ByVal asHex As Boolean, _
    Optional ByVal KeySize As KeySizeRC2 = KeySizeRC2.B128) As String
    Dim key As String
    Dim RC2 As RC2CryptoServiceProvider = _
     CType( _
       System.Security.Cryptography.RC2.Create(), _
         RC2CryptoServiceProvider _
     )
    RC2.KeySize = KeySize
    If asHex Then
      Dim bTemp() As Byte = RC2.Key
      Dim x As Integer
      Dim sTemp As String = ""
      For x = 0 To bTemp.Length - 1
        sTemp += bTemp(x).ToString("X2")
      Next
      key = sTemp
    Else
      ' The key is read back through ASCII, so each byte keeps its low seven bits.
      key = ASCIIEncoding.ASCII.GetString(Array.ConvertAll(RC2.Key, Function(b) CByte(b And 127)))
    End If
    Return key
  End Function

  Private Shared Function GenerateTDESKey(ByVal asHex As Boolean, _
    Optional ByVal KeySize As KeySizeTDES = KeySizeTDES.B128) As String
    Dim key As String
    Dim TDES As TripleDESCryptoServiceProvider = _
     CType( _
       System.Security.Cryptography.TripleDES.Create(), _
         TripleDESCryptoServiceProvider _
     )
    TDES.KeySize = KeySize
    If asHex Then
      Dim bTemp() As Byte = TDES.Key
      Dim x As Integer
      Dim sTemp As String = ""
      For x = 0 To bTemp.Length - 1
        sTemp += bTemp(x).ToString("X2")
      Next
      key = sTemp
    Else
      ' The key is read back through ASCII, so each byte keeps its low seven bits.
      key = ASCIIEncoding.ASCII.GetString(Array.ConvertAll(TDES.Key, Function(b) CByte(b And 127)))
    End If
    Return key
  End Function

  Public Sub Main()
    Dim key As String = crypto.GenerateDESKey(False)

    ' ensure the key is not left in memory somewhere
    ' besides, needs to be pinned if being passed off to unmanaged code
    Dim hPwd As GCHandle = GCHandle.Alloc(key, GCHandleType.Pinned)
    ' either encrypt/decrypt a file using the same key, or file to file encryption...
    EncryptFile("C:\MyData.txt", "C:\Encrypted.txt", key)
    DecryptFile("C:\Encrypted.txt", "C:\Decrypted.txt", key)

    ' done
    ZeroMemory(hPwd.AddrOfPinnedObject, key.Length * 2)
    hPwd.Free()
  End Sub

End Class

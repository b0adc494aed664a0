Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

Public Class CryptoFunction

    ''' <summary>
    ''' Its UTF-8 bytes supply both the DES key and the IV through ResizeBytesArray. Encrypt and
    ''' Decrypt must use the same value, or decryption fails.
    ''' </summary>
    Private Const ENCRYPTION_KEY As String = "YOUR_ENCRYPTION_KEY"

    '暗号化処理
    Public Function Encrypt(ByVal paraString As String) As String
        Dim sourceString() As Byte

        Dim encString() As Byte
        Dim returnString As String
        Dim keyByte() As Byte
        Dim cryptoStreamEncypt As CryptoStream

        Dim desProvider As New DESCryptoServiceProvider
        Dim memoryStreamString As MemoryStream
        Dim cryptographyTransform As ICryptoTransform

        ' Example: a 5-byte input is padded with the provider's default PKCS7 to one 8-byte block,
        ' giving 12 Base64 characters. An 8-byte input gains a whole padding block, making 16
        ' bytes and 24 characters.
        sourceString = Encoding.UTF8.GetBytes(paraString)

        keyByte = Encoding.UTF8.GetBytes(ENCRYPTION_KEY)
        ' DES uses an 8-byte key and an 8-byte IV, and both are built from the same bytes, so Key
        ' and IV come out identical.
        desProvider.Key = ResizeBytesArray(keyByte, desProvider.Key.Length)
        desProvider.IV = ResizeBytesArray(keyByte, desProvider.IV.Length)
        memoryStreamString = New MemoryStream
        cryptographyTransform = desProvider.CreateEncryptor(desProvider.Key, desProvider.IV)
        cryptoStreamEncypt = New CryptoStream(memoryStreamString, cryptographyTransform, CryptoStreamMode.Write)
        cryptoStreamEncypt.Write(sourceString, 0, sourceString.Length)
        ' FlushFinalBlock writes the padded last block; without it, ToArray would miss the final
        ' bytes.
        cryptoStreamEncypt.FlushFinalBlock()
        encString = memoryStreamString.ToArray
        returnString = Convert.ToBase64String(encString)

        cryptoStreamEncypt.Close()
        memoryStreamString.Close()

        If Not (desProvider Is Nothing) Then
            desProvider.Dispose()
            desProvider = Nothing
        End If
        If Not (memoryStreamString Is Nothing) Then
            memoryStreamString.Dispose()
            memoryStreamString = Nothing
        End If
        If Not (cryptoStreamEncypt Is Nothing) Then
            cryptoStreamEncypt.Dispose()
            cryptoStreamEncypt = Nothing
        End If
        Return returnString

    End Function

    '複合化処理
    Public Function Decrypt(ByVal paraStirng As String) As String
        Dim sourceString() As Byte
        Dim keyByte() As Byte
        Dim cryptoStreamDecypt As CryptoStream

        Dim desProvider As New DESCryptoServiceProvider
        Dim memoryStreamString As MemoryStream
        Dim cryptographyTransform As ICryptoTransform
        Dim streamReader As StreamReader
        Dim returnString As String

        keyByte = Encoding.UTF8.GetBytes(ENCRYPTION_KEY)
        desProvider.Key = ResizeBytesArray(keyByte, desProvider.Key.Length)
        desProvider.IV = ResizeBytesArray(keyByte, desProvider.IV.Length)

        ' Input that is not valid Base64 throws FormatException. Data encrypted with another key
        ' normally fails on padding with a CryptographicException.
        sourceString = Convert.FromBase64String(paraStirng)
        memoryStreamString = New MemoryStream(sourceString)
        cryptographyTransform = desProvider.CreateDecryptor(desProvider.Key, desProvider.IV)
        cryptoStreamDecypt = New CryptoStream(memoryStreamString, cryptographyTransform, CryptoStreamMode.Read)
        streamReader = New StreamReader(cryptoStreamDecypt, Encoding.UTF8)
        ' ReadToEnd pulls every decrypted byte through the CryptoStream and decodes it as UTF-8,
        ' the reverse of Encrypt.
        returnString = streamReader.ReadToEnd

        streamReader.Close()
        cryptoStreamDecypt.Close()
        memoryStreamString.Close()

        If Not desProvider Is Nothing Then
            desProvider.Dispose()
            desProvider = Nothing
        End If
        If Not (memoryStreamString Is Nothing) Then
            memoryStreamString.Dispose()
            memoryStreamString = Nothing
        End If
        If Not (cryptoStreamDecypt Is Nothing) Then
            cryptoStreamDecypt.Dispose()
            cryptoStreamDecypt = Nothing
        End If
        If Not (streamReader Is Nothing) Then
            streamReader.Dispose()
            streamReader = Nothing
        End If

        Return returnString

    End Function

    '暗号化処理・複合化処理用キー長調整処理
    Private Function ResizeBytesArray(ByVal bytes() As Byte, ByVal newSize As Integer) As Byte()
        ' Example for newSize 8: a 5-byte input fills slots 0 to 4, and slots 5 to 7 stay zero. A
        ' 10-byte input is folded, with bytes 8 and 9 XORed into slots 0 and 1. Exactly 8 bytes
        ' come out unchanged, since each XOR is with zero.
        Dim newArray(newSize - 1) As Byte
        Dim i As Integer
        Dim j As Integer
        If bytes.Length < newSize Then
            For i = 0 To bytes.Length - 1
                newArray(i) = bytes(i)
            Next
        Else
            j = 0
            For i = 0 To bytes.Length - 1
                newArray(j) = newArray(j) Xor bytes(i)
                j += 1
                If newArray.Length <= j Then j = 0
            Next
        End If
        Return newArray

    End Function

End Class

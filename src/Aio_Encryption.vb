' Turns strings into Base64 ciphertext and back with Rijndael, in two independent pairs of
' methods. Encrypt and Decrypt share CBC transforms built once in the constructor, so every call
' reuses the same key and IV. _Encrypt and _Decrypt rebuild an ECB cipher on each call, with a
' 32-byte key derived from the MD5 hash of the password field. Each method returns a one-entry
' dictionary: True maps to the result, False to an error message. Each Decrypt reads only its
' matching Encrypt's output.
Imports System
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports VB = Microsoft.VisualBasic

Public Class Aio_Encryption
    Private enc As UTF8Encoding
    Private encryptor As ICryptoTransform
    Private decryptor As ICryptoTransform
    Private password As String = "PASSWORD_PLACEHOLDER"
    ''' <summary>
    ''' Creates the shared transforms that Encrypt and Decrypt reuse on every call.
    ''' </summary>
    Sub New()
        Dim Key() As Byte = New Byte(31) {}
        Dim IV() As Byte = New Byte(15) {}
        Dim aes As New RijndaelManaged()
        aes.Mode = CipherMode.CBC
        enc = New UTF8Encoding()
        encryptor = aes.CreateEncryptor(Key, IV)
        decryptor = aes.CreateDecryptor(Key, IV)
    End Sub

    Public Function Encrypt(ByVal sPlainText As String) As Dictionary(Of Boolean, String)
        If Not String.IsNullOrEmpty(sPlainText) Then
            Dim msEncrypt As New MemoryStream()
            Dim csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
            Dim bPlain() As Byte = enc.GetBytes(sPlainText)
            csEncrypt.Write(bPlain, 0, bPlain.Length)
            ' Writes the final padded block. Without it, the last partial block never reaches
            ' msEncrypt.
            csEncrypt.FlushFinalBlock()
            Encrypt = New Dictionary(Of Boolean, String) From {
                {True, Convert.ToBase64String(msEncrypt.ToArray())}
            }
        Else
            Encrypt = New Dictionary(Of Boolean, String) From {
                {False, "This is not a valid String. May be it is null or empty."}
            }
        End If
    End Function

    Public Function Decrypt(ByVal sPlainText As String) As Dictionary(Of Boolean, String)
        If Not String.IsNullOrEmpty(sPlainText) Then
            ' Input that is not valid Base64 throws a FormatException here, and nothing in this
            ' method catches it.
            Dim bEncryptText As Byte() = Convert.FromBase64String(sPlainText)
            Dim msDecrypt As New MemoryStream(bEncryptText)
            Dim csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
            ' The VB upper bound makes this buffer Length+1 bytes. That is enough because padded
            ' ciphertext is never shorter than its plaintext, and DecryptCount marks the real
            ' length.
            Dim bText(bEncryptText.Length) As Byte
            Dim DecryptCount As Integer = csDecrypt.Read(bText, 0, bText.Length)

            msDecrypt.Close()
            csDecrypt.Close()

            Decrypt = New Dictionary(Of Boolean, String) From {
                {True, enc.GetString(bText, 0, DecryptCount)}
            }
        Else
            Decrypt = New Dictionary(Of Boolean, String) From {
                {False, "This is not a valid String. May be it is null or empty."}
            }
        End If
    End Function

    ''' <summary>
    ''' Empty text still yields one block of padding. Null text throws in GetBytes.
    ''' </summary>
    Public Function _Encrypt(text As String) As Dictionary(Of Boolean, String)
        Dim aes As New RijndaelManaged()
        Dim md5 As New MD5CryptoServiceProvider()
        Dim encrypted As String = ""
        Dim keyArr(31) As Byte
        Dim tmpKey() As Byte = md5.ComputeHash(Encoding.ASCII.GetBytes(password))
        ' If the hash is h0..h15, the two copies give a key of h0..h14, h0, h1..h15, 0, because
        ' the second copy starts at index 15.
        Array.Copy(tmpKey, 0, keyArr, 0, 16)
        Array.Copy(tmpKey, 0, keyArr, 15, 16)

        aes.Key = keyArr
        aes.Mode = CipherMode.ECB
        ' Uses aes.Key. ECB ignores the IV, so the same text always yields the same output.
        Dim encryptor As ICryptoTransform = aes.CreateEncryptor
        Dim byteText() As Byte = Encoding.UTF8.GetBytes(text)
        encrypted = Convert.ToBase64String(encryptor.TransformFinalBlock(byteText, 0, byteText.Length))

        Return New Dictionary(Of Boolean, String) From {
            {True, encrypted}
        }
    End Function

    ''' <summary>
    ''' Derives the same key as _Encrypt, so it can reverse that method's output.
    ''' </summary>
    Public Function _Decrypt(text As String) As Dictionary(Of Boolean, String)
        Dim aes As New RijndaelManaged()
        Dim md5 As New MD5CryptoServiceProvider
        Dim decrypted As String = ""
        Dim keyArr(31) As Byte
        Dim tmpKey() As Byte = md5.ComputeHash(Encoding.ASCII.GetBytes(password))
        Array.Copy(tmpKey, 0, keyArr, 0, 16)
        Array.Copy(tmpKey, 0, keyArr, 15, 16)

        aes.Key = keyArr
        aes.Mode = CipherMode.ECB
        Dim decryptor As ICryptoTransform = aes.CreateDecryptor()
        Dim byteText() As Byte = Convert.FromBase64String(text)
        decrypted = Encoding.UTF8.GetString(decryptor.TransformFinalBlock(byteText, 0, byteText.Length))

        Return New Dictionary(Of Boolean, String) From {
            {True, decrypted}
        }
    End Function
End Class

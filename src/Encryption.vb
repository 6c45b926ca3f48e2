' Encrypts a string with AES under a 32-byte key built from the MD5 digest of a password and
' returns Base64 text, and reverses that. Both methods build the key the same way, so text
' encrypted under one password decrypts only with that same password.
Imports System.Security.Cryptography
Imports System.Text

Public Class Encryption
    Public Shared Function Encrypt(ByVal text As String, ByVal password As String) As String
        Dim AES = New RijndaelManaged
        Dim Hash_MD5 = New MD5CryptoServiceProvider
        Dim key(31) As Byte
        Dim md5 As Byte() = Hash_MD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(password))
        Array.Copy(md5, 0, key, 0, 16)
        ' This second copy starts at byte 15, so it overwrites key byte 15 with digest byte 0.
        ' Byte 31 keeps its default zero, which still gives a 32-byte (256-bit) key.
        Array.Copy(md5, 0, key, 15, 16)
        AES.Key = key
        AES.Mode = CipherMode.ECB
        Dim AESEncrypter As ICryptoTransform = AES.CreateEncryptor
        Dim Buffer As Byte() = UTF8Encoding.UTF8.GetBytes(text)
        Return Convert.ToBase64String(AESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
    End Function
    Public Shared Function Decrypt(ByVal text As String, ByVal password As String) As String
        Dim AES = New RijndaelManaged
        Dim Hash_MD5 = New MD5CryptoServiceProvider
        Dim key(31) As Byte
        Dim md5 As Byte() = Hash_MD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(password))
        Array.Copy(md5, 0, key, 0, 16)
        Array.Copy(md5, 0, key, 15, 16)
        AES.Key = key
        AES.Mode = CipherMode.ECB
        Dim AESDecrypter As ICryptoTransform = AES.CreateDecryptor
        ' The input must be Base64 output from Encrypt, or FromBase64String throws before any
        ' decryption starts.
        Dim Buffer As Byte() = Convert.FromBase64String(text)
        Return UTF8Encoding.UTF8.GetString(AESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
    End Function
End Class

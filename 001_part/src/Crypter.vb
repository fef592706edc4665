' Encrypts and decrypts strings with Rijndael, using a key and IV both derived from a password,
' and carries the ciphertext as Base64. Both public functions call GenerateKeyFromPassword with
' the algorithm's default sizes, so text encrypted with one password decrypts only with that same
' password. Because the salt is fixed, the same text and password always give the same Base64
' output.
Imports System.Text
imports System.Security.Cryptography

''' <summary>
''' 【AES】【Rijndael】暗号化/複合クラス
''' </summary>
''' <remarks>
''' </remarks>
Public Class Crypter
    ''' <summary>
    ''' 【AES】暗号化された文字列を返す
    ''' </summary>
    ''' <param name="sourceString"></param>
    ''' <param name="password"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function EncryptString(ByVal sourceString As String, ByVal password As String) As String
        Dim rijndael As New RijndaelManaged()
        Dim bKey As Byte()
        Dim bIV As Byte()
        ' With the RijndaelManaged defaults (256-bit key, 128-bit block), this yields a 32-byte
        ' key and a 16-byte IV.
        GenerateKeyFromPassword(password, rijndael.KeySize, bKey, rijndael.BlockSize, bIV)

        rijndael.Key = bKey
        rijndael.IV = bIV

        Dim strBytes As Byte() = Encoding.UTF8.GetBytes(sourceString)
        Dim encryptor As ICryptoTransform = rijndael.CreateEncryptor()
        ' TransformFinalBlock processes the whole input in one call and adds padding, so an empty
        ' string still produces one 16-byte block.
        Dim byteOutString As Byte() = encryptor.TransformFinalBlock(strBytes, 0, strBytes.Length)
        encryptor.Dispose()

        Return Convert.ToBase64String(byteOutString)
    End Function

    ''' <summary>
    ''' 【AES】復号処理を行なう
    ''' </summary>
    ''' <param name="sourceString"></param>
    ''' <param name="password"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DecryptString(ByVal sourceString As String, ByVal password As String) As String
        Dim rijndael As New RijndaelManaged()
        Dim bKey As Byte()
        Dim bIV As Byte()
        GenerateKeyFromPassword(password, rijndael.KeySize, bKey, rijndael.BlockSize, bIV)

        rijndael.Key = bKey
        rijndael.IV = bIV


        Dim strBytes As Byte() = Convert.FromBase64String(sourceString)
        Dim decryptor As ICryptoTransform = rijndael.CreateDecryptor()
        ' A wrong password usually makes padding removal throw a CryptographicException, and input
        ' that is not Base64 has already thrown at FromBase64String.
        Dim byteOutString As Byte() = decryptor.TransformFinalBlock(strBytes, 0, strBytes.Length)

        decryptor.Dispose()
        Return Encoding.UTF8.GetString(byteOutString)
    End Function

    '鍵を作る処理
    Private Shared Sub GenerateKeyFromPassword(ByVal password As String, ByVal keySize As Integer, ByRef key As Byte(), ByVal blockSize As Integer, ByRef iv As Byte())
        'saltを決める（必ず8バイト以上）
        Dim salt As Byte() = Encoding.UTF8.GetBytes("saltは必ず8バイト以上")

        Dim deriveBytes As New Rfc2898DeriveBytes(password, salt)
        deriveBytes.IterationCount = 1000

        ' GetBytes continues one derived stream, so the IV is the bytes that follow the key;
        ' changing this order would stop existing ciphertext from decrypting.
        key = deriveBytes.GetBytes(keySize \ 8)
        iv = deriveBytes.GetBytes(blockSize \ 8)
    End Sub


End Class

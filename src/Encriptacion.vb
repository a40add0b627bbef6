Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Cifrado reversible (AES) de los datos de conexion. El texto cifrado va en Base64 con el IV al frente.
''' </summary>
Public Class Encriptacion

    ''' <summary>
    ''' SHA-256 always gives 32 bytes, so the Base64 result decodes to a 256-bit key that
    ''' EncriptarCipher accepts. The same text always yields the same key.
    ''' </summary>
    Public Function GenerarClaveBase64(ByVal clave As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(clave)))
        End Using
    End Function

    ''' <summary>
    ''' A new random IV is made on each call, so the same text encrypts differently every time. Null
    ''' text is encrypted as an empty string.
    ''' </summary>
    Public Function EncriptarCipher(ByVal texto As String, ByVal claveBase64 As String) As String
        Using aes As Aes = Aes.Create()
            aes.Key = Convert.FromBase64String(claveBase64)
            aes.GenerateIV()
            Dim datos As Byte() = Encoding.UTF8.GetBytes(If(texto, ""))
            Dim cifrado As Byte() = aes.CreateEncryptor().TransformFinalBlock(datos, 0, datos.Length)
            Return Convert.ToBase64String(aes.IV.Concat(cifrado).ToArray())
        End Using
    End Function

    ''' <summary>
    ''' The first 16 bytes are the IV, which matches the AES block size, and the rest is the cipher
    ''' text. Decrypting with a different key normally throws on the padding check.
    ''' </summary>
    Public Function DesencriptarCipher(ByVal texto As String, ByVal claveBase64 As String) As String
        Dim datos As Byte() = Convert.FromBase64String(texto)
        Using aes As Aes = Aes.Create()
            aes.Key = Convert.FromBase64String(claveBase64)
            aes.IV = datos.Take(16).ToArray()
            Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(datos, 16, datos.Length - 16))
        End Using
    End Function

End Class

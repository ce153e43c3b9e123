Imports System.Text

Namespace _Comunes

    ''' <summary>Light encryption of texts kept in the session, with a key of the caller's.</summary>
    Public Class cUtilCrypto

        ''' <summary>
        ''' UTF-8 bytes are mixed and then turned into Base64, so the result is plain text;
        ''' FastDecrypt undoes these steps in reverse order and needs the same Clave.
        ''' </summary>
        Public Shared Function FastEncrypt(ByVal Texto As String, ByVal Clave As String) As String
            Return Convert.ToBase64String(Mezclar(Encoding.UTF8.GetBytes(Texto), Clave))
        End Function

        Public Shared Function FastDecrypt(ByVal Texto As String, ByVal Clave As String) As String
            Return Encoding.UTF8.GetString(Mezclar(Convert.FromBase64String(Texto), Clave))
        End Function

        ''' <summary>
        ''' XORs each byte in place with the MD5 digest of Clave, whose 16 bytes repeat (byte 17
        ''' uses k(1), as 17 Mod 16 = 1). Applying it twice with the same key gives the data back,
        ''' so both directions share it.
        ''' </summary>
        Private Shared Function Mezclar(ByVal Datos As Byte(), ByVal Clave As String) As Byte()
            Dim k As Byte()
            Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                k = md5.ComputeHash(Encoding.UTF8.GetBytes(Clave))
            End Using
            For i As Integer = 0 To Datos.Length - 1
                Datos(i) = Datos(i) Xor k(i Mod k.Length)
            Next
            Return Datos
        End Function

    End Class

End Namespace

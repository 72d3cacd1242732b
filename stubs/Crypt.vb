' Stand-in for the OM library's Crypt, which can't be had: AES with the stand-in's own key, the
' random IV and the cipher text written as hex, so that the result is safe in a cookie.
Imports System.Security.Cryptography
Imports System.Text

Namespace LSPro.Apps.OM.LSPLOL.PlatformUtil.Tools
    Public Class Crypt
        Private Shared ReadOnly Key As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("ommobile stand-in key"))

        Public Function encrypt(text As String) As String
            Using cipher = Aes.Create()
                cipher.Key = Key
                Dim plain = Encoding.UTF8.GetBytes(text)
                Dim data = cipher.IV.Concat(cipher.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length))
                Return BitConverter.ToString(data.ToArray()).Replace("-", "")
            End Using
        End Function

        Public Function decrypt(text As String) As String
            Dim data = Enumerable.Range(0, text.Length \ 2).Select(Function(i) Convert.ToByte(text.Substring(i * 2, 2), 16)).ToArray()
            Using cipher = Aes.Create()
                cipher.Key = Key
                cipher.IV = data.Take(16).ToArray()
                Return Encoding.UTF8.GetString(cipher.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Function
    End Class
End Namespace

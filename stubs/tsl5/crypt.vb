' Replacement of the maker's tsl5 library: hashing and the placeholder password helper.
Imports System.Text

Namespace tsl5
    Public Class crypt
        ' Given placeholders, not encrypted text: returns the text unchanged.
        Public Shared Function FEncS(texto As String, clave1 As String, clave2 As String, semilla As Integer) As String
            Return texto
        End Function

        ' SHA-1 of the text's UTF-8 bytes, as lowercase hex.
        Public Shared Function SHA1(texto As String) As String
            Return SHA1(Encoding.UTF8.GetBytes(texto))
        End Function

        Public Shared Function SHA1(datos As Byte()) As String
            Dim sb As New StringBuilder
            Using h As New Security.Cryptography.SHA1Managed
                For Each b As Byte In h.ComputeHash(datos)
                    sb.Append(b.ToString("x2"))
                Next
            End Using
            Return sb.ToString
        End Function
    End Class
End Namespace

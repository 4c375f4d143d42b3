' Replacement of the maker's tsl5 library: extension helpers.
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace tsl5.Extensiones
    Public Module ObjetExtensions
        <Extension>
        Public Function ObjetoNothingAVacio(valor As Object) As String
            Return If(valor Is Nothing, "", valor.ToString)
        End Function
    End Module

    Public Module StringExtensions
        ' Text "yyyyMMdd" to a date; when it is not one, Nothing if NothingSiError, else throws.
        <Extension>
        Public Function FechaStringADate(texto As String, NothingSiError As Boolean) As Date?
            Dim f As Date
            If Date.TryParseExact(If(texto, "").Trim, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, f) Then Return f
            If NothingSiError Then Return Nothing
            Throw New FormatException("Fecha no válida: " & texto)
        End Function
    End Module
End Namespace

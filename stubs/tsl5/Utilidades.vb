' Replacement of the maker's tsl5 library: general utilities.
Imports System.IO

Namespace tsl5.Utilidades
    Public Module FuncionesUtilidades
        ' Type by full or simple name, case-insensitive, across the loaded assemblies; Nothing when absent.
        Public Function FindType(nombre As String) As Type
            Dim asms = AppDomain.CurrentDomain.GetAssemblies
            For Each a In asms
                Dim t = a.GetType(nombre, False, True)
                If t IsNot Nothing Then Return t
            Next
            For Each a In asms
                Dim tipos As Type()
                Try
                    tipos = a.GetTypes
                Catch ex As Reflection.ReflectionTypeLoadException
                    tipos = ex.Types
                End Try
                For Each t In tipos
                    If t IsNot Nothing AndAlso String.Equals(t.Name, nombre, StringComparison.OrdinalIgnoreCase) Then Return t
                Next
            Next
            Return Nothing
        End Function

        ' New, empty, uniquely named temporary directory.
        Public Function ObtieneDirectorioAleatorio() As String
            Dim d = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
            Directory.CreateDirectory(d)
            Return d
        End Function

        Public Sub ByteArrayAFichero(datos As Byte(), ruta As String, Sobreescribir As Boolean)
            Using f As New FileStream(ruta, If(Sobreescribir, FileMode.Create, FileMode.CreateNew))
                f.Write(datos, 0, datos.Length)
            End Using
        End Sub

        Private ReadOnly Meses As String() = Split("Enero Febrero Marzo Abril Mayo Junio Julio Agosto Septiembre Octubre Noviembre Diciembre")

        ' Month name for 1-12, "" otherwise.
        Public Function MesCastellano(mes As Integer) As String
            Return If(mes >= 1 AndAlso mes <= 12, Meses(mes - 1), "")
        End Function
    End Module
End Namespace

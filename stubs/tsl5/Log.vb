' Replacement of the maker's tsl5 library: error log, and the namespaces the program imports.
Imports System.IO

Namespace tsl5.Log
    Public Module Registro
        ' Appends a timestamped line to GestionVelsaNor\errores.log under the local application data folder.
        Public Sub Escribe(texto As String)
            Try
                Dim d = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GestionVelsaNor")
                Directory.CreateDirectory(d)
                File.AppendAllText(Path.Combine(d, "errores.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & texto & Environment.NewLine)
            Catch
                ' A failing log must not raise a second error.
            End Try
        End Sub
    End Module
End Namespace

' Imported by the program with nothing used: one type each keeps the import valid.
Namespace tsl5.Combo
    Public Class ElementoCombo
    End Class
End Namespace
Namespace tsl5.Cadenas
    Public Class FuncionesCadenas
    End Class
End Namespace
Namespace tsl5.Aplicacion
    Public Class DatosAplicacion
    End Class
End Namespace
Namespace tsl5.Login
    Public Class DatosLogin
    End Class
End Namespace

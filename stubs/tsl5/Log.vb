' Replacement of the maker's tsl5 library: error log.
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


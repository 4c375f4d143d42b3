' Replacement of the maker's tsl5 library: client configuration, connection and session data.
Namespace tsl5.Datos
    Public Class DatosConfiguracionCliente
    End Class

    Public Class DatosConexionCliente
        ' 0 = velsanor, 1 = TsProduccion, 2 = Recaudacion (order of the Add calls at start-up).
        Public Property BasesDatos As New List(Of BBDD)
    End Class

    Public Class DatosSesionCliente
        Public Property IdGruboBD As Integer
        Public Property IdGrupoMenu As Integer
        Public Property IdUsuario As Integer
        Public Property IdSesion As Integer
    End Class
End Namespace

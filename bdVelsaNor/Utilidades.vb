' Connections and session data of the program (a Module: callers use its members unqualified).
Imports tsl5
Imports tsl5.Datos

Namespace bdVelsaNor
    Public Module Utilidades
        ' Main database descriptor, set at start-up.
        Public Property CbdVelsanor As BBDD
        Public Property dsc As New DatosSesionCliente
        ' Current user.
        Public Property idUsuario As Integer

        ' Proceso (batch jobs) gets a longer command timeout; lazy loading stays on.
        Public Function NuevaConexion(cfg As BBDD, Optional Proceso As Boolean = False) As velsanorEntities
            Dim bd As New velsanorEntities(cfg)
            If Proceso Then bd.CommandTimeout = 600
            Return bd
        End Function

        ' Date and time of the database server; with Nothing it opens its own connection.
        Public Function AhoraSqlServer(bd As velsanorEntities) As Date
            If bd IsNot Nothing Then Return bd.ExecuteStoreQuery(Of Date)("SELECT GETDATE()").First
            Using b = NuevaConexion(CbdVelsanor)
                Return AhoraSqlServer(b)
            End Using
        End Function
    End Module
End Namespace

' Replacement of the maker's tsl5 library: connection descriptor and database type.
Imports System.Data.Objects

Namespace tsl5
    Public Class BBDD
        Public Property Servidor As String
        ' 0 = default port (Servidor may already carry ",port").
        Public Property Puerto As Integer
        Public Property DataBase As String
        Public Property Usuario As String
        Public Property Password As String
        Public Property Tipo As Enumeraciones.TipoBD

        ' Current date-time of the database server behind the context.
        Public Shared Function AhoraMysql(bd As ObjectContext) As DateTime
            Return bd.ExecuteStoreQuery(Of DateTime)("SELECT GETDATE()").First
        End Function
    End Class
End Namespace

Namespace tsl5.Enumeraciones
    Public Enum TipoBD
        SQLServer
    End Enum
End Namespace

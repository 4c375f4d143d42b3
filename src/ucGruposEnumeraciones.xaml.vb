' Lists the enumeration groups not marked Oculto and opens a chosen one in ucGrupoEnumeraciones.
' ObtieneBD must set bd before EstableceDCPrincipal or ObtienePermisos run, since both read it.
' EstableceDCPrincipal materialises the query and binds the same list to DataContext and the grid
' gc. The Enlazar handler takes the grid's current row and passes its idGrupoEnumeracion to a new
' edit control.
Imports bdVelsaNor
Imports tsWPF
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports System.Data.Entity
Public Class ucGruposEnumeraciones
    Private bd As velsanorEntities
    Public Sub New()
        ' Llamada requerida por el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    Public Overrides Sub Cargado()

    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "GruposEnumeraciones"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Grupos Enumeraciones"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "gruposenumeraciones"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Grupos de Enumeraciones"
    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion

        Try
            ' ToList runs the query here, so connection or query errors land in this Try.
            Dim Grupos = (From g In bd.gruposenumeraciones Where g.Oculto = False).ToList
            DataContext = Grupos
            gc.ItemsSource = Grupos
        Catch ex As Exception
            ' On failure the message is shown and the previous DataContext and grid source stay as
            ' they were.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        End Try
        ' Lista is returned whether or not loading succeeded.
        Return EstadosAplicacion.Lista
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return Comun.ObtienePermisos(bd, "AP.ADMINISTRADORES", Utilidades.idUsuario)
    End Function

    Private Sub ucGruposEnumeraciones_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' The group comes from the grid's current row, not from the Celda argument.
        Dim gr As gruposenumeraciones = gc.CurrentItem
        Dim idGrupo As Integer = gr.idGrupoEnumeracion
        ' OtrosParametros is forwarded unchanged to the opened control.
        FuncionesDinamicas.AbrirAP(New ucGrupoEnumeraciones(idGrupo), OtrosParametros)
    End Sub
End Class

' Lists every user group and opens ucGrupoUsuarios for editing or creation. ObtieneBD must set bd
' before EstableceDCPrincipal or ObtienePermisos run, since both read it. EstableceDCPrincipal
' loads all gruposusuarios rows into one list bound to both DataContext and grid gc. Enlazar opens
' the current row's group by idGrupo. The new button opens the same control with no id.
Imports bdVelsaNor
Imports tsWPF
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports System.Data.Entity
Public Class ucGruposUsuarios
    Private bd As velsanorEntities
    Public Sub New()
        ' Llamada requerida por el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "GruposUsuarios"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Grupos Usuarios"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "gruposusuarios"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Grupos de usuarios"
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    Private Sub ucGruposUsuarios_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' The group comes from the grid's current row, not from the Celda argument.
        Dim gu As gruposusuarios = gc.CurrentItem
        Dim idGrupo As Integer = gu.idGrupo
        FuncionesDinamicas.AbrirAP(New ucGrupoUsuarios(idGrupo), OtrosParametros)
    End Sub

    Private Sub ucGruposUsuarios_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        ' Passes Nothing instead of an id; OtrosParametros is forwarded as in Enlazar.
        FuncionesDinamicas.AbrirAP(New ucGrupoUsuarios(Nothing), OtrosParametros)
    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion

        Try
            ' No filter is applied, so every row of gruposusuarios is listed, unlike the Oculto
            ' filter on enumeration groups.
            Dim L As List(Of gruposusuarios) = (From g In bd.gruposusuarios Select g).ToList
            DataContext = L
            gc.ItemsSource = L
            Return EstadosAplicacion.Lista
        Catch ex As Exception
            ' On a query failure any active splash screen is closed and the exception message is
            ' shown.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Each call builds a fresh context on the first entry of Comun.dcn.BasesDatos and replaces
        ' bd.
        bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' The same "AP.ADMINISTRADORES" key and current user are used as for the enumeration group
        ' screens.
        Return Comun.ObtienePermisos(bd, "AP.ADMINISTRADORES", Utilidades.idUsuario)
    End Function

End Class

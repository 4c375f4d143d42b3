' Lists every permission sorted by code and acts as the entry point to the ucPermiso detail form.
' ObtieneBD must first set bd, which EstableceDCPrincipal and ObtienePermisos then query. The
' grid's Enlazar event opens the selected permission for editing, and the New button opens an
' empty form.
Imports DevExpress.Data
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports bdVelsaNor.Utilidades
Imports bdVelsaNor

Public Class ucPermisos
    Inherits tsUserControl

    Private bd As velsaNorEntities

    Public Sub New()

        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Permisos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Permisos"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "permisos"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Permisos"
    End Sub

    Public Overrides Sub Cargado()

        ' Turns on the refresh option for this list view.
        HabilitarRefresco = True
    End Sub

    Private Sub uc_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' Takes the id from the grid's current row; if no row is current, DirectCast gives Nothing
        ' and reading idPermiso throws.
        Dim idPermiso As Integer = DirectCast(gc.CurrentItem, bdVelsaNor.permisos).idPermiso
        Dim Permiso As ucPermiso = New ucPermiso(idPermiso)

        FuncionesDinamicas.AbrirAP(Permiso, OtrosParametros)
    End Sub

    Private Sub ucPermisos_BotonNuevoPulsado() Handles MyBase.BotonNuevoPulsado
        ' Passing Nothing makes ucPermiso start in the Nuevo state.
        Dim Permiso As ucPermiso = New ucPermiso(Nothing)
        FuncionesDinamicas.AbrirAP(Permiso, OtrosParametros)
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        ' Loads every permission, ordered by CodigoPermiso, into memory; the same list is used as
        ' both DataContext and grid source.
        Dim listaPermisos = (From x In bd.permisos
                        Order By x.CodigoPermiso).ToList()

        DataContext = listaPermisos
        gc.ItemsSource = listaPermisos
        ' A list view is always in the Normal state, whatever flags are passed in.
        Return EstadosAplicacion.Normal
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return Comun.ObtienePermisos(bd, "AP.ADMINISTRADORES", idUsuario)
    End Function
End Class

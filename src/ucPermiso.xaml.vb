' Shows one permission record for editing or creation, together with its group and user
' authorization grids. The constructor stores the id and later calls use it: ObtieneBD opens the
' entity context held in bd, which EstableceDataContextSecundarios, EstableceDCPrincipal and
' ObtienePermisos all need, so it must run first. EstableceDCPrincipal decides between a new and
' an existing permission, and that choice sets the state that idRegistroAplicacionActual and
' EstableceTitulo read. ucPermisos is registered as the search view for this form.
Imports System.Data.Entity
Imports DevExpress.Data
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports bdVelsaNor.Utilidades
Imports bdVelsaNor
Imports bdVelsaNor.SQL

Public Class ucPermiso
    Inherits tsUserControl

    ''' <summary>
    ''' Entity context assigned only by ObtieneBD; it stays Nothing until that call.
    ''' </summary>
    Private bd As velsaNorEntities
    ''' <summary>
    ''' Nothing means a new permission; otherwise the key loaded by EstableceDCPrincipal.
    ''' </summary>
    Private _idPermiso As Integer?

    Sub New(idPermiso As Integer?)
        _idPermiso = idPermiso
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Nuevo Then Return "Permiso.Nuevo"
            ' Reads the id from DataContext, so DataContext must already hold a permisos entity;
            ' an id of 7 gives "Permiso.7".
            Return "Permiso." & DirectCast(DataContext, bdVelsaNor.permisos).idPermiso.ToString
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
        ' Loads every group and user so the combo boxes can offer them when a row is added to
        ' either authorization grid.
        Dim listaGrupos = (From gru In bd.gruposusuarios
            Select gru).ToList()
        cbGrupo.ItemsSource = listaGrupos

        Dim listaUsuarios = (From usu In bd.usuarios
            Select usu).ToList()
        cbUsuario.ItemsSource = listaUsuarios
    End Sub

    Public Overrides Sub EstableceTitulo()
        ' Any state other than Modificando, including Nuevo, falls through to the generic
        ' new-record title.
        If Estado = EstadosAplicacion.Modificando Then
            Dim permiso As bdVelsaNor.permisos = DirectCast(DataContext, bdVelsaNor.permisos)
            docpanel.Caption = "Permiso  " & permiso.CodigoPermiso
            docpanel.Tag = "Permiso " & permiso.CodigoPermiso
        Else
            docpanel.Caption = "Permiso Nuevo"
            docpanel.Tag = "Permiso.Nuevo"
        End If
    End Sub

    Public Overrides Sub Cargado()

        ' Links this detail form to the ucPermisos list as its search view.
        Tipo_ucControlBusqueda = GetType(ucPermisos)
    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion

        Dim nuevoEstado As EstadosAplicacion
        Dim permiso As bdVelsaNor.permisos
        ' FuerzaNuevo overrides a stored id, so the form can start a blank record even after
        ' opening an existing one.
        If FuerzaNuevo OrElse _idPermiso Is Nothing Then
            permiso = New bdVelsaNor.permisos()
            nuevoEstado = EstadosAplicacion.Nuevo
        Else
            ' Copies the value into a plain Integer before the query lambda captures it.
            Dim idBuscado As Integer = _idPermiso.Value
            ' First throws InvalidOperationException when no row has this id; it does not return
            ' Nothing.
            permiso = bd.permisos.First(Function(X) X.idPermiso = idBuscado)
            nuevoEstado = EstadosAplicacion.Modificando
        End If

        DataContext = permiso
        ' Binds the grids directly to the entity's navigation collections, so grid edits change
        ' the entity's own collections.
        AutorizacionesGruposGridControl.ItemsSource = permiso.autorizacionesgrupos
        AutorizacionesUsuariosGridControl.ItemsSource = permiso.autorizacionesusuarios

        Return nuevoEstado
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' The rights come from the "AP.ADMINISTRADORES" entry for the current user, so only users
        ' with administrator rights get access to this form.
        Return Comun.ObtienePermisos(bd, "AP.ADMINISTRADORES", idUsuario)
    End Function

    Private Sub tvAutorizacionesGrupos_InitNewRow(sender As Object, e As InitNewRowEventArgs) Handles tvAutorizacionesGrupos.InitNewRow
        ' Sets all seven flags on a new group row to False, so a new authorization grants nothing
        ' until boxes are ticked.
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "PermitirConsultas", False)
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "PermitirNuevos", False)
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "PermitirModificaciones", False)
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "PermitirEliminaciones", False)
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "PermitirExportar", False)
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "PermitirImpresiones", False)
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "OtrosPermisos", False)
    End Sub
    Private Sub tvAutorizacionesUsuarios_InitNewRow(sender As Object, e As InitNewRowEventArgs) Handles tvAutorizacionesUsuarios.InitNewRow
        ' Same defaults for user rows: all seven flags start False.
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "PermitirConsultas", False)
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "PermitirNuevos", False)
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "PermitirModificaciones", False)
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "PermitirEliminaciones", False)
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "PermitirExportar", False)
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "PermitirImpresiones", False)
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "OtrosPermisos", False)
    End Sub
End Class

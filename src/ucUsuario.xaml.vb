''' <summary>
''' Edits one user record. EstableceDCPrincipal binds either a new usuarios entity in Insertar state
''' or, in Navegar state, the row whose id came to the constructor. That row is read from the
''' context ObtieneBD opens on the first entry of dcn.BasesDatos. EstableceDataContextSecundarios
''' fills the group and theme combos from the same context. Because bd stays Nothing until ObtieneBD
''' runs, ObtieneBD must be called before either of them, and before ObtienePermisos. After a save,
''' DespuesGuardar keeps the saved row's id, so a later reload shows that row rather than a blank
''' record.
''' </summary>
Public Class ucUsuario

    Dim bd As bdVelsaNor.velsanorEntities

    Private _idUsuario As Integer?
    Sub New(ByVal idUsuario As Integer?)
        InitializeComponent()
        _idUsuario = idUsuario
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Insertar Then
                Return "Usuario.Nuevo"
            Else
                ' Outside Insertar state, DataContext must hold a usuarios entity, or this cast
                ' fails.
                Return "Usuario." & CType(DataContext, bdVelsaNor.usuarios).idUsuario.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Usuario"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "usuarios"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)
        cbGrupo.ItemsSource = bd.gruposusuarios.OrderBy(Function(x) x.Descripcion).ToList
        cbTema.ItemsSource = (From en In bd.enumeraciones Where en.gruposenumeraciones.Grupo = "TEMAS").ToList
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Usuario"
    End Sub

    Public Overrides Sub Cargado()
        Tipo_ucControlBusqueda = GetType(ucUsuarios)
    End Sub

    Private Sub ucUsuario_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        _idUsuario = CType(DataContext, bdVelsaNor.usuarios).idUsuario
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False,
               Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As EstadosAplicacion
        ' FuerzaNuevo also clears the kept id, so a later reload without it stays on a new record
        ' instead of going back to the previous user.
        If FuerzaNuevo OrElse Not _idUsuario.HasValue Then
            _idUsuario = Nothing
            DataContext = New bdVelsaNor.usuarios
            Return EstadosAplicacion.Insertar
        End If
        ' First throws InvalidOperationException when no row has this id.
        DataContext = bd.usuarios.First(Function(x) x.idUsuario = _idUsuario.Value)
        Return EstadosAplicacion.Navegar
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdVelsaNor.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return Comun.ObtienePermisos(bd, "AP.ADMINISTRADORES", bdVelsaNor.Utilidades.idUsuario)
    End Function

End Class

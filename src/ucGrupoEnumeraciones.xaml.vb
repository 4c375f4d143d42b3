' Edits one enumeration group and its enumerations. The constructor stores an optional group id.
' ObtieneBD opens a context into bd. EstableceDCPrincipal either loads the matching
' gruposenumeraciones row or makes a new one, then binds it and its enumeraciones collection to
' the grid. The edit path reads bd, so ObtieneBD must run first. After a save, the stored id is
' refreshed so the next reload fetches the saved row instead of creating another.
Imports bdVelsaNor
Imports tsWPF
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Bars
Public Class ucGrupoEnumeraciones
    Private bd As velsanorEntities
    ''' <summary>
    ''' Nothing means a new group; set by the constructor and overwritten after each save.
    ''' </summary>
    Private _idGrupo As Integer?
    Public Sub New(idGrupo As Integer?)
        _idGrupo = idGrupo

        ' Llamada requerida por el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' Outside Nuevo, DataContext must be a gruposenumeraciones, e.g. id 7 gives
            ' "GrupoEnumeraciones.7".
            If Estado = EstadosAplicacion.Nuevo Then
                Return "GrupoEnumeraciones.Nuevo"
            Else
                Return "GrupoEnumeraciones." & CType(DataContext, gruposenumeraciones).idGrupoEnumeracion.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Grupo Enumeraciones"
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
        ' Only Edicion shows the group's Grupo value; every other state shows the new-record
        ' caption.
        If Estado = EstadosAplicacion.Edicion Then
            Dim gr As gruposenumeraciones = DataContext
            docpanel.Caption = "Grupo Enumeraciones " & gr.Grupo.ToString
        Else
            docpanel.Caption = "Grupo Enumeraciones. Nuevo"
        End If
    End Sub

    Public Overrides Sub Cargado()
        ' Points Tipo_ucControlBusqueda at the group list control.
        Tipo_ucControlBusqueda = GetType(ucGruposEnumeraciones)
    End Sub

    Private Sub ucGrupoEnumeraciones_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        Dim gr As gruposenumeraciones = DataContext
        ' Captures the id the saved entity now holds, so a later EstableceDCPrincipal without
        ' FuerzaNuevo takes the edit branch.
        _idGrupo = gr.idGrupoEnumeracion
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        ' This local shadows the inherited Estado; it is returned, not assigned to the property.
        Dim Estado As EstadosAplicacion
        Dim gr As gruposenumeraciones
        If FuerzaNuevo OrElse _idGrupo.HasValue = False Then
            gr = New gruposenumeraciones
            Estado = EstadosAplicacion.Nuevo
        Else
            ' First throws if no row has this id, for instance when the group was removed
            ' meanwhile.
            gr = (From X In bd.gruposenumeraciones Where X.idGrupoEnumeracion = _idGrupo).First
            Estado = EstadosAplicacion.Edicion
        End If
        DataContext = gr
        ' The grid edits the group's own enumeraciones collection, for new and existing groups
        ' alike.
        gcEnumeraciones.ItemsSource = gr.enumeraciones

        Return Estado
    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Each call builds a fresh context on the first entry of Comun.dcn.BasesDatos and replaces
        ' bd.
        bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return Comun.ObtienePermisos(bd, "AP.ADMINISTRADORES", Utilidades.idUsuario)
    End Function

End Class

Imports DevExpress.Data.Linq
Imports System.Data.Entity
Imports System.Data.Objects.SqlClient
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports DevExpress.Printing.Core
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports System.Data.Entity.Validation

Public Class ucGrupoUsuarios

    Dim bd As bdVelsaNor.velsanorEntities

    Private _idGrupo As Integer?
    Sub New(ByVal idGrupo As Integer?)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _idGrupo = idGrupo


    End Sub

    ''' <summary>
    ''' Devuelve el identificador del registro principal de este control. Si el control está en modo
    ''' inserción debe devolver "Nuevo". Se utiliza para posicionarse y seleccionar el registro adecuado
    ''' una vez que se cierra el control
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Insertar Then
                Return "GrupoUsuario.Nuevo"
            Else
                ' Assumes DataContext holds a gruposusuarios; for group 7 this gives
                ' "GrupoUsuario.7".
                Return "GrupoUsuario." & CType(DataContext, bdVelsaNor.gruposusuarios).idGrupo.ToString
            End If
        End Get
    End Property

    ''' <summary>
    ''' Descripción del registro
    ''' </summary>
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Grupo Usuarios"
        End Get
    End Property

    ''' <summary>
    ''' Obtiene el nombre de la tabla principal de este control. Si sólo controla una tabla, no hay
    ''' necesidad de implementarla ya que el nombre se obtiene de la información de la entidad del DataContext
    ''' que es correcta. Si el control pudiera controlar más de una tabla entonces hay que implementarla.
    ''' Se utiliza por ejemplo en el botón de historial de cambios 
    ''' </summary>
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "gruposusuarios"
        End Get
    End Property

    ''' <summary>
    ''' Para aquellos controles que necesiten carga de su combles para ello la BD está abierta
    ''' Esta función se llama antes de lanzar el thread de BD, por una parte y después de cargarse
    ''' el principal para hacer el resto de consultas. Todo de modo transparente a la interfaz
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)

        cbGrupoMenu.ItemsSource = bd.gruposmenus.OrderBy(Function(x) x.Descripcion).ToList

    End Sub

    ''' <summary>
    ''' Estable el título del control
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Grupo Usuarios"
    End Sub

    ''' <summary>
    ''' Se llama después de cargarse el control
    ''' </summary>
    Public Overrides Sub Cargado()
        Tipo_ucControlBusqueda = GetType(ucGruposUsuarios)

    End Sub


    Private Sub ucGrupoUsuarios_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        Dim registro As bdVelsaNor.gruposusuarios = DataContext
        ' Keeps the saved group's id so the next EstableceDCPrincipal reloads this record instead
        ' of building a new one.
        _idGrupo = registro.idGrupo
    End Sub

    ''' <summary>
    ''' Establece el DataContext principal de este control
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False,
               Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As EstadosAplicacion

        ' This local hides the control's Estado property; the value is only returned here, not
        ' stored.
        Dim Estado As EstadosAplicacion
        Dim itm As bdVelsaNor.gruposusuarios

        If FuerzaNuevo OrElse Not _idGrupo.HasValue Then
            itm = New bdVelsaNor.gruposusuarios
            DataContext = itm

            ' Cleared so that a forced new record is not tied to the group shown before.
            _idGrupo = Nothing
            Estado = EstadosAplicacion.Insertar
        Else
            ' First throws if no group has this id, so _idGrupo must point to an existing row.
            itm = (From x In bd.gruposusuarios Where x.idGrupo = _idGrupo.Value).First
            Estado = EstadosAplicacion.Navegar
        End If

        ' ToList copies the users, so later changes to the group's collection appear in the grid
        ' only after a reload.
        gcusuarios.ItemsSource = itm.usuarios.ToList
        Me.DataContext = itm

        Return Estado

    End Function

    ''' <summary>
    ''' Debe devolver un objeto con una conexión nueva a la BD o la que utilice este control
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        ' Replaces the context field that the list, record and permission queries in this control
        ' all read.
        bd = bdVelsaNor.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    ''' <summary>
    ''' Permite fijar los permisos para este control
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions depend on the current user's standing in "AP.ADMINISTRADORES".
        Return Comun.ObtienePermisos(bd, "AP.ADMINISTRADORES", bdVelsaNor.Utilidades.idUsuario)
    End Function


End Class

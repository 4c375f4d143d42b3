' Holds shared state for the screens: two BBDD handles, client configuration and connection data,
' extra parameters, the session id, the start window and a DocumentGroup. It also opens screens
' through FuncionesDinamicas, logs errors, and works out a user's rights for a permission given by
' id or by code. Both permission overloads follow the same precedence: a user named supervisor
' gets every right. Otherwise the user's own authorization row decides; failing that, the row for
' the user's group decides; and with neither, every right is false.
Imports tsl5.Combo
Imports tsl5.Datos
Imports tsl5.Cadenas
Imports tsl5.Aplicacion
Imports tsl5.Log

Imports tsl5.Login
Imports bdVelsaNor
Imports DevExpress.Xpf.Docking

Partial Public Class Comun

    Friend Shared bdtsproc As BBDD
    Friend Shared bdRecaud As BBDD
    ''' <summary>
    ''' Both properties start with a new instance, so they are not Nothing unless something assigns
    ''' Nothing later.
    ''' </summary>
    Friend Shared Property dcfg As DatosConfiguracionCliente = New DatosConfiguracionCliente
    Friend Shared Property dcn As DatosConexionCliente = New DatosConexionCliente
    ''' <summary>
    '''     Parámetros adicionales
    ''' </summary>
    Friend Shared OtrosParametros As String = ""

    ''' <summary>
    ''' Stays 0 until assigned.
    ''' </summary>
    Friend Shared idSesion As Integer

    Public Shared dwi As dxwInicio

    Private Shared NumeroCopias As Integer

    Public Shared Property dg As DocumentGroup

    ''' <summary>
    ''' The parameter has the same name as the shared field OtrosParametros and hides it, so the
    ''' argument is what gets passed on, not the field.
    ''' </summary>
    Friend Shared Sub AbrirAP(uc As tsWPF.tsUserControl, OtrosParametros As String)
        FuncionesDinamicas.AbrirAP(uc, OtrosParametros)
    End Sub

    ' Records an error no screen handled; the caller shows its own message.
    Friend Shared Sub ErrorNoControladoAp(ex As Exception)
        ' ex.ToString includes the exception type, message, inner exceptions and stack trace, so
        ' the log keeps more than the message alone.
        Registro.Escribe(ex.ToString)
    End Sub

    ' Lays out a screen that opens. It is shown inside dxwInicio's dock, which carries the user's zoom (restored at
    ' sign-in, saved by ucCambioContrasenna), so the screen is not scaled again.
    Friend Shared Sub Diseño(uc As tsWPF.tsUserControl)
    End Sub

    ''' <summary>
    ''' Example: a non-supervisor user with no row of their own for idPermiso, whose group's row
    ''' allows only consultations, gets Consultar True and every other flag False.
    ''' </summary>
    Public Shared Function ObtienePermisos(bd As velsanorEntities, idPermiso As Integer?, idUsuario As Integer) As tsWPF.Permisos
        Dim p As New tsWPF.Permisos
        ' First throws if no user has this id. ToLower makes the name check case-insensitive, so
        ' "Supervisor" also gets full rights.
        If bd.usuarios.Where(Function(u) u.idUsuario = idUsuario).First.Usuario.ToLower = "supervisor" Then
            p.Consultar = True
            p.Eliminar = True
            p.Nuevos = True
            p.Otros = True
            p.Modificar = True
            p.Impresion = True
            p.Exportar = True
        Else
            ' This check runs only after the supervisor test, so a Nothing id still gives the
            ' supervisor everything while every other user gets nothing.
            If idPermiso Is Nothing Then
                p.Consultar = False
                p.Eliminar = False
                p.Nuevos = False
                p.Otros = False
                p.Modificar = False
                p.Impresion = False
                p.Exportar = False
            Else
                ' Authorizations are filtered by both permission and user. If several rows match,
                ' only the first one's flags are used.
                Dim u = bd.autorizacionesusuarios.Where(Function(a) a.permisos.idPermiso = idPermiso And a.idUsuario = idUsuario)
                If u.Count = 0 Then
                    ' The group is looked up only when the user has no row of their own.
                    ' idGrupo.Value throws when the user has no group.
                    Dim gu = bd.usuarios.Where(Function(us) us.idUsuario = idUsuario).First.idGrupo.Value
                    Dim g = bd.autorizacionesgrupos.Where(Function(a) a.permisos.idPermiso = idPermiso And a.idGrupo = gu)
                    ' Neither a user row nor a group row means every flag is False.
                    If g.Count = 0 Then
                        p.Consultar = False
                        p.Eliminar = False
                        p.Nuevos = False
                        p.Otros = False
                        p.Modificar = False
                        p.Impresion = False
                        p.Exportar = False
                    Else
                        p.Consultar = g.First.PermitirConsultas
                        p.Eliminar = g.First.PermitirEliminaciones
                        p.Nuevos = g.First.PermitirNuevos
                        p.Otros = g.First.OtrosPermisos
                        p.Modificar = g.First.PermitirModificaciones
                        p.Impresion = g.First.PermitirImpresiones
                        p.Exportar = g.First.PermitirExportar
                    End If
                Else
                    p.Consultar = u.First.PermitirConsultas
                    p.Eliminar = u.First.PermitirEliminaciones
                    p.Nuevos = u.First.PermitirNuevos
                    p.Otros = u.First.OtrosPermisos
                    p.Modificar = u.First.PermitirModificaciones
                    p.Impresion = u.First.PermitirImpresiones
                    p.Exportar = u.First.PermitirExportar
                End If
            End If
        End If

        Return p
    End Function

    ''' <summary>
    '''     Obtiene los permisos segun el codigo del permiso
    ''' </summary>
    ''' <param name="bd">Base de datos</param>
    ''' <param name="Codigo">Codigo del permiso</param>
    ''' <param name="idUsuario">Identificador del usuario</param>
    ''' <returns>Permisos generado para el usuario/codigo de permiso</returns>
    Public Shared Function ObtienePermisos(bd As velsanorEntities, Codigo As String, idUsuario As Integer) As tsWPF.Permisos
        Dim p As New tsWPF.Permisos
        If bd.usuarios.Where(Function(u) u.idUsuario = idUsuario).First.Usuario.ToLower = "supervisor" Then
            p.Consultar = True
            p.Eliminar = True
            p.Nuevos = True
            p.Otros = True
            p.Modificar = True
            p.Impresion = True
            ' The supervisor gets every right, as in the overload by id.
            p.Exportar = True
        Else
            Dim u = bd.autorizacionesusuarios.Where(
                Function(a) a.permisos.CodigoPermiso = Codigo And a.idUsuario = idUsuario)
            ' A user-level row overrides the group, even if it grants fewer rights.
            If u.Count = 0 Then
                Dim gu = bd.usuarios.Where(Function(us) us.idUsuario = idUsuario).First.idGrupo.Value
                Dim g = bd.autorizacionesgrupos.Where(
                    Function(a) a.permisos.CodigoPermiso = Codigo And a.idGrupo = gu)
                ' With no row for the user or their group under this code, all rights are denied.
                If g.Count = 0 Then
                    p.Consultar = False
                    p.Eliminar = False
                    p.Nuevos = False
                    p.Otros = False
                    p.Modificar = False
                    p.Impresion = False
                    p.Exportar = False
                Else
                    p.Consultar = g.First.PermitirConsultas
                    p.Eliminar = g.First.PermitirEliminaciones
                    p.Nuevos = g.First.PermitirNuevos
                    p.Otros = g.First.OtrosPermisos
                    p.Modificar = g.First.PermitirModificaciones
                    p.Impresion = g.First.PermitirImpresiones
                    p.Exportar = g.First.PermitirExportar
                End If
            Else
                p.Consultar = u.First.PermitirConsultas
                p.Eliminar = u.First.PermitirEliminaciones
                p.Nuevos = u.First.PermitirNuevos
                p.Otros = u.First.OtrosPermisos
                p.Modificar = u.First.PermitirModificaciones
                p.Impresion = u.First.PermitirImpresiones
                p.Exportar = u.First.PermitirExportar
            End If
        End If

        ' Every flag has been set on each path before the object is returned.
        Return p
    End Function

End Class

' Lists settlement reading incidents that match a search text, a date range and a pending-only
' switch, and lets the user archive the selected ones. The filter values are read from the editors
' and passed to ObtieneIncidenciasLecturasLiquidaciones, which builds one composed query. It runs
' either on a worker task or on the UI thread under a splash screen, and the resulting list is
' bound to the grid. The bd context field is assigned only in ObtieneBD, so that call must come
' first. The same context then serves the query, the permission lookup, the server clock and the
' SaveChanges of the archive action.
Imports DevExpress.Xpf.Core
Imports System.ComponentModel
Imports DevExpress.Xpf.Editors
Imports DevExpress.Data
Imports System.Linq.Dynamic
Imports System.Linq.Expressions
Imports System.Windows
Imports bdVelsaNor
Imports tsWPF
Imports tsl5
Imports tsl5.Extensiones

Public Class ucincidenciasliquidaciones
    Inherits tsUserControl


    ''' <summary>
    ''' Shared context. Because the query reads this field rather than its DataContext argument, the
    ''' rows bound to the grid are tracked here, and the archive action's SaveChanges commits the
    ''' changes made to them.
    ''' </summary>
    Dim bd As velsanorEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "incidenciaslecturasliquidaciones"
        End Get
    End Property


    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Incidencias de Lectura de Liquidaciones"
        End Get
    End Property

#Disable Warning BC42305 ' Al implementar "NombreTablaBase" en "Public Overrides ReadOnly Property NombreTablaBase As String", agregue "ByVal" como se usa en "Public ReadOnly Property NombreTablaBase As String".
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "incidenciaslecturasliquidaciones"
        End Get
    End Property
#Enable Warning BC42305 ' Al implementar "NombreTablaBase" en "Public Overrides ReadOnly Property NombreTablaBase As String", agregue "ByVal" como se usa en "Public ReadOnly Property NombreTablaBase As String".

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' The single action has idAccion 1, which is the Case handled in
        ' ucincidenciasliquidaciones_EjecutarAccion, and it is preselected in the toolbar editor.
        Dim accs As New List(Of Accion) From {New Accion With {.idAccion = 1, .Descripcion = "ARCHIVAR INCIDENCIAS SELECCIONADAS"}}
        ContenedorAplicacion.cbAcciones.ItemsSource = accs
        ContenedorAplicacion.beAcciones.EditValue = accs.First.idAccion
    End Sub


    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Incidencias de Lectura de Liquidaciones"
    End Sub
    Public Overrides Sub Cargado()
        ' Save is hidden because rows are only changed through the archive action, which commits
        ' on its own.
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
        GridSeleccion = gc
    End Sub
    ''' <summary>
    ''' Only a background call loads data; a foreground call returns Cargado without querying,
    ''' leaving the grid to be filled by the search button. The async load is not awaited, so
    ''' Cargado is returned before the rows arrive.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        If Background Then
            ObtieneIncidenciasLecturasLiquidacionesAsync(bd, Background)
        End If
        Return EstadosAplicacion.Cargado
    End Function

    ''' <summary>
    ''' Runs the query up to four times: each failure bumps the counter, and the fourth one is thrown
    ''' to the caller, which shows it.
    ''' </summary>
    Public Function ObtieneIncidenciasLecturasLiquidaciones(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?, SoloPendientes As Boolean) As List(Of incidenciaslecturasliquidaciones)
        ' Each Where below is added to this IQueryable, so the filters combine as AND and run as a
        ' single query when ToList executes.
        Dim query As IQueryable(Of incidenciaslecturasliquidaciones)
        Dim Lista As New List(Of incidenciaslecturasliquidaciones)
        Dim intentos = 0
        Do
            Try
                'consulta inicial
                If TextoBusqueda <> "" Then
                    Dim args(0) As Object
                    Dim campos() As String = {"liquidaciones.idConciliacion"}
                    Dim camposTexto() As String = {"liquidaciones.entidades.Nombre"}
                    ' The search text is matched against the settlement's idConciliacion and entidades.Nombre and
                    ' used as a dynamic Where string.
                    Dim whereClause As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, campos, camposTexto, Nothing, Nothing)
                    query = bd.incidenciaslecturasliquidaciones.Where(whereClause, args).AsQueryable
                Else
                    query = bd.incidenciaslecturasliquidaciones.AsQueryable
                End If
                'condiciones extra si las hubiera

                If FechaInicio IsNot Nothing Then
                    ' Both date bounds are inclusive. With the defaults set when pending-only is
                    ' unchecked, a server date of 15 June gives 15 May 00:00 through 15 June
                    ' 00:00, so a Fecha later on 15 June with a time part falls outside.
                    query = query.Where(Function(l) l.Fecha >= FechaInicio.Value)
                End If

                If FechaFin IsNot Nothing Then
                    query = query.Where(Function(l) l.Fecha <= FechaFin.Value)
                End If


                If SoloPendientes Then
                    ' Pending means FechaArchivado is still empty, and that is exactly the field
                    ' the archive action fills in.
                    query = query.Where(Function(l) l.FechaArchivado.HasValue = False)
                End If


                'a) esto provoca la consulta y el posterior volcado en la lista.
                'Hay que tener en cuenta que segun lo colocas antes o despues 
                'afecta al rendimiento de las consultas, y sobre todo a las combinaciones
                'de múltiples where. 
                Lista = query.ToList
                Exit Do

            Catch e As Exception
                intentos = intentos + 1
                ' Only reached from the Catch, so the first three failures retry at once with no
                ' pause; the fourth is thrown to the caller, which shows it.
                If intentos > 3 Then
                    Throw
                End If
            End Try
        Loop While True
        Return Lista
    End Function

    Public Async Sub ObtieneIncidenciasLecturasLiquidacionesAsync(bd As velsanorEntities, Background As Boolean)
        Try
            Dim Lista As New List(Of incidenciaslecturasliquidaciones)
            ' All filter values are read here on the UI thread, before Task.Run, because WPF
            ' editors cannot be read from the worker thread.
            Dim TextoBusqueda As String = ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Date? = DirectCast(teFechaInicial.EditValue, Date?)
            Dim FechaFin As Date? = DirectCast(teFechaFinal.EditValue, Date?)
            Dim SoloPendientes As Boolean = cbSoloPendientes.IsChecked.Value
            If Background Then
                ' The background path disables the container instead of showing a splash; Finally
                ' re-enables it on both paths.
                ContenedorAplicacion.IsEnabled = False
                ' The lambda assigns the captured Lista. After the Await, execution resumes on the
                ' UI thread, so setting gc.ItemsSource below is allowed.
                Await Task.Run(Sub() Lista = ObtieneIncidenciasLecturasLiquidaciones(bd, Background, TextoBusqueda, FechaInicio, FechaFin, SoloPendientes))
            Else
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)()
                End If
                DXSplashScreen.SetState("Buscando Facturas Emitidas ...")
                Lista = ObtieneIncidenciasLecturasLiquidaciones(bd, Background, TextoBusqueda, FechaInicio, FechaFin, SoloPendientes)
            End If
            gc.ItemsSource = Lista
            Me.DataContext = Lista
        Catch ex As Exception
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try
    End Sub

    Public Overrides Function ObtieneBD() As Object
        ' Opens a new connection on the first configured database and keeps it in the shared field
        ' that the other members use.
        bd = bdVelsaNor.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions come from the ADMINISTRATIVOS group for the current user. Delete and new are
        ' then turned off, since this screen only lists and archives rows.
        Dim p = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.idUsuario)
        p.Eliminar = False
        p.Nuevos = False
        Return p
    End Function


    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneIncidenciasLecturasLiquidacionesAsync(bd, False)
    End Sub

    Private Sub cbSoloPendientes_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles cbSoloPendientes.EditValueChanged
        ' When pending-only is switched off, archived rows become visible too. Any empty date is
        ' then filled from the server clock, for example a server date of 15 June gives 15 May to
        ' 15 June.
        If Not cbSoloPendientes.IsChecked Then
            If teFechaInicial.EditValue Is Nothing Then
                teFechaInicial.EditValue = bdVelsaNor.Utilidades.AhoraSqlServer(bd).Date.AddMonths(-1)
            End If
            If teFechaFinal.EditValue Is Nothing Then
                teFechaFinal.EditValue = bdVelsaNor.Utilidades.AhoraSqlServer(bd).Date
            End If
        End If
    End Sub


    Private Sub ucincidenciasliquidaciones_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion

            Case 1
                Try
                    ' One server timestamp is taken before the loop, so every row archived in this
                    ' run gets the same FechaArchivado.
                    Dim ts = bdVelsaNor.Utilidades.AhoraSqlServer(bd)
                    Dim lista = gc.ElementosSeleccionados.Cast(Of incidenciaslecturasliquidaciones).ToList
                    ' An empty selection is raised as an exception so that the Catch shows it as
                    ' an "Atención" message.
                    If lista.Count = 0 Then Throw New Exception("Marque primero las incidencias no archivadas (Columna Seleccionar)")
                    If Not DXSplashScreen.IsActive Then
                        DXSplashScreen.Show(Of SplashScreenJalberen)()
                    End If
                    DXSplashScreen.SetState("Archivando Incidencias ...")
                    For Each i In lista
                        i.FechaArchivado = ts
                        i.idUsuarioArchivo = bdVelsaNor.Utilidades.idUsuario
                    Next
                    ' A single SaveChanges commits every modified row in one call.
                    bd.SaveChanges()
                    ' The False path of the reload contains no Await, so it completes, including
                    ' its own splash handling, before this call returns. If pending-only is on,
                    ' the rows just archived drop out of the refreshed list.
                    ObtieneIncidenciasLecturasLiquidacionesAsync(bd, False)
                Catch ex As Exception
                    If DXSplashScreen.IsActive Then
                        DXSplashScreen.Close()
                    End If
                    DXMessageBox.Show(ex.Message, "Atención")
                Finally
                    If DXSplashScreen.IsActive Then
                        DXSplashScreen.Close()
                    End If
                End Try
        End Select
    End Sub

End Class

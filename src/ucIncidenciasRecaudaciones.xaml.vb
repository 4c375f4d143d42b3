' Lists incidents recorded against counting-machine readings of deposits, filtered by search text,
' date range and a pending-only flag, and lets the user archive the rows they select. The field bd
' is set by ObtieneBD, and every query, permission lookup, server-time read and save goes through
' it. Each load goes through ObtieneIncidenciasLecturasRecaudacionesAsync. It reads the filter
' controls and runs ObtieneIncidenciasLecturasRecaudaciones, either on a worker task or in the
' foreground behind a splash screen. It then binds the resulting list to grid gc and to
' DataContext. Archiving stamps the selected rows with the server time and the current user, saves
' them through bd and reloads.
Imports System.ComponentModel
Imports System.Data.Entity
Imports tsWPF.Utilidades
Imports bdVelsaNor
Imports bdVelsaNor.Utilidades
Imports tsl5.Extensiones


Public Class ucIncidenciasRecaudaciones
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' The context used for queries and SaveChanges. The archive action edits rows loaded through
    ''' this context, and only ObtieneBD assigns it.
    ''' </summary>
    Dim bd As velsanorEntities
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "incidenciaslecturasrecaudaciones"
        End Get

    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Incidencias Lectura Máquinas Contadoras"
        End Get
    End Property


    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "incidenciaslecturasrecaudaciones"
        End Get
    End Property

    ''' <summary>
    ''' Offers a single action. Its id 1 is the only case handled in
    ''' ucIncidenciasRecaudaciones_EjecutarAccion, and it is preselected in beAcciones.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        Dim l As New List(Of tsWPF.Accion)
        l.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "ARCHIVAR INCIDENCIAS SELECCIONADAS"})

        CType(ContenedorAplicacion.cbAcciones, DevExpress.Xpf.Editors.Settings.LookUpEditSettingsBase).ItemsSource = l
        ContenedorAplicacion.beAcciones.EditValue = l.First.idAccion

    End Sub


    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Incidencias Lectura Máquinas Contadoras"
    End Sub

    ''' <summary>
    ''' The save button is hidden because changes here are saved only by the archive action. gc is
    ''' registered as the selection grid, and the archive action reads its ElementosSeleccionados.
    ''' </summary>
    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False

        Me.GridSeleccion = gc

    End Sub

    ''' <summary>
    ''' Loads data only when called with Background set. Otherwise it returns Modificando and leaves
    ''' the grid as it is until Buscar is pressed. FuerzaNuevo and Refrescar do not affect the
    ''' result.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As tsWPF.EstadosAplicacion

        If Background Then
            ObtieneIncidenciasLecturasRecaudacionesAsync(bd, Background)
        End If
        Return tsWPF.EstadosAplicacion.Modificando
    End Function

    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it. On the foreground path there is no
    ''' Await, so it runs to completion before returning.
    ''' </summary>
    Public Async Sub ObtieneIncidenciasLecturasRecaudacionesAsync(bd As bdVelsaNor.velsanorEntities, Background As Boolean)
        Try
            Dim l As New List(Of bdVelsaNor.incidenciaslecturasrecaudaciones)
            ' Filter values are read here, before Task.Run, because the editors belong to the UI
            ' thread.
            Dim TextoBusqueda As String = ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Date? = DirectCast(teFechaInicial.EditValue, Date?)
            Dim FechaFin As Date? = DirectCast(teFechaFinal.EditValue, Date?)
            Dim SoloPendientes As Boolean = cbSoloPendientes.IsChecked.Value

            If Background Then
                ' The container is disabled while the worker task runs. Finally re-enables it on
                ' both paths.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   l = ObtieneIncidenciasLecturasRecaudaciones(bd, Background, TextoBusqueda, FechaInicio, FechaFin, SoloPendientes)
                               End Sub)
            Else
                If DevExpress.Xpf.Core.DXSplashScreen.IsActive = False Then
                    DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation:=WindowStartupLocation.CenterScreen)
                End If
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Incidencias en Lectura Máquinas Contadoras ...")
                l = ObtieneIncidenciasLecturasRecaudaciones(bd, Background, TextoBusqueda, FechaInicio, FechaFin, SoloPendientes)
            End If

            ' Runs after the Await has resumed on the UI thread, so setting the grid source and
            ' DataContext is done from the control's own thread.
            gc.ItemsSource = l
            Me.DataContext = l
        Catch ex As Exception
            ' The splash is closed before the error box is shown. The IsActive check in Finally
            ' keeps it from being closed a second time.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
        End Try
    End Sub

    Public Function ObtieneIncidenciasLecturasRecaudaciones(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?, SoloPendientes As Boolean) As List(Of bdVelsaNor.incidenciaslecturasrecaudaciones)
        Dim Datos As IQueryable(Of bdVelsaNor.incidenciaslecturasrecaudaciones)
        Dim Lista As New List(Of bdVelsaNor.incidenciaslecturasrecaudaciones)
        Dim Intentos As Integer


        ' Up to four attempts in all: a failure raises Intentos to 1, 2 and 3 and retries, and
        ' the fourth failure is thrown to the caller, which shows it.
        Do While True
            Try
                ' In Visual Basic, Nothing compares equal to "", so a missing search text also
                ' skips the Dynamic LINQ filter.
                If TextoBusqueda <> "" Then
                    Dim vParametros() As Object = New Object(0) {}

                    Dim CamposBusquedaNumero() As String = New String() {"recaudaciones.idConciliacion"}
                    Dim CamposBusquedaTexto() As String = New String() {"recaudaciones.entidades.Nombre"}
                    ' The Dynamic LINQ filter searches the deposit's idConciliacion as a number and
                    ' its entidades.Nombre as text. The tbCamposBusqueda label lists these same
                    ' fields, so change both together.
                    Dim textofinal As String = GeneraExpresionBusqueda(TextoBusqueda, CamposBusquedaNumero, CamposBusquedaTexto, Nothing, Nothing)


                    Datos = bd.incidenciaslecturasrecaudaciones.Where(textofinal, vParametros).AsQueryable
                Else

                    Datos = bd.incidenciaslecturasrecaudaciones.AsQueryable
                End If
                'Era cuestión de filtrar
                If FechaInicio IsNot Nothing Then
                    ' Both date bounds are inclusive. If Fecha carries a time of day, a FechaFin
                    ' at midnight excludes rows later on that same day: with FechaFin 00:00, a row
                    ' at 10:00 that day is left out.
                    Datos = Datos.Where(Function(l) l.Fecha >= FechaInicio.Value)
                End If
                If FechaFin IsNot Nothing Then
                    Datos = Datos.Where(Function(l) l.Fecha <= FechaFin.Value)
                End If
                If SoloPendientes Then
                    ' Pending means not yet archived. Archiving sets FechaArchivado, so after the
                    ' reload those rows drop out while the box is checked.
                    Datos = Datos.Where(Function(l) l.FechaArchivado.HasValue = False)

                End If
                ' The query executes only here, so this is where database errors surface and lead
                ' to a retry.
                Lista = Datos.ToList
            Catch ex As Exception
                Intentos += 1
                If Intentos > 3 Then
                    Throw
                Else
                    ' Retries immediately with no delay, rebuilding the whole query from the start
                    ' of the loop.
                    Continue Do
                End If
            End Try

            Exit Do
        Loop
        Return Lista
    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Opens a fresh context on the first configured database and replaces bd, so entities
        ' loaded earlier are no longer tracked by it.
        bd = NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function


    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos
        ' Uses the permissions of the ADMINISTRATIVOS group for the current user, then turns off
        ' delete and new, because rows here are only archived.
        p = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", idUsuario)
        p.Eliminar = False
        p.Nuevos = False
        Return p
    End Function


    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneIncidenciasLecturasRecaudacionesAsync(bd, False)
    End Sub


    Private Sub ucIncidenciasRecaudaciones_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Dim Ahora As Date
        Dim l As List(Of bdVelsaNor.incidenciaslecturasrecaudaciones)
        Try
            Select Case idAccion
                ' Any other idAccion falls through and does nothing.
                Case 1 'Archivar Incidencia


                    ' Taken once from SQL Server, so every archived row in this batch gets the
                    ' same timestamp.
                    Ahora = AhoraSqlServer(bd)
                    l = gc.ElementosSeleccionados.Cast(Of bdVelsaNor.incidenciaslecturasrecaudaciones).ToList

                    If l.Count = 0 Then
                        ' Thrown to reach the Catch below, which shows the message under
                        ' "Atención".
                        Throw New Exception("Marque primero las incidencias no archivadas (Columna Seleccionar)")
                    End If

                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive = False Then
                        DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation:=WindowStartupLocation.CenterScreen)
                    End If

                    DevExpress.Xpf.Core.DXSplashScreen.SetState("Archivando Incidencias ...")
                    For Each RE As bdVelsaNor.incidenciaslecturasrecaudaciones In l
                        RE.FechaArchivado = Ahora
                        RE.idUsuarioArchivo = idUsuario
                    Next

                    ' Persists the changes on the tracked entities, then reloads in the foreground
                    ' so the grid reflects the new archive state.
                    bd.SaveChanges()
                    ObtieneIncidenciasLecturasRecaudacionesAsync(bd, False)

            End Select

        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If

            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Atención")
        Finally

            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If

        End Try
    End Sub

    Private Sub cbSoloPendientes_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles cbSoloPendientes.EditValueChanged
        ' When pending-only is unchecked, any empty date is filled from the server date to bound
        ' the query to the last month. For example, a server date of 31 March gives a start of 28
        ' or 29 February, because AddMonths clamps to the end of the month.
        If Not (cbSoloPendientes.IsChecked) Then

            If teFechaInicial.EditValue Is Nothing Then
                teFechaInicial.EditValue = AhoraSqlServer(bd).Date.AddMonths(-1)
            End If

            If teFechaFinal.EditValue Is Nothing Then
                teFechaFinal.EditValue = AhoraSqlServer(bd).Date
            End If

        End If
    End Sub


    Private Sub ucIncidenciasRecaudaciones_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim FieldName As String

        FieldName = Celda.Column.FieldName.ToLower
        ' A click on the idRecaudacion cell opens the deposit editor for the grid's current row.
        Select Case FieldName
            Case "idrecaudacion"
                Dim idRecaudacion = CType(gc.CurrentItem, incidenciaslecturasrecaudaciones).idRecaudacion

                ' Rows with no linked deposit open nothing.
                If idRecaudacion IsNot Nothing Then
                    Dim vCont As New ucRecaudacion(idRecaudacion)
                    Comun.AbrirAP(vCont, "")
                End If

        End Select
    End Sub
End Class

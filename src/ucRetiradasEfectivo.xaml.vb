' Lists cash withdrawals in a grid, filtered by search text, a date range and a pending-only
' check, and lets the user mark or unmark the selected ones as supervised. ObtieneBD creates the
' velsanorEntities context kept in bd, which the queries, permissions, server clock and
' supervision actions all share. Every load goes through ObtieneRetiradasAsync: it reads the
' filter editors, runs ObtieneRetiradas on a worker task or behind a splash screen, and binds the
' list to gc and DataContext. Link cells open one withdrawal or its liquidator's entity, and
' actions 1 and 2 reload the list after a successful update.
Imports DevExpress.Xpf.Grid
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports bdVelsaNor
Imports bdRecaudacion
Imports tsWPF.Utilidades.Varias
Imports tsl5.Extensiones.ObjetExtensions
Imports tsWPF
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports tsl5

Public Class ucRetiradasEfectivo
    Inherits tsUserControl

#Region "Declaraciones"

    'Definimos la base de datos que se usará en los métodos de la clase
    '
    Private bd As velsanorEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "RetiradasEfectivo"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Retirada Efectivo"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "recaudaciones"
        End Get
    End Property

#End Region

#Region "Inicializacion Cargado"

    ''' <summary>
    ''' The idAccion values 1 and 2 must match the Select Case in
    ''' ucRetiradasEfectivo_EjecutarAccion. The editor starts on the first action, 1.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        Dim listAcciones As New List(Of Accion)

        listAcciones.Add(New Accion With {.idAccion = 1, .Descripcion = "MARCAR COMO SUPERVISADAS LAS RETIRADAS SELECCIONADAS"})
        listAcciones.Add(New Accion With {.idAccion = 2, .Descripcion = "DESMARCAR COMO SUPERVISADAS LAS RETIRADAS SELECCIONADAS"})

        CType(ContenedorAplicacion.cbAcciones, DevExpress.Xpf.Editors.Settings.LookUpEditSettingsBase).ItemsSource = listAcciones
        ContenedorAplicacion.beAcciones.EditValue = listAcciones.First.idAccion

    End Sub


    Public Overrides Sub EstableceTitulo()
        CType(docpanel, DevExpress.Xpf.Docking.BaseLayoutItem).Caption = "Retiradas de Efectivo"
    End Sub


    Public Overrides Sub Cargado()

        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
        GridSeleccion = gc

    End Sub


    ''' <summary>
    ''' Only background loads start a query here, and its result arrives later. The state is Normal
    ''' in every case, and load errors are shown by ObtieneRetiradasAsync, not returned.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False,
                                                   Optional FuerzaNuevo As Boolean = False,
                                                   Optional Refrescar As Boolean = False) As EstadosAplicacion
        If Background Then
            ObtieneRetiradasAsync(bd, Background)
        End If
        Return EstadosAplicacion.Normal
    End Function


    'Este método obtiene las retiradas de efectivo filtradas por texto, fechas y estado de supervisión.
    'Reintenta la consulta hasta tres veces si se produce un error
    '
    Function ObtieneRetiradas(ByRef DataContext As Object,
                              BackGround As Boolean,
                              TextoBusqueda As String,
                              FechaInicio As Date?,
                              FechaFin As Date?,
                              SoloPendientes As Boolean) As List(Of V_Recaudaciones)

        Dim consulta As IQueryable(Of recaudaciones)
        Dim resultado = New List(Of V_Recaudaciones)

        Dim Intentos As Integer = 0
        Dim ExisteConsulta As Boolean = False


        ' Each pass rebuilds the whole query from scratch before running it again.
        While ExisteConsulta = False

            Try
                ' An empty search text skips the dynamic expression and starts from every row of
                ' RetiradasEfectivo. Otherwise GeneraExpresionBusqueda builds a Dynamic LINQ
                ' string over the id and the three amount fields.
                If TextoBusqueda <> "" Then
                    Dim parametros(0) As Object
                    Dim campos() As String = {NameOf(bdVelsaNor.recaudaciones.idRecaudacion),
                                         NameOf(bdVelsaNor.recaudaciones.Importe),
                                         NameOf(bdVelsaNor.recaudaciones.ImporteBilletes),
                                         NameOf(bdVelsaNor.recaudaciones.ImporteMonedas)}
                    Dim expr As String = GeneraExpresionBusqueda(TextoBusqueda, campos, Nothing, Nothing, Nothing)
                    consulta = bd.RetiradasEfectivo.Where(expr, parametros)
                Else
                    consulta = bd.RetiradasEfectivo
                End If


                If FechaInicio IsNot Nothing Then
                    ' The start date is inclusive and is compared against the meter reading date.
                    consulta = consulta.Where(Function(l) l.FechaLecturaContadora >= FechaInicio)
                End If

                If FechaFin IsNot Nothing Then
                    ' The end date is inclusive whatever the time of day. For FechaFin 10 March
                    ' the bound becomes 11 March 00:00, so a reading at 10 March 23:59 passes the
                    ' strict "<" test.
                    Dim FechaFinSiguiente As Date = FechaFin.Value.AddDays(1)
                    consulta = consulta.Where(Function(l) l.FechaLecturaContadora < FechaFinSiguiente)
                End If

                If SoloPendientes Then
                    ' A withdrawal counts as pending while it has no supervision date.
                    consulta = consulta.Where(Function(l) l.FechaSupervision Is Nothing)
                End If


                ' The query runs here, so database errors raised here reach the Catch and count as
                ' a failed attempt.
                resultado = V_Recaudaciones.Crear(consulta)

                ExisteConsulta = True


            Catch ex As Exception
                ' The retry runs at once, with no pause between attempts.
                Intentos += 1
                ' The first try plus three retries makes four attempts. The fourth failure is
                ' thrown to the caller, which shows it.
                If Intentos > 3 Then
                    Throw
                End If
            End Try
        End While

        Return resultado

    End Function

    Private Sub cbSoloPendientes_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles cbSoloPendientes.EditValueChanged
        ' When the pending-only check is cleared, only empty date editors are filled, with the
        ' last month by the server clock. With a server date of 15 May, the range becomes 15 April
        ' to 15 May.
        If Not cbSoloPendientes.IsChecked Then
            If teFechaInicial.EditValue Is Nothing Then teFechaInicial.EditValue = bdVelsaNor.Utilidades.AhoraSqlServer(bd).Date.AddMonths(-1)
            If teFechaFinal.EditValue Is Nothing Then teFechaFinal.EditValue = bdVelsaNor.Utilidades.AhoraSqlServer(bd).Date
        End If
    End Sub

    Public Overrides Function ObtieneBD() As Object
        ' Each call replaces bd with a new context on the first configured database.
        bd = bdVelsaNor.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function


    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        'En el caso de que se use pemisos para cada registro de la tabla de permisos, se puede incorporar en este
        'método la forma en la que se cargan los permisos procedentes de la tabla de permisos para el registro y 
        'el usuario actuales. 
        '
        Dim pm = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.idUsuario)
        ' The ADMINISTRATIVOS permissions of the current user are used, but deleting and creating
        ' are turned off whatever that group allows.
        pm.Eliminar = False
        pm.Nuevos = False

        Return pm

    End Function

#End Region

#Region "Operaciones CRUD"

    'Este Sub abre el registro enlazado a la celda seleccionada.
    Private Sub ucRetiradasEfectivo_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        ' Defecto is the double-click path, which always opens the current row's withdrawal.
        If Defecto Then
            'Cuando el enlace se reailiza con un doble click se ejecuta este trozo de codigo

            Dim idRecaudacion As Integer = DirectCast(gc.CurrentItem, V_Recaudaciones).Recaudacion.idRecaudacion
            Dim ap As New GestionVelsaNor.ucRetiradaEfectivo(idRecaudacion)

            AbrirAP(ap, "")

        Else
            'Cuando usamos el asistente de enlace, recibiremos una celda de navegación en el argumento que lo indica
            'y que optará por el enlace a una retirada o bien a una entidad
            '
            Select Case Celda.Column.FieldName.ToLower.Replace("recaudacion.", "")

                Case "idrecaudacion"

                    Dim idRecaudacion As Integer = DirectCast(gc.CurrentItem, V_Recaudaciones).Recaudacion.idRecaudacion
                    Dim ap As New GestionVelsaNor.ucRetiradaEfectivo(idRecaudacion)

                    AbrirAP(ap, "")

                Case "nombreentidad", "numeroconductor"

                    ' A withdrawal with no idLiquidador has no entity to open.
                    If DirectCast(gc.CurrentItem, V_Recaudaciones).Recaudacion.idLiquidador.HasValue Then
                        Dim idEntidad As Integer = DirectCast(gc.CurrentItem, V_Recaudaciones).Recaudacion.idLiquidador.Value
                        Dim ap As New GestionVelsaNor.ucEntidad(idEntidad)

                        AbrirAP(ap, "")
                    End If

            End Select

        End If

    End Sub

#End Region

#Region "Eventos de la Region Acciones"

    ''' <summary>
    ''' The grid is reloaded only when the mark or unmark call returns True, so a failed update
    ''' leaves the current rows on screen.
    ''' </summary>
    Private Sub ucRetiradasEfectivo_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion

        Select Case idAccion
            Case 1
                If MarcaRetiradasComoSupervisadas(bd, gc.ElementosSeleccionados.Cast(Of V_Recaudaciones).ToList) Then
                    ObtieneRetiradasAsync(bd, False)
                End If

            Case 2
                If DesmarcaRetiradasComoSupervisadas(bd, gc.ElementosSeleccionados.Cast(Of V_Recaudaciones).ToList) Then
                    ObtieneRetiradasAsync(bd, False)
                End If
        End Select

    End Sub

#End Region

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneRetiradasAsync(bd, False)
    End Sub

    'Obtiene las retiradas con los filtros actuales y las muestra en la rejilla
    '
    Public Async Sub ObtieneRetiradasAsync(bd As velsanorEntities, Background As Boolean)

        Try
            Dim resultado As New List(Of V_Recaudaciones)
            ' The filters are read here on the UI thread, so the worker task gets plain values and
            ' never touches the editors.
            Dim TextoBusqueda As String = ObjetoNothingAVacio(teBusqueda.EditValue)
            ' DirectCast needs the date editors to hold a Date or Nothing.
            Dim FechaInicio As Date? = DirectCast(teFechaInicial.EditValue, Date?)
            Dim FechaFin As Date? = DirectCast(teFechaFinal.EditValue, Date?)
            Dim SoloPendientes As Boolean = cbSoloPendientes.IsChecked.Value

            ' A background load disables the whole container and runs the query on a thread-pool
            ' task. A foreground load shows a splash screen and runs the query on the UI thread.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() resultado = ObtieneRetiradas(bd, Background, TextoBusqueda, FechaInicio, FechaFin, SoloPendientes))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Retiradas Efectivo ...")
                resultado = ObtieneRetiradas(bd, Background, TextoBusqueda, FechaInicio, FechaFin, SoloPendientes)
            End If

            ' After the Await, execution is back on the UI thread, so the grid can be assigned
            ' directly.
            gc.ItemsSource = resultado
            DataContext = resultado

        Catch ex As Exception
            ' The splash is closed before the message box opens.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' The container is re-enabled and the splash closed on success and error, for
            ' background and foreground loads alike.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try

    End Sub
End Class

' Shows a filtered list of conciliaciones in grid gc and lets the user give or remove conformity
' on selected rows. ObtieneBD assigns the entity context bd, which the queries, permission lookup,
' date defaults and saves all use. ObtieneConciliacionesAsync reads the filter controls on the UI
' thread. It then runs ObtieneConciliaciones either on a worker task or synchronously behind a
' splash screen, and binds the result. Grid links open detail controls, and the two container
' actions edit the loaded entities before saving them through Guardar.
Imports System.Data.Objects
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports System.Threading.Tasks
Imports System.Windows
Imports bdVelsaNor
Imports bdVelsaNor.Estados
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsl5.Extensiones
Imports tsWPF
Imports tsWPF.Utilidades

Public Class ucConciliaciones
    Inherits tsUserControl

    ''' <summary>
    ''' The rows shown in the grid are tracked by this context, so the actions change those same
    ''' objects before calling Guardar.
    ''' </summary>
    Private bd As velsanorEntities


    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Conciliaciones"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Conciliaciones"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "conciliaciones"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' The idAccion values 1 and 2 must match the Select Case in
        ' ucConciliaciones_EjecutarAccion.
        Dim Acciones As New List(Of tsWPF.Accion)
        Acciones.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "DAR CONFORMIDAD"})
        Acciones.Add(New tsWPF.Accion With {.idAccion = 2, .Descripcion = "QUITAR FECHA CONFORMIDAD DE LA CONCILIACIÓN"})
        ContenedorAplicacion.cbAcciones.ItemsSource = Acciones


        ' Preselects the first action, so "DAR CONFORMIDAD" is the default.
        ContenedorAplicacion.beAcciones.EditValue = Acciones.First.idAccion
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Conciliaciones"
    End Sub

    Public Overrides Sub Cargado()
        ' Changes are saved only through the actions, so the container's save button and state
        ' item are hidden.
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
        Me.GridSeleccion = gc
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        ' Only a background call loads data here; otherwise the grid stays empty until btBuscar is
        ' pressed. The Async Sub is not awaited, so Correcto is returned before the rows arrive.
        If Background Then
            ObtieneConciliacionesAsync(bd, Background)


        End If
        Return EstadosAplicacion.Correcto
    End Function

    ''' <summary>
    ''' A failed query is retried, for four attempts in all. The fourth failure is thrown to the
    ''' caller, which shows it.
    ''' </summary>
    Function ObtieneConciliaciones(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?, SoloPendientes As Boolean) As List(Of conciliaciones)
        ' Each attempt rebuilds the query from scratch, and attempts follow one another with no
        ' delay.
        Dim Datos As IQueryable(Of conciliaciones)
        Dim lsSalida As New List(Of conciliaciones)
        Dim intFallos As Integer = 0
        Do
            Try
                If TextoBusqueda <> "" Then
                    ' The search expression is Dynamic LINQ text from GeneraExpresionBusqueda,
                    ' matched against the numeric fields listed here with entidades.Nombre as the
                    ' ordering field.
                    Dim Parametros(0) As Object
                    Dim Campos = {"idConciliacion", "TotalRecaudacion", "TotalLiquidacion", "Diferencia"}
                    Dim CamposOrdenacion = {"entidades.Nombre"}


                    Dim Expresion As String = GeneraExpresionBusqueda(TextoBusqueda, Campos, CamposOrdenacion, Nothing, Nothing)
                    Datos = bd.conciliaciones.Where(Expresion, Parametros).AsQueryable
                Else
                    Datos = bd.conciliaciones.AsQueryable
                End If
                ' Both bounds are inclusive and optional. If FechaContable carries a time of day,
                ' a FechaFin of 31 May at midnight excludes later times on that day.
                If FechaInicio IsNot Nothing Then
                    Datos = Datos.Where(Function(l) l.FechaContable >= FechaInicio.Value)
                End If
                If FechaFin IsNot Nothing Then
                    Datos = Datos.Where(Function(l) l.FechaContable <= FechaFin.Value)
                End If
                If SoloPendientes Then
                    ' Pending means any state at or after Cobrado in the enum order.
                    Dim iEstado As EstadosConciliacion = EstadosConciliacion.Cobrado
                    Datos = Datos.Where(Function(l) l.Estado >= iEstado)
                End If

                ' The related rows are loaded eagerly. The grid columns and the
                ' pending-liquidation check in action 1 read entidades and liquidaciones from
                ' these objects.
                lsSalida = Datos.Include(Function(x) x.entidades).Include(Function(x) x.liquidaciones).Include(Function(x) x.recaudaciones).ToList

                Exit Do
            Catch ex As Exception
                intFallos += 1
                If intFallos > 3 Then
                    Throw
                End If
            End Try
        Loop
        Return lsSalida
    End Function


    Private Sub cbSoloPendientes_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles cbSoloPendientes.EditValueChanged
        ' When "only pending" is unchecked, empty dates are filled from the server clock. For
        ' example, a server date of 15 March gives 15 February to 15 March, so the wider search
        ' starts from a one-month range.
        If Not cbSoloPendientes.IsChecked Then
            If teFechaInicial.EditValue Is Nothing Then
                teFechaInicial.EditValue = AhoraSqlServer(bd).Date.AddMonths(-1)
            End If
            If teFechaFinal.EditValue Is Nothing Then
                teFechaFinal.EditValue = AhoraSqlServer(bd).Date
            End If
        End If
    End Sub

    Public Overrides Function ObtieneBD() As Object
        ' Stores the new connection to the first configured database in bd, which every other
        ' member of this control depends on.
        bd = NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Records are never created or deleted from this list, so those two permissions are
        ' switched off whatever the group grants.
        Dim Permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", idUsuario)
        Permisos.Eliminar = False
        Permisos.Nuevos = False

        Return Permisos
    End Function

    Private Sub btBuscar_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btBuscar.Click
        ObtieneConciliacionesAsync(bd, False)
    End Sub

    Private Sub ucConciliaciones_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' A default link opens the current row's conciliation whatever cell was used. Otherwise
        ' the lowercased field name of the column picks the target.
        If Defecto Then
            Dim idConciliacion As Integer = CType(gc.CurrentItem, conciliaciones).idConciliacion
            Dim nc As New ucConciliacion(idConciliacion)
            AbrirAP(nc, "")
        Else


            Select Case Celda.Column.FieldName.ToLower
                Case "idconciliacion"
                    Dim idConciliacion As Integer = CType(gc.CurrentItem, conciliaciones).idConciliacion
                    Dim nc As New ucConciliacion(idConciliacion)
                    AbrirAP(nc, "")


                ' Both entity columns open the liquidating entity through idLiquidador.
                Case "entidades.nombre", "entidades.identidadorigen"
                    Dim identidad As Integer = CType(gc.CurrentItem, conciliaciones).idLiquidador
                    Dim nc As New ucEntidad(identidad)
                    AbrirAP(nc, "")

            End Select

        End If
    End Sub

    Private Sub ucConciliaciones_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            ' With an empty selection no check fails, the confirmation still appears, the loop
            ' does nothing and Guardar still runs.
            Dim cj = gc.ElementosSeleccionados.Cast(Of conciliaciones).ToList
            ' One server timestamp is shared by every row given conformity in this run.
            Dim Ahora As Date = AhoraSqlServer(Nothing)


            Select Case idAccion
                Case 1 'MARCAR CONFORMIDAD
                    ' A single pending liquidation in any selected conciliation blocks the whole
                    ' batch.
                    If cj.SelectMany(Function(x) x.liquidaciones).Any(Function(x) x.Estado = EstadosLiquidacion.Pendiente) Then
                        Throw New Exception("No se puede dar conformidad a las conciliaciones seleccionadas ya que alguna tiene liquidaciones pendientes de cierre")
                    End If
                    If DXMessageBox.Show("¿Está seguro de querer dar conformidad a las conciliaciones seleccionadas?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                        DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                        DXSplashScreen.SetState("Dando conformidad, por favor espere ...")
                        For Each cn In cj
                            ' Rows that are already conformed keep their original date.
                            If Not cn.FechaConformidad.HasValue Then
                                ucConciliacion.DarConformidadManualmente(cn, Ahora)
                            End If
                        Next
                        Guardar(Nothing, Nothing, False, True, 0)
                        ' Only the grid display is refreshed, because the edited objects are
                        ' already its items.
                        gc.RefreshData()
                    End If

                Case 2
                    ' Invoiced rows are rejected first, then any row that is not conformed, so a
                    ' mixed selection changes nothing.
                    If cj.Any(Function(x) x.idFactura.HasValue) Then
                        Throw New Exception("No se puede quitar la conformidad a las conciliaciones seleccionadas ya que la conciliación ya está facturada")
                    End If
                    If cj.Any(Function(x) Not x.FechaConformidad.HasValue) Then
                        Throw New Exception("No se puede quitar la conformidad a las conciliaciones seleccionadas ya que alguna conciliación no está conforme")
                    End If
                    If DXMessageBox.Show("¿Está seguro de querer quitar el estado de 'Conforme' a las conciliaciones seleccionadas?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                        DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                        DXSplashScreen.SetState("Quitando conformidad, por favor espere ...")
                        For Each cn In cj
                            cn.ModoConciliacion = Nothing
                            cn.FechaConformidad = Nothing
                        Next
                        Guardar(Nothing, Nothing, False, True, 0)
                        ' The control is reloaded so that rows now outside the filter, such as
                        ' those under "only pending", are updated.
                        RefrescaUC(False, False)
                    End If
            End Select
        Catch ex As Exception
            ' The splash is closed before the message box so it does not cover the error; Finally
            ' closes it again after the success path.
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' As an Async Sub it cannot be awaited, so every error is shown here rather than passed to the
    ''' caller.
    ''' </summary>
    Async Sub ObtieneConciliacionesAsync(bd As velsanorEntities, Background As Boolean)
        Try
            Dim lsConciliaciones As New List(Of conciliaciones)
            ' The filter values are read into locals before any worker task starts, because the
            ' controls belong to the UI thread.
            Dim texto As String = ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Date? = teFechaInicial.EditValue
            Dim FechaFin As Date? = teFechaFinal.EditValue
            Dim SoloPendientes As Boolean = cbSoloPendientes.IsChecked


            If Background Then
                Me.ContenedorAplicacion.IsEnabled = False
                ' The await resumes on the UI thread, so assigning gc.ItemsSource afterwards is
                ' allowed; the container stays disabled meanwhile.
                Dim t As Task = Task.Run(Sub() lsConciliaciones = ObtieneConciliaciones(bd, Background, texto, FechaInicio, FechaFin, SoloPendientes))

                Await t
            Else


                ' The foreground path blocks the UI during the query and shows a splash screen,
                ' reusing one that is already open.
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If
                DXSplashScreen.SetState("Buscando Conciliaciones ...")
                lsConciliaciones = ObtieneConciliaciones(bd, Background, texto, FechaInicio, FechaFin, SoloPendientes)
            End If


            gc.ItemsSource = lsConciliaciones
            DataContext = lsConciliaciones
        Catch ex As Exception
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Re-enabled in every path, including after a failure, so a background error cannot
            ' leave the container locked.
            Me.ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try


    End Sub


End Class

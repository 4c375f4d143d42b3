' Lists deposits from the database in a grid, filtered by free search text, an accounting-date
' range, a liquidator entity and a pending-only flag. ObtieneBD opens the context kept in bd, and
' the filter lists, queries, permissions, server time and discard action all use that field.
' Searches come from the search button, a background refresh through EstableceDCPrincipal, or a
' successful discard. Each goes through ObtieneRecaudacionesAsync, which reads the filter controls
' and hands their values to ObtieneRecaudaciones to build and run the query. Linked cells open the
' deposit, its reconciliation or its entity in their own views.
Imports System.Data.Entity
Imports bdVelsaNor
Imports tsl5
Imports tsl5.Extensiones
Imports System.Data
Imports System.Data.Objects
Imports System.Linq.Dynamic
Imports System.Windows

Public Class ucRecaudaciones
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Assigned only in ObtieneBD, so any method here that runs before it would find the field
    ''' Nothing.
    ''' </summary>
    Private bd As velsanorEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Recaudaciones"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Recaudaciones"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "recaudaciones"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)
        ' The liquidator filter offers every entity by name; with none chosen, all are searched.
        cbEntidad.ItemsSource = (From ent In bd.entidades Order By ent.Nombre).ToList
        Dim acciones As New List(Of tsWPF.Accion)

        ' The idAccion value must match the Case in ucRecaudaciones_EjecutarAccion, or choosing
        ' the action does nothing.
        acciones.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "DESCARTAR RECAUDACIONES CON INCIDENCIAS SELECCIONADAS"})

        ContenedorAplicacion.cbAcciones.ItemsSource = acciones
        ' The list always holds one action here, so First cannot fail, and that action becomes the
        ' default selection.
        ContenedorAplicacion.beAcciones.EditValue = acciones.First.idAccion
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Depósitos"
    End Sub

    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
        ' Registers gc with the base control as the grid whose selected rows the actions work on.
        GridSeleccion = gc
    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As tsWPF.EstadosAplicacion
        ' Only background requests start a search. A foreground call just reports the Consulta
        ' state and leaves the grid as it is until the user searches.
        If Background Then ObtieneRecaudacionesAsync(bd, Background)
        Return tsWPF.EstadosAplicacion.Consulta
    End Function

    Private Sub cbSoloPendientes_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles cbSoloPendientes.EditValueChanged
        ' Clearing the pending-only box fills only empty date fields with the last month by the
        ' SQL Server clock. For example, a server date of 15 March gives 15 February to 15 March,
        ' and dates the user typed are kept.
        If Not cbSoloPendientes.IsChecked Then
            If teFechaInicial.EditValue Is Nothing Then
                teFechaInicial.EditValue = Utilidades.AhoraSqlServer(bd).Date.AddMonths(-1)
            End If

            If teFechaFinal.EditValue Is Nothing Then
                teFechaFinal.EditValue = Utilidades.AhoraSqlServer(bd).Date
            End If
        End If
    End Sub

    Public Function ObtieneRecaudaciones(ByRef DataContext As Object, ByVal BackGround As Boolean, ByVal TextoBusqueda As String, ByVal FechaInicio As Nullable(Of Date), ByVal FechaFin As Nullable(Of Date), ByVal SoloPendientes As Boolean, ByVal Entidad As Nullable(Of Integer)) As List(Of V_Recaudaciones)
        Dim qRecaudaciones As IQueryable(Of bdVelsaNor.recaudaciones)
        Dim lsRecaud As New List(Of V_Recaudaciones)

        Dim intentos As Integer = 0

        ' There are up to four attempts. Counts 1 to 3 retry, and the fourth failure is thrown
        ' to the caller, which shows it.
        While True
            Try
                ' Free text becomes a Dynamic LINQ predicate string over the fields in lsCampos
                ' plus the entity name, applied through the string overload of Where with the
                ' one-slot parametros array.
                If TextoBusqueda <> "" Then
                    Dim parametros(0) As Object
                    Dim lsCampos(), lsCamposEntidad() As String
                    Dim strExpresionBusqueda As String

                    lsCampos = New String() {"idRecaudacion", "entidades.idEntidadOrigen", "idConciliacion", "Importe", "ImporteBilletes", "ImporteMonedas"}

                    lsCamposEntidad = New String() {"entidades.Nombre"}
                    strExpresionBusqueda = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, lsCampos, lsCamposEntidad, Nothing, Nothing)
                    qRecaudaciones = bd.Depositos.Where(strExpresionBusqueda, parametros).AsQueryable
                Else
                    qRecaudaciones = bd.Depositos
                End If

                ' Each filter adds another Where to the same IQueryable, so the filters combine
                ' with AND and nothing runs until the query reaches V_Recaudaciones.Crear.
                If Entidad IsNot Nothing Then
                    qRecaudaciones = From l In qRecaudaciones
                                     Where l.idLiquidador = Entidad.Value
                End If

                If FechaInicio IsNot Nothing Then
                    qRecaudaciones = From l In qRecaudaciones
                                     Where l.FechaContable >= FechaInicio.Value
                End If

                If FechaFin IsNot Nothing Then
                    ' Together with the start filter this keeps both ends of the range inclusive.
                    qRecaudaciones = From l In qRecaudaciones
                                     Where l.FechaContable <= FechaFin.Value
                End If

                If SoloPendientes Then
                    ' Pending means any state that comes after Conciliada in the enum's numeric
                    ' order, so this depends on how EstadosRecaudacion is ordered.
                    qRecaudaciones = From l In qRecaudaciones
                                     Where l.Estado > Estados.EstadosRecaudacion.Conciliada
                End If

                lsRecaud = V_Recaudaciones.Crear(qRecaudaciones)

            Catch ex As Exception
                intentos = intentos + 1
                If intentos > 3 Then
                    Throw
                End If
                ' A retry rebuilds the whole query from the start, with no wait between attempts.
                Continue While

            End Try

            ' Reached only after a successful Crear, which ends the retry loop.
            Exit While

        End While

        Return lsRecaud

    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Opens a fresh context on the first configured database and stores it in bd for the rest
        ' of the control.
        bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim permisos As tsWPF.Permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", Utilidades.idUsuario)
        ' Whatever the ADMINISTRATIVOS profile grants, deleting and creating stay off in this
        ' list.
        permisos.Eliminar = False
        permisos.Nuevos = False
        Return permisos
    End Function

    Private Sub ucRecaudaciones_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
        ' With Defecto set, the current row's deposit opens whatever column was used.
        If Defecto Then
            Dim idRecaudacion As Integer = CType(gc.CurrentItem, V_Recaudaciones).Recaudacion.idRecaudacion
            Dim ucRec As New ucRecaudacion(idRecaudacion)
            Comun.AbrirAP(ucRec, "")

        Else
            ' Lower-casing and stripping the "recaudacion." prefix lets both
            ' "Recaudacion.idConciliacion" and "idConciliacion" match the same Case.
            Select Case Celda.Column.FieldName.ToLower.Replace("recaudacion.", "")
                Case "idrecaudacion"
                    Dim idRecaudacion As Integer = CType(gc.CurrentItem, V_Recaudaciones).Recaudacion.idRecaudacion
                    Dim ucRec As New ucRecaudacion(idRecaudacion)
                    Comun.AbrirAP(ucRec, "")

                Case "idconciliacion"
                    ' A deposit not yet reconciled, or without a settler, has nothing to open.
                    If CType(gc.CurrentItem, V_Recaudaciones).Recaudacion.idConciliacion.HasValue Then
                        Dim idConciliacion As Integer = CType(gc.CurrentItem, V_Recaudaciones).Recaudacion.idConciliacion.Value
                        Dim ucCon As New ucConciliacion(idConciliacion)
                        Comun.AbrirAP(ucCon, "")
                    End If

                ' Both the entity-name column and the driver-number column open the row's
                ' liquidator. Rows without idLiquidador do nothing.
                Case "nombreentidad", "numeroconductor"
                    If CType(gc.CurrentItem, V_Recaudaciones).Recaudacion.idLiquidador.HasValue Then
                        Dim idLiquidador As Integer = CType(gc.CurrentItem, V_Recaudaciones).Recaudacion.idLiquidador.Value
                        Dim ucEnt As New ucEntidad(idLiquidador)
                        Comun.AbrirAP(ucEnt, "")
                    End If

            End Select
        End If
    End Sub

    Private Sub ucRecaudaciones_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByVal idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1
                ' The discard gets the underlying recaudaciones of the selected rows, and the grid
                ' reloads in the foreground only when it returns True.
                If Comun.DescartaRecaudacionesConIncidencias(bd, gc.ElementosSeleccionados.Cast(Of V_Recaudaciones).Select(Function(x) x.Recaudacion).ToList) Then
                    ObtieneRecaudacionesAsync(bd, False)
                End If
        End Select
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneRecaudacionesAsync(bd, False)
    End Sub

    ''' <summary>
    ''' Async Sub, so callers do not wait for it. Every exception is caught here and shown in a
    ''' message box rather than passed on.
    ''' </summary>
    Public Async Sub ObtieneRecaudacionesAsync(ByVal bd As velsanorEntities, ByVal Background As Boolean)
        Try
            Dim lsRecaud As New List(Of V_Recaudaciones)
            ' All filter values are read from the controls first, on the UI thread, because the
            ' worker started by Task.Run must not touch WPF controls.
            Dim TextoBusqueda As String = ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Nullable(Of Date) = DirectCast(teFechaInicial.EditValue, Nullable(Of Date))
            Dim FechaFin As Nullable(Of Date) = DirectCast(teFechaFinal.EditValue, Nullable(Of Date))
            Dim SoloPendientes As Boolean = cbSoloPendientes.IsChecked.Value
            Dim Entidad As Nullable(Of Integer) = DirectCast(cbEntidad.EditValue, Nullable(Of Integer))

            If Background Then
                ' In background mode the container is disabled and the query runs on a thread-pool
                ' thread. In foreground mode a splash screen shows and the query runs on the UI
                ' thread.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   lsRecaud = ObtieneRecaudaciones(bd, Background, TextoBusqueda, FechaInicio, FechaFin, SoloPendientes, Entidad)
                               End Sub)
            Else
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Depósitos ...")
                lsRecaud = ObtieneRecaudaciones(bd, Background, TextoBusqueda, FechaInicio, FechaFin, SoloPendientes, Entidad)
            End If

            ' After the Await, the code resumes on the UI thread, so setting the grid's source and
            ' DataContext is allowed here.
            gc.ItemsSource = lsRecaud
            Me.DataContext = lsRecaud

        Catch ex As Exception
            ' The splash is closed before the message box so the error is not left behind it.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs in both modes, so the container is re-enabled even when a foreground search,
            ' which never disabled it, fails.
            ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub
End Class

' Shows a read-only sales summary in three grids, each filled from its own database view filtered
' by an optional accounting-date range. ObtieneBD creates the shared context in bd, which the
' three query methods read. ObtieneResumenVentasAsync reads the date editors, runs those queries
' either on a worker task with the container disabled or on the UI thread behind a splash screen,
' and binds the results. EstableceDCPrincipal triggers that load only for background loads, while
' the search button triggers a foreground one. Activating a grid row opens the entity whose origin
' id equals the row's driver number.
Imports System.Windows
Imports tsWPF
Imports bdVelsaNor

Public Class ucResumenVentas
    Inherits tsUserControl
    ''' <summary>
    ''' Context created by ObtieneBD and read by every query and lookup here; it is Nothing until
    ''' ObtieneBD runs.
    ''' </summary>
    Private bd As velsanorEntities
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "ResumenVentas"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Resumen de Ventas"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "ResumenVentas"
        End Get
    End Property
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Resumen Ventas"
    End Sub
    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
    End Sub
    ''' <summary>
    ''' Only a background load fetches data here; otherwise the grids stay empty until the search
    ''' button is pressed. The state is Cargado either way, and the load is not awaited, so its
    ''' errors appear in its own message box rather than through this return value.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        If Background Then ObtieneResumenVentasAsync(bd, Background)
        Return EstadosAplicacion.Cargado
    End Function
    ''' <summary>
    ''' Returns the v_depincretmat rows whose FechaContable lies within the given bounds, both
    ''' inclusive; DataContext and BackGround do not change the query, which reads the bd field.
    ''' </summary>
    Public Function ObtieneDepIncEnRet(ByRef DataContext As Object, BackGround As Boolean, FechaInicio As Date?, FechaFin As Date?) As List(Of v_depincretmat)
        Dim ResData As New List(Of v_depincretmat)
        Dim Re As IQueryable(Of v_depincretmat)
        Dim Reintento As Integer = 0
        ' A failed query is rebuilt from scratch and retried. There are up to four attempts in
        ' all. After the fourth failure, Reintento is 4 and the error is thrown to the caller,
        ' which shows it.
        Reintentar:
        Try
            Re = bd.v_depincretmat.AsQueryable

            ' FechaContable is nullable, so comparing a row with no date yields Nothing, which If
            ' turns into False, dropping that row whenever a bound is set. With neither bound set,
            ' undated rows are kept.
            If FechaInicio.HasValue Then Re = Re.Where(Function(l) If(l.FechaContable >= FechaInicio.Value, False))
            If FechaFin.HasValue Then Re = Re.Where(Function(l) If(l.FechaContable <= FechaFin.Value, False))

            ' ToList runs the query inside the Try, so a database failure is caught here and
            ' retried. Rows sort by accounting date, then driver number, then meter reading time.
            ResData = Re.OrderBy(Function(x) x.FechaContable).ThenBy(Function(x) x.NConductor).ThenBy(Function(x) x.FechaLecturaContadora).ToList
        Catch ex As Exception
            Reintento += 1
            If Reintento > 3 Then
                Throw
            Else
                GoTo Reintentar
            End If
        End Try

        Return ResData

    End Function
    ''' <summary>
    ''' Same filtering, ordering and retry as ObtieneDepIncEnRet, over v_ventassindeposito.
    ''' </summary>
    Public Function ObtieneVentasSinDepositos(ByRef DataContext As Object, BackGround As Boolean, FechaInicio As Date?, FechaFin As Date?) As List(Of v_ventassindeposito)
        Dim ResData As New List(Of v_ventassindeposito)
        Dim Re As IQueryable(Of v_ventassindeposito)
        Dim Reintento As Integer = 0
        Reintentar:
        Try
            Re = bd.v_ventassindeposito.AsQueryable

            If FechaInicio.HasValue Then Re = Re.Where(Function(l) If(l.FechaContable >= FechaInicio.Value, False))
            If FechaFin.HasValue Then Re = Re.Where(Function(l) If(l.FechaContable <= FechaFin.Value, False))

            ResData = Re.OrderBy(Function(x) x.FechaContable).ThenBy(Function(x) x.NConductor).ThenBy(Function(x) x.FechaLecturaContadora).ToList
        Catch ex As Exception
            Reintento += 1
            If Reintento > 3 Then
                Throw
            Else
                GoTo Reintentar
            End If
        End Try

        Return ResData

    End Function
    ''' <summary>
    ''' Same filtering, ordering and retry as ObtieneDepIncEnRet, over v_depposretmaq.
    ''' </summary>
    Public Function ObtieneDepPosRetMaq(ByRef DataContext As Object, BackGround As Boolean, FechaInicio As Date?, FechaFin As Date?) As List(Of v_depposretmaq)
        Dim ResData As New List(Of v_depposretmaq)
        Dim Re As IQueryable(Of v_depposretmaq)
        Dim Reintento As Integer = 0
        Reintentar:
        Try
            Re = bd.v_depposretmaq.AsQueryable

            If FechaInicio.HasValue Then Re = Re.Where(Function(l) If(l.FechaContable >= FechaInicio.Value, False))
            If FechaFin.HasValue Then Re = Re.Where(Function(l) If(l.FechaContable <= FechaFin.Value, False))

            ResData = Re.OrderBy(Function(x) x.FechaContable).ThenBy(Function(x) x.NConductor).ThenBy(Function(x) x.FechaLecturaContadora).ToList
        Catch ex As Exception
            Reintento += 1
            If Reintento > 3 Then
                Throw
            Else
                GoTo Reintentar
            End If
        End Try

        Return ResData

    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Opens a new context on the first configured database and keeps it in bd for all later
        ' queries and lookups.
        bd = bdVelsaNor.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Takes the current user's ADMINISTRATIVOS permission set, then forces delete and create
        ' off so this summary never adds or removes records, whatever that set grants.
        Dim PermisosUsuario = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.idUsuario)

        PermisosUsuario.Eliminar = False
        PermisosUsuario.Nuevos = False

        Return PermisosUsuario
    End Function

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneResumenVentasAsync(bd, False)

    End Sub

    ''' <summary>
    ''' The view name picks which grid's current row to read; any view other than the first two is
    ''' treated as the v_depposretmaq grid. The row's driver number is matched against
    ''' idEntidadOrigen, and the first matching entity opens in its own ucEntidad.
    ''' </summary>
    Private Sub ucResumenVentas_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Select Case Celda.View.Name
            Case "tvgcDepIncEnRet"

                Dim NConductor As Integer = CType(gcDepIncEnRet.CurrentItem, v_depincretmat).NConductor
                ' A driver number that no entity has opens nothing.
                Dim ent = (From x In bd.entidades Where x.idEntidadOrigen = NConductor).FirstOrDefault

                If ent IsNot Nothing Then
                    Dim uc As New ucEntidad(ent.idEntidad)
                    Comun.AbrirAP(uc, "")
                End If


            Case "tvVentasSinDepositos"

                Dim NConductor As Integer = CType(gcVentasSinDepositos.CurrentItem, v_ventassindeposito).NConductor
                Dim ent = (From x In bd.entidades Where x.idEntidadOrigen = NConductor).FirstOrDefault

                If ent IsNot Nothing Then
                    Dim uc As New ucEntidad(ent.idEntidad)
                    Comun.AbrirAP(uc, "")
                End If


            Case Else
                Dim NConductor As Integer = CType(gcDepPosRetMaq.CurrentItem, v_depposretmaq).NConductor
                Dim ent = (From x In bd.entidades Where x.idEntidadOrigen = NConductor).FirstOrDefault

                If ent IsNot Nothing Then
                    Dim uc As New ucEntidad(ent.idEntidad)
                    Comun.AbrirAP(uc, "")
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Being Async Sub, callers do not wait for it. The three queries run one after another, and a
    ''' failure in any of them skips the bindings below, leaving all three grids unchanged.
    ''' </summary>
    Public Async Sub ObtieneResumenVentasAsync(bd As velsanorEntities, Background As Boolean)
        Try

            Dim DepIncEnRet As New List(Of v_depincretmat)
            Dim VentasSinDepositos As New List(Of v_ventassindeposito)
            Dim DepPosRetMaq As New List(Of v_depposretmaq)

            ' Read on the UI thread before any task starts, since WPF controls cannot be touched
            ' from the worker; an empty editor gives Nothing and removes that bound.
            Dim FechaInicio As Date? = teFechaInicial.EditValue
            Dim FechaFin As Date? = teFechaFinal.EditValue

            If Background Then
                ' Disabling the container blocks further input while the worker runs; the Finally
                ' re-enables it on success or failure.
                ContenedorAplicacion.IsEnabled = False
                ' After Await the method resumes on the UI thread, so the grid assignments below
                ' can reach the controls.
                Await Task.Run(Sub()
                                   DepIncEnRet = Me.ObtieneDepIncEnRet(bd, Background, FechaInicio, FechaFin)
                                   VentasSinDepositos = Me.ObtieneVentasSinDepositos(bd, Background, FechaInicio, FechaFin)
                                   DepPosRetMaq = Me.ObtieneDepPosRetMaq(bd, Background, FechaInicio, FechaFin)
                               End Sub)
            Else
                ' Foreground queries block the UI thread. A splash screen is opened only if none
                ' is already up, and its state text names the running job.
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                    DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()
                End If
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Generando Resumen de Ventas ...")

                DepIncEnRet = Me.ObtieneDepIncEnRet(bd, Background, FechaInicio, FechaFin)
                VentasSinDepositos = Me.ObtieneVentasSinDepositos(bd, Background, FechaInicio, FechaFin)
                DepPosRetMaq = Me.ObtieneDepPosRetMaq(bd, Background, FechaInicio, FechaFin)
            End If

            gcDepIncEnRet.ItemsSource = DepIncEnRet
            gcVentasSinDepositos.ItemsSource = VentasSinDepositos
            gcDepPosRetMaq.ItemsSource = DepPosRetMaq
        Catch ex As Exception
            ' The splash is closed before the error box is shown; the Finally checks IsActive
            ' again, so it is not closed twice.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs on both paths, including foreground loads that never disabled the container.
            ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try

    End Sub
End Class

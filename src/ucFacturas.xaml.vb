' Lists invoices in a grid, filtered by an optional search text on the invoice number and an
' inclusive date range, and prints the selected ones with a chosen template. ObtieneBD creates the
' entity context held in bd, and the template list, permissions, queries and printing all read
' that field, so it must run first. Cargado sets the default dates. Loading goes through
' ObtieneFacturasAsync, which reads the filter editors and calls ObtieneFacturas either on a
' worker task (background) or on the UI thread behind a splash screen (search button).
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports System.Windows
Imports bdVelsaNor
Imports tsWPF
Imports DevExpress.Xpf.Bars
Imports System.Threading.Tasks
Imports tsl5
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid

Public Class ucFacturas
    Inherits tsUserControl
    ''' <summary>
    ''' Assigned only in ObtieneBD; every later database call in this control goes through it.
    ''' </summary>
    Dim bd As bdVelsaNor.velsanorEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Facturas"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Facturas"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Facturas"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' Fills the print template combo with the "GRUPLA.FACTURA" templates and preselects the
        ' first one; with no templates the selection is left untouched.
        Dim l = Comun.ObtienePlantillas(bd, {"GRUPLA.FACTURA"}, False)
        ContenedorAplicacion.cbPlantillaAImprimir.ItemsSource = l
        If l.Count > 0 Then ContenedorAplicacion.bePlantilla.EditValue = l.First.idPlantilla
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Facturas"
    End Sub

    Public Overrides Sub Cargado()
        ' The default window runs from 90 days before today up to today, and both bounds are
        ' inclusive in the query.
        teFechaInicial.EditValue = Now.Date.AddDays(-90)
        teFechaFinal.EditValue = Now.Date
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
        GridSeleccion = gc
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion

        ' Only the background case loads anything here, and without waiting for it; the foreground
        ' load comes from the search button. The state returned does not depend on the load.
        If Background Then ObtieneFacturasAsync(bd, Background)

        Return EstadosAplicacion.AccesoDirecto
    End Function

    Function ObtieneFacturas(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?) As List(Of facturas)
        Dim l As IQueryable(Of bdVelsaNor.facturas)
        Dim lr As New List(Of facturas)
        ' A failed query is retried up to three more times, four attempts in all; after that the
        ' error is thrown to the caller, which shows it.
        Dim Reintentos As Integer = 0
Reintento:
        Try
            If TextoBusqueda <> "" Then
                Dim argumentos(0) As Object
                ' Builds a dynamic-LINQ filter string over NumeroFactura from the typed text; it
                ' is applied through the string-based Where with a one-element argument array.
                Dim Expresion = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, {"NumeroFactura"}, Nothing, Nothing)
                l = (From c In bd.facturas.Where(Expresion, argumentos)).AsQueryable
            Else
                l = (From c In bd.facturas).AsQueryable
            End If
            ' Filters are composed onto the IQueryable, so they become part of the database query
            ' rather than running in memory.
            If FechaInicio.HasValue Then l = l.Where(Function(p As facturas) p.FechaFactura >= FechaInicio.Value)
            If FechaFin.HasValue Then l = l.Where(Function(p As facturas) p.FechaFactura <= FechaFin.Value)
            ' The query executes here, so database failures surface at this point and feed the
            ' retry count.
            lr = l.ToList
        Catch ex As Exception
            Reintentos += 1
            If Reintentos <= 3 Then
                GoTo Reintento
            Else
                Throw
            End If
        End Try
        Return lr
    End Function

    Public Async Sub ObtieneFacturasAsync(bd As bdVelsaNor.velsanorEntities, Background As Boolean)
        Try
            Dim l As New List(Of facturas)
            ' Editor values are read on the UI thread before Task.Run, because WPF controls cannot
            ' be touched from the worker thread.
            Dim TextoBusqueda As String = tsl5.Extensiones.ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Date? = CType(teFechaInicial.EditValue, Date?)
            Dim FechaFin As Date? = CType(teFechaFinal.EditValue, Date?)

            If Background Then
                ' The container stays disabled while the worker task runs, so no second search can
                ' start.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   l = ObtieneFacturas(bd, Background, TextoBusqueda, FechaInicio, FechaFin)
                               End Sub)
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Facturas Emitidas ...")
                l = ObtieneFacturas(bd, Background, TextoBusqueda, FechaInicio, FechaFin)
            End If

            ' After the Await, execution resumes on the UI thread, which makes setting the grid
            ' source valid.
            gc.ItemsSource = l
            DataContext = l
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs on every path, so the container is re-enabled even when the foreground path
            ' never disabled it.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Public Overrides Function ObtieneBD() As Object
        ' Each call opens a new connection to the first configured database and replaces the
        ' previous bd.
        bd = bdVelsaNor.Utilidades.NuevaConexion(Comun.dcn.BasesDatos.Item(0), False)

        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        Dim p = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.idUsuario)
        ' Deleting and creating are turned off whatever the "ADMINISTRATIVOS" profile grants.
        p.Eliminar = False
        p.Nuevos = False

        Return p
    End Function

    Private Sub ucFacturas_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' Opens the invoice of the grid's current row in its own ucFactura view.
        Dim id As Integer = CType(Me.gc.CurrentItem, facturas).idFactura

        Dim reg As New ucFactura(id)

        Comun.AbrirAP(reg, "")
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneFacturasAsync(bd, False)
    End Sub

    Private Sub ucFacturas_ImprimirPlantilla(sender As Object, e As ItemClickEventArgs, idPlantilla As Integer) Handles Me.ImprimirPlantilla
        ' A value of zero or less means no template has been chosen.
        If idPlantilla > 0 Then
            Dim facturas As List(Of facturas) = ObtieneFacturasSeleccionadas(True)

            Comun.MuestraImpresos(bd, idPlantilla, facturas, Comun.dg, ApCabLin.dm.DockController, "", Nothing, False)
        Else
            DXMessageBox.Show("Seleccione antes la plantilla a imprimir", "Atención")
        End If
    End Sub


    Private Function ObtieneFacturasSeleccionadas(Optional UsarAgrupamiento As Boolean = False) As List(Of facturas)

        ' Each selected element is cast to facturas; an element of another type would throw.
        Dim l = From c As facturas In gc.ElementosSeleccionados

        Return l.ToList

    End Function

End Class

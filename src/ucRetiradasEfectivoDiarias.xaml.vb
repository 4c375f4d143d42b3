' Lists daily cash withdrawals from the "recaudaciones" table in grid gc, filtered by an optional
' date range. The host calls ObtieneBD to open the shared context in bd, then Cargado to hide
' saving and register gc. Loading goes through ObtieneRetiradasAsync, which reads the date editors
' and calls ObtieneRetiradas, a query that retries on failure. EstableceDCPrincipal loads only in
' background mode, and the search button loads in the foreground behind a splash screen. Enlazar
' opens a detail control through AbrirAP.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports tsWPF

Public Class ucRetiradasEfectivoDiarias
    Inherits tsUserControl
    ''' <summary>
    ''' Context shared by every query here; it is set by ObtieneBD, so that must run before any
    ''' load.
    ''' </summary>
    Dim bd As bdVelsaNor.velsanorEntities

    Public Sub New()

        ' Llamada necesaria para el inicializador de componentes.
        InitializeComponent()

    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "RetiradasEfectivoDiarias"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Retirada Efectivo Diaria"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "recaudaciones"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Retiradas de Efectivo Diarias"
    End Sub

    Private Sub ucRetiradasEfectivoDiarias_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        If Defecto Then 'Si es el Proceso por Defecto con Doble Click
            'Recaudacion
            Dim idRecaudacion = CType(gc.CurrentItem, bdVelsaNor.V_Recaudaciones).Recaudacion.idRecaudacion
            Dim uc As New ucRetiradaEfectivo(idRecaudacion)
            AbrirAP(uc, "")
        Else
            ' The "recaudacion." prefix is dropped after lowercasing, so both "Fecha" and
            ' "Recaudacion.Fecha" match "fecha"; other columns do nothing.
            Select Case Celda.Column.FieldName.ToLower.Replace("recaudacion.", "")
                Case "fecha"
                    Dim fecha = CType(gc.CurrentItem, bdVelsaNor.V_RetiradasEfectivoDiaria).Fecha
                    Dim uc As New ucRetiradaEfectivoDiaria(fecha)
                    AbrirAP(uc, "")
            End Select
        End If
    End Sub
    Public Overrides Sub Cargado()
        ' The list is read-only, so save and state controls are hidden.
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
        GridSeleccion = gc
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.EstadosAplicacion
        If Background Then
            ObtieneRetiradasAsync(bd, Background)
        End If
        Return EstadosAplicacion.Todos
    End Function
    Public Function ObtieneRetiradas(ByRef DataContext As Object, BackGround As Boolean, FechaInicio As Date?, FechaFin As Date?) As List(Of bdVelsaNor.V_RetiradasEfectivoDiaria)
        Dim Retirada As IQueryable(Of bdVelsaNor.recaudaciones)
        Dim x As New List(Of bdVelsaNor.V_RetiradasEfectivoDiaria)
        Dim Reintentos As Integer = 0
Reintento:
        Try
            Retirada = bd.RetiradasEfectivo

            ' The start bound is inclusive.
            If FechaInicio IsNot Nothing Then
                Retirada = Retirada.Where(Function(l) l.FechaLecturaContadora >= FechaInicio.Value)
            End If
            If FechaFin IsNot Nothing Then
                ' One day is added and the comparison is strict, so the whole end day is kept: an
                ' end of day D gives Hasta of D+1 at midnight, which keeps a reading at 23:59 on
                ' D.
                Dim Hasta = FechaFin.Value.AddDays(1)
                Retirada = Retirada.Where(Function(l) l.FechaLecturaContadora < Hasta)
            End If

            ' Crear runs inside the Try, so its failures are retried too.
            x = bdVelsaNor.V_RetiradasEfectivoDiaria.Crear(Retirada)
        Catch ex As Exception
            ' Up to four attempts in all; the fourth failure is thrown to the caller, which shows
            ' it.
            Reintentos = Reintentos + 1
            If Reintentos > 3 Then
                Throw
            End If
            GoTo Reintento
        End Try
        Return x
    End Function
    Public Overrides Function ObtieneBD() As Object
        ' Always opens a new connection on the first entry of dcn.BasesDatos and replaces bd.
        bd = bdVelsaNor.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As Permisos
        Dim p = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.idUsuario)
        ' Permissions come from the ADMINISTRATIVOS group for the current user, with deleting and
        ' creating always turned off.
        p.Eliminar = False
        p.Nuevos = False
        Return p
    End Function

    Private Sub btBuscar_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btBuscar.Click
        ObtieneRetiradasAsync(bd, False)
    End Sub

    ''' <summary>
    ''' Async Sub cannot be awaited by callers, so every error is caught and shown here.
    ''' </summary>
    Public Async Sub ObtieneRetiradasAsync(bd As bdVelsaNor.velsanorEntities, Background As Boolean)
        Try
            Dim retirada As New List(Of bdVelsaNor.V_RetiradasEfectivoDiaria)

            ' Editor values are read on the UI thread before any Task.Run, because the worker
            ' cannot touch controls.
            Dim FechaInicio As Date? = CType(teFechaInicial.EditValue, Date?)
            Dim FechaFin As Date? = CType(teFechaFinal.EditValue, Date?)
            If Background Then
                ' The container stays disabled during the background query and is re-enabled in
                ' Finally on success or error.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() retirada = ObtieneRetiradas(bd, Background, FechaInicio, FechaFin))
            Else 'Normal
                ' The foreground path queries synchronously on the UI thread, so a splash is shown
                ' first, but only if none is already active.
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Buscando Retiradas Efectivo ...")
                retirada = ObtieneRetiradas(bd, Background, FechaInicio, FechaFin)
            End If
            gc.ItemsSource = retirada
            DataContext = retirada
        Catch ex As Exception
            ' The splash is closed before the message box so the box is not hidden behind it;
            ' Finally checks IsActive again to avoid a second close.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub
End Class

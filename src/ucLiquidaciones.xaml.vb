' Lists settlements in a grid, filtered by search text, liquidating entity, an accounting-date
' range and a pending-only flag, and opens detail views from the grid's cells. ObtieneBD creates
' the connection and stores it in the shared field bd, which the other members then query. A
' search starts in ObtieneLiquidacionesAsync, which reads the filter controls on the UI thread and
' passes their values to ObtieneLiquidaciones. The query runs on a worker task in background mode,
' and otherwise runs synchronously behind a splash screen. The result becomes both the grid's
' source and the control's DataContext.
Imports System.Data.Entity
Imports System.Threading.Tasks
Imports System.Linq.Dynamic
Imports bdVelsaNor
Imports System.Windows.Controls
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors.Settings
Imports tsWPF
Imports tsl5.Extensiones

Public Class ucLiquidaciones

    ''' <summary>
    ''' Assigned only in ObtieneBD, so every member that queries it relies on ObtieneBD having run
    ''' first.
    ''' </summary>
    Dim bd As velsanorEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Liquidaciones"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Liquidaciones"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "liquidaciones"
        End Get
    End Property

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        ' Offers only entities whose enumeration has ValorNumerico1 = 1, sorted by name.
        Dim Entidades = (From ent In bd.entidades Where ent.enumeraciones.ValorNumerico1 = 1 Order By ent.Nombre).ToList
        ' The placeholder row uses id 0, and ObtieneLiquidaciones filters by entity only when the
        ' id is greater than 0, so this row means no entity filter.
        Entidades.Insert(0, New entidades() With {.idEntidad = 0, .Nombre = "** TODAS **"})
        cbEntidad.ItemsSource = Entidades
        ' Preselecting 0 also ensures the DirectCast to Integer in ObtieneLiquidacionesAsync finds
        ' a value.
        cbEntidad.EditValue = 0

        Dim accs As New List(Of Accion)

        Dim acc As New Accion
        With acc
            .idAccion = 1
            .Descripcion = "DESCARTAR LIQUIDACIONES CON INCIDENCIAS SELECCIONADAS"
        End With
        accs.Add(acc)

        ' idAccion 1 here is the value that case 1 in ucLiquidaciones_EjecutarAccion handles.
        CType(ContenedorAplicacion.cbAcciones, LookUpEditSettings).ItemsSource = accs

        ContenedorAplicacion.beAcciones.EditValue = accs.First.idAccion

    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Liquidaciones"
    End Sub

    Public Overrides Sub Cargado()

        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False

        GridSeleccion = gc

    End Sub

    ''' <summary>
    ''' Loads data only when Background is True; otherwise the grid stays as it is until a search is
    ''' run.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion

        'Esta funcion puede usar los DataContext del control o DataContext del nuevo objeto. si los deja con el mismo nombre se machacarán. Sino se machacará el BaseDataContext
        If Background Then ObtieneLiquidacionesAsync(bd, Background)
        Return EstadosAplicacion.Visualizando

    End Function

    ''' <summary>
    ''' Builds one IQueryable by adding each filter only when its value is supplied, then runs it
    ''' once with ToList.
    ''' </summary>
    Function ObtieneLiquidaciones(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?, SoloPendientes As Boolean, Entidad As Integer) As List(Of liquidaciones)

        Dim ListaLiquidaciones As New List(Of liquidaciones)
        Dim FailCount As Integer = 0
        Dim liqs As IQueryable(Of bdVelsaNor.liquidaciones)

        ' Up to four attempts are made; the fourth failure is thrown to the caller, which shows it.
        While True
            Try
                If TextoBusqueda <> "" Then
                    Dim args(0) As Object
                    ' The generated expression searches the three id fields and the entity name,
                    ' and the args array is passed along to the Dynamic LINQ Where.
                    Dim frase = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, New String() {"idLiquidacion", "idOrigen", "entidades.idEntidadOrigen"}, New String() {"entidades.Nombre"}, Nothing, Nothing)
                    liqs = bd.liquidaciones.Where(frase, args).AsQueryable
                Else
                    liqs = bd.liquidaciones.AsQueryable
                End If

                If Entidad > 0 Then liqs = liqs.Where(Function(x) x.idLiquidador = Entidad)

                ' Both date bounds are inclusive, and either one may be left empty to give an
                ' open-ended range.
                If FechaInicio IsNot Nothing Then liqs = liqs.Where(Function(l) l.FechaContable >= FechaInicio)
                If FechaFin IsNot Nothing Then liqs = liqs.Where(Function(l) l.FechaContable <= FechaFin)
                ' Keeps only states whose enum value is above Liquidada.
                If SoloPendientes Then liqs = liqs.Where(Function(l) l.Estado > Estados.EstadosRecaudacion.Liquidada)

                ' Eager-loads the entity and the reconciliation so that grid columns such as
                ' entidades.Nombre need no further queries, and the query runs here.
                ListaLiquidaciones = liqs.Include(Function(x) x.entidades).Include(Function(x) x.conciliaciones).ToList

            Catch ex As Exception
                ' Failures 1 to 3 retry the whole query; on the fourth, FailCount is 4, which is
                ' greater than 3, so the exception is rethrown.
                FailCount += 1
                If FailCount > 3 Then
                    Throw
                End If
                Continue While
            End Try
            Exit While
        End While

        Return ListaLiquidaciones

    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Uses the first configured database and keeps the context in bd for the control's
        ' lifetime.
        bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        ObtienePermisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", Utilidades.idUsuario)

        ' Whatever the ADMINISTRATIVOS profile grants, deleting and creating settlements are
        ' always switched off here.
        With ObtienePermisos
            .Eliminar = False
            .Nuevos = False
        End With

    End Function

    ''' <summary>
    ''' A default activation always opens the current settlement; otherwise the clicked column
    ''' decides which detail view opens.
    ''' </summary>
    Private Sub ucLiquidaciones_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        If Defecto Then

            Dim idLiquidacion As Integer = CType(gc.CurrentItem, liquidaciones).idLiquidacion
            Dim nuAp As New ucLiquidacion(idLiquidacion)
            Comun.AbrirAP(nuAp, "")

        Else

            ' Lower-casing the field name makes the match case-insensitive.
            Select Case Celda.Column.FieldName.ToLower

                Case "idliquidacion"

                    Dim idLiquidacion As Integer = CType(gc.CurrentItem, liquidaciones).idLiquidacion
                    Dim nuAp As New ucLiquidacion(idLiquidacion)
                    Comun.AbrirAP(nuAp, "")

                Case "idconciliacion"
                    ' A settlement not yet reconciled has nothing to open.
                    If CType(gc.CurrentItem, liquidaciones).idConciliacion.HasValue Then
                        Dim idConciliacion As Integer = CType(gc.CurrentItem, liquidaciones).idConciliacion.Value
                        Dim nuAp As New ucConciliacion(idConciliacion)
                        Comun.AbrirAP(nuAp, "")
                    End If

                ' Both entity columns open the liquidating entity through idLiquidador, and
                ' nothing opens when it is null.
                Case "entidades.nombre", "entidades.identidadorigen"

                    If CType(gc.CurrentItem, liquidaciones).idLiquidador.HasValue Then
                        Dim idEntidad As Integer = CType(gc.CurrentItem, liquidaciones).idLiquidador.Value
                        Dim nuAp As New ucEntidad(idEntidad)
                        Comun.AbrirAP(nuAp, "")
                    End If

            End Select

        End If

    End Sub

    Private Sub cbSoloPendientes_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles cbSoloPendientes.EditValueChanged

        ' Unchecking pending-only fills any empty date with one month before the server's current
        ' date and the current date itself, so the search is not left unbounded; dates the user
        ' already entered are kept.
        If Not cbSoloPendientes.IsChecked Then

            ' AddMonths clamps the day, so the 31st of a month goes back to the last day of a
            ' shorter previous month.
            If teFechaInicial.EditValue Is Nothing Then teFechaInicial.EditValue = Utilidades.AhoraSqlServer(bd).Date.AddMonths(-1)
            If teFechaFinal.EditValue Is Nothing Then teFechaFinal.EditValue = Utilidades.AhoraSqlServer(bd).Date

        End If

    End Sub

    Private Sub ucLiquidaciones_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByVal idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1
                ' The grid is reloaded only when the discard reports success.
                If Comun.DescartaLiquidacionesConIncidencias(bd, gc.ElementosSeleccionados.Cast(Of liquidaciones).ToList) Then
                    ObtieneLiquidacionesAsync(bd, False)
                End If
        End Select
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btBuscar.Click

        ObtieneLiquidacionesAsync(bd, False)

    End Sub

    ''' <summary>
    ''' All filter values are read into locals before Task.Run, because the worker lambda must not
    ''' touch WPF controls.
    ''' </summary>
    Public Async Sub ObtieneLiquidacionesAsync(bd As velsanorEntities, Background As Boolean)

        Try

            Dim ListaLiquidaciones As New List(Of liquidaciones)
            Dim TextoBusqueda As String = ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Date? = teFechaInicial.EditValue
            Dim FechaFin As Date? = teFechaFinal.EditValue
            Dim SoloPendientes As Boolean = cbSoloPendientes.IsChecked.Value
            Dim Entidad As Integer = DirectCast(cbEntidad.EditValue, Integer)

            If Background Then
                ' Disabling the container blocks input during the background load, and Finally
                ' turns it back on on every path.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() ListaLiquidaciones = ObtieneLiquidaciones(bd, Background, TextoBusqueda, FechaInicio, FechaFin, SoloPendientes, Entidad))
            Else
                ' In foreground mode the query runs on the UI thread, so the splash screen is the
                ' only feedback while it runs.
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(Windows.WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Facturas Emitidas ...")
                ListaLiquidaciones = ObtieneLiquidaciones(bd, Background, TextoBusqueda, FechaInicio, FechaFin, SoloPendientes, Entidad)
            End If

            gc.ItemsSource = ListaLiquidaciones
            DataContext = ListaLiquidaciones

        Catch ex As Exception
            ' Closing the splash first keeps it from covering the error box, and Finally closes it
            ' again if it is still open.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try

    End Sub

End Class

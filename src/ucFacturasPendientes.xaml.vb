' Lists every accounting day from the first one without an invoice up to today as a candidate
' invoice, and lets the user turn a run of billable days into numbered invoices. ObtieneFacturas
' builds the candidate list from the context that ObtieneBD opens and binds it to the main grid.
' gc_CurrentItemChanged then shows the chosen day's records in four detail grids. The single
' action registered in EstableceDataContextSecundarios is handled by
' ucFacturasPendientes_EjecutarAccion, which checks the selection, writes and saves the invoices
' and reloads the list. ObtieneBD must run before any other member that uses bd, because it is the
' only place that assigns it.
Imports System.Data.Entity
Imports System.Windows
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports bdVelsaNor
Imports bdVelsaNor.Estados
Public Class ucFacturasPendientes
    Inherits tsUserControl
#Region "Variables"
    ''' <summary>
    ''' Shared database context used for loading, permissions and invoice creation, so counter
    ''' changes, reconciliation states and new invoices are all saved through it.
    ''' </summary>
    Private bd As velsanorEntities
#End Region


#Region "Constructores"
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region "Implementación de los métodos abstractos"

    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "FacturasPendientes"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Facturas Pendientes"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "facturas"
        End Get
    End Property

    ''' <summary>
    ''' Registers one action; its idAccion 1 must match the Case 1 branch in
    ''' ucFacturasPendientes_EjecutarAccion, and it is preselected so the user can run it directly.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        Dim TiposAcciones = New List(Of Accion)
        TiposAcciones.Add(New Accion With {.idAccion = 1, .Descripcion = "FACTURAR DIAS SELECCIONADOS"})
        Me.ContenedorAplicacion.cbAcciones.ItemsSource = TiposAcciones
        Me.ContenedorAplicacion.beAcciones.EditValue = TiposAcciones.First.idAccion
    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Facturas Pendientes"
    End Sub
    Public Overrides Sub Cargado()
        ' The view is left editable so the Seleccionada column can be ticked.
        Me.EstableceSoloLectura(False)
        Me.HabilitarRefresco = False
    End Sub
    ''' <summary>
    ''' A load failure is shown to the user and reported as state Ninguna instead of ModoVista, so
    ''' the caller does not treat the screen as loaded.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion

        Try
            ObtieneFacturas()

            Return EstadosAplicacion.ModoVista
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
            Return EstadosAplicacion.Ninguna
        End Try

    End Function

    ''' <summary>
    ''' Walks the days one at a time and builds one FacturaPendiente per day, holding that day's
    ''' records, its billing state and its amounts.
    ''' </summary>
    Public Sub ObtieneFacturas()
        ' Set once any day has complications, so every later day that would otherwise be billable
        ' is made non-billable, because invoices must cover consecutive days from the oldest.
        Dim hayComplicaciones As Boolean
        Try
            If Not DXSplashScreen.IsActive Then
                DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            End If
            Dim facturas As New List(Of FacturaPendiente)
            Dim primeraFecha As Date
            Dim desdeComprobar As Date
            Dim hastaComprobar As Date

            Dim Iva As Double
            Dim limiteFacturacion As Date = bdVelsaNor.Utilidades.AhoraSqlServer(bd)
            ' The limit is now minus VAR.LIMDIASFAC days, and a day is billable only if it falls
            ' before it. With a value of 3 and a run on the 10th, the limit falls on the 7th, so
            ' the 8th and later stay NoFacturable.
            limiteFacturacion = limiteFacturacion.AddDays(bd.enumeraciones.First(Function(x) x.Codigo = "VAR.LIMDIASFAC").ValorNumerico1 * -1)

            'Desde que fecha sería facturable

            Iva = bd.enumeraciones.First(Function(x) x.Codigo = "VAR.IVA").ValorNumerico1
            ' Checking resumes on the day after the latest invoiced accounting date. With no
            ' invoices at all, it starts at VAR.FECINICIO, whose text is read as four year digits,
            ' two month digits and two day digits.
            If bd.facturas.Any Then
                primeraFecha = bd.facturas.OrderByDescending(Function(x) x.FechaContable).First.FechaContable.AddDays(1)
            Else
                Dim textoFechaInicio = bd.enumeraciones.First(Function(x) x.Codigo = "VAR.FECINICIO").ValorAlfabetico1
                primeraFecha = New Date(textoFechaInicio.Substring(0, 4), textoFechaInicio.Substring(4, 2), textoFechaInicio.Substring(6, 2))
            End If
            desdeComprobar = primeraFecha


            hastaComprobar = bdVelsaNor.Utilidades.AhoraSqlServer(bd).Date


            ' Both ends are included, so today is always listed, even when it cannot yet be
            ' billed.
            While desdeComprobar <= hastaComprobar
                DXSplashScreen.SetState(String.Format("Comprobando Facturas Pendientes Dia {0}", desdeComprobar.ToShortDateString))
                Dim laFactura As New FacturaPendiente
                laFactura.FechaContable = desdeComprobar
                ' Include("entidades") loads the related entity so the detail grids can show the
                ' entidades.nombre and entidades.identidadorigen columns.
                laFactura.ConciliacionesConformes = (From x In bd.conciliaciones Where x.FechaContable = desdeComprobar And x.Estado = CInt(EstadosConciliacion.Conforme)).Include("entidades").ToList
                laFactura.ConciliacionesPendientes = (From x In bd.conciliaciones Where x.FechaContable = desdeComprobar And x.Estado <> CInt(EstadosConciliacion.Conforme)).Include("entidades").ToList
                ' A deposit counts as unreconciled when it has no reconciliation, or when its
                ' state is neither Descartado nor Ninguno.
                laFactura.RecaudacionesSinConciliar = (From x In bd.Depositos Where (x.FechaContable = desdeComprobar And (x.idConciliacion.HasValue = False Or (x.Estado <> CInt(EstadosRecaudacion.Descartado) And x.Estado <> CInt(EstadosRecaudacion.Ninguno))))).Include("entidades").ToList
                ' Settlements follow the same rule, except that Anulada and Conformada are the
                ' excluded states.
                laFactura.LiquidacionesSinConciliar = (From x In bd.liquidaciones Where (x.FechaContable = desdeComprobar And (x.idConciliacion.HasValue = False Or (x.Estado <> CInt(EstadosLiquidacion.Anulada) And x.Estado <> CInt(EstadosLiquidacion.Conformada))))).Include("entidades").ToList

                ' A day qualifies only if it has at least one conforming reconciliation and no
                ' pending reconciliation, unreconciled deposit or unreconciled settlement. A day
                ' with no activity at all therefore counts as having complications.
                If laFactura.ConciliacionesConformes.Any And Not laFactura.ConciliacionesPendientes.Any And Not laFactura.RecaudacionesSinConciliar.Any And Not laFactura.LiquidacionesSinConciliar.Any Then
                    If limiteFacturacion > desdeComprobar Then
                        laFactura.Seleccionada = True
                        laFactura.Facturable = True
                        ' The first checked day can never be blocked by hayComplicaciones, since
                        ' the flag can only be set by an earlier day.
                        If desdeComprobar = primeraFecha Then
                            laFactura.Estado = EstadosFacturaPendiente.PrimeraFactura

                        Else
                            laFactura.Estado = EstadosFacturaPendiente.PendienteFacturar
                            ' Si no hay alguna facturable entonces ya no habrá más facturables
                            If hayComplicaciones Then

                                laFactura.Seleccionada = False
                                laFactura.Facturable = False
                            End If

                        End If
                    Else
                        laFactura.Seleccionada = False
                        laFactura.Facturable = False
                        laFactura.Estado = EstadosFacturaPendiente.NoFacturable
                    End If
                Else
                    laFactura.Seleccionada = False
                    laFactura.Facturable = False
                    laFactura.Estado = EstadosFacturaPendiente.TieneComplicaciones
                    hayComplicaciones = True
                End If


                ' The total is gross and also includes pending reconciliations. VAT is taken out
                ' of it: with a total of 121 and VAR.IVA 21, IVA = 121 × 21 / 121 = 21 and the
                ' base is 100. Every amount is rounded to cents away from zero.
                laFactura.TotalFactura = Math.Round(laFactura.ConciliacionesConformes.Sum(Function(x) x.TotalLiquidacion) + laFactura.ConciliacionesPendientes.Sum(Function(x) x.TotalLiquidacion), 2, MidpointRounding.AwayFromZero)
                laFactura.IVA = Math.Round(laFactura.TotalFactura * Iva / (100.0 + Iva), 2, MidpointRounding.AwayFromZero)
                laFactura.BaseImponible = Math.Round(laFactura.TotalFactura - laFactura.IVA, 2, MidpointRounding.AwayFromZero)

                ' Collected amount and difference come only from conforming reconciliations, the
                ' same ones that are attached when the day is invoiced.
                laFactura.TotalRecaudacion = laFactura.ConciliacionesConformes.Sum(Function(x) x.TotalRecaudacion)
                laFactura.Diferencia = laFactura.ConciliacionesConformes.Sum(Function(x) x.Diferencia)
                facturas.Add(laFactura)
                desdeComprobar = desdeComprobar.AddDays(1)

            End While

            ' The same List instance is bound everywhere. EjecutarAccion casts gc.ItemsSource back
            ' to List(Of FacturaPendiente) and tvFacturas_ShowingEditor casts rows to
            ' FacturaPendiente, so the binding must stay this type.
            Me.gc.DataContext = facturas
            Me.gc.ItemsSource = facturas
            Me.DataContext = facturas


        Catch ex As Exception
            ' Rethrown so EstableceDCPrincipal or the action handler reports the error.
            Throw
        Finally
            ' Runs on success and failure alike, so the splash opened at the start never stays on
            ' screen.
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens a new connection to the first configured database and keeps it in bd for every other
    ''' member.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = bdVelsaNor.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    ''' <summary>
    ''' Permissions come from the ADMINISTRATIVOS group for the current user. Deleting and adding
    ''' records are turned off, so invoices are only made through the action.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim Retorno As tsWPF.Permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.idUsuario)
        Retorno.Eliminar = False
        Retorno.Nuevos = False
        Return Retorno
    End Function
#End Region

#Region "Eventos ContenedorAplicacion"
    ''' <summary>
    ''' Opens the detail screen for the record behind the clicked cell. It picks the grid by name
    ''' and the target by the column's field name, both compared in lower case, and reads the record
    ''' from that grid's CurrentItem.
    ''' </summary>
    Private Sub ucFacturasPendientes_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Select Case Celda.View.DataControl.Name.ToLower
            Case "gcliquidaciones"
                Dim laLiquidacion = CType(gcLiquidaciones.CurrentItem, liquidaciones)
                Select Case Celda.Column.FieldName.ToLower
                    Case "idliquidacion"
                        AbrirAP(New ucLiquidacion(laLiquidacion.idLiquidacion), "")
                    Case "idconciliacion"
                        ' A settlement without a reconciliation has none to open.
                        If laLiquidacion.idConciliacion.HasValue Then
                            AbrirAP(New ucConciliacion(laLiquidacion.idConciliacion), "")
                        End If
                    Case "entidades.nombre", "entidades.identidadorigen"
                        ' The entity columns of settlements and deposits open the entity given by
                        ' idLiquidador.
                        AbrirAP(New ucEntidad(laLiquidacion.idLiquidador), "")
                End Select
            Case "gcrecaudaciones"
                Dim laRecaudacion = CType(gcRecaudaciones.CurrentItem, recaudaciones)
                Select Case Celda.Column.FieldName.ToLower
                    Case "idrecaudacion"
                        AbrirAP(New ucRecaudacion(laRecaudacion.idRecaudacion), "")
                    Case "entidades.nombre", "entidades.identidadorigen"
                        AbrirAP(New ucEntidad(laRecaudacion.idLiquidador), "")
                End Select

            Case "gcconciliacionespendientes", "gcconciliacionesconformes"
                Dim laConciliacion As conciliaciones
                ' The two reconciliation grids share one branch, so the record is read from
                ' whichever grid raised the event.
                If CType(Celda.View.DataControl, DataControlBase).Name.ToLower = "gcconciliacionespendientes" Then
                    laConciliacion = CType(gcConciliacionesPendientes.CurrentItem, conciliaciones)
                Else
                    laConciliacion = CType(gcConciliacionesConformes.CurrentItem, conciliaciones)
                End If
                Select Case Celda.Column.FieldName.ToLower
                    Case "idconciliacion"
                        AbrirAP(New ucConciliacion(laConciliacion.idConciliacion), "")
                    Case "entidades.nombre", "entidades.identidadorigen"
                        AbrirAP(New ucEntidad(laConciliacion.idLiquidador), "")
                End Select

        End Select
    End Sub


#End Region

    ''' <summary>
    ''' Fills the four detail grids from the chosen day's lists. When no row is current, the grids
    ''' are cleared and the header loses its date.
    ''' </summary>
    Private Sub gc_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs)

        Dim FacturaSeleccionada = CType(gc.CurrentItem, FacturaPendiente)
        If FacturaSeleccionada IsNot Nothing Then
            lgDatos.Header = "Datos de la factura de Fecha: " & FacturaSeleccionada.FechaContable.ToShortDateString
            Me.gcConciliacionesConformes.ItemsSource = FacturaSeleccionada.ConciliacionesConformes
            Me.gcConciliacionesPendientes.ItemsSource = FacturaSeleccionada.ConciliacionesPendientes
            Me.gcLiquidaciones.ItemsSource = FacturaSeleccionada.LiquidacionesSinConciliar
            Me.gcRecaudaciones.ItemsSource = FacturaSeleccionada.RecaudacionesSinConciliar
        Else
            lgDatos.Header = "Datos de la factura"
            Me.gcConciliacionesConformes.ItemsSource = Nothing
            Me.gcConciliacionesPendientes.ItemsSource = Nothing
            Me.gcLiquidaciones.ItemsSource = Nothing
            Me.gcRecaudaciones.ItemsSource = Nothing

        End If

    End Sub

    Private Sub ucFacturasPendientes_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion
                Case 1
                    Dim fechaCreacion = bdVelsaNor.Utilidades.AhoraSqlServer(bd).Date
                    ' Commits a checkbox still in edit so its value is in Seleccionada before the
                    ' selection is read.
                    tvFacturas.CommitEditing()
                    ' The query is deferred, so each later use re-reads the current Seleccionada
                    ' flags of the list.
                    Dim seleccionadas = From x In CType(gc.ItemsSource, List(Of FacturaPendiente)) Where x.Seleccionada
                    If Not seleccionadas.Any(Function(x) x.Seleccionada) Then
                        Throw New Exception("Seleccione primero las facturas que quiere generar")
                    End If
                    If seleccionadas.Any(Function(x) x.Facturable = False) Then
                        Throw New Exception("Ha seleccionado alguna factura que no es facturable")
                    End If
                    Dim minimoDiaSeleccionado = seleccionadas.OrderBy(Function(x) x.FechaContable).First.FechaContable
                    ' First cannot fail here, because the checks above ensure a non-empty
                    ' selection made only of billable days.
                    Dim primerDiaFacturable = (From x In CType(gc.ItemsSource, List(Of FacturaPendiente)) Where x.Facturable Order By x.FechaContable).First.FechaContable

                    ' The selection is consecutive when the span in days plus one equals the
                    ' count. Days 3, 4 and 5 give 2 + 1 = 3, which is accepted. Days 3 and 5 give
                    ' 3 against 2, which is rejected. It must also start at the oldest billable
                    ' day, or that day would be left behind the new invoices and never billed.
                    If ((From x In seleccionadas Where x.Seleccionada Order By x.FechaContable Descending).First.FechaContable.Subtract(minimoDiaSeleccionado).TotalDays + 1 <> (From x In seleccionadas Where x.Seleccionada).Count) Or minimoDiaSeleccionado <> primerDiaFacturable Then
                        Throw New Exception("Las fechas a facturar tienen que ser consecutivas todas y empezando por la más antigua")
                    End If

                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                    DXSplashScreen.SetState("Generando facturas. Por favor espere ...")

                    ' VAR.FRA holds the series prefix in ValorAlfabetico1 and the last number used
                    ' in ValorNumerico1. It is changed through bd and saved with each invoice.
                    Dim numerador = bd.enumeraciones.First(Function(x) x.Codigo = "VAR.FRA")

                    Dim iva As Double = bd.enumeraciones.First(Function(x) x.Codigo = "VAR.IVA").ValorNumerico1

                    ' Order By buffers every selected day before the loop starts, so clearing
                    ' Seleccionada inside the loop does not shorten it.
                    For Each laPendiente In (From x In seleccionadas Where x.Seleccionada Order By x.FechaContable)

                        ' Numbering restarts each year. Because every invoice is saved before the
                        ' next pass, only the first invoice of a year with no invoices yet resets
                        ' the counter, and it gets number 0001.
                        If Not bd.facturas.Any(Function(x) x.FechaContable.Year = laPendiente.FechaContable.Year) Then
                            numerador.ValorNumerico1 = 0
                        End If

                        numerador.ValorNumerico1 += 1

                        Dim laFactura As New facturas
                        bd.facturas.AddObject(laFactura)

                        ' The number is prefix/year.counter with the counter padded to four
                        ' digits, so a counter of 7 gives prefix/year.0007.
                        laFactura.NumeroFactura = String.Concat(numerador.ValorAlfabetico1, "/", laPendiente.FechaContable.Year.ToString, ".", numerador.ValorNumerico1.ToString.PadLeft(4, "0"c))

                        laFactura.BaseImponible = laPendiente.BaseImponible
                        laFactura.PorcentajeIVA = iva
                        laFactura.IVA = laPendiente.IVA
                        laFactura.TotalFactura = laPendiente.TotalFactura
                        laFactura.TotalRecaudaciones = laPendiente.TotalRecaudacion
                        laFactura.FechaContable = laPendiente.FechaContable
                        ' The invoice date is the accounting day itself, while FechaCreacion
                        ' records the day it was generated.
                        laFactura.FechaFactura = laPendiente.FechaContable
                        laFactura.FechaCreacion = fechaCreacion
                        ' Only conforming reconciliations are attached and marked Facturada, while
                        ' pending ones are left untouched.
                        For Each laConciliacion In laPendiente.ConciliacionesConformes
                            laConciliacion.Estado = EstadosConciliacion.Facturada
                            laFactura.conciliaciones.Add(laConciliacion)
                        Next

                        laPendiente.Estado = EstadosFacturaPendiente.Facturada

                        laPendiente.Facturable = False
                        laPendiente.Seleccionada = False
                        ' Saving after each invoice lets the year check above see it. If a later
                        ' day fails, the invoices already written stay saved.
                        bd.SaveChanges()
                    Next
                    ' The reload starts from the day after the newest invoice, so the billed days
                    ' drop out of the list.
                    ObtieneFacturas()

            End Select
        Catch ex As Exception
            ' The splash is closed before the message box so it cannot cover the error. The
            ' Finally block closes it again only if it is still open.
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
    ''' Stops the selection checkbox from being edited on rows that are not billable, so only
    ''' billable days can be chosen.
    ''' </summary>
    Private Sub tvFacturas_ShowingEditor(sender As Object, e As ShowingEditorEventArgs)
        If e.Column.FieldName.ToLower = "seleccionada" Then
            If Not CType(e.Row, FacturaPendiente).Facturable Then
                e.Cancel = True
            End If
        End If
    End Sub
End Class

' Shows one conciliation (a record that groups liquidaciones and recaudaciones) for viewing and
' changing its conformity state, using the tsUserControl base class. ObtieneBD opens the entity
' context into bd. EstableceDCPrincipal, ObtienePermisos and the actions all read bd, so ObtieneBD
' must run before them. EstableceDCPrincipal loads or creates the record, fills the three grids
' and the action list, and sets DataContext last. The two actions change the conformity fields on
' that DataContext, save, and reload. Clicking a grid link opens the related liquidation,
' collection or entity in its own control.
Imports bdVelsaNor
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports tsWPF
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Core
Imports System.Windows

Public Class ucConciliacion
    Inherits tsUserControl

    ''' <summary>
    ''' The entity context shared by every query here; it is assigned only in ObtieneBD and replaced
    ''' each time that runs.
    ''' </summary>
    Private bd As velsanorEntities
    ''' <summary>
    ''' Nothing means a new, unsaved conciliation. The constructor sets it, and both loading and the
    ''' title read it.
    ''' </summary>
    Friend _idConciliacion As Integer?
    Dim sl As Boolean

    ''' <summary>
    ''' Called without an id, the control opens a new conciliation.
    ''' </summary>
    Sub New(Optional idConciliacion As Integer? = Nothing)
        MyBase.New()
        InitializeComponent()
        _idConciliacion = idConciliacion
    End Sub

#Region "Constantes"

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' Every new record shares one key, while an existing record's key comes from
            ' DataContext, so DataContext must already hold a conciliaciones before this is read.
            If Estado = EstadosAplicacion.Nuevo Then
                Return "Conciliacion.Nuevo"
            Else
                Dim l As conciliaciones = DirectCast(DataContext, conciliaciones)
                Return "Conciliacion." & l.idConciliacion.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Conciliación"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "conciliaciones"
        End Get
    End Property

#End Region

#Region "ucMaestro"

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        ' The title comes from _idConciliacion rather than DataContext, so it matches the id
        ' passed to the constructor.
        If Estado = EstadosAplicacion.Existente Then
            docpanel.Caption = "Conciliación nº " & _idConciliacion.ToString
            docpanel.Tag = "Conciliación." & _idConciliacion.ToString
        Else
            docpanel.Caption = "Conciliación Nueva"
            docpanel.Tag = "Conciliación.Nueva"
        End If
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        Dim Estado As EstadosAplicacion
        Dim lConc As conciliaciones
        ' For an existing id, First throws if no row matches, so a deleted or unknown id stops the
        ' load instead of showing an empty record.
        If Not _idConciliacion.HasValue Then
            lConc = New conciliaciones
            Estado = EstadosAplicacion.Nuevo
        Else
            lConc = bd.conciliaciones.First(Function(l) l.idConciliacion = _idConciliacion)
            Estado = EstadosAplicacion.Existente
        End If


        'Las recaudaciones con incidencias
        Dim li As New List(Of IncidenciaLiquidacionRecaudacion)
        ' Any Estado above zero counts as an incidence. Its enum name, with underscores turned
        ' into spaces, is the text shown.
        For Each r In lConc.recaudaciones.Where(Function(x) x.Estado > 0).ToList
            Dim inc As New IncidenciaLiquidacionRecaudacion
            With inc
                .id = r.idRecaudacion
                .Importe = r.Importe
                .Tipo = "RECAUDACIÓN"
                .Incidencia = CType(r.Estado, Estados.EstadosRecaudacion).ToString.Replace("_", " ")
            End With
            li.Add(inc)
        Next
        For Each l In lConc.liquidaciones.Where(Function(x) x.Estado > 0).ToList
            Dim inc As New IncidenciaLiquidacionRecaudacion
            With inc
                .id = l.idLiquidacion
                .Tipo = "LIQUIDACIÓN"
                .Importe = l.Importe
                .Incidencia = CType(l.Estado, Estados.EstadosLiquidacion).ToString.Replace("_", " ")
            End With
            li.Add(inc)
        Next

        ' These grids are queried again from bd with their entidades included, rather than bound
        ' to lConc's collections. For a new record, the filter uses the unsaved entity's id.
        gcLiquidacion.ItemsSource = (From x In bd.liquidaciones.Include("entidades") Where x.idConciliacion = lConc.idConciliacion).ToList
        gcRecaudacion.ItemsSource = (From x In bd.recaudaciones.Include("entidades") Where x.idConciliacion = lConc.idConciliacion).ToList
        gcIncidencias.ItemsSource = li

        'Las acciones
        Dim accs As New List(Of tsWPF.Accion)
        ' These ids are the ones matched by Case 1 and Case 2 in apCL_EjecutarAccion. The first
        ' action is preselected.
        accs.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "DAR CONFORMIDAD"})
        accs.Add(New tsWPF.Accion With {.idAccion = 2, .Descripcion = "QUITAR FECHA CONFORMIDAD DE LA CONCILIACIÓN"})
        ContenedorAplicacion.cbAcciones.ItemsSource = accs
        ContenedorAplicacion.beAcciones.EditValue = accs.First.idAccion

        ' DataContext is set after the grids so that idRegistroAplicacionActual and the actions
        ' see the loaded record.
        DataContext = lConc
        Return Estado
    End Function
    Public Overrides Function ObtieneBD() As Object
        ' Always connects to the first configured database and keeps the context in bd for the
        ' rest of the control.
        bd = Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim pm As tsWPF.Permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", Utilidades.dsc.idUsuario)
        ' Deleting is always turned off here, whatever the ADMINISTRATIVOS group allows.
        pm.Eliminar = False
        Return pm
    End Function

#End Region

    Private Sub apCL_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Collections.Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar

    End Sub

    Private Sub apCL_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            ' Every refusal is raised as an exception and reported by the single Catch as a
            ' message box, so nothing is saved.
            If Estado = EstadosAplicacion.Nuevo Then
                Throw New Exception("No se puede ejecutar esta acción en registros nuevos")

            Else
                Dim Conc As conciliaciones = DirectCast(DataContext, conciliaciones)
                Select Case idAccion
                    Case 1
                        ' Checks run in order: a liquidation in Cierre_Firmado_Gestor state blocks
                        ' conformity first, then an existing FechaConformidad.
                        If (From x In Conc.liquidaciones Where x.Estado = Estados.EstadosLiquidacion.Cierre_Firmado_Gestor).Any Then
                            Throw New Exception("No se puede dar conformidad a la conciliación ya que tiene liquidaciones pendientes de cierre")
                        End If

                        If Conc.FechaConformidad IsNot Nothing Then
                            Throw New Exception("La conciliación ya estaba conforme")
                        End If

                        If MessageBoxResult.Yes = DXMessageBox.Show("¿Está seguro de querer dar conformidad?", "Atención", MessageBoxButton.YesNo) Then
                            ' The conformity date comes from Utilidades.AhoraSqlServer. Saving and
                            ' then refreshing reloads the grids and totals from the stored record.
                            DarConformidadManualmente(Conc, Utilidades.AhoraSqlServer(Nothing))
                            Guardar(Nothing, Nothing, False, True, 0)
                            RefrescaUC(False, False)
                        End If

                    Case 2
                        ' A conciliation with an invoice cannot lose its conformity. This is
                        ' checked before whether it is conforme at all.
                        If Conc.idFactura IsNot Nothing Then
                            Throw New Exception("No se puede quitar la conformidad a las conciliaciones seleccionadas ya que la conciliación ya está facturada")

                        End If

                        If Conc.FechaConformidad Is Nothing Then
                            Throw New Exception("No se puede quitar la conformidad a las conciliaciones seleccionadas ya la conciliación no está conforme")
                        End If

                        If MessageBoxResult.Yes = DXMessageBox.Show("¿Está seguro de querer quitar el estado de 'Conforme' de esta conciliación?", "Atención", MessageBoxButton.YesNo) Then
                            ' Clears the mode and date set by DarConformidadManualmente, then
                            ' saves and reloads the same way as action 1.
                            Conc.ModoConciliacion = Nothing
                            Conc.FechaConformidad = Nothing
                            Guardar(Nothing, Nothing, False, True, 0)
                            RefrescaUC(False, False)
                        End If
                End Select

            End If
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Atención")
        End Try

    End Sub

    ''' <summary>
    ''' Shared so that other code can mark a conciliation as conforme without this control. It only
    ''' sets three fields and does not save, so the caller must save.
    ''' </summary>
    Friend Shared Sub DarConformidadManualmente(Conc As conciliaciones, FechaConformidad As Date)
        Conc.ModoConciliacion = ModosConciliacion.Manual
        Conc.Estado = EstadosConciliacion.Conforme
        Conc.FechaConformidad = FechaConformidad
    End Sub

    Private Sub ucConciliacion_ValidarControl(sender As Object, e As ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl

    End Sub

    Private Sub ucConciliacion_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' Dispatches on the lower-cased column name. idliquidacion and idrecaudacion come from
        ' their own grids. id comes from the incidences grid, where the current row's Tipo decides
        ' which control to open.
        Select Case Celda.Column.FieldName.ToLower
            Case "idliquidacion"
                ' Celda.Value is converted to Integer implicitly, so an empty cell would fail
                ' here.
                Dim idLiq As Integer = Celda.Value
                Dim uc As New ucLiquidacion(idLiq)
                AbrirAP(uc, "")
            Case "idrecaudacion"
                Dim idRec As Integer = Celda.Value
                Dim uc As New ucRecaudacion(idRec)
                AbrirAP(uc, "")
            Case "id"
                Dim id As Integer = Celda.Value
                ' Uses the grid's current row, not the clicked cell's row, to read Tipo.
                Dim Inc As IncidenciaLiquidacionRecaudacion = gcIncidencias.CurrentItem
                If Inc.Tipo = "RECAUDACIÓN" Then
                    Dim uc As New ucRecaudacion(id)
                    AbrirAP(uc, "")
                Else
                    Dim uc As New ucLiquidacion(id)
                    AbrirAP(uc, "")
                End If
        End Select
    End Sub

    Private Sub CalculaTotalesIncidencias()
        Dim Conc As conciliaciones = DirectCast(DataContext, conciliaciones)
        ' Sums Importe over rows whose Estado is not zero; for example, amounts 10 and 5 with
        ' states 1 and 0 give 10.
        teTotalIncidenciasLiq.EditValue = (From x In Conc.liquidaciones Where x.Estado <> 0).Sum(Function(x) x.Importe)
        teTotalIncidenciasRec.EditValue = (From x In Conc.recaudaciones Where x.Estado <> 0).Sum(Function(x) x.Importe)

    End Sub

    Private Sub hlConductor_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' The entity id is read from the sender's Tag through late binding, so the link's Tag must
        ' hold an integer id.
        Dim idEnt As Integer = sender.tag
        Dim uc As New ucEntidad(idEnt)
        AbrirAP(uc, "")
    End Sub

    ''' <summary>
    ''' Totals are recalculated only on entering the Existente state, because a new record has no
    ''' stored lines.
    ''' </summary>
    Private Sub apCL_EstadoCambiado(EstadoAnterior As EstadosCablin, EstadoNuevo As EstadosAplicacion) Handles Me.EstadoCambiado
        Select Case EstadoNuevo
            Case EstadosAplicacion.Existente
                CalculaTotalesIncidencias()
            Case Else

        End Select

    End Sub

    Private Sub hlFactura_Click(sender As Object, e As Windows.RoutedEventArgs)
    End Sub

    Private Sub ucConciliacion_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ' Reloads after every save so that the grids and totals match the stored data.
        RefrescaUC(False, False)
    End Sub

End Class

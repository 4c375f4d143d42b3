' Edits one liquidaciones record in a WPF control: it loads an existing record or builds a new
' manual one, binds it as DataContext, and shows its incidences and ticket-book rows in grids.
' Every query and save goes through the context in bd, which ObtieneBD creates. AntesGuardar
' stores the previous and current conciliation ids in idConcant and idConcAct, and DespuesGuardar
' reads them to reprocess those conciliations. The actions and the after-save handler set
' EstadoAGuardar, and the next save writes it into the record. EstableSoloLectura sets sl, and
' CampoActualizado reads it when it rebuilds the book list after the liquidator changes.
Imports System.Windows
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports bdVelsaNor
Imports tsWPF


Public Class ucLiquidacion
    Inherits tsUserControl

    ''' <summary>
    ''' Entity context created by ObtieneBD, so every method that queries or saves depends on
    ''' ObtieneBD having run first; all entities shown here belong to it.
    ''' </summary>
    Dim bd As velsanorEntities
    ''' <summary>
    ''' Nothing means a new record should be built; any value is the key of the record to load in
    ''' EstableceDCPrincipal.
    ''' </summary>
    Friend _idLiquidacion As Integer?
    Public Sub New(Optional ByVal idLiquidacion As Integer? = Nothing)

        ' add any initialization after the InitializeComponent() call.
        InitializeComponent()
        Me._idLiquidacion = idLiquidacion


    End Sub
    ''' <summary>
    ''' Key of the open record, for example "Liquidacion.57" for id 57; outside the Nuevo state it
    ''' needs DataContext to hold a liquidaciones entity.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Nuevo Then
                Return "Liquidacion.Nuevo"
            Else
                Dim ol = CType(DataContext, liquidaciones)
                Return "Liquidacion." & ol.idLiquidacion.ToString
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Liquidacion"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "liquidaciones"
        End Get
    End Property
    ''' <summary>
    ''' Fills the liquidator combo with entities whose enumeraciones has ValorNumerico2 = 0, sorted
    ''' by name, and offers three actions whose ids 1 to 3 match the Select Case in
    ''' apCL_EjecutarAccion; action 1 is preselected.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        cbEntidadLiquidadora.ItemsSource = bd.entidades.Where(Function(x) x.enumeraciones.ValorNumerico2 = 0).OrderBy(Function(x) x.Nombre).ToList

        Dim listaAcciones As New List(Of Accion)
        listaAcciones.Add(New Accion() With {.idAccion = 1, .Descripcion = "DESCARTAR LIQUIDACIÓN"})
        listaAcciones.Add(New Accion() With {.idAccion = 2, .Descripcion = "RECUPERAR LIQUIDACIÓN DESCARTADA"})
        listaAcciones.Add(New Accion() With {.idAccion = 3, .Descripcion = "CERRAR LIQUIDACIÓN ABIERTA DE VENTAS EN TAQUILLA"})
        ContenedorAplicacion.cbAcciones.ItemsSource = listaAcciones
        ContenedorAplicacion.beAcciones.EditValue = listaAcciones.First().idAccion


    End Sub
    ''' <summary>
    ''' Only the Modificacion state shows the record number; any other state is treated as new.
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = EstadosAplicacion.Modificacion Then
            Dim r = CType(DataContext, liquidaciones)
            docpanel.Caption = "Liquidación Nº " & r.idLiquidacion.ToString
            docpanel.Tag = "Liquidación Nº " & r.idLiquidacion.ToString

        Else
            docpanel.Caption = "Liquidación Nueva"
            docpanel.Tag = "Liquidación.Nueva"
        End If
    End Sub

    Public Overrides Sub Cargado()

    End Sub
    ''' <summary>
    ''' Builds or loads the record, binds it and its two grids, and returns the state that matches:
    ''' Nuevo when there is no id, otherwise Modificacion.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As EstadosAplicacion
        Dim e As liquidaciones
        Dim resultado As EstadosAplicacion
        If _idLiquidacion Is Nothing Then

            'Hay que crear una nueva liquidacion para una nueva insercion manual
            e = New liquidaciones
            ' FormaInsercion 0 is the value that EstableSoloLectura and CampoActualizado require
            ' before book rows can be added; First throws if either enumeration code is missing.
            e.FormaInsercion = 0
            e.enumeraciones = bd.enumeraciones.First(Function(x) x.Codigo = "ORIREGLIQ.MANUAL")
            e.enumeraciones1 = bd.enumeraciones.First(Function(x) x.Codigo = "TIPLIQ.OTROS")
            e.Cerrado = 1
            ' With no book list, EstableSoloLectura keeps the book grid closed until a liquidator
            ' is chosen and CampoActualizado fills the list.
            cbTalonario.ItemsSource = Nothing
            resultado = EstadosAplicacion.Nuevo
        Else
            ' First throws if no record has this id.
            e = bd.liquidaciones.First(Function(l) l.idLiquidacion = _idLiquidacion)
            ' Only the liquidator filter runs in the database; the rest runs in memory after
            ' ToList. A book qualifies when it is neither finished nor returned, or when it is
            ' already linked to this record, so a finished book already in use still shows in its
            ' rows.
            cbTalonario.ItemsSource = bd.talonarios.Where(Function(x) x.idEntidad = e.idLiquidador).ToList.Where(Function(x) (((x.FechaFinalizado Is Nothing) And (x.FechaDevolucion Is Nothing))) Or ((x.liquidacionestalonarios.Any(Function(y) y.idLiquidacion = e.idLiquidacion)))).ToList
            resultado = EstadosAplicacion.Modificacion
        End If

        ' The grids get the entity's own navigation collections, so rows added or removed in them
        ' change the tracked record directly.
        DataContext = e

        gcIncidencias.ItemsSource = e.incidenciaslecturasliquidaciones
        gcTalonarios.ItemsSource = e.liquidacionestalonarios
        Return resultado

    End Function

    ''' <summary>
    ''' Opens a new context on the first configured database and keeps it in bd for every other
    ''' method.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Rights come from the ADMINISTRATIVOS profile for the current user, but deletion is
        ' switched off here whatever that profile grants.
        Dim p = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", Utilidades.dsc.idUsuario)
        p.Eliminar = False
        Return p
    End Function
    ''' <summary>
    ''' Read-only flag set by EstableSoloLectura and read again when the liquidator changes.
    ''' </summary>
    Dim sl As Boolean

    ''' <summary>
    ''' Conciliation ids captured in AntesGuardar and used in DespuesGuardar: the one the record was
    ''' linked to before the save, and the one matching its accounting date and liquidator.
    ''' </summary>
    Dim idConcant, idConcAct As Integer?
    ''' <summary>
    ''' State written into the record by the next save; as Nothing it starts at the enum's default
    ''' value, the actions set DESCARTADO or PdteRevision, and DespuesGuardar resets it to
    ''' PdteRevision.
    ''' </summary>
    Dim EstadoAGuardar As Estados.EstadosLiquidacion = Nothing
    ''' <summary>
    ''' Runs before each save. It refuses the save when either affected conciliation already has an
    ''' invoice, clears their conformity dates, writes EstadoAGuardar, and moves the record to the
    ''' conciliation matching its date and liquidator. Any exception cancels the save and is shown
    ''' as a critical validation error.
    ''' </summary>
    Private Sub apCL_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, ByVal OpcionGuardado As Integer) Handles Me.AntesGuardar
        Try
            Dim ol = CType(DataContext, bdVelsaNor.liquidaciones)
            idConcant = ol.idConciliacion
            idConcAct = Nothing
            Dim caAnterior As conciliaciones = Nothing
            Dim caActual As conciliaciones = Nothing
            If ol.idLiquidador IsNot Nothing Then

                ' A conciliation matches on both accounting date and liquidator; without a
                ' liquidator no conciliation is looked for, so idConcAct stays Nothing.
                If bd.conciliaciones.Any(Function(x) x.FechaContable = ol.FechaContable And x.idLiquidador = ol.idLiquidador) Then
                    caActual = bd.conciliaciones.First(Function(x) x.FechaContable = ol.FechaContable And x.idLiquidador = ol.idLiquidador)
                    If caActual.idFactura IsNot Nothing Then
                        Throw New Exception($"No son posibles los cambios, la conciliación nº {caActual.idConciliacion.ToString} ya está facturada")
                    Else
                        idConcAct = caActual.idConciliacion
                    End If
                End If
            End If
            If idConcant IsNot Nothing Then
                caAnterior = bd.conciliaciones.First(Function(x) x.idConciliacion = idConcant)
                If caAnterior.idFactura IsNot Nothing Then
                    Throw New Exception($"No son posibles los cambios, la conciliación nº {caAnterior.idConciliacion.ToString} ya está facturada")
                End If
            End If

            ' Both conciliations touched by this save lose their conformity date.
            If idConcant IsNot Nothing Then caAnterior.FechaConformidad = Nothing
            If idConcAct IsNot Nothing Then caActual.FechaConformidad = Nothing

            ol.Estado = EstadoAGuardar
            ' The link is left alone only when both ids exist and are equal. Previous 10 and
            ' current 12 relinks to 12; current Nothing sets the link to Nothing, because caActual
            ' is then Nothing; 10 and 10 leaves it as is.
            If idConcAct Is Nothing OrElse (idConcAct IsNot Nothing AndAlso ((idConcant IsNot Nothing AndAlso idConcant <> idConcAct) OrElse idConcant Is Nothing)) Then ol.conciliaciones = caActual

        Catch ex As Exception
            Dim e2 As New ErrorValidacion("almacenar-Estado", Nothing, ex.Message, Nothing, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            Cancelar = True
            ErroresValidacion.AgregaError(e2, Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' Runs the action chosen in the list built by EstableceDataContextSecundarios. New records,
    ''' and records whose conciliation is invoiced, are refused. After any action on a record with a
    ''' conciliation, that conciliation is reprocessed and saved.
    ''' </summary>
    Private Sub apCL_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByVal idAccion As Integer) Handles Me.EjecutarAccion
        Try
            If Estado = EstadosAplicacion.Nuevo Then
                Throw New Exception("No se puede ejecutar esta acción en registros nuevos")
            Else
                Dim l = CType(DataContext, liquidaciones)
                If l.idConciliacion IsNot Nothing AndAlso l.conciliaciones.idFactura IsNot Nothing Then
                    Throw New Exception("No se puede realizar la operación en una liquidación ya Facturada")
                End If
                Select Case idAccion
                    Case 1
                        If l.Estado = bdVelsaNor.Estados.EstadosLiquidacion.DESCARTADO Then
                            Throw New Exception("La Liquidación ya está DESCARTADO")
                        ElseIf l.idConciliacion IsNot Nothing AndAlso l.conciliaciones.idFactura IsNot Nothing AndAlso l.Estado <> bdVelsaNor.Estados.EstadosLiquidacion.PdteRevision Then
                            Throw New Exception("No se puede descartar una liquidación ya incluida en una factura.")
                        End If
                        ' Discarding goes through the normal save, so AntesGuardar writes
                        ' DESCARTADO and DespuesGuardar reprocesses the conciliations.
                        If DXMessageBox.Show("Va a descartar la liquidación en pantalla. Si ha realizado cambios, se omitiran. ¿Desea Continuar?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                            ' Reloading first drops any unsaved edits, as the message warns, so
                            ' only the state change is saved.
                            RefrescaUC(True, False)
                            EstadoAGuardar = Estados.EstadosLiquidacion.DESCARTADO
                            Guardar(sender, e, False, True, 0)
                        End If

                    Case 2
                        ' Recovering is only allowed from DESCARTADO and puts the record back in
                        ' PdteRevision through the same save path.
                        If l.Estado <> bdVelsaNor.Estados.EstadosLiquidacion.DESCARTADO Then
                            Throw New Exception("La liquidación no está DESCARTADO")
                        ElseIf l.idConciliacion IsNot Nothing AndAlso l.conciliaciones.idFactura IsNot Nothing Then
                            Throw New Exception("No se puede recuperar una liquidación ya que la conciliación está facturada.")

                        End If
                        If DXMessageBox.Show("Va a recuperar una liquidación DESCARTADO. Si ha realizado cambios, se omitirán. ¿Desea Continuar?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                            RefrescaUC(True, False)
                            EstadoAGuardar = bdVelsaNor.Estados.EstadosLiquidacion.PdteRevision
                            Guardar(sender, e, False, True, 0)
                        End If
                    Case 3
                        ' Closing skips Guardar and saves straight through the context, so the
                        ' before- and after-save handlers do not run; First throws if the type
                        ' code is missing.
                        Dim idTipoTaquilla As Integer = bd.enumeraciones.First(Function(x) x.Codigo = "TIPLIQ.TAQUILLA").idEnumeracion
                        If l.Estado <> bdVelsaNor.Estados.EstadosLiquidacion.Cerrado AndAlso l.idTipo = idTipoTaquilla Then
                            l.Estado = bdVelsaNor.Estados.EstadosLiquidacion.Cerrado
                            bd.SaveChanges()
                        Else
                            Throw New Exception("Solo se pueden cerrar liquidaciones de ventas en taquilla y que estén pendientes de cierre")
                        End If

                End Select
                If l.idConciliacion IsNot Nothing Then
                    ' Both tolerances are read from enumeraciones at the moment of use, and only
                    ' the date part of the server clock is passed on.
                    Dim MinimoAdmitible As Double = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.MINIMOADMITIBLE").ValorNumerico1
                    Dim PorcentajeDiferencia As Integer = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.PORCENTAJEDIFERENCIA").ValorNumerico1

                    Dim ahora As Date = Utilidades.AhoraSqlServer(Nothing).Date
                    Comun.ProcesaConciliacion(l.conciliaciones, MinimoAdmitible, PorcentajeDiferencia, ahora)
                    bd.SaveChanges()
                End If
            End If

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Atención")
        End Try

    End Sub
    'Antes de guardar el UC actualiza en memoria algunos valores
    Private Sub ucLiquidacion_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        ' The field name comes from the sender's parent, resolved late-bound. Only idliquidador is
        ' checked: the new liquidator must own the book of the first book row. For example, if
        ' that book belongs to entity 5, choosing 7 is rejected, while 5 or a record with no rows
        ' passes and clears the field's earlier error.
        Dim ps = CType(sender.parent.propiedadests, PropiedadesTS)
        If ps IsNot Nothing Then
            Dim l = CType(DataContext, liquidaciones)
            Select Case ps.NombreCampo.ToLower
                Case "idliquidador"
                    If l.liquidacionestalonarios.Count > 0 Then
                        Dim idt As Integer = l.liquidacionestalonarios.First.idTalonario
                        If bd.talonarios.First(Function(x) x.idTalonario = idt).idEntidad <> e.Value Then
                            e.IsValid = False
                            e.Handled = True
                            ev = New ErrorValidacion(ps.NombreCampo, sender, "No se puede cambiar el conductor si tiene talonarios asignados. Debe eliminarlos primero.", Nothing, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
                        Else
                            e.IsValid = True
                            ErroresValidacion.EliminaError(ps.NombreCampo)
                        End If
                    Else
                        e.IsValid = True
                        ErroresValidacion.EliminaError(ps.NombreCampo)
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' sl is true when read-only is requested or the user lacks the modify right. New book rows and
    ''' deletion are only allowed when sl is false, FormaInsercion is 0 and the book list has at
    ''' least one book; in every other case the grid is fully read-only.
    ''' </summary>
    Private Sub EstableSoloLectura(ByVal liq As liquidaciones, ByVal SoloLectura As Boolean)
        sl = SoloLectura Or Not PermisosConcedidos.Modificar
        ContenedorAplicacion.btGuardar.IsEnabled = Not sl
        teFechaContable.IsReadOnly = sl
        teImporte.IsReadOnly = sl
        cbEntidadLiquidadora.IsEnabled = Not sl
        cbEntidadLiquidadora.IsReadOnly = sl

        Dim PuedeInsertar As Boolean = If(sl, False, liq.FormaInsercion = 0) AndAlso Not (cbTalonario.ItemsSource Is Nothing OrElse CType(cbTalonario.ItemsSource, List(Of bdVelsaNor.talonarios)).Count = 0)

        If Not PuedeInsertar = True Then
            tvTalonarios.AllowEditing = False
            tvTalonarios.NewItemRowPosition = DevExpress.Xpf.Grid.NewItemRowPosition.None
            gcTalonarios.PropiedadesTSGC.PermitirEliminar = False
            gcTalonarios.PropiedadesTS.Modificable = TiposModificacion.SoloLecturaUsuarioTotal
        Else
            tvTalonarios.NewItemRowPosition = DevExpress.Xpf.Grid.NewItemRowPosition.Bottom
            tvTalonarios.AllowEditing = True
            gcTalonarios.PropiedadesTSGC.PermitirEliminar = True
            gcTalonarios.PropiedadesTS.Modificable = TiposModificacion.Modificable

        End If
    End Sub
    ''' <summary>
    ''' Each link opens another control for the id held in the sender's Tag; DirectCast needs that
    ''' Tag to be a boxed Integer, or the click throws.
    ''' </summary>
    Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
        Dim idliq As Integer = DirectCast(sender.tag, Integer)
        Comun.AbrirAP(New ucLiquidacion(idliq), "")
    End Sub
    Private Sub hlConciliacion_Click(sender As Object, e As RoutedEventArgs)
        Dim idconc As Integer = DirectCast(sender.tag, Integer)
        Comun.AbrirAP(New ucConciliacion(idconc), "")
    End Sub
    Private Sub hlConductor_Click(sender As Object, e As RoutedEventArgs)
        Dim ident As Integer = DirectCast(sender.tag, Integer)
        Comun.AbrirAP(New ucEntidad(ident), "")
    End Sub

    ''' <summary>
    ''' Runs after a save. It reprocesses the current conciliation and, if the record moved, the
    ''' previous one too, then saves, reloads the control and resets EstadoAGuardar. Moving from 10
    ''' to 12 reprocesses both; staying on 10 reprocesses it once; with no current conciliation only
    ''' the previous one is reprocessed.
    ''' </summary>
    Private Sub apCL_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        Dim MinimoAdmitible As Double = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.MINIMOADMITIBLE").ValorNumerico1
        Dim PorcentajeDiferencia As Integer = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.PORCENTAJEDIFERENCIA").ValorNumerico1
        Dim ahora As Date = Utilidades.AhoraSqlServer(Nothing).Date

        If idConcAct IsNot Nothing Then
            Dim caActual = bd.conciliaciones.First(Function(x) x.idConciliacion = idConcAct)
            Comun.ProcesaConciliacion(caActual, MinimoAdmitible, PorcentajeDiferencia, ahora)
            If idConcant IsNot Nothing AndAlso idConcant <> idConcAct Then
                Dim caAnterior = bd.conciliaciones.First(Function(x) x.idConciliacion = idConcant)
                Comun.ProcesaConciliacion(caAnterior, MinimoAdmitible, PorcentajeDiferencia, ahora)
            End If
        Else
            If idConcant IsNot Nothing Then
                Dim caAnterior = bd.conciliaciones.First(Function(x) x.idConciliacion = idConcant)
                Comun.ProcesaConciliacion(caAnterior, MinimoAdmitible, PorcentajeDiferencia, ahora)
            End If
        End If


        bd.SaveChanges()

        RefrescaUC(True, False)
        EstadoAGuardar = Estados.EstadosLiquidacion.PdteRevision

    End Sub
    ''' <summary>
    ''' With ParaCabeceraLineas, a record whose conciliation is in PreviaRechazada_DarConformidad or
    ''' PteConformidadConductor becomes read-only; SinSeleccionar unlocks it, subject to the modify
    ''' right; other states change nothing.
    ''' </summary>
    Private Sub apCL_EstadoCambiado(EstadoAnterior As EstadosCablin, EstadoNuevo As EstadosCablin) Handles Me.EstadoCambiado
        Dim l = CType(DataContext, bdVelsaNor.liquidaciones)
        Select Case EstadoNuevo
            Case EstadosCablin.ParaCabeceraLineas
                If l.idConciliacion IsNot Nothing Then
                    Dim esr As Boolean = (l.conciliaciones.Estado = Estados.EstadosConciliacion.PreviaRechazada_DarConformidad) Or (l.conciliaciones.Estado = Estados.EstadosConciliacion.PteConformidadConductor)
                    EstableSoloLectura(l, esr)
                Else
                    EstableSoloLectura(l, False)
                End If
            Case EstadosCablin.SinSeleccionar
                EstableSoloLectura(l, False)

        End Select
    End Sub

    ''' <summary>
    ''' When the liquidator changes, the book list is rebuilt with the same filter
    ''' EstableceDCPrincipal uses, so only that liquidator's books can be chosen.
    ''' </summary>
    Private Sub apCL_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado
        Dim ps = CType(sender.parent.propiedadests, PropiedadesTS)
        If ps IsNot Nothing Then
            Dim liq = CType(DataContext, liquidaciones)

            Select Case ps.NombreCampo.ToLower
                Case "idliquidador"
                    cbTalonario.ItemsSource = bd.talonarios.Where(Function(x) x.idEntidad = liq.idLiquidador).ToList.Where(Function(x) (((x.FechaFinalizado Is Nothing) And (x.FechaDevolucion Is Nothing))) Or ((x.liquidacionestalonarios.Any(Function(y) y.idLiquidacion = liq.idLiquidacion)))).ToList

                    ' With no books, only editing and the new-row line are switched off; the
                    ' deletion and Modificable settings keep their previous values.
                    If cbTalonario.ItemsSource Is Nothing OrElse CType(cbTalonario.ItemsSource, List(Of bdVelsaNor.talonarios)).Count = 0 Then
                        tvTalonarios.AllowEditing = False
                        tvTalonarios.NewItemRowPosition = DevExpress.Xpf.Grid.NewItemRowPosition.None
                    Else
                        ' The inner Nothing converts to False, so ins is True only when sl is
                        ' False and FormaInsercion is 0.
                        Dim ins As Boolean = If(sl, False, If(liq.FormaInsercion = 0, True, Nothing))

                        tvTalonarios.AllowEditing = ins
                        If ins = False Then
                            tvTalonarios.NewItemRowPosition = DevExpress.Xpf.Grid.NewItemRowPosition.None
                            gcTalonarios.PropiedadesTSGC.PermitirEliminar = False
                            gcTalonarios.PropiedadesTS.Modificable = TiposModificacion.SoloLecturaUsuarioTotal
                        Else
                            tvTalonarios.NewItemRowPosition = DevExpress.Xpf.Grid.NewItemRowPosition.Bottom
                            gcTalonarios.PropiedadesTSGC.PermitirEliminar = True
                            gcTalonarios.PropiedadesTS.Modificable = TiposModificacion.Modificable
                        End If
                    End If


            End Select

        End If

    End Sub

    ''' <summary>
    ''' Keeps the ticket count and amount of a book row in step with the cell just edited.
    ''' </summary>
    Private Sub tvTalonarios_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvTalonarios.CellValueChanged
        If e.Column IsNot Nothing Then

            Dim lt = CType(e.Row, liquidacionestalonarios)
            Select Case e.Column.FieldName.ToLower
                Case "numeroinicial"
                    ' The range is inclusive: 101 to 150 gives 150 - 101 + 1 = 50 tickets. The new
                    ' value comes from e.Value, the other end from the row.
                    lt.NumeroBilletes = lt.NumeroFinal - CType(e.Value, Integer) + 1
                    CalculaImporte(lt)
                Case "numerofinal"
                    ' Example: initial 101 and a new final of 120 give 120 - 101 + 1 = 20 tickets.
                    lt.NumeroBilletes = CType(e.Value, Integer) - lt.NumeroInicial + 1
                    CalculaImporte(lt)
                ' A new book can mean a different tariff, so only the price and amount are
                ' recomputed.
                Case "idtalonario"
                    CalculaImporte(lt)

            End Select

        End If
    End Sub
    Public Sub CalculaImporte(ByVal lt As liquidacionestalonarios)
        ' The price is taken from the tariff of the chosen book, looked up by the row's
        ' idTalonario. A row with no book yet is priced when its book is chosen.
        Dim tal = bd.talonarios.FirstOrDefault(Function(x) x.idTalonario = lt.idTalonario)
        If tal Is Nothing Then Return
        ' The tariff is an enumeraciones row whose ValorNumerico1 is the unit price; First throws
        ' if the book's idTarifa has no such row.
        Dim id As Integer = tal.idTarifa
        lt.Precio = bd.enumeraciones.First(Function(x) x.idEnumeracion = id).ValorNumerico1
        ' Amount is count times price rounded to two decimals, for example 50 × 1.25 = 62.50;
        ' Math.Round's default rounds midpoints to even.
        lt.Importe = Math.Round(lt.NumeroBilletes * lt.Precio, 2)
    End Sub

    ''' <summary>
    ''' Rejects a book row whose count or range is wrong, showing the message both on the row and in
    ''' a dialog.
    ''' </summary>
    Private Sub tvTalonarios_ValidaFila(sender As Object, e As GridRowValidationEventArgs) Handles tvTalonarios.ValidateRow
        Dim lt = CType(e.Row, liquidacionestalonarios)
        Dim mensaje As String = ""
        ' The count comes from the range, so a reversed range such as 150 to 101 gives -48 and is
        ' rejected here.
        If lt.NumeroBilletes < 1 Then
            mensaje = "Nº de billetes incorrecto"
        End If
        Dim tac = bd.talonarios.FirstOrDefault(Function(x) x.idTalonario = lt.idTalonario)
        ' The row's range must lie inside the book's own range. For example, with a book of 1 to
        ' 100, a row of 90 to 110 is rejected; so is a row with no book.
        If tac Is Nothing OrElse (tac.NumeroInicial > lt.NumeroInicial Or tac.NumeroFinal < lt.NumeroFinal) Then
            ' When both checks fail, the two messages are joined into one.
            If mensaje = "" Then
                mensaje = "Numeración de billete inicial/final incorrecto"
            Else
                mensaje &= " y Numeración de billete inicial/final incorrecto"
            End If
        End If
        If mensaje <> "" Then
            e.SetError(mensaje)
            DXMessageBox.Show(mensaje, "Error")
            e.IsValid = False
        End If

    End Sub
End Class

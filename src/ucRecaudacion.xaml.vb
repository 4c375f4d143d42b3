' Edits a single deposit record in a WPF control that keeps its own entity context, starting
' either from a new unsaved record or from an existing one loaded by id. Before a save, it finds
' the conciliation that matches the record's accounting date and liquidator, refuses the save if
' that conciliation or the previously linked one is already invoiced, and relinks the record.
' After the save, it reprocesses each affected conciliation and saves again. The fields idConcant,
' idConcAct and EstadoAGuardar carry state from AntesGuardar and the action handler into
' DespuesGuardar. The discard and restore actions work by setting EstadoAGuardar and then calling
' Guardar.
Imports System.Windows
Imports tsl5.Utilidades
Imports tsl5.Extensiones
Imports tsWPF
Imports bdVelsaNor
Imports bdVelsaNor.Utilidades
Imports bdVelsaNor.Estados
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Bars
Imports bdVelsaNor.Extensiones
Partial Public Class ucRecaudacion
    Inherits tsUserControl
    ''' <summary>
    ''' Context assigned only in ObtieneBD, so every method here that queries data relies on
    ''' ObtieneBD having run first.
    ''' </summary>
    Dim bd As velsanorEntities
    ''' <summary>
    ''' Id of the record to load; Nothing means a new record, and EstableceDCPrincipal also clears
    ''' it when a new record is forced.
    ''' </summary>
    Dim _idRecaudacion As Integer?
    ''' <summary>
    ''' Conciliation the record was linked to before the save, captured in AntesGuardar so
    ''' DespuesGuardar can reprocess it after the link changes.
    ''' </summary>
    Dim idConcant As Integer?
    ''' <summary>
    ''' Conciliation matching the record's current accounting date and liquidator, or Nothing when
    ''' none matches; set in AntesGuardar and read in DespuesGuardar.
    ''' </summary>
    Dim idConcAct As Integer?
    ''' <summary>
    ''' Written into rec.Estado on every save and reset to Ninguno afterwards, so an ordinary save
    ''' stores Ninguno and only the actions store another state.
    ''' </summary>
    Dim EstadoAGuardar As EstadosRecaudacion = EstadosRecaudacion.Ninguno

    Public Sub New(Optional idRecaudacion As Integer? = Nothing)
        MyBase.New

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Me._idRecaudacion = idRecaudacion

    End Sub

    ''' <summary>
    ''' A forced or id-less load builds a record that is not attached to bd; otherwise First throws
    ''' if the id no longer exists. The incidents grid is bound to the record's own collection
    ''' either way, and the returned state tells the host whether the record is new.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        If FuerzaNuevo Or Not _idRecaudacion.HasValue Then
            _idRecaudacion = Nothing
            Dim rec As New recaudaciones
            rec.FechaCreacion = Now
            rec.Estado = EstadosRecaudacion.Ninguno

            gcIncidencias.ItemsSource = rec.incidenciaslecturasrecaudaciones

            Me.DataContext = rec
            Return EstadosAplicacion.Nuevo
        Else
            Dim rcd As recaudaciones = bd.recaudaciones.First(Function(re) re.idRecaudacion = _idRecaudacion.Value)
            Me.DataContext = rcd
            gcIncidencias.ItemsSource = rcd.incidenciaslecturasrecaudaciones
            Return EstadosAplicacion.Existente
        End If

    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        If Not Background Then
            ' Liquidating entities are those whose linked enumeration has ValorNumerico1 equal to
            ' 1, sorted by name.
            cbEntidadLiquidadora.ItemsSource = bd.entidades.Where(Function(x) x.enumeraciones.ValorNumerico1 = 1).OrderBy(Function(x) x.Nombre).ToList
            cbEstado.ItemsSource = bdVelsaNor.Estados.ListaEstadosRecaudacion()
            Dim lacciones As New List(Of Accion)
            ' Action ids 1 and 2 must match the Case branches in EjecutarAccion; the first one
            ' (discard) is preselected.
            lacciones.Add(New Accion With {.idAccion = 1, .Descripcion = "DESCARTAR RECAUDACIÓN"})
            lacciones.Add(New Accion With {.idAccion = 2, .Descripcion = "RECUPERAR RECAUDACIÓN DESCARTADO"})
            ContenedorAplicacion.cbAcciones.ItemsSource = lacciones
            ContenedorAplicacion.beAcciones.EditValue = lacciones.First.idAccion

        End If
    End Sub

    Public Overrides Sub EstableceTitulo()
        ' Existing records are titled with their id; new ones get a fixed caption and tag.
        If Me.Estado = EstadosAplicacion.Existente Then
            Dim rec As recaudaciones = Me.DataContext
            docpanel.Caption = "Depósito Nº " & rec.idRecaudacion.ToString
            docpanel.Tag = "Depósito Nº " & rec.idRecaudacion.ToString
        Else
            docpanel.Caption = "Depósito Nuevo"
            docpanel.Tag = "Depósito.Nuevo"
        End If
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    Public Overrides Function ObtieneBD() As Object

        ' Opens a connection to the first configured database and keeps it in bd for every later
        ' query.
        bd = NuevaConexion(Comun.dcn.BasesDatos(0), False)

        Return bd

    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim pm As tsWPF.Permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", idUsuario)
        ' Deletion is turned off whatever permissions the role would otherwise grant.
        pm.Eliminar = False
        Return pm
    End Function


    ''' <summary>
    ''' Runs per edited control. It first removes any earlier error for the field, then checks only
    ''' the field named "fecha", ignoring case. The date must be present and lie between the date
    ''' stored in enumeration VAR.FECINICIO and the server's current date, both ends inclusive. Any
    ''' exception becomes a critical error keyed "validando-" plus the field name and marks the
    ''' value invalid.
    ''' </summary>
    Private Sub ucRecaudacion_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        Dim ps As PropiedadesTS = sender.parent.propiedadests
        Try
            If ps IsNot Nothing Then
                ErroresValidacion.EliminaError("validando-" & ps.NombreCampo)
                Dim rec As recaudaciones = Me.DataContext

                Select Case ps.NombreCampo.ToLower
                    Case "fecha"
                        If e.Value Is Nothing Then
                            Throw New Exception("La Fecha es obligatoria")
                        End If
                        Dim finicio As Date = bd.enumeraciones.First(Function(x) x.Codigo = "VAR.FECINICIO").ValorAlfabetico1.FechaStringADate(True).Value
                        Dim fecha As Date = CType(e.Value, Date)
                        If fecha < finicio Or fecha > AhoraSqlServer(Nothing).Date Then
                            Throw New Exception("La Fecha está fuera de los límites")
                        End If
                End Select
            End If
        Catch ex As Exception
            Dim cc As String = "validando-"
            If ps IsNot Nothing Then
                cc = cc & ps.NombreCampo
            End If
            ev = New ErrorValidacion(cc, sender, ex.Message, ex, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            e.IsValid = False
        End Try
    End Sub

    Private Sub ucRecaudacion_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
        Dim errores As New Hashtable
        Try
            Dim rec As recaudaciones = Me.DataContext
            idConcant = rec.idConciliacion
            idConcAct = Nothing
            Dim concant As conciliaciones = Nothing
            Dim concact As conciliaciones = Nothing
            ' Matches on FechaContable and idLiquidador. When no liquidator is set, idConcAct
            ' stays Nothing and the record ends up unlinked.
            If rec.idLiquidador IsNot Nothing AndAlso bd.conciliaciones.Any(Function(x) x.FechaContable = rec.FechaContable.Value And x.idLiquidador = rec.idLiquidador) Then
                concact = bd.conciliaciones.First(Function(x) x.FechaContable = rec.FechaContable And x.idLiquidador = rec.idLiquidador)
                If concact.idFactura IsNot Nothing Then
                    Throw New Exception("No son posibles los cambios, la conciliación nº " & concact.idConciliacion.ToString & " ya está facturada")
                End If
                idConcAct = concact.idConciliacion
            End If
            ' The previously linked conciliation is also checked, so a record cannot be moved out
            ' of an invoiced conciliation.
            If idConcant IsNot Nothing Then
                concant = bd.conciliaciones.First(Function(x) x.idConciliacion = idConcant)
                If concant.idFactura IsNot Nothing Then
                    Throw New Exception("No son posibles los cambios, la conciliación nº " & concant.idConciliacion.ToString & " ya está facturada")
                End If
            End If
            ' Clearing the conformity dates forces DespuesGuardar to decide conformity again for
            ' both conciliations.
            If idConcant IsNot Nothing Then concant.FechaConformidad = Nothing
            If idConcAct IsNot Nothing Then concact.FechaConformidad = Nothing
            rec.Estado = EstadoAGuardar
            ' Relinks when nothing matches, which sets the link to Nothing, or when the match
            ' differs from the previous link. For example, previous 5 and match 7 relinks to 7;
            ' previous 5 and match 5 leaves the link alone; previous 5 and no match unlinks.
            If (idConcAct Is Nothing OrElse (idConcAct IsNot Nothing AndAlso (idConcant IsNot Nothing AndAlso idConcant <> idConcAct OrElse idConcant Is Nothing))) Then
                rec.conciliaciones = concact
            End If
        Catch ex As Exception
            ' The error is reported under the key ALMACENAR-ERROR, and the save is cancelled.
            errores.Add("ALMACENAR-ERROR", ex.Message)
            MensajesError = errores
            Cancelar = True
        End Try
    End Sub

    Private Sub ucRecaudacion_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar

        ' The admissible minimum and the difference percentage come from enumerations and are
        ' passed unchanged to ProcesaConciliacion.
        Dim MinimoAdmitible As Double = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.MINIMOADMITIBLE").ValorNumerico1
        Dim PorcentajeDiferencia As Integer = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.PORCENTAJEDIFERENCIA").ValorNumerico1
        Dim FechaConformidad As Date = AhoraSqlServer(Nothing).Date
        ' With previous 5 and current 7, both are reprocessed; with 5 and 5, only one; with no
        ' current, only the previous one. A second SaveChanges then stores the results.
        If idConcAct IsNot Nothing Then
            Dim concact As conciliaciones = bd.conciliaciones.First(Function(x) x.idConciliacion = idConcAct)
            ProcesaConciliacion(concact, MinimoAdmitible, PorcentajeDiferencia, FechaConformidad)
            If idConcant IsNot Nothing AndAlso idConcant <> idConcAct Then
                Dim concant As conciliaciones = bd.conciliaciones.First(Function(x) x.idConciliacion = idConcant)
                ProcesaConciliacion(concant, MinimoAdmitible, PorcentajeDiferencia, FechaConformidad)
            End If
        Else
            If idConcant IsNot Nothing Then
                Dim concant As conciliaciones = bd.conciliaciones.First(Function(x) x.idConciliacion = idConcant)
                ProcesaConciliacion(concant, MinimoAdmitible, PorcentajeDiferencia, FechaConformidad)
            End If
        End If

        bd.SaveChanges()
        RefrescaUC(True, False)
        ' Reset so the next ordinary save writes Ninguno again.
        EstadoAGuardar = EstadosRecaudacion.Ninguno
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' Registry key is "Deposito.Nuevo" for new records and "Deposito." plus the id
            ' otherwise.
            If Me.Estado = EstadosAplicacion.Nuevo Then
                Return "Deposito.Nuevo"
            Else
                Dim inc As recaudaciones = DataContext
                Return "Deposito." & inc.idRecaudacion.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Depósito"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "recaudaciones"
        End Get
    End Property


    Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
        ' The deposit id is read from the clicked element's Tag and opened in a new control.
        Dim idinc As Integer = sender.tag
        Dim vt As New ucRecaudacion(idinc)
        AbrirAP(vt, "")
    End Sub

    Private Sub hlConciliacion_Click(sender As Object, e As RoutedEventArgs)
        ' The conciliation id is read from the clicked element's Tag.
        Dim idinc As Integer = sender.tag
        Dim vt As New ucConciliacion(idinc)
        AbrirAP(vt, "")
    End Sub

    Private Sub hlNombreFichero_Click(sender As Object, e As RoutedEventArgs)
        Dim idfichero As Integer = hlNombreFichero.Tag
        'Aquí meto el código para abrir el documento
        Dim fa As ficherosrecaudadoras = bd.ficherosrecaudadoras.First(Function(x) x.idFichero = idfichero)
        Try
            ' Writes the stored bytes under their stored name in a random directory, then opens
            ' the file with the shell's default program.
            Dim diralt As String = ObtieneDirectorioAleatorio() & "\" & fa.NombreFichero
            ByteArrayAFichero(fa.Fichero, diralt, True)
            System.Diagnostics.Process.Start(diralt)

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub ucRecaudacion_EstadoCambiado(EstadoAnterior As EstadosAplicacion, EstadoNuevo As EstadosAplicacion) Handles Me.EstadoCambiado
        Dim rec As recaudaciones = Me.DataContext
        Select Case EstadoNuevo
            Case EstadosAplicacion.Existente
                ' An existing record whose conciliation is invoiced is made read-only, because
                ' AntesGuardar would reject any save anyway.
                If rec.idConciliacion IsNot Nothing AndAlso rec.conciliaciones.idFactura IsNot Nothing Then
                    EstableceSoloLectura(True)
                End If
            Case EstadosAplicacion.Nuevo
                ' New records always start in Ninguno.
                rec.Estado = EstadosRecaudacion.Ninguno

        End Select

    End Sub

    Private Sub ucRecaudacion_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            ' Actions are refused on new records and on records whose conciliation is invoiced.
            If Me.Estado = EstadosAplicacion.Nuevo Then
                Throw New Exception("No se puede ejecutar esta acción en registros nuevos")
            End If
            Dim rec As recaudaciones = Me.DataContext
            If rec.idConciliacion IsNot Nothing AndAlso rec.conciliaciones.idFactura IsNot Nothing Then
                Throw New Exception("No se puede realizar la operación en una Recaudación ya Facturada")
            End If
            Select Case idAccion
                Case 1
                    If rec.Estado = EstadosRecaudacion.Descartado Then
                        Throw New Exception("El depósito ya está descartado")
                    End If
                    If rec.idConciliacion IsNot Nothing AndAlso rec.conciliaciones.idFactura IsNot Nothing AndAlso rec.Estado <> EstadosRecaudacion.Ninguno Then
                        Throw New Exception("No se puede descartar una recaudación ya incluida en una factura.")
                    End If
                    Dim sn = DXMessageBox.Show("Va a descartar el depósito en pantalla. Si ha realizado cambios, se omitiran. ¿Desea Continuar?", "Atención", MessageBoxButton.YesNo)
                    If sn = MessageBoxResult.Yes Then
                        ' Refreshing discards unsaved edits, as the prompt warns. EstadoAGuardar
                        ' is then picked up by AntesGuardar inside Guardar.
                        RefrescaUC(True, False)
                        EstadoAGuardar = EstadosRecaudacion.Descartado
                        Guardar(sender, e, False, True, 0)
                    End If
                Case 2
                    If rec.Estado <> EstadosRecaudacion.Descartado Then
                        Throw New Exception("El depósito no está descartado")
                    End If
                    If rec.idConciliacion IsNot Nothing AndAlso rec.conciliaciones.idFactura IsNot Nothing Then
                        Throw New Exception("No se puede recuperar una recaudación ya que la conciliación está facturada.")
                    End If
                    Dim sn = DXMessageBox.Show("Va a recuperar un depósito descartado. Si ha realizado cambios, se omitirán. ¿Desea Continuar?", "Atención", MessageBoxButton.YesNo)
                    If sn = MessageBoxResult.Yes Then
                        RefrescaUC(True, False)
                        ' Restoring stores Ninguno through the same save path as discarding.
                        EstadoAGuardar = EstadosRecaudacion.Ninguno
                        Guardar(sender, e, False, True, 0)
                    End If

            End Select
            ' Runs whenever the record has a conciliation, even when the user answered No, and
            ' reprocesses and saves it with the same parameters DespuesGuardar uses.
            If rec.idConciliacion IsNot Nothing Then
                Dim MinimoAdmitible As Double = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.MINIMOADMITIBLE").ValorNumerico1
                Dim PorcentajeDiferencia As Integer = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.PORCENTAJEDIFERENCIA").ValorNumerico1
                Dim FechaConformidad As Date = AhoraSqlServer(Nothing).Date
                ProcesaConciliacion(rec.conciliaciones, MinimoAdmitible, PorcentajeDiferencia, FechaConformidad)
                bd.SaveChanges()
            End If

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try


    End Sub

End Class

' Edits one entidades record, labelled Conductor/Taquillero, inside the tsUserControl framework
' through the overridden hooks. ObtieneBD creates the context kept in bd, and the combo and record
' loaders query that field, so it must run first. The constructor's id decides whether
' EstableceDCPrincipal builds a new entity or loads an existing one. It then binds the record's
' settlements, collections, reconciliations and ticket books to grids. Ticket counts are derived
' while editing and again just before saving. Action 1 recalculates balances through a separate
' connection.
Imports System.Windows
Imports tsWPF
Public Class ucEntidad
    Inherits tsUserControl
    ''' <summary>
    ''' Set only by ObtieneBD. Every query here except action 1 reads it, so it is Nothing until
    ''' that method has run.
    ''' </summary>
    Dim bd As bdVelsaNor.velsanorEntities
    ''' <summary>
    ''' Nothing means a new record. Otherwise it is the key that EstableceDCPrincipal loads.
    ''' </summary>
    Friend _idEntidad As Integer?
    ''' <summary>
    ''' When set, the title and registry key use the "R.C." form instead of the record key. No code
    ''' in this class assigns it.
    ''' </summary>
    Friend idLog As Integer?

    Public Sub New(Optional idEntidad As Integer? = Nothing)

        _idEntidad = idEntidad
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Examples: idLog 5 gives "Entidad. R.C.:5", the Nuevo state gives "Entidad.Nuevo", and
    ''' otherwise the key comes from DataContext, e.g. "Entidad.12". That last case needs an
    ''' entidades already bound.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If idLog IsNot Nothing Then
                Return "Entidad. R.C.:" + idLog.ToString
            Else
                If Estado = tsWPF.EstadosAplicacion.Nuevo Then
                    Return "Entidad.Nuevo"
                Else
                    Dim entidad As bdVelsaNor.entidades = DataContext
                    Return "Entidad." + entidad.idEntidad.ToString
                End If
            End If

        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Dim entidad As bdVelsaNor.entidades = DataContext
            Return "Conductor/Taquillero." + entidad.idEntidad.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "entidades"
        End Get
    End Property
    ''' <summary>
    ''' ToList runs both lookups now. The single action's id 1 is preselected and is the value that
    ''' apCL_EjecutarAccion matches on.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        cbTipo.ItemsSource = bd.enumeraciones.Where(Function(x) x.gruposenumeraciones.Grupo = "TIPENT").ToList

        cbTarifa.ItemsSource = bd.enumeraciones.Where(Function(x) x.gruposenumeraciones.Grupo = "TARIFAS").ToList
        Dim Acciones As New List(Of Accion)
        Acciones.Add(New Accion With {.idAccion = 1, .Descripcion = "RECALCULA SALDOS"})
        ContenedorAplicacion.cbAcciones.ItemsSource = Acciones
        ContenedorAplicacion.beAcciones.EditValue = Acciones.First.idAccion

    End Sub
    Public Overrides Sub EstableceTitulo()
        If docpanel Is Nothing Then
            ' The implicit cast means the hosting window has to be a dxwGenerica when no document
            ' panel exists.
            Dim w As dxwGenerica = Window.GetWindow(Me)
            w.Title = "Agregar nuevo Conductor/Taquillero"

        Else
            If idLog IsNot Nothing Then
                Dim Persona As bdVelsaNor.entidades = DataContext
                docpanel.Caption = "R.C. Conductor/Taquillero " + Persona.Nombre

            Else
                If Estado = tsWPF.EstadosAplicacion.Editar Then
                    Dim Persona As bdVelsaNor.entidades = DataContext
                    docpanel.Caption = "Conductor/Taquillero " + Persona.Nombre
                    ' Tag follows the same "Conductor/Taquillero.<id>" pattern that
                    ' DescripcionRegistro builds.
                    docpanel.Tag = "Conductor/Taquillero." & Persona.idEntidad
                Else
                    docpanel.Caption = "Conductor/Taquillero Nuevo"
                    docpanel.Tag = "Conductor/Taquillero.Nuevo"

                End If
            End If
        End If
    End Sub

    Public Overrides Sub Cargado()

    End Sub
    ''' <summary>
    ''' The local Estado shadows the inherited property, so the state is only returned, not stored.
    ''' First throws if no row has the requested id.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.EstadosAplicacion
        Dim en As bdVelsaNor.entidades
        Dim Estado As tsWPF.EstadosAplicacion
        If _idEntidad Is Nothing Then
            en = New bdVelsaNor.entidades
            Estado = EstadosAplicacion.Nuevo
        Else
            en = (From x In bd.entidades Where x.idEntidad = _idEntidad.Value).First
            Estado = EstadosAplicacion.Editar
        End If

        DataContext = en
        ' The three history grids are sorted by FechaContable. Ticket books are bound unsorted.
        gcLiquidaciones.ItemsSource = en.liquidaciones.OrderBy(Function(x) x.FechaContable)
        gcRecaudaciones.ItemsSource = en.recaudaciones.OrderBy(Function(x) x.FechaContable)
        gcConciliaciones.ItemsSource = en.conciliaciones.OrderBy(Function(x) x.FechaContable)
        gcTalonarios.ItemsSource = en.talonarios
        ' No member holds these totals; discarded rows (Estado 1) stay out, as in the balances.
        teTotalLiquidacion.EditValue = en.liquidaciones.Where(Function(x) x.Estado <> bdVelsaNor.Estados.EstadosLiquidacion.DESCARTADO).Sum(Function(x) x.Importe)
        ' Sum over an empty or fully discarded set yields 0.
        teTotalRecaudacion.EditValue = en.recaudaciones.Where(Function(x) x.Estado <> bdVelsaNor.Estados.EstadosRecaudacion.Descartado).Sum(Function(x) x.Importe)
        Return Estado

    End Function
    ''' <summary>
    ''' Each call replaces bd with a fresh context on the first configured database.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = bdVelsaNor.Utilidades.NuevaConexion(Comun.dcn.BasesDatos.Item(0), False)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions come from the "ADMINISTRATIVOS" group for the current user. Deleting is
        ' always switched off here.
        Dim p As Permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.dsc.idUsuario)
        p.Eliminar = False
        Return p
    End Function

    Private Sub apCL_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles MyBase.EjecutarAccion
        Select Case idAccion
            Case 1
                ' This fresh context is separate from bd, so edits not yet saved in this form are
                ' not part of the recalculation.
                Dim bd As bdVelsaNor.velsanorEntities = bdVelsaNor.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)

                Comun.RecalculaSaldos(bd)

        End Select
    End Sub

    Private Sub apCL_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' Grid and field names are compared in lower case, so the cases must be written lower
        ' case.
        Dim grid As String = Celda.View.DataControl.Name.ToLower
        Select Case grid
            Case "gcliquidaciones"
                Select Case Celda.Column.FieldName.ToLower
                    Case "idliquidacion"
                        ' The settlement link reads CurrentItem, while the reconciliation link
                        ' below reads the first selected row.
                        Dim id As Integer = CType(gcLiquidaciones.CurrentItem, bdVelsaNor.liquidaciones).idLiquidacion
                        Comun.AbrirAP(New ucLiquidacion(id), "")
                    Case "idconciliacion"
                        ' idConciliacion is nullable, so a settlement without a reconciliation
                        ' opens nothing.
                        If DirectCast(gcLiquidaciones.SelectedItems(0), bdVelsaNor.liquidaciones).idConciliacion IsNot Nothing Then
                            Dim vc As Integer = DirectCast(gcLiquidaciones.SelectedItems(0), bdVelsaNor.liquidaciones).idConciliacion
                            Comun.AbrirAP(New ucConciliacion(vc), "")
                        End If
                End Select
            Case "gcrecaudaciones"
                Select Case Celda.Column.FieldName.ToLower
                    Case "idrecaudacion"
                        Dim id As Integer = CType(gcRecaudaciones.SelectedItems(0), bdVelsaNor.recaudaciones).idRecaudacion
                        Comun.AbrirAP(New ucRecaudacion(id), "")
                End Select
            Case "gcconciliaciones"
                Select Case Celda.Column.FieldName.ToLower
                    Case "idconciliacion"
                        Dim id As Integer = CType(gcConciliaciones.CurrentItem, bdVelsaNor.conciliaciones).idConciliacion
                        Comun.AbrirAP(New ucConciliacion(id), "")
                End Select
        End Select

    End Sub

    Private Sub ucEntidad_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles MyBase.ValidarControl
        ' Late-bound lookup of the parent's TS properties. When none exist, no field is checked.
        Dim ps As PropiedadesTS = sender.parent.propiedadests
        If ps IsNot Nothing Then
            Dim persona As bdVelsaNor.entidades = DataContext
            Select Case ps.NombreCampo.ToLower
            End Select
        End If
    End Sub

    Private Sub tvTalonarios_InitNewRow(sender As Object, e As DevExpress.Xpf.Grid.InitNewRowEventArgs) Handles tvTalonarios.InitNewRow
        ' A new ticket book starts dated today with every count at zero, so it fails row
        ' validation until a range is entered.
        gcTalonarios.SetCellValue(e.RowHandle, "FechaEntrega", Now.Date)
        gcTalonarios.SetCellValue(e.RowHandle, "NumeroInicial", 0)
        gcTalonarios.SetCellValue(e.RowHandle, "NumeroFinal", 0)
        gcTalonarios.SetCellValue(e.RowHandle, "NumeroBilletes", 0)
        gcTalonarios.SetCellValue(e.RowHandle, "BilletesVendidos", 0)



    End Sub

    Private Sub tvTalonarios_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles tvTalonarios.CellValueChanged
        If e.Column IsNot Nothing Then
            Dim t As bdVelsaNor.talonarios = e.Row
            Select Case e.Column.FieldName.ToLower
                Case "numeroinicial"
                    ' The range is inclusive, so the new start comes from e.Value and the end from
                    ' the row. Start 101 with end 150 gives 150 - 101 + 1 = 50.
                    t.NumeroBilletes = t.NumeroFinal - CInt(e.Value) + 1
                Case "numerofinal"
                    t.NumeroBilletes = CInt(e.Value) - t.NumeroInicial + 1
            End Select
        End If
    End Sub

    Private Sub apCL_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles MyBase.AntesGuardar
        Dim p As bdVelsaNor.entidades = DataContext
        For Each t In p.talonarios
            ' Unsold equals total tickets minus each settled inclusive range. Example: 50 tickets
            ' with ranges 101–120 (20) and 121–130 (10) leaves 20.
            t.BilletesSinVender = t.NumeroBilletes - t.liquidacionestalonarios.Sum(Function(x) x.NumeroFinal - x.NumeroInicial + 1)
        Next
    End Sub

    Private Sub tvTalonarios_Validaterow(sender As Object, e As DevExpress.Xpf.Grid.GridRowValidationEventArgs) Handles tvTalonarios.ValidateRow
        Dim t As bdVelsaNor.talonarios = e.Row
        ' Any end below the start gives zero or fewer tickets, e.g. start 10 and end 8 gives -1.
        ' The row is then marked invalid.
        If t.NumeroBilletes < 1 Then
            e.SetError("Nº de billetes incorrecto")
            DevExpress.Xpf.Core.DXMessageBox.Show("El Importe no puede ser 0", "Error")
            e.IsValid = False
        End If
    End Sub
End Class

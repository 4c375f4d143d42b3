' Code-behind for an invoice screen: it opens its own database context, loads one invoice by id or
' creates a new one, and fills three grids with the settlements, collections and reconciliations
' linked to that invoice. Clicking an id or entity cell in those grids opens the matching detail
' screen, and the bound invoice can be printed through a chosen template. The bd field is set only
' by ObtieneBD, and the template, loading, permission and print code all read it, so ObtieneBD has
' to run before them.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports System.Data.Entity
Imports DevExpress.Xpf.Grid
Public Class ucFactura
    Private bd As bdVelsaNor.velsanorEntities
#Region "Propiedades Heredadas"
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' In Alta state the key is "Factura.Nuevo"; otherwise it is built from the bound
            ' invoice, so id 42 gives "Factura.42".
            If Estado = tsWPF.EstadosAplicacion.Alta Then
                Return "Factura.Nuevo"
            Else
                ' The cast needs DataContext to already hold a facturas entity, which
                ' EstableceDCPrincipal assigns.
                Return "Factura." & CType(Me.DataContext, bdVelsaNor.facturas).idFactura.ToString
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Factura"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Facturas"
        End Get
    End Property
#End Region
#Region "Sobrecargas"
    ''' <summary>
    ''' Passing no id leaves _idFactura empty, which EstableceDCPrincipal treats as creating a new
    ''' invoice.
    ''' </summary>
    Sub New(Optional idFactura As Integer? = Nothing)
        InitializeComponent()
        _idFactura = idFactura
    End Sub
    Friend _idFactura As Integer?
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        Dim Plantillas As List(Of tsWPF.Plantilla) = Comun.ObtienePlantillas(bd, {"GRUPLA.FACTURA"}, False)
        ContenedorAplicacion.cbPlantillaAImprimir.ItemsSource = Plantillas
        ' The first template becomes the default choice; with an empty list the editor is left
        ' untouched.
        If Plantillas.Count > 0 Then ContenedorAplicacion.bePlantilla.EditValue = Plantillas.First.idPlantilla
    End Sub
    Public Overrides Sub EstableceTitulo()
        ' Only the Normal state reads NumeroFactura from the bound invoice; every other state gets
        ' the new-invoice title.
        If Estado = tsWPF.EstadosAplicacion.Normal Then
            Dim datos As bdVelsaNor.facturas = Me.DataContext
            Me.docpanel.Caption = "Factura " & datos.NumeroFactura
            Me.docpanel.Tag = "Factura. " & datos.NumeroFactura
        Else
            Me.docpanel.Caption = "Factura Nueva"
            Me.docpanel.Tag = "Factura.Nueva"
        End If
    End Sub
    Public Overrides Sub Cargado()
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.EstadosAplicacion
        Dim l As bdVelsaNor.facturas
        Dim est As tsWPF.EstadosAplicacion
        If Not _idFactura.HasValue Then
            l = New bdVelsaNor.facturas
            est = tsWPF.EstadosAplicacion.Alta
        Else
            ' First throws if no invoice has this id.
            l = (From q In bd.facturas Where q.idFactura = _idFactura.Value).First
            est = tsWPF.EstadosAplicacion.Normal
        End If
        ' Settlements and collections are matched through their reconciliation's idFactura, while
        ' reconciliations match it directly; for a new invoice the filter uses the unsaved
        ' entity's idFactura. Include("entidades") loads the related entity that the name columns
        ' display.
        gcLiquidacion.ItemsSource = (From x In bd.liquidaciones Where x.conciliaciones.idFactura = l.idFactura).Include("entidades").ToList
        gcRecaudacion.ItemsSource = (From x In bd.recaudaciones Where x.conciliaciones.idFactura = l.idFactura).Include("entidades").ToList
        gcConciliaciones.ItemsSource = (From x In bd.conciliaciones Where x.idFactura = l.idFactura).Include("entidades").ToList
        ' The return value tells the caller whether the screen is in Alta or Normal state.
        Me.DataContext = l
        Return est
    End Function
    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", Utilidades.dsc.idUsuario)
        ' Deletion is turned off whatever the ADMINISTRATIVOS permissions grant.
        p.Eliminar = False
        Return p
    End Function
#End Region

#Region "Controles de Aplicación"

    Private Sub apCL_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
    End Sub
    Private Sub apCL_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
    End Sub
    Private Sub ucFactura_ValidarControl(sender As Object, e As ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
    End Sub
    Private Sub apCL_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
    End Sub
    Private Sub apCL_EstadoCambiado(EstadoAnterior As tsWPF.EstadosCablin, EstadoNuevo As tsWPF.EstadosCablin) Handles Me.EstadoCambiado
    End Sub
    Private Sub apCL_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado
    End Sub
    Private Sub ucFactura_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' Lowercasing makes the field-name match case-insensitive.
        Select Case Celda.Column.FieldName.ToLower
            Case "idliquidacion"
                ' DirectCast needs the cell value to be a boxed Integer, or it throws.
                Dim ide As Integer = DirectCast(Celda.Value, Integer)
                Dim uc As New ucLiquidacion(ide)
                Comun.AbrirAP(uc, "")
            Case "idrecaudacion"
                Dim ide As Integer = DirectCast(Celda.Value, Integer)
                Dim uc As New ucRecaudacion(ide)
                Comun.AbrirAP(uc, "")
            Case "idconciliacion"
                Dim ide As Integer = DirectCast(Celda.Value, Integer)
                Dim uc As New ucConciliacion(ide)
                Comun.AbrirAP(uc, "")
            Case "entidades.nombre", "entidades.identidadorigen"
                Dim idBeneficiario As Integer
                ' Entity columns exist in all three grids, so the grid's name picks which current
                ' row supplies idLiquidador; an unmatched name leaves idBeneficiario at 0.
                Select Case DirectCast(Celda.View.DataControl, tsWPF.tsGridControl).Name.ToLower
                    Case "gcliquidacion"
                        idBeneficiario = CType(gcLiquidacion.CurrentItem, bdVelsaNor.liquidaciones).idLiquidador
                    Case "gcrecaudacion"
                        idBeneficiario = CType(gcRecaudacion.CurrentItem, bdVelsaNor.recaudaciones).idLiquidador
                    Case "gcconciliaciones"
                        idBeneficiario = CType(gcConciliaciones.CurrentItem, bdVelsaNor.conciliaciones).idLiquidador
                End Select
                Dim uc As New ucEntidad(idBeneficiario)
                Comun.AbrirAP(uc, "")
        End Select
    End Sub

    Private Sub ucFactura_ImprimirPlantilla(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idPlantilla As Integer) Handles Me.ImprimirPlantilla
        ' A zero or negative id means no template was chosen; otherwise the bound invoice is
        ' printed as a one-item list.
        If idPlantilla > 0 Then
            Dim l As New List(Of bdVelsaNor.facturas)
            l.Add(Me.DataContext)
            Comun.ImprimirPlantilla(bd, idPlantilla, l, False, 1)
        Else
            DXMessageBox.Show("Seleccione antes la plantilla a imprimir", "Atención")
        End If
    End Sub

#End Region
End Class

' A WPF screen that shows one cash withdrawal row from recaudaciones, together with its reading
' incidents and the collections that point to it through their banknote or coin withdrawal ids.
' ObtieneBD creates the context kept in bd, and the other overrides query it, so it must run
' first. EstableceDCPrincipal loads the record whose id was given to the constructor and becomes
' the DataContext that the title and record id read. Grid cell links open the related collection,
' conciliation or entity screens, and a hyperlink writes a stored file to disk and opens it.
Imports System.Data.Entity
Imports DevExpress.Printing.Core
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports GestionVelsaNor.Comun

Public Class ucRetiradaEfectivo
	''' <summary>
	''' Assigned by ObtieneBD and stays Nothing until then.
	''' </summary>
	Dim bd As bdVelsaNor.velsanorEntities

	Sub New(Optional ByVal idRecaudacion As Integer? = Nothing)

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		_idRecaudacion = idRecaudacion
	End Sub

	Private _idRecaudacion As Integer?
	Dim idConcant, idConcAct As Integer?
	Dim EstadoAGuardar As bdVelsaNor.Estados.EstadosRecaudacion = bdVelsaNor.Estados.EstadosRecaudacion.Ninguno

#Region "Eventos Principales"
	Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As tsWPF.EstadosAplicacion
		' Only existing records are handled: a forced new record or a missing id throws instead of
		' creating one.
		If FuerzaNuevo Or Not _idRecaudacion.HasValue Then Throw New Exception("No soportado")

		' First throws if no row has this id.
		Dim rec = bd.recaudaciones.First(Function(re) re.idRecaudacion = _idRecaudacion)

		DataContext = rec
		gcIncidencias.ItemsSource = rec.incidenciaslecturasrecaudaciones

		' A collection is listed when either its banknote or its coin withdrawal id equals this
		' record's id, ordered by counter reading date.
		gcRecaudaciones.ItemsSource = bdVelsaNor.V_Recaudaciones.Crear(bd.recaudaciones.OrderBy(Function(x) x.FechaLecturaContadora).Where(Function(x) (x.idRetiradaBilletes = rec.idRecaudacion OrElse x.idRetiradaMonedas = rec.idRecaudacion)))
		Return tsWPF.EstadosAplicacion.Modificar
	End Function

	Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)
		If Not Background Then
			' Companies are the entities whose enumeration has ValorNumerico2 equal to 1, sorted
			' by name, and they are not loaded on background calls.
			cbEmpresa.ItemsSource = bd.entidades.Where(Function(x) x.enumeraciones.ValorNumerico2 = 1).OrderBy(Function(x) x.Nombre).ToList
			cbEstado.ItemsSource = bdVelsaNor.Estados.ListaEstadosRetiradaEfectivo()
		End If
	End Sub

	Public Overrides Sub EstableceTitulo()
		If Estado = tsWPF.EstadosAplicacion.Modificar Then
			Dim ts = CType(Me.DataContext, bdVelsaNor.recaudaciones)
			docpanel.Caption = "Retirada Efectivo Nº " & ts.idRecaudacion.ToString()
			docpanel.Tag = "Retirada Efectivo Nº " & ts.idRecaudacion.ToString()
		Else
			docpanel.Caption = "Retirada Efectivo Nuevo"
			docpanel.Tag = "Retirada Efectivo.Nuevo"
		End If
	End Sub

	Public Overrides Sub Cargado()
	End Sub

	Public Overrides Function ObtieneBD() As Object
		' Uses the first configured database.
		bd = bdVelsaNor.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)

		Return bd
	End Function

	Public Overrides Function ObtienePermisos() As tsWPF.Permisos
		' Starts from the ADMINISTRATIVOS rights of the current user, then clears delete, create
		' and modify.
		Dim permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.idUsuario)
		permisos.Eliminar = False
		permisos.Nuevos = False
		permisos.Modificar = False

		Return permisos
	End Function

	Public Overrides ReadOnly Property idRegistroAplicacionActual As String
		Get
			If Estado = tsWPF.EstadosAplicacion.Nuevo Then
				Return "Retirada Efectivo.Nuevo"
			Else
				' Record 42 gives "Retirada Efectivo.42". The cast needs the DataContext set by
				' EstableceDCPrincipal.
				Return "Retirada Efectivo." & CType(Me.DataContext, bdVelsaNor.recaudaciones).idRecaudacion.ToString()
			End If
		End Get
	End Property

	Public Overrides ReadOnly Property DescripcionRegistro As String
		Get
			Return "Retirada Efectivo"
		End Get
	End Property

	Public Overrides ReadOnly Property NombreTablaBase As String
		Get
			Return "recaudaciones"
		End Get
	End Property

#End Region


	Private Sub hlNombreFichero_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		' The hyperlink's Tag holds the stored file id. The lookup sits outside the Try, so a
		' failure there is not shown in the message box.
		Dim idFichero = CInt(hlNombreFichero.Tag)
		Dim fichero = bd.ficherosrecaudadoras.First(Function(x) x.idFichero = idFichero)
		Try
			' The stored bytes go into a random directory under their original file name and are
			' opened with the program the shell links to that file type.
			Dim fic = String.Concat(tsl5.Utilidades.ObtieneDirectorioAleatorio(), "\", fichero.NombreFichero)
			tsl5.Utilidades.ByteArrayAFichero(fichero.Fichero, fic, True)
			Process.Start(fic)
		Catch ex As Exception
			DXMessageBox.Show(ex.Message, "Error")
		End Try
	End Sub

	Private Sub ucRetiradaEfectivo_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
		' Lowercasing and dropping the "recaudacion." prefix lets "Recaudacion.idRecaudacion" and
		' "idRecaudacion" match the same case.
		Select Case Celda.Column.FieldName.ToLower().Replace("recaudacion.", "")
			Case "idrecaudacion"
				Dim id As Integer = CType(gcRecaudaciones.CurrentItem, bdVelsaNor.V_Recaudaciones).Recaudacion.idRecaudacion
				Dim ap As New ucRecaudacion(id)
				AbrirAP(ap, "")

			Case "idconciliacion"
				' The current row must have a conciliation, because Value throws when it has none.
				Dim id As Integer = CType(gcRecaudaciones.CurrentItem, bdVelsaNor.V_Recaudaciones).Recaudacion.idConciliacion.Value
				Dim ap As New ucConciliacion(id)
				AbrirAP(ap, "")
			' Both the name column and the driver number column open the liquidator's entity.
			Case "nombreentidad", "numeroconductor"
				Dim id As Integer = CType(gcRecaudaciones.CurrentItem, bdVelsaNor.V_Recaudaciones).Recaudacion.idLiquidador.Value
				Dim ap As New ucEntidad(id)
				AbrirAP(ap, "")
		End Select
	End Sub
End Class

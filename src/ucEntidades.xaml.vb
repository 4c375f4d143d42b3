' Shows the drivers and ticket clerks ("entidades") in a searchable grid, ordered by name, and
' opens a single record's form from a row. Loading goes through ObtieneEntidadesAsync, which runs
' the query in ObtieneEntidades either on a worker thread or on the UI thread behind a splash
' screen. ObtieneBD must run first, because it opens the three database contexts that the other
' methods share through fields. One action imports starting balances from a tab-separated file,
' matching each line to the personnel table and saving every change in a single SaveChanges.
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports tsl5.Extensiones
Imports bdVelsaNor

Public Class ucEntidades
	Inherits tsUserControl
	Dim bd As bdVelsaNor.velsanorEntities
	Dim bdtspr As bdTsProduccion.TsProduccionEntities
	Dim bdRecaud As bdRecaudacion.RecaudacionEntities

	Public Sub New()

		' Llamada necesaria para el diseñador.
		InitializeComponent()

		' Agregue cualquier inicialización después de la llamada a InitializeComponent().

	End Sub
	Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
		Get
			Return "Entidades"
		End Get
	End Property
	Public Overrides ReadOnly Property DescripcionRegistro As String
		Get
			Return "Conductores/Taquilleros"
		End Get
	End Property
	Public Overrides ReadOnly Property NombreTablaBase As String
		Get
			Return "entidades"
		End Get
	End Property

	''' <summary>
	''' Offers a single action, and preselects it, so running the action without choosing one runs
	''' the import.
	''' </summary>
	Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
		Dim lista = New List(Of Accion)
		lista.Add(New Accion With {.idAccion = 1,
			 .Descripcion = "IMPORTAR SALDOS INICIALES"})

		CType(ContenedorAplicacion.cbAcciones, LookUpEditSettingsBase).ItemsSource = lista
		ContenedorAplicacion.beAcciones.EditValue = lista.First.idAccion
	End Sub
	Public Overrides Sub EstableceTitulo()
		docpanel.Caption = "Conductores / Taquilleros"
	End Sub
	Public Overrides Sub Cargado()
		' The grid is read-only here: saving is hidden, and ObtienePermisos turns off deleting and
		' adding.
		ContenedorAplicacion.btGuardar.IsVisible = False
		ContenedorAplicacion.siEstado.IsVisible = False

		GridSeleccion = gc
	End Sub
	Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
		' Loads only when called in the background. Otherwise the grid stays empty until btBuscar
		' is clicked.
		If Background Then
			ObtieneEntidadesAsync(bd, Background)
		End If

		Return EstadosAplicacion.Normal
	End Function


	Function ObtieneEntidades(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String) As List(Of entidades)
		Dim x As IQueryable(Of entidades)
		Dim Lista = New List(Of entidades)
		Dim n = 0
		' There are at most four attempts. If all fail, the error is thrown to the caller, which
		' shows it.
		Do
			Try
				' Typed text is matched against the two numeric ids and the name. Empty text
				' returns every record.
				If TextoBusqueda <> "" Then
					Dim parametros(0) As Object
					Dim camposnumericos() As String = {"idEntidad", "idEntidadOrigen"}
					Dim camposString() As String = {"Nombre"}
					Dim ExpresionBusqueda = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, camposnumericos, camposString, Nothing, Nothing)
					x = bd.entidades.Where(ExpresionBusqueda, parametros).AsQueryable
				Else
					x = bd.entidades.AsQueryable
				End If

				' The query is sent to the database here, so a failure in either branch lands in
				' the retry handler below.
				Lista = x.OrderBy(Function(y) y.Nombre).ToList
			Catch ex As Exception
				n += 1
				If n > 3 Then
					Throw
				End If
				Continue Do
			End Try
			Exit Do
		Loop
		Return Lista
	End Function
	Public Overrides Function ObtieneBD() As Object
		' Database 0 is the main context and is returned. Databases 1 and 2 are kept only in
		' fields, and the import uses the one held in bdRecaud.
		bdtspr = bdTsProduccion.Utilidades.NuevaConexion(dcn.BasesDatos(1))
		bdRecaud = bdRecaudacion.Utilidades.NuevaConexion(dcn.BasesDatos(2))
		bd = bdVelsaNor.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)

		Return bd

	End Function
	Public Overrides Function ObtienePermisos() As tsWPF.Permisos
		Dim p = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.idUsuario)
		p.Eliminar = False
		p.Nuevos = False

		Return p
	End Function

	''' <summary>
	''' A default activation opens the current row's record. A cell activation opens it only from
	''' the idEntidad column, compared in lower case.
	''' </summary>
	Private Sub ucEntidades_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
		If Defecto Then
			Dim id As Integer
			id = CType(gc.CurrentItem, entidades).idEntidad
			Dim ap = New ucEntidad(id)
			AbrirAP(ap, "")
		Else
			Select Case Celda.Column.FieldName.ToLower
				Case "identidad"
					Dim id As Integer
					id = CType(gc.CurrentItem, entidades).idEntidad
					Dim ap = New ucEntidad(id)
					AbrirAP(ap, "")
			End Select
		End If
	End Sub


	Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
		ObtieneEntidadesAsync(bd, False)
	End Sub

	Private Sub ucEntidades_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
		Select Case idAccion
			Case 1
				Dim dlg As New Microsoft.Win32.OpenFileDialog
				If dlg.ShowDialog Then
					Dim r As System.IO.TextReader = Nothing
					Try
						Dim idPersonal As Short
						' Only staff with a traffic number are kept, because that number is the
						' key the file's first column is matched on.
						Dim tcond = bdRecaud.TblPersonal.Where(Function(x) x.NTrafico.HasValue).ToList
						Dim entidadeshuelva = bd.entidades.ToList

						r = New System.IO.StreamReader(dlg.FileName, System.Text.Encoding.GetEncoding("ISO-8859-1"))
						'quitar la 1ª 2 lineas
						Dim linea As String = ""
						linea = r.ReadLine
						linea = r.ReadLine
						Dim idTipoConductor = bd.enumeraciones.First(Function(x) x.Codigo = "TIPENT.CONDUCTORES").idEnumeracion

						While linea IsNot Nothing
							' Column 0 holds the traffic number. If no staff member has it, First
							' throws and the whole import is rolled back by the handler below.
							idPersonal = Short.Parse(linea.Split(vbTab)(0))

							Dim defCond = tcond.First(Function(x) x.NTrafico = idPersonal)
							Dim entidad As entidades
							' The search runs on the in-memory list, which gains every new record,
							' so a number that repeats in the file reuses one record and the later
							' line's balance wins.
							Dim condhuelva = entidadeshuelva.Where(Function(x) x.idEntidadOrigen = defCond.NTrafico).FirstOrDefault
							If condhuelva Is Nothing Then
								entidad = New entidades With {
									.idTipo = idTipoConductor,
										.idEntidadOrigen = defCond.NTrafico,
										.Nombre = defCond.Apellidos & ", " & defCond.Nombre}
								entidadeshuelva.Add(entidad)
								bd.AddToentidades(entidad)
							Else
								entidad = condhuelva
							End If

							Dim saldo = ""
							' Keeps only digits, commas and minus signs from column 4, so
							' "1.234,50 €" becomes "1234,50" before Double.Parse.
							For i = 0 To linea.Split(vbTab)(4).Length - 1
								If "1234567890,-".Contains(linea.Split(vbTab)(4).Substring(i, 1)) Then
									saldo &= linea.Split(vbTab)(4).Substring(i, 1)
								End If
							Next
							' A lone "-" marks a zero balance. Anything else that leaves no digits
							' makes Double.Parse throw.
							If saldo = "-" Then
								entidad.SaldoInicial = 0
							Else
								entidad.SaldoInicial = Double.Parse(saldo)
							End If

							' The conciliated and provisional balances both start equal to the
							' imported balance.
							entidad.SaldoConciliado = entidad.SaldoInicial
							entidad.SaldoProvisional = entidad.SaldoInicial
							entidad.FechaSaldoInicial = #9/19/2016#
							linea = r.ReadLine
						End While

						' Nothing reaches the database until every line has been read, so one bad
						' line saves nothing.
						bd.SaveChanges()
						RefrescaUC(False, False)
					Catch excm As Exception
						DXMessageBox.Show(excm.Message, "Atención", Windows.MessageBoxButton.OK)
						' Nothing of the failed import stays pending: the records it added are dropped
						' and the balances it set are read again, so a new import starts clean.
						bd.DetectChanges()
						For Each en In bd.ObjectStateManager.GetObjectStateEntries(EntityState.Added Or EntityState.Modified).Where(Function(x) TypeOf x.Entity Is entidades).ToList
							If en.State = EntityState.Added Then bd.Detach(en.Entity) Else bd.Refresh(Objects.RefreshMode.StoreWins, en.Entity)
						Next
					Finally

						Try
							r.Close()
						Catch
						End Try

					End Try
				End If
			Case Else
		End Select
	End Sub

	Public Async Sub ObtieneEntidadesAsync(bd As velsanorEntities, Background As Boolean)
		Try
			Dim Datos = New List(Of entidades)
			' The search text is read here, on the UI thread, before any worker thread starts.
			Dim TextoBusqueda = ObjetoNothingAVacio(teBusqueda.EditValue)
			If Background Then
				' The container is disabled while the worker thread runs and is enabled again in
				' Finally, whatever the outcome.
				ContenedorAplicacion.IsEnabled = False
				Await Task.Run(Sub() Datos = ObtieneEntidades(bd, Background, TextoBusqueda))
			Else
				If Not DXSplashScreen.IsActive Then
					' A splash screen is opened only if none is showing. It is closed on error and
					' again in Finally.
					DXSplashScreen.Show(Of SplashScreenJalberen)()
				End If
				DXSplashScreen.SetState("Buscando Conductores/Taquilleros ...")

				Datos = ObtieneEntidades(bd, Background, TextoBusqueda)
			End If
			' The list is set both as the grid's source and as the control's DataContext.
			gc.ItemsSource = Datos
			Me.DataContext = Datos
		Catch ex As Exception
			If DXSplashScreen.IsActive Then
				DXSplashScreen.Close()
			End If
			DXMessageBox.Show(ex.Message, "Error")
		Finally
			ContenedorAplicacion.IsEnabled = True
			If DXSplashScreen.IsActive Then
				DXSplashScreen.Close()
			End If
		End Try
	End Sub
End Class

' Manages document and report templates shown in a grid. EstableceDCPrincipal loads the templates
' whose group the user may print into a BindingList bound to gc, and rows added, validated or
' deleted there are saved through the context bd that ObtieneBD creates. Editing depends on the
' template's group code: DOCX and ODT templates open in a modal dxwEditor whose save callback
' GuardarPlantilla writes to PlantillaActual, while other codes load as an XtraReport layout in a
' docked designer that saves through the shared GuardarWPF on a fresh context. CopiarPlantilla
' duplicates a template and its file under a new unique description and code, then reloads the
' grid.
Imports bdVelsaNor
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports System.IO
Imports DevExpress.XtraReports.UI
Imports System.Linq.Expressions
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.Xpf.Bars

Public Class ucPlantillas
    ''' <summary>
    ''' Entity context created by ObtieneBD; grid rows, combo sources and every save except
    ''' GuardarWPF's go through it.
    ''' </summary>
    Private bd As velsanorEntities
    ''' <summary>
    ''' Template last opened by EditarPlantilla; GuardarPlantilla, called back by the editor dialog,
    ''' writes the file to this object, so it must be set before the dialog opens.
    ''' </summary>
    Private PlantillaActual As plantillas
    ''' <summary>
    ''' Rebuilt on each EstableceDCPrincipal call; being WithEvents, its ListChanged handler follows
    ''' the new list.
    ''' </summary>
    Private WithEvents bplas As System.ComponentModel.BindingList(Of bdVelsaNor.plantillas)
    Private mdiController As DevExpress.XtraReports.UserDesigner.XRDesignMdiController
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Plantillas"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Plantillas"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "plantillas"
        End Get
    End Property


    ''' <summary>
    ''' New rows carry explicit False values for both flags instead of leaving them unset.
    ''' </summary>
    Private Sub tvPlantillas_InitNewRow(sender As Object, e As InitNewRowEventArgs)
        gc.SetCellValue(e.RowHandle, "Oculta", False)
        gc.SetCellValue(e.RowHandle, "TipoListado", False)

    End Sub

    Private Sub btEditar_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim pl As plantillas

        ' On the new-item row the row object is read by its handle before the edit is committed;
        ' an existing row is read as the focused row only after committing.
        If gc.View.FocusedRowHandle = DevExpress.Xpf.Grid.LightweightGridViewBase.NewItemRowHandle Then
            pl = gc.GetRow(DevExpress.Xpf.Grid.LightweightGridViewBase.NewItemRowHandle)
            gc.View.CommitEditing(True, False)
        Else
            gc.View.CommitEditing(True, False)
            pl = gc.GetFocusedRow
        End If
        ' A group is required because its code chooses the editor; an idGrupo of 0 converts to
        ' False and shows the warning instead.
        If pl.idGrupo Then
            EditarPlantilla(pl)
        Else
            DXMessageBox.Show("La columna Grupo de plantilla es obligatoria", "Atención", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation)
        End If
    End Sub
    Private Sub EditarPlantilla(pl As plantillas)
        Try
            ' A template that already has an id is read again from the database into bd, which
            ' also tracks the grid's rows, so the editor gets the stored file (GuardarWPF saves it
            ' through its own context); a new template (id 0) is used as it is.
            If pl.idPlantilla > 0 Then
                bd.Refresh(Objects.RefreshMode.StoreWins, pl)
                If pl.idFichero.HasValue Then bd.Refresh(Objects.RefreshMode.StoreWins, pl.ficheros)
            End If
            PlantillaActual = pl
            ' GRUPLA.DOCX and GRUPLA.ODT open the rich-text dialog with the same format for
            ' loading and saving; any other code is treated as a report layout.
            Select Case PlantillaActual.enumeraciones.Codigo
                Case "GRUPLA.DOCX"
                    Dim de As dxwEditor
                    ' With no linked file, or a file record whose Fichero is Nothing, the editor
                    ' opens with no stream.
                    If pl.idFichero.HasValue AndAlso pl.ficheros.Fichero IsNot Nothing Then
                        de = New dxwEditor(New MemoryStream(pl.ficheros.Fichero), DevExpress.XtraRichEdit.DocumentFormat.OpenXml, DevExpress.XtraRichEdit.DocumentFormat.OpenXml, AddressOf GuardarPlantilla, Nothing, False)
                    Else
                        de = New dxwEditor(Nothing, DevExpress.XtraRichEdit.DocumentFormat.OpenXml, DevExpress.XtraRichEdit.DocumentFormat.OpenXml, AddressOf GuardarPlantilla, Nothing, False)
                    End If
                    de.ShowDialog()
                Case "GRUPLA.ODT"
                    Dim de As dxwEditor
                    If pl.idFichero.HasValue AndAlso pl.ficheros.Fichero IsNot Nothing Then
                        de = New dxwEditor(New MemoryStream(pl.ficheros.Fichero), DevExpress.XtraRichEdit.DocumentFormat.OpenDocument, DevExpress.XtraRichEdit.DocumentFormat.OpenDocument, AddressOf GuardarPlantilla, Nothing, False)
                    Else
                        de = New dxwEditor(Nothing, DevExpress.XtraRichEdit.DocumentFormat.OpenDocument, DevExpress.XtraRichEdit.DocumentFormat.OpenDocument, AddressOf GuardarPlantilla, Nothing, False)
                    End If
                    de.ShowDialog()
                Case Else
                    Dim xr As New DevExpress.XtraReports.UI.XtraReport
                    Try
                        If pl.idFichero.HasValue AndAlso pl.ficheros.Fichero IsNot Nothing Then
                            ' The stored bytes are read as UTF-8 text, written into a fresh
                            ' MemoryStream and rewound to position 0 so LoadLayout reads from the
                            ' start; the Using block disposes the stream after loading.
                            Dim xml = System.Text.Encoding.UTF8.GetString(pl.ficheros.Fichero)
                            Using sw As New StreamWriter(New MemoryStream)
                                sw.Write(xml)
                                sw.Flush()
                                sw.BaseStream.Position = 0
                                xr.LoadLayout(sw.BaseStream)
                            End Using
                        Else
                            xr = New DevExpress.XtraReports.UI.XtraReport
                        End If

                        ' The id passed to the designer and used in the panel tag is read only
                        ' after this call.
                        Guardar(Nothing, Nothing, True, False, 0)
                        Dim du As New ucDiseñadorInformes(xr, pl.idPlantilla, AddressOf GuardarWPF)

                        Dim pa As DocumentPanel

                        With ApCabLin.dm.DockController
                            ' Panels are keyed by "Plantilla." plus the id, e.g. "Plantilla.12"
                            ' for id 12; if one is already open it is activated again and the
                            ' designer du built above goes unused.
                            Dim PanelesAbiertos = GrupoDocumentos.Items.Where(Function(p) p.Tag = "Plantilla." & pl.idPlantilla.ToString)
                            If PanelesAbiertos.Count > 0 Then
                                pa = PanelesAbiertos.First()
                            Else
                                pa = New DocumentPanel
                                pa.Caption = pl.Descripcion
                                pa.Content = du
                                ' The closed panel leaves the group, so a later edit of the same
                                ' template finds no tag match and builds a new panel.
                                pa.ClosingBehavior = ClosingBehavior.ImmediatelyRemove
                                pa.Tag = "Plantilla." & pl.idPlantilla.ToString
                                GrupoDocumentos.Items.Add(pa)
                            End If

                            .Activate(pa)

                        End With
                    Catch ex As Exception
                        DXMessageBox.Show(ex.Message, "Error ucPlantillas.EditarPlantilla")
                    End Try
            End Select

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Save callback of dxwEditor; it always writes to PlantillaActual, the template
    ''' EditarPlantilla opened last.
    ''' </summary>
    Private Sub GuardarPlantilla(ms As MemoryStream)
        Guardar(Nothing, Nothing, True, False, 0)
        Dim ntyp As String
        ' A template without a file gets a new ficheros record typed with enumeration
        ' TIPFIC.PLANTILLA; First throws if that enumeration is missing.
        If Not PlantillaActual.idFichero.HasValue Then
            Dim eti = bd.enumeraciones.First(Function(x) x.Codigo = "TIPFIC.PLANTILLA").idEnumeracion
            PlantillaActual.ficheros = New ficheros With {.idTipo = eti}
        End If
        Select Case PlantillaActual.enumeraciones.Codigo
            Case "GRUPLA.ODT"
                ntyp = ".odt"
            Case "GRUPLA.XHTML"
                ntyp = ".xhtml"
            Case "GRUPLA.DOCX"
                ntyp = ".docx"
            Case Else
                ntyp = ".repx"
        End Select


        ' ToArray takes the whole stream content whatever its position; the name is id plus
        ' extension, e.g. template 7 in GRUPLA.DOCX gives "7.docx".
        PlantillaActual.ficheros.Fichero = ms.ToArray
        PlantillaActual.ficheros.FechaCreacion = Now
        PlantillaActual.ficheros.Descripcion = PlantillaActual.Descripcion
        PlantillaActual.ficheros.NombreFichero = PlantillaActual.idPlantilla.ToString & ntyp
        bd.SaveChanges()


    End Sub

    ''' <summary>
    ''' The copy is added to bd directly rather than to bplas, so bplas_ListChanged does not add it
    ''' again; the grid shows it once EstableceDCPrincipal rebuilds the list.
    ''' </summary>
    Private Sub CopiarPlantilla(sender As Object, e As Windows.RoutedEventArgs)
        Try
            Dim plr As plantillas
            plr = gc.CurrentItem
            Dim pln As plantillas = New plantillas
            Dim itera As Integer = 1
            Dim ntyp As String
            ' For description Factura this tries "Copia 1 Factura", "Copia 2 Factura" and so on
            ' until no stored template matches; each pass loads all templates with ToList and
            ' compares in memory.
            Do
                pln.Descripcion = "Copia " & itera.ToString & " " & plr.Descripcion
                itera += 1
            Loop While bd.plantillas.ToList.Any(Function(x) x.Descripcion = pln.Descripcion)
            ' A source without code leaves the copy's code empty; otherwise suffixes are tried the
            ' same way, e.g. ABC becomes ABC-1 unless that is taken.
            If plr.Codigo IsNot Nothing Then
                itera = 1
                Do
                    pln.Codigo = plr.Codigo & "-" & itera.ToString
                    itera += 1
                Loop While bd.plantillas.ToList.Any(Function(x) x.Codigo = pln.Codigo)
            End If
            pln.idGrupo = plr.idGrupo
            pln.Observaciones = plr.Observaciones
            pln.Oculta = plr.Oculta
            pln.TipoListado = plr.TipoListado
            bd.plantillas.AddObject(pln)
            ' Saved before the file is attached; the file name below is built from idPlantilla
            ' only after this save.
            bd.SaveChanges()
            Dim eti = bd.enumeraciones.First(Function(x) x.Codigo = "TIPFIC.PLANTILLA").idEnumeracion
            pln.ficheros = New ficheros With {.idTipo = eti}
            Select Case plr.enumeraciones.Codigo
                Case "GRUPLA.XHTML"
                    ntyp = ".xhtml"
                Case "GRUPLA.ODT"
                    ntyp = ".odt"
                Case "GRUPLA.DOCX"
                    ntyp = ".docx"
                Case Else
                    ntyp = ".repx"
            End Select
            ' With no source file the ?. operator yields Nothing, so the copy still gets a file
            ' record but no content.
            pln.ficheros.Fichero = plr.ficheros?.Fichero
            pln.ficheros.FechaCreacion = Now
            pln.ficheros.Descripcion = pln.Descripcion
            pln.ficheros.NombreFichero = pln.idPlantilla.ToString & ntyp
            bd.SaveChanges()
            EstableceDCPrincipal()

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Rows added through the grid land in bplas; attaching them to bd here lets the SaveChanges in
    ''' ValidateRow insert them. Other change types are ignored.
    ''' </summary>
    Private Sub bplas_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles bplas.ListChanged
        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
            bd.plantillas.AddObject(bplas(e.NewIndex))
        End If
    End Sub

    ''' <summary>
    ''' The parameter gc shadows the control field, so CurrentItem comes from the grid raising the
    ''' event.
    ''' </summary>
    Private Sub gc_DespuesEliminar(gc As tsGridControl) Handles gc.DespuesEliminar
        bplas.Remove(gc.CurrentItem)
        bd.SaveChanges()
    End Sub
    ''' <summary>
    ''' A new row (id 0) is compared with the bound list, where a count above one means the value
    ''' appears twice, and with every stored template; a stored row is compared with other stored
    ''' templates, and its code also with the list. Empty or Nothing codes are not checked.
    ''' </summary>
    Private Sub tvPlantillas_ValidateRow(sender As Object, e As GridRowValidationEventArgs) Handles tvPlantillas.ValidateRow
        Try
            Dim pl As plantillas
            ErroresValidacion.EliminaError("DatosDuplicados")
            If tvPlantillas.FocusedRowHandle = DevExpress.Xpf.Grid.LightweightGridViewBase.NewItemRowHandle Then
                pl = gc.GetRow(DevExpress.Xpf.Grid.LightweightGridViewBase.NewItemRowHandle)
            Else
                pl = gc.CurrentItem
            End If
            If pl.idPlantilla = 0 Then
                If bplas.Where(Function(x) x.Descripcion = pl.Descripcion).Count > 1 OrElse bd.plantillas.Any(Function(x) x.Descripcion = pl.Descripcion) Then
                    e.IsValid = False
                End If
                If pl.Codigo IsNot Nothing AndAlso pl.Codigo <> "" Then
                    If bplas.Where(Function(x) x.Codigo = pl.Codigo).Count > 1 OrElse bd.plantillas.Any(Function(x) x.Codigo = pl.Codigo) Then
                        e.IsValid = False
                    End If
                End If
            Else
                If bd.plantillas.Any(Function(x) x.idPlantilla <> pl.idPlantilla And x.Descripcion = pl.Descripcion) Then
                    e.IsValid = False
                End If
                If pl.Codigo IsNot Nothing AndAlso pl.Codigo <> "" Then
                    If bplas.Where(Function(x) x.Codigo = pl.Codigo).Count > 1 OrElse bd.plantillas.Any(Function(x) x.idPlantilla <> pl.idPlantilla And x.Codigo = pl.Codigo) Then
                        e.IsValid = False
                    End If
                End If
            End If
            If Not e.IsValid Then
                e.SetError("Nombre de Plantilla  o Codigo ya utilizado")
                DXMessageBox.Show("Nombre de Plantilla  o Codigo ya utilizado", "Error")
            Else
                ' A valid row is saved at once, so each committed row reaches the database without
                ' a separate save step.
                bd.SaveChanges()
            End If
        Catch ex As Exception
            ' Any failure, including a database error while saving, leaves the row invalid with
            ' the exception's message.
            e.SetError(ex.Message)
            e.IsValid = False
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Being Shared, it opens its own context on the first configured database, finds the template
    ''' by id (First throws if none) and attaches a new TIPFIC.PLANTILLA file record when there is
    ''' none. XHTML and DOCX map to their extensions, every other code to .repx.
    ''' </summary>
    Public Shared Sub GuardarWPF(b As Byte(), idPlantilla As Integer)
        Dim bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0))
        Dim p = bd.plantillas.First(Function(X) X.idPlantilla = idPlantilla)
        bd.SaveChanges()
        Dim ntyp As String
        If Not p.idFichero.HasValue Then
            Dim eti = bd.enumeraciones.First(Function(x) x.Codigo = "TIPFIC.PLANTILLA").idEnumeracion
            p.ficheros = New ficheros With {.idTipo = eti}
        End If
        Select Case p.enumeraciones.Codigo
            Case "GRUPLA.XHTML"
                ntyp = ".xhtml"
            Case "GRUPLA.DOCX"
                ntyp = ".docx"
            Case Else
                ntyp = ".repx"
        End Select
        p.ficheros.Fichero = b
        p.ficheros.FechaCreacion = Now
        p.ficheros.Descripcion = p.Descripcion
        p.ficheros.NombreFichero = p.idPlantilla.ToString & ntyp
        bd.SaveChanges()
    End Sub
    ''' <summary>
    ''' Only GRUPLA enumerations granting the user the Impresion permission become group choices,
    ''' and only templates in those groups are loaded, filtered in memory after loading all
    ''' templates. The BindingList wraps plas, so grid changes act on that list.
    ''' </summary>
    Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        Try
            Dim Lst = (From e In bd.enumeraciones Select e Where e.gruposenumeraciones.Grupo = "GRUPLA").ToList
            Dim lista As New List(Of bdVelsaNor.enumeraciones)
            For Each enu In Lst
                If Comun.ObtienePermisos(bd, enu.Codigo, Utilidades.idUsuario).Impresion Then
                    lista.Add(enu)
                End If
            Next
            cbGrupo.ItemsSource = lista
            cbPermiso.ItemsSource = bd.permisos.ToList

            Dim plas = bd.plantillas.ToList.Where(Function(p) lista.Any(Function(x) x.Codigo = p.enumeraciones.Codigo)).ToList
            gc.DataContext = bd
            bplas = New System.ComponentModel.BindingList(Of plantillas)(plas)
            gc.ItemsSource = bplas
            Return EstadosAplicacion.Correcto
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Plantillas"
        docpanel.Tag = "Plantillas"
    End Sub
    Public Overrides Sub Cargado()

        ContenedorAplicacion.btNuevo.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
        ' Users whose group description is "administradores", compared in lower case, also see the
        ' permission and code columns, and the edit column moves to the last position.
        If bd.usuarios.First(Function(x) x.idUsuario = Utilidades.idUsuario).gruposusuarios.Descripcion.ToLower = "administradores" Then
            gcPermiso.Visible = True
            gcCodigo.Visible = True
            gcEditar.VisibleIndex = gc.Columns.Count
        End If
        Dim copiar As New Windows.Controls.MenuItem
        copiar.Header = "Copiar Plantilla"
        AddHandler copiar.Click, AddressOf CopiarPlantilla
        gc.ContextMenu.Items.Add(copiar)
    End Sub
    ''' <summary>
    ''' Every member that reads bd, apart from the shared GuardarWPF, depends on this having been
    ''' called.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0))
        Return bd
    End Function
    ''' <summary>
    ''' Access to this screen follows the user's permissions on the AP.ADMINISTRADORES code.
    ''' </summary>
    Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return Comun.ObtienePermisos(bd, "AP.ADMINISTRADORES", Utilidades.idUsuario)
    End Function
End Class

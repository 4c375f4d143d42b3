' Replacement of the maker's tsWPF library: base class of every screen. It opens the screen in a document tab under
' its toolbar, loads it, saves through the context ObtieneBD returned, raises its events and applies the permissions.
Imports System.Collections
Imports System.Data.Objects
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid

Public Class tsUserControl
    Inherits UserControl

    ' Every screen overrides these (the class is not MustInherit: the XAML may name its root).
    Public Overridable ReadOnly Property idRegistroAplicacionActual As String = ""
    Public Overridable ReadOnly Property DescripcionRegistro As String = ""

    Public Overridable ReadOnly Property NombreTablaBase As String
        Get
            Return If(DataContext?.GetType.Name, "")
        End Get
    End Property

    Public Overridable Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overridable Sub EstableceTitulo()
    End Sub

    Public Overridable Sub Cargado()
    End Sub

    Public Overridable Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        Return Estado
    End Function

    Public Overridable Function ObtieneBD() As Object
        Return Nothing
    End Function

    Public Overridable Function ObtienePermisos() As Permisos
        Return New Permisos
    End Function

    Public Event Enlazar(Celda As EditGridCellData, Defecto As Boolean)
    Public Event BotonNuevoPulsado()
    Public Event AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer)
    Public Event DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer)
    Public Event EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer)
    Public Event ImprimirPlantilla(sender As Object, e As ItemClickEventArgs, idPlantilla As Integer)
    Public Event ValidarControl(sender As Object, e As ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object)
    Public Event CampoActualizado(sender As Object, e As DataTransferEventArgs)
    Public Event EstadoCambiado(EstadoAnterior As EstadosAplicacion, EstadoNuevo As EstadosAplicacion)

    Private _diseño As Action(Of tsUserControl)
    Private _errorNoControlado As Action(Of Exception)
    Private _gridSeleccion As tsGridControl
    Private _habilitarRefresco As Boolean = True
    Private ReadOnly enganchados As New HashSet(Of BaseEdit)
    Private ReadOnly originales As New Dictionary(Of Object, Boolean)

    Public ReadOnly Property Estado As EstadosAplicacion
    Public ReadOnly Property docpanel As DocumentPanel
    Public ReadOnly Property ContenedorAplicacion As tsContenedorAplicacion
    Public ReadOnly Property ApCabLin As AplicacionCabLin
    Public ReadOnly Property GrupoDocumentos As DocumentGroup
    Public ReadOnly Property PermisosConcedidos As New Permisos
    Public ReadOnly Property ErroresValidacion As New ListaErroresValidacion
    Public Property OtrosParametros As String = ""
    ' The list screen the toolbar's search button opens.
    Public Property Tipo_ucControlBusqueda As Type
    ' Kept only: ValidarControl and CampoActualizado always come from the editors that carry a PropiedadesTS.
    Public Property BindingsIgnoringAttached As Boolean
    ' The context ObtieneBD returned (Guardar saves it).
    Friend Property Contexto As ObjectContext

    Public Sub New()
        ' Resources the screens' XAML takes from this library.
        Resources.Add("BaseTableView", New Style(GetType(TableView)))
    End Sub

    ' The grid whose marked rows the bulk actions use: it gets a "Seleccionar" check column.
    Public Property GridSeleccion As tsGridControl
        Get
            Return _gridSeleccion
        End Get
        Set(value As tsGridControl)
            _gridSeleccion = value
            value?.ActivaSeleccion()
        End Set
    End Property

    Public Property HabilitarRefresco As Boolean
        Get
            Return _habilitarRefresco
        End Get
        Set(value As Boolean)
            _habilitarRefresco = value
            If ContenedorAplicacion IsNot Nothing Then ContenedorAplicacion.btRefrescar.IsEnabled = value
        End Set
    End Property

    ' Opens the screen as a new tab of the group, under its toolbar, and loads it (Background: the list loads in background).
    ' Diseño is called with the screen once it is loaded; ErrorNoControlado receives the errors of its life cycle.
    ' Origen: the caller passes Nothing; it is not used.
    Public Sub AbreAplicacionEnPestaña(GrupoDocumentos As DocumentGroup, Background As Boolean, Origen As Object, Diseño As Action(Of tsUserControl), ErrorNoControlado As Action(Of Exception), OtrosParametros As String)
        _GrupoDocumentos = GrupoDocumentos
        _diseño = Diseño
        _errorNoControlado = ErrorNoControlado
        Me.OtrosParametros = If(OtrosParametros, "")
        _ApCabLin = New AplicacionCabLin With {.dm = If(tsGridControl.Ancestro(Of DockLayoutManager)(GrupoDocumentos), New DockLayoutManager)}
        _ContenedorAplicacion = New tsContenedorAplicacion(Me)
        Dim marco As New DockPanel
        DockPanel.SetDock(ContenedorAplicacion, Dock.Top)
        marco.Children.Add(ContenedorAplicacion)
        marco.Children.Add(Me)
        _docpanel = New DocumentPanel With {.Content = marco, .ClosingBehavior = ClosingBehavior.ImmediatelyRemove}
        GrupoDocumentos.Items.Add(docpanel)
        ApCabLin.dm.DockController.Activate(docpanel)
        Try
            Carga(True, True, False, Background)
            _diseño?.Invoke(Me)
        Catch ex As Exception
            ErrorNoControladoAp(ex)
            GrupoDocumentos.Items.Remove(docpanel)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ' ObtieneBD, ObtienePermisos (applied to the toolbar), EstableceDataContextSecundarios and Cargado, then
    ' EstableceDCPrincipal, whose result becomes Estado (EstadoCambiado), and EstableceTitulo. Cargado runs before
    ' EstableceDCPrincipal so that the defaults it sets (filter dates) apply to the first background load.
    Private Sub Carga(Inicial As Boolean, NuevaConexion As Boolean, FuerzaNuevo As Boolean, Background As Boolean)
        If NuevaConexion Then Contexto = TryCast(ObtieneBD(), ObjectContext)
        If Inicial Then
            _PermisosConcedidos = If(ObtienePermisos(), New Permisos)
            If Not PermisosConcedidos.Consultar Then Throw New UnauthorizedAccessException("No tiene permiso para consultar esta pantalla.")
            ContenedorAplicacion.AplicaPermisos(PermisosConcedidos)
            If Not PermisosConcedidos.Modificar Then EstableceSoloLectura(True)
        End If
        If Inicial OrElse NuevaConexion Then EstableceDataContextSecundarios(False)
        If Inicial Then Cargado()
        Dim anterior = Estado
        _Estado = EstableceDCPrincipal(Background, FuerzaNuevo, Not Inicial)
        ' Raised on every load: the record may be another one even when the state is the same.
        RaiseEvent EstadoCambiado(anterior, Estado)
        EstableceTitulo()
        ContenedorAplicacion.Actualiza()
    End Sub

    ' Reloads the screen; NuevaConexion takes a new context from ObtieneBD, so unsaved edits are dropped.
    Public Sub RefrescaUC(NuevaConexion As Boolean, Optional FuerzaNuevo As Boolean = False)
        Try
            ErroresValidacion.Clear()
            Carga(False, NuevaConexion, FuerzaNuevo, True)
        Catch ex As Exception
            ErrorNoControladoAp(ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ' Commits the grids' rows, AntesGuardar (a handler may cancel it and give MensajesError), then SaveChanges on the context ObtieneBD returned,
    ' then DespuesGuardar. Silencioso: no message boxes. Validar: field errors in ErroresValidacion stop the save.
    ' Errors added while saving are shown and dropped. True when the data were saved.
    Public Function Guardar(sender As Object, e As ItemClickEventArgs, Optional Silencioso As Boolean = False, Optional Validar As Boolean = True, Optional OpcionGuardado As Integer = 0) As Boolean
        Dim previos = ErroresValidacion.ToList
        Dim Cancelar As Boolean = False
        Dim MensajesError As New Hashtable
        Try
            ' A grid that cannot commit its row (ValidateRow refused it) stops the save.
            For Each g In Descendientes(Of tsGridControl)(Me)
                If g.View IsNot Nothing AndAlso Not g.View.CommitEditing() Then Return False
            Next
            RaiseEvent AntesGuardar(sender, e, Cancelar, MensajesError, OpcionGuardado)
            Dim mensajes = If(MensajesError, New Hashtable).Values.Cast(Of Object).Select(Function(m) m?.ToString).ToList
            mensajes.AddRange(ErroresValidacion.Where(Function(x) Validar OrElse Not previos.Contains(x)).Select(Function(x) x.Mensaje))
            If Cancelar OrElse mensajes.Count > 0 Then
                If Not Silencioso AndAlso mensajes.Count > 0 Then DXMessageBox.Show("No se han guardado los datos:" & Environment.NewLine & String.Join(Environment.NewLine, mensajes), "Atención", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
            If Contexto Is Nothing Then Throw New InvalidOperationException("La pantalla no tiene contexto de datos (ObtieneBD).")
            ' A new record the screen built as its DataContext joins the set of its type before it is saved.
            Dim entrada As ObjectStateEntry = Nothing
            If DataContext IsNot Nothing AndAlso Not Contexto.ObjectStateManager.TryGetObjectStateEntry(DataContext, entrada) Then
                Dim tipo = ObjectContext.GetObjectType(DataContext.GetType)
                For Each c In Contexto.MetadataWorkspace.GetItems(Of Metadata.Edm.EntityContainer)(Metadata.Edm.DataSpace.CSpace)
                    Dim conjunto = c.BaseEntitySets.FirstOrDefault(Function(x) x.ElementType.Name = tipo.Name)
                    If conjunto IsNot Nothing Then Contexto.AddObject(c.Name & "." & conjunto.Name, DataContext) : Exit For
                Next
            End If
            Contexto.SaveChanges()
            ContenedorAplicacion?.Actualiza()
            RaiseEvent DespuesGuardar(sender, e, OpcionGuardado)
            Return True
        Catch ex As Exception
            ErrorNoControladoAp(ex)
            If Not Silencioso Then DXMessageBox.Show(Mensaje(ex), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        Finally
            For Each x In ErroresValidacion.Except(previos).ToList
                ErroresValidacion.Remove(x)
            Next
        End Try
    End Function

    Private Shared Function Mensaje(ex As Exception) As String
        Dim t = ex.Message
        While ex.InnerException IsNot Nothing
            ex = ex.InnerException
            t &= Environment.NewLine & ex.Message
        End While
        Return t
    End Function

    ' Read-only (or back to editable) for every editor and grid of the screen; what the XAML made read-only stays so.
    Public Sub EstableceSoloLectura(SoloLectura As Boolean)
        For Each ed In Descendientes(Of BaseEdit)(Me)
            If Not originales.ContainsKey(ed) Then originales(ed) = ed.IsReadOnly
            ed.IsReadOnly = SoloLectura OrElse originales(ed)
        Next
        For Each g In Descendientes(Of tsGridControl)(Me)
            Dim v = TryCast(g.View, TableView)
            If v Is Nothing Then Continue For
            If Not originales.ContainsKey(v) Then originales(v) = v.AllowEditing
            v.AllowEditing = Not SoloLectura AndAlso originales(v)
        Next
        If ContenedorAplicacion IsNot Nothing Then ContenedorAplicacion.btGuardar.IsEnabled = Not SoloLectura AndAlso PermisosConcedidos.Modificar
    End Sub

    Public Sub ErrorNoControladoAp(ex As Exception)
        _errorNoControlado?.Invoke(ex)
    End Sub

    Friend Sub LanzaEnlazar(Celda As EditGridCellData, Defecto As Boolean)
        RaiseEvent Enlazar(Celda, Defecto)
    End Sub

    ' ValidarControl and CampoActualizado for an editor described by a PropiedadesTS (once per editor). The sender is
    ' the editor inside a propiedadTS, else an EditorTS; in both, sender.Parent.PropiedadesTS describes the field.
    Friend Sub EnganchaCampo(ed As BaseEdit, p As PropiedadesTS)
        If ed Is Nothing OrElse Not enganchados.Add(ed) Then Return
        Dim remitente As Object = If(TypeOf ed.Parent Is propiedadTS, CObj(ed), New EditorTS(ed, p))
        AddHandler ed.Validate, Sub(s, e)
                                    Dim ev As ErrorValidacion = Nothing
                                    Try
                                        RaiseEvent ValidarControl(remitente, e, ev, Nothing)
                                    Catch ex As Exception
                                        ErrorNoControladoAp(ex)
                                        ev = New ErrorValidacion("validando-" & p.NombreCampo, remitente, ex.Message, ex, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
                                        e.IsValid = False
                                    End Try
                                    If ev IsNot Nothing Then ErroresValidacion.AgregaError(ev)
                                    ed.ToolTip = If(ev Is Nothing, Nothing, ev.Mensaje)
                                End Sub
        Dim b = BindingOperations.GetBinding(ed, BaseEdit.EditValueProperty)
        If b IsNot Nothing AndAlso Not b.NotifyOnSourceUpdated Then
            ' A used binding cannot change: an equal one that notifies SourceUpdated replaces it.
            Dim n As New Binding With {.Path = b.Path, .Mode = b.Mode, .UpdateSourceTrigger = b.UpdateSourceTrigger, .Converter = b.Converter, .ConverterParameter = b.ConverterParameter,
                .StringFormat = b.StringFormat, .ValidatesOnExceptions = b.ValidatesOnExceptions, .NotifyOnSourceUpdated = True}
            If b.ElementName IsNot Nothing Then n.ElementName = b.ElementName
            If b.RelativeSource IsNot Nothing Then n.RelativeSource = b.RelativeSource
            If b.Source IsNot Nothing Then n.Source = b.Source
            ed.SetBinding(BaseEdit.EditValueProperty, n)
        End If
        AddHandler ed.SourceUpdated, Sub(s, e)
                                         Try
                                             RaiseEvent CampoActualizado(remitente, e)
                                         Catch ex As Exception
                                             ErrorNoControladoAp(ex)
                                             DXMessageBox.Show(ex.Message, "Error")
                                         End Try
                                     End Sub
    End Sub

    ' Toolbar buttons.
    Friend Sub Pulsado(boton As BarItem, e As ItemClickEventArgs)
        Try
            With ContenedorAplicacion
                If boton Is .btNuevo Then
                    If BotonNuevoPulsadoEvent IsNot Nothing Then RaiseEvent BotonNuevoPulsado() Else Carga(False, False, True, True)
                ElseIf boton Is .btGuardar Then
                    Guardar(boton, e, False, True, 0)
                ElseIf boton Is .btEliminar Then
                    Elimina(boton, e)
                ElseIf boton Is .btRefrescar Then
                    RefrescaUC(True, False)
                ElseIf boton Is .btBuscar Then
                    CType(Activator.CreateInstance(Tipo_ucControlBusqueda), tsUserControl).AbreAplicacionEnPestaña(GrupoDocumentos, True, Nothing, _diseño, _errorNoControlado, OtrosParametros)
                ElseIf boton Is .btEjecutarAccion Then
                    RaiseEvent EjecutarAccion(boton, e, If(.beAcciones.EditValue, 0))
                ElseIf boton Is .btImprimir Then
                    RaiseEvent ImprimirPlantilla(boton, e, If(.bePlantilla.EditValue, 0))
                End If
            End With
        Catch ex As Exception
            ErrorNoControladoAp(ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ' Deletes the current row of the focused grid, or else the screen's record (then the tab closes).
    Private Sub Elimina(sender As Object, e As ItemClickEventArgs)
        Dim foco = TryCast(Input.FocusManager.GetFocusedElement(Input.FocusManager.GetFocusScope(Me)), DependencyObject)
        Dim g = Descendientes(Of tsGridControl)(Me).FirstOrDefault(Function(x) x.IsKeyboardFocusWithin OrElse (TypeOf foco Is Visual AndAlso x.IsAncestorOf(foco)))
        If g IsNot Nothing Then
            g.EliminaFilaActual()
            Return
        End If
        Dim entrada As ObjectStateEntry = Nothing
        If Contexto Is Nothing OrElse DataContext Is Nothing OrElse Not Contexto.ObjectStateManager.TryGetObjectStateEntry(DataContext, entrada) Then Return
        If DXMessageBox.Show("¿Desea eliminar " & DescripcionRegistro & "?", "Atención", MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Return
        Contexto.DeleteObject(DataContext)
        If Guardar(sender, e, False, False, 1) Then GrupoDocumentos?.Items.Remove(docpanel) Else RefrescaUC(True, False)
    End Sub

    ' Elements of the logical and visual trees under raiz.
    Friend Shared Function Descendientes(Of T As Class)(raiz As DependencyObject) As List(Of T)
        Dim r As New List(Of T), vistos As New HashSet(Of DependencyObject), pila As New Stack(Of DependencyObject)
        pila.Push(raiz)
        While pila.Count > 0
            Dim d = pila.Pop
            If Not vistos.Add(d) Then Continue While
            If TypeOf d Is T Then r.Add(TryCast(d, T))
            For Each h In LogicalTreeHelper.GetChildren(d).OfType(Of DependencyObject)
                pila.Push(h)
            Next
            If TypeOf d Is Visual Then
                For i = 0 To VisualTreeHelper.GetChildrenCount(d) - 1
                    pila.Push(VisualTreeHelper.GetChild(d, i))
                Next
            End If
        End While
        Return r
    End Function
End Class

' The dock manager of the screens' tabs (dm.DockController activates a panel).
Public Class AplicacionCabLin
    Public Property dm As DockLayoutManager
End Class

' Toolbar of a screen: new, save, delete, refresh, search, state, the actions (cbAcciones/beAcciones and their
' execute button) and the templates to print (cbPlantillaAImprimir/bePlantilla and the print button).
Public Class tsContenedorAplicacion
    Inherits Bar
    Public ReadOnly btNuevo As New BarButtonItem With {.Content = "Nuevo"}
    Public ReadOnly btGuardar As New BarButtonItem With {.Content = "Guardar"}
    Public ReadOnly btEliminar As New BarButtonItem With {.Content = "Eliminar"}
    Public ReadOnly btRefrescar As New BarButtonItem With {.Content = "Refrescar"}
    Public ReadOnly btBuscar As New BarButtonItem With {.Content = "Buscar", .IsVisible = False}
    Public ReadOnly siEstado As New BarItem With {.IsHitTestVisible = False}
    Public ReadOnly cbAcciones As New LookUpEditSettings With {.DisplayMember = "Descripcion", .ValueMember = "idAccion"}
    Public ReadOnly beAcciones As New BarEditItem With {.EditSettings = cbAcciones}
    Public ReadOnly btEjecutarAccion As New BarButtonItem With {.Content = "Ejecutar"}
    Public ReadOnly cbPlantillaAImprimir As New LookUpEditSettings With {.DisplayMember = "Descripcion", .ValueMember = "idPlantilla"}
    Public ReadOnly bePlantilla As New BarEditItem With {.EditSettings = cbPlantillaAImprimir}
    Public ReadOnly btImprimir As New BarButtonItem With {.Content = "Imprimir"}
    Private ReadOnly uc As tsUserControl

    Public Sub New(uc As tsUserControl)
        Me.uc = uc
        For Each b As BarItem In {btNuevo, btGuardar, btEliminar, btRefrescar, btBuscar, siEstado, beAcciones, btEjecutarAccion, bePlantilla, btImprimir}
            ItemLinks.Add(b)
            Dim boton = b
            If TypeOf b Is BarButtonItem Then AddHandler b.ItemClick, Sub(s, e) uc.Pulsado(boton, e)
        Next
    End Sub

    Friend Sub AplicaPermisos(p As Permisos)
        btNuevo.IsEnabled = p.Nuevos
        btGuardar.IsEnabled = p.Modificar
        btEliminar.IsEnabled = p.Eliminar
        btImprimir.IsEnabled = p.Impresion
        btEjecutarAccion.IsEnabled = p.Otros
    End Sub

    ' State text, refresh and search buttons, and the actions and templates when the screen offers some.
    Friend Sub Actualiza()
        siEstado.Content = uc.Estado.ToString
        btRefrescar.IsEnabled = uc.HabilitarRefresco
        btBuscar.IsVisible = uc.Tipo_ucControlBusqueda IsNot Nothing
        Dim hayAcciones = TieneElementos(cbAcciones.ItemsSource), hayPlantillas = TieneElementos(cbPlantillaAImprimir.ItemsSource)
        beAcciones.IsVisible = hayAcciones
        btEjecutarAccion.IsVisible = hayAcciones
        bePlantilla.IsVisible = hayPlantillas
        btImprimir.IsVisible = hayPlantillas
    End Sub

    Private Shared Function TieneElementos(o As Object) As Boolean
        Return TypeOf o Is IEnumerable AndAlso CType(o, IEnumerable).Cast(Of Object).Any
    End Function
End Class

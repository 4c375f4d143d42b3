' Replacement of the maker's tsWPF library: grid, columns, layout item and the field descriptions (PropiedadesTS) of the screens.
Imports System.Collections
Imports System.Data.Objects
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid

' Grid of a screen: double-click and linked cells raise the screen's Enlazar, rows are deleted through the
' object context, and columns are made from the row type when the XAML declares none.
Public Class tsGridControl
    Inherits GridControl
    Private _propiedades As PropiedadesTS
    Private _seleccion As Boolean
    Private ReadOnly marcados As New HashSet(Of Object)

    Public Event DespuesEliminar(gc As tsGridControl)

    ' Default: a row double-click raises the screen's Enlazar with Defecto True.
    Public Property RowDoubleClick As String = "Default"
    ' Kept only: the rows are always virtualized.
    Public Property VirtualScrollingState As String
    ' Generated columns of properties with this prefix are read-only (computed values).
    Public Property ColumnsUnboundPrefix As String
    ' Field names (separated by ";" or ",") of the columns to generate; empty = every simple property.
    Public Property tsGridColumnas As String
    Public ReadOnly Property PropiedadesTSGC As New PropiedadesTSGC

    Public Sub New()
        ContextMenu = New ContextMenu
        AddHandler ContextMenuOpening, Sub(s, e) e.Handled = ContextMenu.Items.Count = 0
        AddHandler Tabla.MouseDoubleClick, AddressOf DobleClick
        Tabla.AddHandler(MouseLeftButtonUpEvent, New MouseButtonEventHandler(AddressOf ClickCelda), True)
        AddHandler Tabla.PreviewKeyDown, Sub(s, e)
                                              Dim ed = CType(Tabla.Items, System.ComponentModel.IEditableCollectionView)
                                              If e.Key = Key.Delete AndAlso Not ed.IsEditingItem AndAlso Not ed.IsAddingNew AndAlso Not TypeOf Keyboard.FocusedElement Is TextBoxBase Then EliminaFilaActual()
                                          End Sub
    End Sub

    ' The behavior attached in XAML, or a default one.
    Public ReadOnly Property PropiedadesTS As PropiedadesTS
        Get
            If _propiedades Is Nothing Then _propiedades = New PropiedadesTS
            Return _propiedades
        End Get
    End Property

    Friend Sub Adjunta(p As PropiedadesTS)
        _propiedades = p
    End Sub

    ' Rows marked in the selection column, in grid order; without that column, the selected rows.
    Public ReadOnly Property ElementosSeleccionados As IEnumerable
        Get
            Dim filas = Tabla.Items.Cast(Of Object).Where(Function(x) x IsNot CollectionView.NewItemPlaceholder)
            If _seleccion Then Return filas.Where(Function(x) marcados.Contains(x)).ToList
            Return SelectedItems.Cast(Of Object).Where(Function(x) x IsNot CollectionView.NewItemPlaceholder).ToList
        End Get
    End Property

    ' Adds the "Seleccionar" check column (once).
    Friend Sub ActivaSeleccion()
        If _seleccion Then Return
        _seleccion = True
        Dim casilla As New FrameworkElementFactory(GetType(CheckBox))
        casilla.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Center)
        casilla.SetBinding(CheckBox.IsCheckedProperty, New Binding With {.Mode = BindingMode.OneWay, .Converter = New Marcado(marcados)})
        casilla.AddHandler(CheckBox.ClickEvent, New RoutedEventHandler(Sub(s, e)
                                                                             Dim c = CType(s, CheckBox)
                                                                             If c.IsChecked Then marcados.Add(c.DataContext) Else marcados.Remove(c.DataContext)
                                                                         End Sub))
        Columns.Insert(0, New GridColumn With {.Header = "Seleccionar", .AllowEditing = False, .CellTemplate = New DataTemplate With {.VisualTree = casilla}})
    End Sub

    Private Class Marcado
        Implements IValueConverter
        Private ReadOnly marcados As HashSet(Of Object)
        Sub New(m As HashSet(Of Object))
            marcados = m
        End Sub
        Public Function Convert(v As Object, t As Type, p As Object, c As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Return v IsNot Nothing AndAlso marcados.Contains(v)
        End Function
        Public Function ConvertBack(v As Object, t As Type, p As Object, c As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class

    ' Columns are generated before the base grid takes the new rows.
    Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
        If e.Property Is ItemsSourceProperty Then
            marcados.Clear()
            If Columns.All(Function(c) String.IsNullOrEmpty(c.FieldName) OrElse TypeOf c.EditSettings Is CheckEditSettings) AndAlso AutoGenerateColumns = AutoGenerateColumnsMode.None AndAlso Not AutoPopulateColumns Then GeneraColumnas()
        End If
        MyBase.OnPropertyChanged(e)
    End Sub

    ' Simple properties of the row type, and the name or description of each reference it holds ("entidades.Nombre").
    Private Sub GeneraColumnas()
        Dim tipo = TipoFila(ItemsSource)
        If tipo Is Nothing Then Return
        Dim campos As New List(Of String)
        For Each p In Propiedades(tipo)
            If EsSimple(p.PropertyType) Then
                campos.Add(p.Name)
            ElseIf p.PropertyType.IsClass AndAlso p.PropertyType.Assembly Is tipo.Assembly Then
                campos.AddRange(Propiedades(p.PropertyType).Where(Function(n) n.PropertyType Is GetType(String) AndAlso (n.Name.StartsWith("Nombre") OrElse n.Name = "Descripcion")).Select(Function(n) p.Name & "." & n.Name))
            End If
        Next
        If Not String.IsNullOrWhiteSpace(tsGridColumnas) Then campos = tsGridColumnas.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim).ToList
        Dim prefijo = If(ColumnsUnboundPrefix, "")
        For Each c In campos.Where(Function(x) Not Columns.Any(Function(y) y.FieldName = x)).ToList
            Columns.Add(New GridColumn With {.FieldName = c, .AllowEditing = prefijo = "" OrElse Not c.StartsWith(prefijo), .EditSettings = If(TipoCampo(tipo, c) Is GetType(Boolean), New CheckEditSettings, Nothing)})
        Next
    End Sub

    Private Shared Function TipoFila(origen As Object) As Type
        If origen Is Nothing Then Return Nothing
        Dim i = origen.GetType.GetInterfaces.FirstOrDefault(Function(x) x.IsGenericType AndAlso x.GetGenericTypeDefinition Is GetType(IEnumerable(Of )))
        Dim t = i?.GetGenericArguments(0)
        If t Is Nothing OrElse t Is GetType(Object) Then t = TryCast(origen, IEnumerable)?.Cast(Of Object).FirstOrDefault?.GetType
        If t IsNot Nothing AndAlso t.Namespace = "System.Data.Entity.DynamicProxies" Then t = t.BaseType
        Return t
    End Function

    ' Public readable properties declared in the row's own assembly (not those of EF's base classes).
    Private Shared Function Propiedades(t As Type) As IEnumerable(Of Reflection.PropertyInfo)
        Return t.GetProperties.Where(Function(p) p.CanRead AndAlso p.GetIndexParameters.Length = 0 AndAlso p.DeclaringType.Assembly Is t.Assembly)
    End Function

    Private Shared Function EsSimple(t As Type) As Boolean
        t = If(Nullable.GetUnderlyingType(t), t)
        Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(Date) OrElse t Is GetType(TimeSpan)
    End Function

    Private Shared Function TipoCampo(t As Type, ruta As String) As Type
        For Each parte In ruta.Split("."c)
            t = t?.GetProperty(parte)?.PropertyType
        Next
        Return If(t Is Nothing, Nothing, If(Nullable.GetUnderlyingType(t), t))
    End Function

    Friend Shared Function LeeValor(o As Object, ruta As String) As Object
        For Each parte In If(ruta, "").Split({"."c}, StringSplitOptions.RemoveEmptyEntries)
            o = o?.GetType.GetProperty(parte)?.GetValue(o)
        Next
        Return o
    End Function

    ' The grid column of a WPF cell (its sort path is the field name); with respaldo, the first visible column when there is none.
    Private Function Celda(origen As Object, fila As Object, Optional respaldo As Boolean = False) As EditGridCellData
        Dim dc = Ancestro(Of DataGridCell)(TryCast(origen, DependencyObject))
        Dim col = If(dc Is Nothing, Nothing, Columns.FirstOrDefault(Function(c) Not String.IsNullOrEmpty(c.FieldName) AndAlso c.FieldName = dc.Column.SortMemberPath))
        If col Is Nothing AndAlso respaldo Then col = Columns.FirstOrDefault(Function(c) c.Visible AndAlso Not String.IsNullOrEmpty(c.FieldName))
        If col Is Nothing Then Return Nothing
        Return New EditGridCellData(View, col, LeeValor(fila, col.FieldName))
    End Function

    Private Function FilaDe(origen As Object) As Object
        Dim f = Ancestro(Of DataGridRow)(TryCast(origen, DependencyObject))
        If f Is Nothing OrElse f.Item Is CollectionView.NewItemPlaceholder Then Return Nothing
        Return f.Item
    End Function

    Private Sub DobleClick(sender As Object, e As MouseButtonEventArgs)
        Dim fila = FilaDe(e.OriginalSource)
        If fila Is Nothing OrElse RowDoubleClick <> "Default" Then Return
        SetCurrentValue(CurrentItemProperty, fila)
        Enlaza(Celda(e.OriginalSource, fila, True), True)
    End Sub

    ' A click on a field that the screens' Enlazar handlers follow: an identifier ("id…"), a reference ("a.b"), or a
    ' row's day, entity name or driver number.
    Private Shared ReadOnly CamposEnlace As String() = {"fecha", "nombreentidad", "numeroconductor"}
    Private Sub ClickCelda(sender As Object, e As MouseButtonEventArgs)
        Dim fila = FilaDe(e.OriginalSource)
        If fila Is Nothing OrElse e.ClickCount <> 1 OrElse Ancestro(Of DataGridCell)(TryCast(e.OriginalSource, DependencyObject)) Is Nothing Then Return
        Dim c = Celda(e.OriginalSource, fila)
        If c Is Nothing OrElse Not (c.Column.FieldName.Contains(".") OrElse c.Column.FieldName.StartsWith("id", StringComparison.OrdinalIgnoreCase) OrElse CamposEnlace.Contains(c.Column.FieldName.ToLower)) Then Return
        SetCurrentValue(CurrentItemProperty, fila)
        Enlaza(c, False)
    End Sub

    Private Sub Enlaza(c As EditGridCellData, defecto As Boolean)
        Dim uc = Ancestro(Of tsUserControl)(Me)
        If c Is Nothing OrElse uc Is Nothing Then Return
        Try
            uc.LanzaEnlazar(c, defecto)
        Catch ex As Exception
            uc.ErrorNoControladoAp(ex)
            DXMessageBox.Show(ex.Message, "Atención")
        End Try
    End Sub

    ' Deletes the current row through the grid's object context (its DataContext, else the screen's), raises
    ' DespuesEliminar while CurrentItem is still that row, then drops it from a list source the handlers left it in.
    Friend Sub EliminaFilaActual()
        Dim uc = Ancestro(Of tsUserControl)(Me)
        Dim fila = CurrentItem
        If fila Is Nothing OrElse Not PropiedadesTSGC.PermitirEliminar OrElse PropiedadesTS.Modificable <> TiposModificacion.Modificable Then Return
        If uc IsNot Nothing AndAlso Not uc.PermisosConcedidos.Eliminar Then Return
        If DXMessageBox.Show("¿Desea eliminar la fila seleccionada?", "Atención", MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Return
        Try
            Dim ctx = If(TryCast(DataContext, ObjectContext), uc?.Contexto)
            Dim entrada As ObjectStateEntry = Nothing
            If ctx IsNot Nothing AndAlso ctx.ObjectStateManager.TryGetObjectStateEntry(fila, entrada) Then ctx.DeleteObject(fila)
            RaiseEvent DespuesEliminar(Me)
            Dim lista = TryCast(ItemsSource, IList)
            If lista IsNot Nothing AndAlso Not lista.IsFixedSize AndAlso Not lista.IsReadOnly AndAlso lista.Contains(fila) Then lista.Remove(fila)
            RefreshData()
        Catch ex As Exception
            uc?.ErrorNoControladoAp(ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Friend Shared Function Ancestro(Of T As Class)(d As DependencyObject) As T
        While d IsNot Nothing AndAlso Not TypeOf d Is T
            Dim p = If(TypeOf d Is Visual, VisualTreeHelper.GetParent(d), Nothing)
            d = If(p, LogicalTreeHelper.GetParent(d))
        End While
        Return TryCast(d, T)
    End Function
End Class

Public Class tsTableView
    Inherits TableView
End Class

' Bound: the field shown; it is the FieldName when none is given.
Public Class tsGridColumn
    Inherits GridColumn
    Private _campo As String

    Public Property Bound As String
        Get
            Return _campo
        End Get
        Set(value As String)
            _campo = value
            If String.IsNullOrEmpty(FieldName) Then FieldName = value
        End Set
    End Property
End Class

Public Class tsGridColumnText
    Inherits tsGridColumn
End Class

Public Class tsGridColumnSpin
    Inherits tsGridColumn
End Class

Public Class tsGridColumnDate
    Inherits tsGridColumn
    Public Sub New()
        EditSettings = New DateEditSettings With {.DisplayFormat = "d"}
    End Sub
End Class

Public Class tsGridColumnCheck
    Inherits tsGridColumn
    Public Sub New()
        EditSettings = New CheckEditSettings
    End Sub
End Class

Public Class tsGridColumnLookup
    Inherits tsGridColumn
    Public Sub New()
        EditSettings = New LookUpEditSettings
    End Sub
End Class

' Etiqueta: the label text. TipoDato: the kind of value shown ("Fecha", "IdEntidad"), kept for the screen.
Public Class tsLayoutItem
    Inherits DevExpress.Xpf.LayoutControl.LayoutItem
    Public Property TipoDato As String

    Public Property Etiqueta As String
        Get
            Return TryCast(Label, String)
        End Get
        Set(value As String)
            Label = value
        End Set
    End Property
End Class

Public Class PropiedadesTSGC
    Public Property PermitirEliminar As Boolean = True
End Class

' Describes a field of the screen (NombreCampo) on an editor or a grid. The screen raises ValidarControl and
' CampoActualizado for the editors that carry one; SoloLecturaUsuarioTotal makes a grid's rows undeletable.
Public Class PropiedadesTS
    Inherits DevExpress.Mvvm.UI.Interactivity.Behavior
    Public Property NombreCampo As String = ""
    Public Property Modificable As TiposModificacion

    Protected Overrides Sub OnAttached()
        Dim g = TryCast(AssociatedObject, tsGridControl)
        If g IsNot Nothing Then g.Adjunta(Me)
        Dim ed = TryCast(AssociatedObject, BaseEdit)
        If ed IsNot Nothing Then AddHandler ed.Loaded, Sub() tsGridControl.Ancestro(Of tsUserControl)(ed)?.EnganchaCampo(ed, Me)
    End Sub
End Class

' Wraps one editor and describes it: the editor's Parent exposes PropiedadesTS.
Public Class propiedadTS
    Inherits ContentControl
    Private ReadOnly _propiedades As New PropiedadesTS

    Public Sub New()
        Focusable = False
        AddHandler Loaded, Sub()
                               Dim ed = TryCast(Content, BaseEdit)
                               If ed IsNot Nothing Then tsGridControl.Ancestro(Of tsUserControl)(Me)?.EnganchaCampo(ed, PropiedadesTS)
                           End Sub
    End Sub

    Public Property NombreCampo As String
        Get
            Return _propiedades.NombreCampo
        End Get
        Set(value As String)
            _propiedades.NombreCampo = value
        End Set
    End Property

    Public ReadOnly Property PropiedadesTS As PropiedadesTS
        Get
            Return _propiedades
        End Get
    End Property
End Class

' Sender of ValidarControl/CampoActualizado for an editor whose parent is not a propiedadTS: sender.Parent.PropiedadesTS
' describes the field and Editor is the control.
Public Class EditorTS
    Public Sub New(editor As BaseEdit, propiedades As PropiedadesTS)
        Me.Editor = editor
        Me.PropiedadesTS = propiedades
    End Sub

    Public ReadOnly Property Editor As BaseEdit
    Public ReadOnly Property PropiedadesTS As PropiedadesTS

    Public ReadOnly Property Parent As Object
        Get
            Return Me
        End Get
    End Property
End Class

' Stand-in for DevExpress WPF (Xpf.Grid): a WPF DataGrid built from the grid's columns shows the rows; not DevExpress code.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows.Markup
Imports DevExpress.Data
Imports DevExpress.Xpf.Editors.Settings

Namespace DevExpress.Data
    Public Enum ColumnSortOrder
        None
        Ascending
        Descending
    End Enum
End Namespace

Namespace DevExpress.Xpf.Grid
    Public Enum AutoGenerateColumnsMode
        None
        AddNew
    End Enum

    Public Enum MultiSelectMode
        None
        Row
    End Enum

    Public Enum NewItemRowPosition
        None
        Top
        Bottom
    End Enum

    ''' <summary>
    ''' Carries nothing in this stub, whereas the DevExpress arguments give the old and new current
    ''' item.
    ''' </summary>
    Public Class CurrentItemChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class InitNewRowEventArgs
        Inherits EventArgs
        Public Sub New(rowHandle As Integer)
            Me.RowHandle = rowHandle
        End Sub
        Public ReadOnly Property RowHandle As Integer
    End Class

    Public Class GridRowValidationEventArgs
        Inherits EventArgs
        Friend Mensaje As String
        Public Sub New(row As Object)
            Me.Row = row
        End Sub
        Public ReadOnly Property Row As Object
        Public Property IsValid As Boolean = True
        Public Sub SetError(errorContent As String)
            Mensaje = errorContent
        End Sub
    End Class

    Public Class CellValueChangedEventArgs
        Inherits EventArgs
        Public Sub New(column As GridColumn, row As Object, value As Object)
            Me.Column = column
            Me.Row = row
            Me.Value = value
        End Sub
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Row As Object
        Public ReadOnly Property Value As Object
    End Class

    Public Class ShowingEditorEventArgs
        Inherits EventArgs
        Public Sub New(column As GridColumn, row As Object)
            Me.Column = column
            Me.Row = row
        End Sub
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Row As Object
        Public Property Cancel As Boolean
    End Class

    ' The cell an event is about (built by whoever raises the event).
    Public Class EditGridCellData
        Public Sub New(view As DataViewBase, column As GridColumn, value As Object)
            Me.View = view
            Me.Column = column
            Me.Value = value
        End Sub
        Public ReadOnly Property View As DataViewBase
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Value As Object
    End Class

    ' Text of a cell; CellStyle styles it.
    Public Class LightweightCellEditor
        Inherits TextBlock
    End Class

    ' Row container of the grid; TableView.RowStyle styles it.
    Public Class RowControl
        Inherits DataGridRow
    End Class

    Friend Class TablaDatos
        Inherits DataGrid
        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New RowControl
        End Function
    End Class

    Friend Class ColumnaTexto
        Inherits DataGridTextColumn
        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Dim t As New LightweightCellEditor With {.Margin = New Thickness(2, 0, 2, 0)}
            If ElementStyle IsNot Nothing Then t.Style = ElementStyle
            BindingOperations.SetBinding(t, TextBlock.TextProperty, Binding)
            Return t
        End Function
    End Class

    ' Only "[Field]=Value" expressions are understood; they become row triggers.
    Public Class FormatCondition
        Inherits DependencyObject
        Public Property Expression As String
        Public Property PredefinedFormatName As String

        Friend Function Disparador() As DataTrigger
            Dim m = Regex.Match(If(Expression, ""), "^\s*\[([\w.]+)\]\s*=\s*'?([^']*?)'?\s*$")
            If Not m.Success Then Return Nothing
            Dim d As New DataTrigger With {.Binding = New Binding(m.Groups(1).Value), .Value = m.Groups(2).Value}
            Select Case PredefinedFormatName
                Case "LightRedFillWithDarkRedText"
                    d.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(255, 199, 206))))
                    d.Setters.Add(New Setter(Control.ForegroundProperty, New SolidColorBrush(Color.FromRgb(156, 0, 6))))
                ' Any other predefined format name gives no trigger here, so the condition has no
                ' effect, while DevExpress defines further predefined formats.
                Case Else
                    Return Nothing
            End Select
            Return d
        End Function
    End Class

    Public Class GridColumn
        Inherits DependencyObject
        Friend Rejilla As GridControl
        Friend ColumnaTabla As DataGridColumn
        Private _visible As Boolean = True
        Private _indice As Integer = -1

        Public Property FieldName As String
        Public Property Header As Object
        Public Property Width As Double = Double.NaN
        Public Property MinWidth As Double
        Public Property [ReadOnly] As Boolean
        Public Property AllowEditing As Boolean = True
        Public Property AllowResizing As Boolean = True
        Public Property IsSmart As Boolean
        Public Property SortOrder As ColumnSortOrder
        Public Property EditSettings As BaseEditSettings
        Public Property CellStyle As Style
        Public Property CellTemplate As DataTemplate

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Rejilla?.ConstruyeColumnas()
            End Set
        End Property

        Public Property VisibleIndex As Integer
            Get
                Return _indice
            End Get
            Set(value As Integer)
                _indice = value
                Rejilla?.ConstruyeColumnas()
            End Set
        End Property

        Friend Function CreaColumna(editable As Boolean, ancho As DataGridLength) As DataGridColumn
            Dim b As New Binding(If(FieldName, "")) With {.NotifyOnSourceUpdated = True}
            Dim s = TryCast(EditSettings, LookUpEditSettingsBase)
            Dim c As DataGridColumn
            If CellTemplate IsNot Nothing Then
                c = New DataGridTemplateColumn With {.CellTemplate = CellTemplate}
            ElseIf TypeOf EditSettings Is CheckEditSettings Then
                c = New DataGridCheckBoxColumn With {.Binding = b}
            ElseIf s IsNot Nothing Then
                Dim cb As New DataGridComboBoxColumn With {.SelectedValueBinding = b, .DisplayMemberPath = s.DisplayMember, .SelectedValuePath = s.ValueMember}
                BindingOperations.SetBinding(cb, DataGridComboBoxColumn.ItemsSourceProperty, Enlace("ItemsSource", s))
                c = cb
            Else
                If EditSettings?.DisplayFormat <> "" Then b.StringFormat = EditSettings.DisplayFormat
                c = New ColumnaTexto With {.Binding = b, .ElementStyle = CellStyle}
            End If
            c.Header = If(Header, FieldName)
            c.Width = If(Double.IsNaN(Width), ancho, New DataGridLength(Width))
            If MinWidth > 0 Then c.MinWidth = MinWidth
            c.IsReadOnly = Not editable OrElse [ReadOnly] OrElse Not AllowEditing
            c.CanUserResize = AllowResizing
            c.Visibility = If(Visible, Visibility.Visible, Visibility.Collapsed)
            c.SortMemberPath = FieldName
            If SortOrder <> ColumnSortOrder.None Then c.SortDirection = Direccion(SortOrder)
            ColumnaTabla = c
            Return c
        End Function

        Friend Shared Function Direccion(o As ColumnSortOrder) As ListSortDirection
            Return If(o = ColumnSortOrder.Ascending, ListSortDirection.Ascending, ListSortDirection.Descending)
        End Function
    End Class

    Public MustInherit Class DataViewBase
        Inherits FrameworkElement
        Friend Rejilla As GridControl

        Public ReadOnly Property DataControl As DataControlBase
            Get
                Return Rejilla
            End Get
        End Property

        ''' <summary>
        ''' Read-only in this stub, unlike DevExpress, where FocusedRowHandle can also be set to
        ''' move the focus to another row.
        ''' </summary>
        Public ReadOnly Property FocusedRowHandle As Integer
            Get
                Return If(Rejilla Is Nothing, -1, Rejilla.FilaActual)
            End Get
        End Property

        Public Function CommitEditing() As Boolean
            Return Rejilla Is Nothing OrElse Rejilla.Tabla.CommitEdit(DataGridEditingUnit.Row, True)
        End Function

        ''' <summary>
        ''' Both arguments are ignored here and the row is committed as by the overload without
        ''' arguments, whereas DevExpress uses them to force the commit and to close the editor.
        ''' </summary>
        Public Function CommitEditing(forceCommit As Boolean, closeEditor As Boolean) As Boolean
            Return CommitEditing()
        End Function
    End Class

    Public MustInherit Class LightweightGridViewBase
        Inherits DataViewBase
        Public Const NewItemRowHandle As Integer = -2147483647
    End Class

    Public Class TableView
        Inherits LightweightGridViewBase
        Private _editable As Boolean = True
        Private _posicion As NewItemRowPosition

        ' Kept only: the stand-in has no group panel, summaries, grouping, best fit or drag and drop.
        Public Property ShowGroupPanel As Boolean = True
        Public Property ShowTotalSummary As Boolean
        Public Property AllowGrouping As Boolean = True
        Public Property AllowBestFit As Boolean
        Public Property AllowDragDrop As Boolean

        Public Property AutoWidth As Boolean
        Public Property RowStyle As Style
        Public ReadOnly Property FormatConditions As New List(Of FormatCondition)
        Public Event InitNewRow(sender As Object, e As InitNewRowEventArgs)
        Public Event ValidateRow(sender As Object, e As GridRowValidationEventArgs)
        Public Event CellValueChanged(sender As Object, e As CellValueChangedEventArgs)
        Public Event ShowingEditor(sender As Object, e As ShowingEditorEventArgs)

        Public Property AllowEditing As Boolean
            Get
                Return _editable
            End Get
            Set(value As Boolean)
                _editable = value
                Rejilla?.AplicaVista()
            End Set
        End Property

        ' Top or Bottom: the grid offers its new-item row (always at the bottom here).
        Public Property NewItemRowPosition As NewItemRowPosition
            Get
                Return _posicion
            End Get
            Set(value As NewItemRowPosition)
                _posicion = value
                Rejilla?.AplicaVista()
            End Set
        End Property

        Friend Function EstiloFilas() As Style
            Dim disparadores = FormatConditions.Select(Function(f) f.Disparador).Where(Function(d) d IsNot Nothing).ToList
            If disparadores.Count = 0 Then Return RowStyle
            Dim s As New Style(GetType(RowControl), RowStyle)
            disparadores.ForEach(Sub(d) s.Triggers.Add(d))
            Return s
        End Function

        Friend Sub OnInitNewRow(e As InitNewRowEventArgs)
            RaiseEvent InitNewRow(Me, e)
        End Sub
        Friend Sub OnValidateRow(e As GridRowValidationEventArgs)
            RaiseEvent ValidateRow(Me, e)
        End Sub
        Friend Sub OnCellValueChanged(e As CellValueChangedEventArgs)
            RaiseEvent CellValueChanged(Me, e)
        End Sub
        Friend Sub OnShowingEditor(e As ShowingEditorEventArgs)
            RaiseEvent ShowingEditor(Me, e)
        End Sub
    End Class

    Public MustInherit Class DataControlBase
        Inherits Control
    End Class

    <ContentProperty("Columns")>
    Public Class GridControl
        Inherits DataControlBase
        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = Reg("ItemsSource", GetType(Object), GetType(GridControl), cambio:=Sub(d, e) CType(d, GridControl).CambioOrigen())
        Public Shared ReadOnly CurrentItemProperty As DependencyProperty = Reg("CurrentItem", GetType(Object), GetType(GridControl), cambio:=Sub(d, e) CType(d, GridControl).CambioActual(), dosVias:=True)
        Public Shared ReadOnly ViewProperty As DependencyProperty = Reg("View", GetType(DataViewBase), GetType(GridControl), cambio:=Sub(d, e) CType(d, GridControl).CambioVista(e))
        ' The WPF grid that shows the rows.
        Protected Friend ReadOnly Tabla As DataGrid
        Private sincronizando As Boolean
        Private _seleccion As MultiSelectMode

        Public ReadOnly Property Columns As New ObservableCollection(Of GridColumn)
        Public Property AutoGenerateColumns As AutoGenerateColumnsMode
        Public Property AutoPopulateColumns As Boolean
        ''' <summary>
        ''' Stored only and never read in this stub, while DevExpress takes it as the name of the
        ''' field that identifies each row.
        ''' </summary>
        Public Property KeyFieldName As String
        ''' <summary>
        ''' Stored only, like GridColumn.IsSmart: this stub never reads either one, while DevExpress
        ''' uses smart generation to choose editors for the columns it creates.
        ''' </summary>
        Public Property EnableSmartColumnsGeneration As Boolean
        Public Event CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs)

        Public Sub New()
            Tabla = New TablaDatos With {.AutoGenerateColumns = False, .CanUserAddRows = False, .CanUserDeleteRows = False, .IsSynchronizedWithCurrentItem = True,
                .HeadersVisibility = DataGridHeadersVisibility.Column, .SelectionMode = DataGridSelectionMode.Single}
            AddVisualChild(Tabla)
            AddHandler Columns.CollectionChanged, AddressOf CambioColumnas
            AddHandler Tabla.SelectionChanged, AddressOf CambioSeleccion
            AddHandler Tabla.BeginningEdit, AddressOf AlEditar
            AddHandler Tabla.InitializingNewItem, Sub(s, e) Vista?.OnInitNewRow(New InitNewRowEventArgs(LightweightGridViewBase.NewItemRowHandle))
            AddHandler Tabla.RowEditEnding, AddressOf AlTerminarFila
            AddHandler Tabla.SourceUpdated, AddressOf AlCambiarCelda
            AddHandler Tabla.GotKeyboardFocus, AddressOf AlEnfocar
            View = New TableView
        End Sub

        Public Property ItemsSource As Object
            Get
                Return GetValue(ItemsSourceProperty)
            End Get
            Set(value As Object)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Property CurrentItem As Object
            Get
                Return GetValue(CurrentItemProperty)
            End Get
            Set(value As Object)
                SetValue(CurrentItemProperty, value)
            End Set
        End Property

        Public Property View As DataViewBase
            Get
                Return GetValue(ViewProperty)
            End Get
            Set(value As DataViewBase)
                SetValue(ViewProperty, value)
            End Set
        End Property

        ' Row: several rows can be selected.
        Public Property SelectionMode As MultiSelectMode
            Get
                Return _seleccion
            End Get
            Set(value As MultiSelectMode)
                _seleccion = value
                Tabla.SelectionMode = If(value = MultiSelectMode.Row, DataGridSelectionMode.Extended, DataGridSelectionMode.Single)
            End Set
        End Property

        Public ReadOnly Property SelectedItems As IList
            Get
                Return Tabla.SelectedItems
            End Get
        End Property

        Private ReadOnly Property Vista As TableView
            Get
                Return TryCast(View, TableView)
            End Get
        End Property

        Private ReadOnly Property Edicion As IEditableCollectionView
            Get
                Return Tabla.Items
            End Get
        End Property

        ' Row handles are positions in the shown rows; the row being added has NewItemRowHandle.
        Friend ReadOnly Property FilaActual As Integer
            Get
                If Edicion.IsAddingNew AndAlso Tabla.SelectedItem Is Edicion.CurrentAddItem Then Return LightweightGridViewBase.NewItemRowHandle
                Return Tabla.Items.IndexOf(CurrentItem)
            End Get
        End Property

        Public Function GetRow(rowHandle As Integer) As Object
            If rowHandle = LightweightGridViewBase.NewItemRowHandle Then Return If(Edicion.IsAddingNew, Edicion.CurrentAddItem, Nothing)
            If rowHandle < 0 OrElse rowHandle >= Tabla.Items.Count Then Return Nothing
            Dim f = Tabla.Items(rowHandle)
            Return If(f Is CollectionView.NewItemPlaceholder, Nothing, f)
        End Function

        Public Function GetFocusedRow() As Object
            Return CurrentItem
        End Function

        Public Sub SetCellValue(rowHandle As Integer, fieldName As String, value As Object)
            EscribeValor(GetRow(rowHandle), fieldName, value)
            If Not Edicion.IsAddingNew AndAlso Not Edicion.IsEditingItem Then Tabla.Items.Refresh()
        End Sub

        Public Sub RefreshData()
            Tabla.CommitEdit(DataGridEditingUnit.Row, True)
            If Not Edicion.IsAddingNew AndAlso Not Edicion.IsEditingItem Then Tabla.Items.Refresh()
        End Sub

        Private Sub CambioOrigen()
            If AutoGenerateColumns = AutoGenerateColumnsMode.AddNew OrElse AutoPopulateColumns Then GeneraColumnas()
            If Not Tabla.CommitEdit(DataGridEditingUnit.Row, True) Then Tabla.CancelEdit(DataGridEditingUnit.Row)
            Tabla.ItemsSource = TryCast(ItemsSource, IEnumerable)
            Tabla.Items.SortDescriptions.Clear()
            For Each c In Columns.Where(Function(x) x.SortOrder <> ColumnSortOrder.None)
                Tabla.Items.SortDescriptions.Add(New SortDescription(c.FieldName, GridColumn.Direccion(c.SortOrder)))
            Next
        End Sub

        ' One column for each simple-typed property of the rows that has none yet.
        Private Sub GeneraColumnas()
            If ItemsSource Is Nothing Then Return
            Dim i = ItemsSource.GetType.GetInterfaces.FirstOrDefault(Function(x) x.IsGenericType AndAlso x.GetGenericTypeDefinition Is GetType(IEnumerable(Of )))
            Dim tipo = i?.GetGenericArguments(0)
            If tipo Is Nothing OrElse tipo Is GetType(Object) Then tipo = TryCast(ItemsSource, IEnumerable)?.Cast(Of Object).FirstOrDefault?.GetType
            If tipo Is Nothing Then Return
            For Each p In tipo.GetProperties
                Dim t = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                If p.GetIndexParameters.Length > 0 OrElse Not (t.IsValueType OrElse t Is GetType(String)) OrElse Columns.Any(Function(c) c.FieldName = p.Name) Then Continue For
                Columns.Add(New GridColumn With {.FieldName = p.Name, .EditSettings = If(t Is GetType(Boolean), New CheckEditSettings, Nothing)})
            Next
        End Sub

        Private Sub CambioColumnas(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.NewItems IsNot Nothing Then
                For Each c As GridColumn In e.NewItems
                    c.Rejilla = Me
                Next
            End If
            ConstruyeColumnas()
        End Sub

        Friend Sub ConstruyeColumnas()
            Dim v = Vista
            Dim ancho = If(v IsNot Nothing AndAlso v.AutoWidth, New DataGridLength(1, DataGridLengthUnitType.Star), DataGridLength.Auto)
            Tabla.Columns.Clear()
            For Each c In Columns
                Tabla.Columns.Add(c.CreaColumna(v Is Nothing OrElse v.AllowEditing, ancho))
            Next
            For Each c In Columns.Where(Function(x) x.VisibleIndex >= 0)
                c.ColumnaTabla.DisplayIndex = Math.Min(c.VisibleIndex, Columns.Count - 1)
            Next
        End Sub

        Private Sub CambioVista(e As DependencyPropertyChangedEventArgs)
            If e.OldValue IsNot Nothing Then CType(e.OldValue, DataViewBase).Rejilla = Nothing
            If e.NewValue IsNot Nothing Then CType(e.NewValue, DataViewBase).Rejilla = Me
            AplicaVista()
        End Sub

        Friend Sub AplicaVista()
            Dim v = Vista
            Tabla.IsReadOnly = v IsNot Nothing AndAlso Not v.AllowEditing
            Tabla.CanUserAddRows = v IsNot Nothing AndAlso v.AllowEditing AndAlso v.NewItemRowPosition <> NewItemRowPosition.None
            Tabla.RowStyle = v?.EstiloFilas
            ConstruyeColumnas()
        End Sub

        Private Sub CambioActual()
            If Not sincronizando Then
                sincronizando = True
                Tabla.SelectedItem = CurrentItem
                sincronizando = False
            End If
            RaiseEvent CurrentItemChanged(Me, New CurrentItemChangedEventArgs)
        End Sub

        Private Sub CambioSeleccion(sender As Object, e As SelectionChangedEventArgs)
            If sincronizando Then Return
            sincronizando = True
            Dim s = Tabla.SelectedItem
            SetCurrentValue(CurrentItemProperty, If(s Is CollectionView.NewItemPlaceholder, Nothing, s))
            sincronizando = False
        End Sub

        Private Function Columna(c As DataGridColumn) As GridColumn
            Return Columns.FirstOrDefault(Function(x) x.ColumnaTabla Is c)
        End Function

        Private Sub AlEditar(sender As Object, e As DataGridBeginningEditEventArgs)
            Dim a As New ShowingEditorEventArgs(Columna(e.Column), e.Row.Item)
            Vista?.OnShowingEditor(a)
            ' As in the real grid, a member that cannot be written (the last of the column's path) takes no edit.
            Dim ruta = If(a.Column?.FieldName, ""), punto = ruta.LastIndexOf("."c)
            Dim p = LeeValor(e.Row.Item, ruta.Substring(0, Math.Max(punto, 0)))?.GetType.GetProperty(ruta.Substring(punto + 1))
            e.Cancel = a.Cancel OrElse (p IsNot Nothing AndAlso p.GetSetMethod Is Nothing)
        End Sub

        Private Sub AlTerminarFila(sender As Object, e As DataGridRowEditEndingEventArgs)
            If e.EditAction <> DataGridEditAction.Commit Then Return
            Dim a As New GridRowValidationEventArgs(e.Row.Item)
            Vista?.OnValidateRow(a)
            e.Cancel = Not a.IsValid
            e.Row.ToolTip = If(a.IsValid, Nothing, a.Mensaje)
        End Sub

        Private Sub AlCambiarCelda(sender As Object, e As DataTransferEventArgs)
            Dim celda = Ancestro(Of DataGridCell)(e.TargetObject)
            Dim c = If(celda Is Nothing, Nothing, Columna(celda.Column))
            If c IsNot Nothing Then Vista?.OnCellValueChanged(New CellValueChangedEventArgs(c, celda.DataContext, LeeValor(celda.DataContext, c.FieldName)))
        End Sub

        ' A control inside a row (e.g. a button of a cell template) that takes the focus makes that row current.
        Private Sub AlEnfocar(sender As Object, e As KeyboardFocusChangedEventArgs)
            If TypeOf e.NewFocus Is DataGridCell Then Return
            Dim fila = Ancestro(Of DataGridRow)(TryCast(e.NewFocus, DependencyObject))
            If fila IsNot Nothing AndAlso Not fila.IsSelected AndAlso fila.Item IsNot CollectionView.NewItemPlaceholder Then Tabla.SelectedItem = fila.Item
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return Tabla
        End Function

        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            Tabla.Measure(constraint)
            Return Tabla.DesiredSize
        End Function

        Protected Overrides Function ArrangeOverride(arrangeBounds As Size) As Size
            Tabla.Arrange(New Rect(arrangeBounds))
            Return arrangeBounds
        End Function
    End Class
End Namespace

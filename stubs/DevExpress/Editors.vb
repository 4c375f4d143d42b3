' Stand-in for DevExpress WPF (Xpf.Editors): each editor wraps a plain WPF control and keeps EditValue; not DevExpress code.
Imports System.Globalization

Namespace DevExpress.Xpf.Editors.Validation
    Public Enum InvalidValueBehavior
        AllowLeaveEditor
    End Enum
End Namespace

Namespace DevExpress.Xpf.Editors.Settings
    Public Class BaseEditSettings
        Inherits DependencyObject
        Public Property DisplayFormat As String
    End Class

    Public Class LookUpEditSettingsBase
        Inherits BaseEditSettings
        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = Reg("ItemsSource", GetType(Object), GetType(LookUpEditSettingsBase))
        ' Kept only: WPF combos already complete and search as the user types.
        Public Property AutoComplete As Boolean
        Public Property IncrementalFiltering As Boolean
        Public Property DisplayMember As String
        Public Property ValueMember As String

        Public Property ItemsSource As Object
            Get
                Return GetValue(ItemsSourceProperty)
            End Get
            Set(value As Object)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property
    End Class

    ' The program casts one settings object to both LookUpEditSettingsBase and LookUpEditSettings, so all lookups share one line.
    Public Class LookUpEditSettings
        Inherits LookUpEditSettingsBase
    End Class

    Public Class ComboBoxEditSettings
        Inherits LookUpEditSettings
        Public Property StyleSettings As SearchComboBoxStyleSettings
    End Class

    Public Class DateEditSettings
        Inherits BaseEditSettings
    End Class

    Public Class CheckEditSettings
        Inherits BaseEditSettings
    End Class
End Namespace

Namespace DevExpress.Xpf.Editors
    Public Enum MaskType
        None
        Numeric
    End Enum

    ''' <summary>
    ''' This stub carries no OldValue or NewValue, unlike DevExpress's EditValueChangedEventArgs, so
    ''' handlers must read EditValue from the sender.
    ''' </summary>
    Public Class EditValueChangedEventArgs
        Inherits RoutedEventArgs
    End Class

    ''' <summary>
    ''' Only Value and IsValid exist in this stub: a handler cannot set ErrorContent or ErrorType as
    ''' it can in DevExpress, so an error is shown only as the red border.
    ''' </summary>
    Public Class ValidationEventArgs
        Inherits RoutedEventArgs
        Public Sub New(value As Object)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As Object
        Public Property IsValid As Boolean = True
    End Class

    ' Search style: the combo's text can be typed to find an item.
    Public Class SearchComboBoxStyleSettings
        Inherits DependencyObject
    End Class

    ' An editor shows one WPF control. A change the user makes raises Validate and, if valid, becomes EditValue;
    ' a change of EditValue is shown in the control and raises EditValueChanged.
    Public MustInherit Class BaseEdit
        Inherits Control
        Public Shared ReadOnly EditValueProperty As DependencyProperty = Reg("EditValue", GetType(Object), GetType(BaseEdit), cambio:=Sub(d, e) CType(d, BaseEdit).AlCambiar(e.NewValue), dosVias:=True)
        Protected ReadOnly Editor As Control
        Private actualizando As Boolean
        Private _soloLectura As Boolean
        Public Event EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        Public Event Validate(sender As Object, e As ValidationEventArgs)

        Protected Sub New(editor As Control)
            Me.Editor = editor
            AddVisualChild(editor)
            Focusable = False
            editor.SetBinding(HorizontalContentAlignmentProperty, Enlace("HorizontalContentAlignment", Me))
            editor.SetBinding(VerticalContentAlignmentProperty, Enlace("VerticalContentAlignment", Me))
        End Sub

        Public Property EditValue As Object
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property

        Public Property IsReadOnly As Boolean
            Get
                Return _soloLectura
            End Get
            Set(value As Boolean)
                _soloLectura = value
                ' Only the text box has a true read-only mode in this stub. Every other editor is
                ' disabled, so it greys out and cannot take focus, whereas a read-only DevExpress
                ' editor stays enabled and focusable.
                If TypeOf Editor Is TextBox Then CType(Editor, TextBox).IsReadOnly = value Else Editor.IsEnabled = Not value
            End Set
        End Property

        ' Shows a value in the control without taking it as the user's change.
        Protected Sub SinPublicar(accion As Action)
            actualizando = True
            Try
                accion()
            Finally
                actualizando = False
            End Try
        End Sub

        Protected Sub Publica(valor As Object)
            If actualizando Then Return
            Dim e As New ValidationEventArgs(valor)
            RaiseEvent Validate(Me, e)
            ' An invalid value only turns the border red and is not stored; focus is never held.
            ' This stub therefore always acts as AllowLeaveEditor, whereas DevExpress by default
            ' keeps focus in the editor until the value is valid.
            If e.IsValid Then Editor.ClearValue(BorderBrushProperty) Else Editor.BorderBrush = Brushes.Red
            If e.IsValid Then SinPublicar(Sub() SetCurrentValue(EditValueProperty, valor))
        End Sub

        Private Sub AlCambiar(valor As Object)
            If Not actualizando Then SinPublicar(Sub() MuestraValor(valor))
            ValorCambiado(valor)
            If IsInitialized Then RaiseEvent EditValueChanged(Me, New EditValueChangedEventArgs)
        End Sub

        Protected MustOverride Sub MuestraValor(valor As Object)

        Protected Overridable Sub ValorCambiado(valor As Object)
        End Sub

        Protected Overrides Sub OnInitialized(e As EventArgs)
            MyBase.OnInitialized(e)
            SinPublicar(Sub() MuestraValor(EditValue))
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return Editor
        End Function

        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            Editor.Measure(constraint)
            Return Editor.DesiredSize
        End Function

        Protected Overrides Function ArrangeOverride(arrangeBounds As Size) As Size
            Editor.Arrange(New Rect(arrangeBounds))
            Return arrangeBounds
        End Function
    End Class

    ' Text; with MaskType Numeric the value is a Decimal.
    Public Class TextEdit
        Inherits BaseEdit
        Private ReadOnly caja As TextBox

        Public Sub New()
            MyBase.New(New TextBox)
            caja = Editor
            AddHandler caja.TextChanged, Sub() Texto()
            AddHandler caja.LostKeyboardFocus, Sub() SinPublicar(Sub() MuestraValor(EditValue))
        End Sub

        Public Property MaskType As MaskType
        Public Property Mask As String
        Public Property MaskUseAsDisplayFormat As Boolean
        Public Property DisplayFormatString As String
        ' Kept only: there is no watermark and the border always shows.
        Public Property NullText As String
        Public Property ShowBorder As Boolean = True

        Public Property MaxLength As Integer
            Get
                Return caja.MaxLength
            End Get
            Set(value As Integer)
                caja.MaxLength = value
            End Set
        End Property

        Public Property CharacterCasing As CharacterCasing
            Get
                Return caja.CharacterCasing
            End Get
            Set(value As CharacterCasing)
                caja.CharacterCasing = value
            End Set
        End Property

        Private Sub Texto()
            If MaskType <> MaskType.Numeric Then
                Publica(caja.Text)
            ElseIf caja.Text.Trim = "" Then
                Publica(Nothing)
            Else
                Dim d As Decimal
                ' Text that does not parse as a number is not published in this stub. EditValue
                ' keeps its last value, and the box shows that value again when it loses focus.
                ' DevExpress's numeric mask instead stops such characters from being typed.
                If Decimal.TryParse(caja.Text, NumberStyles.Number, CultureInfo.CurrentCulture, d) Then Publica(d)
            End If
        End Sub

        Protected Overrides Sub MuestraValor(valor As Object)
            Dim f = If(DisplayFormatString <> "", DisplayFormatString, If(MaskType = MaskType.Numeric OrElse MaskUseAsDisplayFormat, Mask, ""))
            If valor Is Nothing Then
                caja.Text = ""
            ElseIf f.Contains("{0") Then
                caja.Text = String.Format(f, valor)
            ElseIf f <> "" AndAlso TypeOf valor Is IFormattable Then
                caja.Text = CType(valor, IFormattable).ToString(f, CultureInfo.CurrentCulture)
            Else
                caja.Text = valor.ToString
            End If
        End Sub
    End Class

    Public Class PasswordBoxEdit
        Inherits BaseEdit

        Public Sub New()
            MyBase.New(New PasswordBox)
            AddHandler CType(Editor, PasswordBox).PasswordChanged, Sub() Publica(CType(Editor, PasswordBox).Password)
        End Sub

        Protected Overrides Sub MuestraValor(valor As Object)
            CType(Editor, PasswordBox).Password = If(valor, "").ToString
        End Sub
    End Class

    ' The value is the chosen item's ValueMember (or the item itself).
    Public Class ComboBoxEdit
        Inherits BaseEdit
        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = Reg("ItemsSource", GetType(Object), GetType(ComboBoxEdit), cambio:=Sub(d, e) CType(d, ComboBoxEdit).CambioLista())
        Private ReadOnly lista As ComboBox
        Private _estilo As SearchComboBoxStyleSettings

        Public Sub New()
            MyBase.New(New ComboBox With {.IsEditable = True})
            lista = Editor
            AddHandler lista.SelectionChanged, Sub() Publica(lista.SelectedValue)
        End Sub

        Public Property ItemsSource As Object
            Get
                Return GetValue(ItemsSourceProperty)
            End Get
            Set(value As Object)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Property DisplayMember As String
            Get
                Return lista.DisplayMemberPath
            End Get
            Set(value As String)
                lista.DisplayMemberPath = value
            End Set
        End Property

        Public Property ValueMember As String
            Get
                Return lista.SelectedValuePath
            End Get
            Set(value As String)
                lista.SelectedValuePath = value
            End Set
        End Property

        Public Property IsTextEditable As Boolean
            Get
                Return lista.IsEditable
            End Get
            Set(value As Boolean)
                lista.IsEditable = value
            End Set
        End Property

        Public Property StyleSettings As SearchComboBoxStyleSettings
            Get
                Return _estilo
            End Get
            Set(value As SearchComboBoxStyleSettings)
                _estilo = value
                If value IsNot Nothing Then lista.IsEditable = True
            End Set
        End Property

        Private Sub CambioLista()
            SinPublicar(Sub()
                            lista.ItemsSource = TryCast(ItemsSource, IEnumerable)
                            lista.SelectedValue = EditValue
                        End Sub)
        End Sub

        Protected Overrides Sub MuestraValor(valor As Object)
            lista.SelectedValue = valor
        End Sub
    End Class

    ' The value is a Date or Nothing.
    Public Class DateEdit
        Inherits BaseEdit
        Private ReadOnly fecha As DatePicker
        Private _mascara As String

        Public Sub New()
            MyBase.New(New DatePicker)
            fecha = Editor
            AddHandler fecha.SelectedDateChanged, Sub() Publica(fecha.SelectedDate)
        End Sub

        ' "D" shows the long date, any other mask the short one.
        Public Property Mask As String
            Get
                Return _mascara
            End Get
            Set(value As String)
                _mascara = value
                fecha.SelectedDateFormat = If(value = "D", DatePickerFormat.Long, DatePickerFormat.Short)
            End Set
        End Property

        ' Kept only: the date box has no length limit nor watermark.
        Public Property MaxLength As Integer
        Public Property NullText As String

        Protected Overrides Sub MuestraValor(valor As Object)
            fecha.SelectedDate = If(TypeOf valor Is Date, CType(valor, Date?), Nothing)
        End Sub
    End Class

    Public Class CheckEdit
        Inherits BaseEdit
        Public Shared ReadOnly IsCheckedProperty As DependencyProperty = Reg("IsChecked", GetType(Boolean?), GetType(CheckEdit), False, Sub(d, e) d.SetCurrentValue(EditValueProperty, e.NewValue), True)
        Private ReadOnly casilla As CheckBox

        Public Sub New()
            MyBase.New(New CheckBox With {.VerticalAlignment = VerticalAlignment.Center})
            casilla = Editor
            EditValue = False
            AddHandler casilla.Click, Sub() Publica(casilla.IsChecked)
        End Sub

        Public Property IsChecked As Boolean?
            Get
                Return GetValue(IsCheckedProperty)
            End Get
            Set(value As Boolean?)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        Public Property Content As Object
            Get
                Return casilla.Content
            End Get
            Set(value As Object)
                casilla.Content = value
            End Set
        End Property

        Protected Overrides Sub MuestraValor(valor As Object)
            casilla.IsChecked = CType(valor, Boolean?)
        End Sub

        Protected Overrides Sub ValorCambiado(valor As Object)
            SetCurrentValue(IsCheckedProperty, CType(valor, Boolean?))
        End Sub
    End Class
End Namespace

' Stand-in for DevExpress WPF (Xpf.Bars): a bar is a WPF Menu and its items are menu items; not DevExpress code.
Imports DevExpress.Xpf.Editors.Settings

Namespace DevExpress.Xpf.Bars
    ''' <summary>
    ''' This stub's event data carries nothing, unlike DevExpress, whose ItemClickEventArgs exposes
    ''' the clicked Item and Link.
    ''' </summary>
    Public Class ItemClickEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)

    Public Class Bar
        Inherits Menu
        Public ReadOnly Property ItemLinks As ItemCollection
            Get
                Return Items
            End Get
        End Property
    End Class

    Public Class BarItem
        Inherits MenuItem
        Public Event ItemClick As ItemClickEventHandler

        Public Property Content As Object
            Get
                Return Header
            End Get
            Set(value As Object)
                Header = value
            End Set
        End Property

        Public Shadows Property IsVisible As Boolean
            Get
                Return Visibility = Visibility.Visible
            End Get
            Set(value As Boolean)
                Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
            End Set
        End Property

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            RaiseEvent ItemClick(Me, New ItemClickEventArgs)
        End Sub
    End Class

    Public Class BarButtonItem
        Inherits BarItem
    End Class

    Public Class BarSubItem
        Inherits BarItem
        Public ReadOnly Property ItemLinks As ItemCollection
            Get
                Return Items
            End Get
        End Property
    End Class

    ' Shows its value in a combo built from lookup settings (ItemsSource, DisplayMember, ValueMember).
    Public Class BarEditItem
        Inherits BarItem
        Public Shared ReadOnly EditValueProperty As DependencyProperty = Reg("EditValue", GetType(Object), GetType(BarEditItem), dosVias:=True)
        Private _ajustes As BaseEditSettings

        Public Property EditValue As Object
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property

        Public Property EditSettings As BaseEditSettings
            Get
                Return _ajustes
            End Get
            Set(value As BaseEditSettings)
                _ajustes = value
                Dim s = TryCast(value, LookUpEditSettingsBase)
                ' Settings other than lookups build no editor in this stub, so a date or check
                ' setting leaves the header as it was, whereas DevExpress shows a matching editor
                ' for each settings type.
                If s Is Nothing Then Return
                Dim cb As New ComboBox With {.MinWidth = 150, .DisplayMemberPath = s.DisplayMember, .SelectedValuePath = s.ValueMember}
                cb.SetBinding(ItemsControl.ItemsSourceProperty, Enlace("ItemsSource", s))
                cb.SetBinding(Selector.SelectedValueProperty, New Binding("EditValue") With {.Source = Me, .Mode = BindingMode.TwoWay})
                Header = cb
            End Set
        End Property
    End Class
End Namespace

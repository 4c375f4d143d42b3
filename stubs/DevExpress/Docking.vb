' Stand-in for DevExpress WPF (Xpf.Docking): documents shown as closable tabs of a WPF TabControl; not DevExpress code.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Namespace DevExpress.Xpf.Docking
    Public Enum ClosingBehavior
        [Default]
        ImmediatelyRemove
    End Enum

    Public Class BaseLayoutItem
        Inherits ContentControl
        Public Shared ReadOnly CaptionProperty As DependencyProperty = Reg("Caption", GetType(Object), GetType(BaseLayoutItem))
        Private _ancho As GridLength

        Public Property Caption As Object
            Get
                Return GetValue(CaptionProperty)
            End Get
            Set(value As Object)
                SetValue(CaptionProperty, value)
            End Set
        End Property

        ' There is no closed-panels list here: a closed panel always leaves its group.
        Public Property ClosingBehavior As ClosingBehavior

        Public Property ItemWidth As GridLength
            Get
                Return _ancho
            End Get
            Set(value As GridLength)
                _ancho = value
                ' This stub applies only a pixel width: a star or Auto ItemWidth leaves Width
                ' unset, while DevExpress sizes star items in proportion within their group.
                If value.IsAbsolute Then Width = value.Value
            End Set
        End Property
    End Class

    Public Class LayoutPanel
        Inherits BaseLayoutItem
    End Class

    Public Class DocumentPanel
        Inherits LayoutPanel
    End Class

    ' Children side by side (Horizontal) or stacked; the last one fills the rest.
    Public Class LayoutGroup
        Inherits DockPanel
        Public Property Orientation As Orientation = Orientation.Horizontal

        Protected Overrides Sub OnVisualChildrenChanged(visualAdded As DependencyObject, visualRemoved As DependencyObject)
            MyBase.OnVisualChildrenChanged(visualAdded, visualRemoved)
            If TypeOf visualAdded Is UIElement Then SetDock(visualAdded, If(Orientation = Orientation.Horizontal, Dock.Left, Dock.Top))
        End Sub
    End Class

    ' Each panel of Items is one tab, headed by its Caption and a close button.
    Public Class DocumentGroup
        Inherits ContentControl
        Private ReadOnly pestañas As New TabControl
        Public ReadOnly Property Items As New ObservableCollection(Of BaseLayoutItem)

        Public Sub New()
            Content = pestañas
            AddHandler Items.CollectionChanged, AddressOf CambioItems
        End Sub

        Private Sub CambioItems(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.Action = NotifyCollectionChangedAction.Reset Then
                For Each t As TabItem In pestañas.Items
                    t.Content = Nothing
                Next
                pestañas.Items.Clear()
            End If
            If e.OldItems IsNot Nothing Then
                For Each p As BaseLayoutItem In e.OldItems
                    Dim t = TryCast(p.Parent, TabItem)
                    If t Is Nothing Then Continue For
                    t.Content = Nothing
                    pestañas.Items.Remove(t)
                Next
            End If
            If e.NewItems Is Nothing Then Return
            For Each p As BaseLayoutItem In e.NewItems
                Dim texto As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}
                texto.SetBinding(TextBlock.TextProperty, Enlace("Caption", p))
                Dim cerrar As New Button With {.Content = "×", .Margin = New Thickness(6, 0, 0, 0), .Padding = New Thickness(3, 0, 3, 0), .Background = Brushes.Transparent, .BorderThickness = New Thickness(0)}
                Dim panel = p
                ' Here the close button only removes the panel from Items. No closing event is
                ' raised and nothing can cancel it, unlike DevExpress, whose DockLayoutManager
                ' raises DockItemClosing first.
                AddHandler cerrar.Click, Sub() Items.Remove(panel)
                Dim cabecera As New StackPanel With {.Orientation = Orientation.Horizontal}
                cabecera.Children.Add(texto)
                cabecera.Children.Add(cerrar)
                pestañas.Items.Add(New TabItem With {.Header = cabecera, .Content = p})
            Next
        End Sub
    End Class

    Public Class DockController
        Public Sub Activate(item As BaseLayoutItem)
            Dim t = TryCast(item?.Parent, TabItem)
            If t IsNot Nothing Then t.IsSelected = True
        End Sub
    End Class

    Public Class DockLayoutManager
        Inherits Decorator
        Public ReadOnly Property DockController As New DockController
    End Class
End Namespace

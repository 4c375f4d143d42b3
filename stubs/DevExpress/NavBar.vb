' Stand-in for DevExpress WPF (Xpf.NavBar): groups are WPF expanders in a scrolling list; not DevExpress code.
Namespace DevExpress.Xpf.NavBar
    Public Class NavBarControl
        Inherits ItemsControl

        Public Sub New()
            Dim sv As New FrameworkElementFactory(GetType(ScrollViewer))
            sv.SetValue(ScrollViewer.VerticalScrollBarVisibilityProperty, ScrollBarVisibility.Auto)
            sv.AppendChild(New FrameworkElementFactory(GetType(ItemsPresenter)))
            Template = New ControlTemplate(GetType(NavBarControl)) With {.VisualTree = sv}
        End Sub

        ''' <summary>
        ''' Groups is the ItemsControl's own Items collection in this stub, unlike DevExpress, where
        ''' it is a separate NavBarGroupCollection.
        ''' </summary>
        Public ReadOnly Property Groups As ItemCollection
            Get
                Return Items
            End Get
        End Property
    End Class

    Public Class NavBarGroup
        Inherits Expander
        Private ReadOnly lista As New ItemsControl

        Public Sub New()
            Content = lista
            IsExpanded = True
        End Sub

        Public ReadOnly Property Items As ItemCollection
            Get
                Return lista.Items
            End Get
        End Property
    End Class

    Public Class NavBarItem
        Inherits ContentControl
        Public Event Click As EventHandler

        Public Sub New()
            Cursor = Cursors.Hand
            Padding = New Thickness(18, 3, 3, 3)
        End Sub

        Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonUp(e)
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace

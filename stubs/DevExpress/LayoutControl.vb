' Stand-in for DevExpress WPF (Xpf.LayoutControl): groups are WPF items controls that dock their children; not DevExpress code.

Namespace DevExpress.Xpf.LayoutControl
    Public Enum LayoutGroupView
        Group
        GroupBox
        Tabs
    End Enum

    Public Enum LayoutItemLabelPosition
        Left
        Top
        Bottom
    End Enum

    ' Children stacked (Vertical) or side by side, the last one filling the rest. GroupBox puts Header around them
    ' (an expander when IsCollapsible); Tabs shows each child as a tab headed by the child's Header.
    Public Class LayoutGroup
        Inherits ItemsControl
        Public Shared ReadOnly HeaderProperty As DependencyProperty = Reg("Header", GetType(Object), GetType(LayoutGroup))
        Public Shared ReadOnly IsCollapsedProperty As DependencyProperty = Reg("IsCollapsed", GetType(Boolean), GetType(LayoutGroup), dosVias:=True)
        Private Shared ReadOnly estiloPestaña As New Style(GetType(TabItem))
        Private _vista As LayoutGroupView
        Private _plegable As Boolean

        Shared Sub New()
            estiloPestaña.Setters.Add(New Setter(HeaderedContentControl.HeaderProperty, New Binding("Content.Header") With {.RelativeSource = RelativeSource.Self}))
        End Sub

        Public Sub New()
            Focusable = False
            ItemsPanel = New ItemsPanelTemplate(New FrameworkElementFactory(GetType(DockPanel)))
            Plantilla()
        End Sub

        ''' <summary>
        ''' In this stub, Orientation is a plain CLR property, not a dependency property as in
        ''' DevExpress, so it cannot be bound, styled or animated. Its dock side is read only in
        ''' PrepareContainerForItemOverride, so changing it after the children have containers does
        ''' not re-dock them.
        ''' </summary>
        Public Property Orientation As Orientation = Orientation.Horizontal

        Public Property Header As Object
            Get
                Return GetValue(HeaderProperty)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property

        Public Property IsCollapsed As Boolean
            Get
                Return GetValue(IsCollapsedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCollapsedProperty, value)
            End Set
        End Property

        Public Property View As LayoutGroupView
            Get
                Return _vista
            End Get
            Set(value As LayoutGroupView)
                _vista = value
                Plantilla()
            End Set
        End Property

        Public Property IsCollapsible As Boolean
            Get
                Return _plegable
            End Get
            Set(value As Boolean)
                _plegable = value
                Plantilla()
            End Set
        End Property

        Private Sub Plantilla()
            Dim raiz As FrameworkElementFactory
            If _vista = LayoutGroupView.Tabs Then
                raiz = New FrameworkElementFactory(GetType(TabControl))
                raiz.SetValue(ItemsSourceProperty, Items)
                raiz.SetValue(ItemContainerStyleProperty, estiloPestaña)
            Else
                raiz = New FrameworkElementFactory(If(_vista = LayoutGroupView.Group, GetType(Border), If(_plegable, GetType(Expander), GetType(Windows.Controls.GroupBox))))
                If _vista = LayoutGroupView.GroupBox Then raiz.SetBinding(HeaderedContentControl.HeaderProperty, DelPadre("Header"))
                If _vista = LayoutGroupView.GroupBox AndAlso _plegable Then
                    Dim b = DelPadre("IsCollapsed")
                    b.Converter = New Inverso
                    b.Mode = BindingMode.TwoWay
                    raiz.SetBinding(Expander.IsExpandedProperty, b)
                End If
                raiz.AppendChild(New FrameworkElementFactory(GetType(ItemsPresenter)))
            End If
            Dim borde = _vista = LayoutGroupView.Group
            raiz.SetBinding(If(borde, Border.PaddingProperty, PaddingProperty), DelPadre("Padding"))
            raiz.SetBinding(If(borde, Border.BackgroundProperty, BackgroundProperty), DelPadre("Background"))
            Template = New ControlTemplate(GetType(LayoutGroup)) With {.VisualTree = raiz}
        End Sub

        Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
            MyBase.PrepareContainerForItemOverride(element, item)
            DockPanel.SetDock(element, If(Orientation = Orientation.Horizontal, Dock.Left, Dock.Top))
        End Sub
    End Class

    Public Class LayoutControl
        Inherits LayoutGroup
        ' Kept only: items are not resized by dragging here.
        Public Shared ReadOnly AllowHorizontalSizingProperty As DependencyProperty = DependencyProperty.RegisterAttached("AllowHorizontalSizing", GetType(Boolean), GetType(LayoutControl), New PropertyMetadata(False))

        Public Shared Function GetAllowHorizontalSizing(element As DependencyObject) As Boolean
            Return element.GetValue(AllowHorizontalSizingProperty)
        End Function

        Public Shared Sub SetAllowHorizontalSizing(element As DependencyObject, value As Boolean)
            element.SetValue(AllowHorizontalSizingProperty, value)
        End Sub
    End Class

    ' Label beside (or above / below) the content.
    Public Class LayoutItem
        Inherits ContentControl
        Public Shared ReadOnly LabelProperty As DependencyProperty = Reg("Label", GetType(Object), GetType(LayoutItem))
        Private _posicion As LayoutItemLabelPosition
        Private _dosPuntos As Boolean

        Public Sub New()
            Focusable = False
            Plantilla()
        End Sub

        Public Property Label As Object
            Get
                Return GetValue(LabelProperty)
            End Get
            Set(value As Object)
                SetValue(LabelProperty, value)
            End Set
        End Property

        Public Property LabelPosition As LayoutItemLabelPosition
            Get
                Return _posicion
            End Get
            Set(value As LayoutItemLabelPosition)
                _posicion = value
                Plantilla()
            End Set
        End Property

        Public Property AddColonToLabel As Boolean
            Get
                Return _dosPuntos
            End Get
            Set(value As Boolean)
                _dosPuntos = value
                Plantilla()
            End Set
        End Property

        ''' <summary>
        ''' Each item's label is sized by its own TextBlock, so labels of neighbouring items do not
        ''' line up in a common column. DevExpress LayoutControl aligns the labels of the items in a
        ''' group.
        ''' </summary>
        Private Sub Plantilla()
            Dim etiqueta As New FrameworkElementFactory(GetType(TextBlock))
            Dim b = DelPadre("Label")
            If _dosPuntos Then b.StringFormat = "{0}:"
            etiqueta.SetBinding(TextBlock.TextProperty, b)
            etiqueta.SetValue(DockPanel.DockProperty, If(_posicion = LayoutItemLabelPosition.Left, Dock.Left, If(_posicion = LayoutItemLabelPosition.Top, Dock.Top, Dock.Bottom)))
            etiqueta.SetValue(MarginProperty, If(_posicion = LayoutItemLabelPosition.Left, New Thickness(0, 0, 6, 0), New Thickness(0, 2, 0, 2)))
            etiqueta.SetValue(VerticalAlignmentProperty, VerticalAlignment.Center)
            Dim contenido As New FrameworkElementFactory(GetType(ContentPresenter))
            contenido.SetBinding(HorizontalAlignmentProperty, DelPadre("HorizontalContentAlignment"))
            Dim panel As New FrameworkElementFactory(GetType(DockPanel))
            panel.AppendChild(etiqueta)
            panel.AppendChild(contenido)
            Template = New ControlTemplate(GetType(LayoutItem)) With {.VisualTree = panel}
        End Sub
    End Class

    Public Class GroupBox
        Inherits Windows.Controls.GroupBox
    End Class

    Public Class EmptySpaceItem
        Inherits FrameworkElement
    End Class

    ' Kept only: neighbours are not resized by dragging here.
    Public Class SplitterItem
        Inherits FrameworkElement
    End Class
End Namespace

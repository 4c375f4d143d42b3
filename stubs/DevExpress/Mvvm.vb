' Stand-in for DevExpress.Mvvm (UI.Interactivity): behaviors attached to an element through Interaction.Behaviors; not DevExpress code.
Imports System.Collections.ObjectModel

Namespace DevExpress.Mvvm.UI.Interactivity
    Public MustInherit Class Behavior
        Inherits DependencyObject
        Public ReadOnly Property AssociatedObject As DependencyObject

        Friend Sub Attach(objeto As DependencyObject)
            _AssociatedObject = objeto
            OnAttached()
        End Sub

        Protected Overridable Sub OnAttached()
        End Sub
    End Class

    Public NotInheritable Class Interaction
        Public Shared ReadOnly BehaviorsProperty As DependencyProperty = DependencyProperty.RegisterAttached("Behaviors", GetType(ObservableCollection(Of Behavior)), GetType(Interaction))

        ' The list is made on first use; each behavior added to it is attached to the element.
        Public Shared Function GetBehaviors(element As DependencyObject) As ObservableCollection(Of Behavior)
            Dim lista As ObservableCollection(Of Behavior) = element.GetValue(BehaviorsProperty)
            If lista Is Nothing Then
                lista = New ObservableCollection(Of Behavior)
                AddHandler lista.CollectionChanged, Sub(s, e)
                                                        ' Removed behaviors are not detached and keep their
                                                        ' AssociatedObject in this stub, unlike DevExpress,
                                                        ' which detaches a behavior taken out of
                                                        ' Interaction.Behaviors.
                                                        If e.NewItems Is Nothing Then Return
                                                        For Each b As Behavior In e.NewItems
                                                            b.Attach(element)
                                                        Next
                                                    End Sub
                element.SetValue(BehaviorsProperty, lista)
            End If
            Return lista
        End Function
    End Class
End Namespace

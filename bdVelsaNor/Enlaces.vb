' Relationship fix-up of the POCO entities: works in memory and inside the context.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Objects
Imports System.Runtime.CompilerServices

Namespace bdVelsaNor
    Friend Module Enlaces
        ' Collections by owner, reached without the lazy-loading getters of the proxies.
        Private ReadOnly Registro As New ConditionalWeakTable(Of Object, Dictionary(Of String, Object))

        ' Collection end owned by "dueño"; "ref" is the items' reference property pointing back to it.
        Function Col(Of T As Class)(dueño As Object, ref As String) As ICollection(Of T)
            Dim c As New Coleccion(Of T)(dueño, ref)
            Registro.GetOrCreateValue(dueño)(GetType(T).Name & "." & ref) = c
            Return c
        End Function

        ' Reference end: moves "yo" from the old target's collection to the new target's.
        Sub Fija(Of T As Class, P As Class)(yo As T, ByRef campo As P, valor As P, ref As String)
            If campo Is valor Then Return
            Dim anterior = campo
            campo = valor
            If anterior IsNot Nothing Then De(Of T)(anterior, ref)?.Remove(yo)
            If valor IsNot Nothing Then De(Of T)(valor, ref)?.Add(yo)
        End Sub

        ' Context tracking each entity, so that setting a foreign key can fix the reference at once.
        Private ReadOnly Contextos As New ConditionalWeakTable(Of Object, ObjectContext)

        Sub Registra(ctx As ObjectContext)
            AddHandler ctx.ObjectStateManager.ObjectStateManagerChanged,
                Sub(s, e)
                    Contextos.Remove(e.Element)
                    If e.Action = CollectionChangeAction.Add Then Contextos.Add(e.Element, ctx)
                End Sub
        End Sub

        ' Foreign key set on a tracked entity: points "ref" at the tracked entity with that key, if any.
        Sub Sigue(Of P As Class)(yo As Object, actual As P, clave As Integer?, ref As String)
            Dim ctx As ObjectContext = Nothing, e As ObjectStateEntry = Nothing
            If clave Is Nothing OrElse Not Contextos.TryGetValue(yo, ctx) Then Return
            Dim es = ctx.CreateObjectSet(Of P)().EntitySet
            Dim k As New EntityKey(es.EntityContainer.Name & "." & es.Name, es.ElementType.KeyMembers(0).Name, clave.Value)
            If ctx.ObjectStateManager.TryGetObjectStateEntry(k, e) AndAlso e.State <> EntityState.Deleted AndAlso e.Entity IsNot actual Then
                CallByName(yo, ref, CallType.Set, New Object() {e.Entity})
            End If
        End Sub

        Private Function De(Of T)(dueño As Object, ref As String) As ICollection(Of T)
            Dim d As Dictionary(Of String, Object) = Nothing, c As Object = Nothing
            If Registro.TryGetValue(dueño, d) AndAlso d.TryGetValue(GetType(T).Name & "." & ref, c) Then Return c
            Return Nothing
        End Function
    End Module

    ' Adding an item sets its reference to the owner; removing it clears that reference.
    Friend Class Coleccion(Of T As Class)
        Inherits ObservableCollection(Of T)
        Private ReadOnly dueño As Object, ref As String

        Sub New(dueño As Object, ref As String)
            Me.dueño = dueño
            Me.ref = ref
        End Sub

        Protected Overrides Sub InsertItem(i As Integer, x As T)
            If Contains(x) Then Return
            MyBase.InsertItem(i, x)
            CallByName(x, ref, CallType.Set, New Object() {dueño})
        End Sub

        Protected Overrides Sub RemoveItem(i As Integer)
            Dim x = Me(i)
            MyBase.RemoveItem(i)
            If CallByName(x, ref, CallType.Get) Is dueño Then CallByName(x, ref, CallType.Set, New Object() {Nothing})
        End Sub

        Protected Overrides Sub ClearItems()
            Do While Count > 0
                RemoveItem(Count - 1)
            Loop
        End Sub
    End Class
End Namespace

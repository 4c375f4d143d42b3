' Holds a pending invoice's amounts, selection flags and lists of related reconciliation records
' as an Entity Framework entity, and derives a read-only description from its Estado.
Imports System.Data.Objects.DataClasses
Imports bdVelsaNor

Public Class FacturaPendiente
    Inherits EntityObject
    Public Property Seleccionada As Boolean
    Public Property Facturable As Boolean
    Public Property FechaContable As Date
    Public Property BaseImponible As Double
    Public Property IVA As Double
    Public Property TotalFactura As Double
    Public Property TotalRecaudacion As Double
    Public Property Diferencia As Double
    Public Property ConciliacionesConformes As List(Of conciliaciones)
    Public Property ConciliacionesPendientes As List(Of conciliaciones)
    Public Property RecaudacionesSinConciliar As List(Of recaudaciones)
    Public Property LiquidacionesSinConciliar As List(Of liquidaciones)
    Public Property Estado As Estados.EstadosFacturaPendiente
    Public ReadOnly Property DescripcionEstado
        Get
            ' Scans Estados.ListaEstadosFacturaPendiente for the entry whose id equals Estado and
            ' returns its Descripcion; First throws when no entry matches.
            Return Estados.ListaEstadosFacturaPendiente().Where(Function(x) x.id = Estado).First.Descripcion
        End Get
    End Property

End Class

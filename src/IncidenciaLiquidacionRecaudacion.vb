''' <summary>
''' Plain data holder with an integer id, two text fields and a Double amount in Importe.
''' </summary>
Public Class IncidenciaLiquidacionRecaudacion
    Public Property id As Integer
    Public Property Tipo As String
    Public Property Incidencia As String
    Public Property Importe As Double
End Class

Imports bdVelsaNor
Imports Xunit

Public Class V_RetiradasEfectivoDiariaTests
    ''' <summary>
    ''' Importe is set to notes plus coins, as the daily totals are expected to add them separately.
    ''' </summary>
    Private Shared Function Retirada(id As Integer, lectura As Date, billetes As Double, monedas As Double) As recaudaciones
        Return New recaudaciones With {.idRecaudacion = id, .Tipo = TipoRecaudacion.eRetiradaEfectivo, .FechaLecturaContadora = lectura,
            .ImporteBilletes = billetes, .ImporteMonedas = monedas, .Importe = billetes + monedas}
    End Function

    <Fact>
    Public Sub UnaFilaPorDiaConSusTotales()
        ' Readings are listed newest first, while the result is expected in ascending day order.
        Dim l As New List(Of recaudaciones) From {
            Retirada(3, #3/2/2024 8:15:00 AM#, -30, 0),
            Retirada(2, #3/1/2024 5:00:00 PM#, -20, -1),
            Retirada(1, #3/1/2024 9:00:00 AM#, -50, -2)}

        Dim d = V_RetiradasEfectivoDiaria.Crear(l.AsQueryable)

        Assert.Equal(2, d.Count)
        Assert.Equal(#3/1/2024#, d(0).Fecha)
        ' 1 March holds ids 2 and 1: notes -20 + -50 = -70, coins -1 + -2 = -3, total -73.
        Assert.Equal(2, d(0).NumeroRetiradas)
        Assert.Equal(-73.0, d(0).Importe)
        Assert.Equal(-70.0, d(0).ImporteBilletes)
        Assert.Equal(-3.0, d(0).ImporteMonedas)
        ' The row is expected to keep that day's earliest reading (9:00, id 1), not the first one
        ' in the list.
        Assert.Same(l(2), d(0).Recaudacion)
        Assert.Equal(#3/2/2024#, d(1).Fecha)
        Assert.Equal(1, d(1).NumeroRetiradas)
        Assert.Equal(-30.0, d(1).Importe)
        ' Read through V_Recaudaciones, the same recaudacion object is still expected.
        Assert.Same(l(0), CType(d(1), V_Recaudaciones).Recaudacion)
    End Sub
End Class

Imports bdVelsaNor
Imports GestionVelsaNor
Imports Xunit

Public Class ConciliacionTests
    ''' <summary>
    ''' Passed as the conformity date; the tests expect it copied into FechaConformidad only when
    ''' the difference is accepted.
    ''' </summary>
    Private Shared ReadOnly Conformidad As Date = #6/30/2024#

    ''' <summary>
    ''' Builds one liquidation per liquidado amount, all sharing estadoLiquidacion, and one
    ''' recaudacion per recaudado amount.
    ''' </summary>
    Private Shared Function Conciliacion(liquidado As Double(), recaudado As Double(), Optional estadoLiquidacion As Integer = 0) As conciliaciones
        Dim c As New conciliaciones
        For Each i In liquidado
            c.liquidaciones.Add(New liquidaciones With {.Importe = i, .Estado = estadoLiquidacion})
        Next
        For Each i In recaudado
            c.recaudaciones.Add(New recaudaciones With {.Importe = i})
        Next
        Return c
    End Function

    ''' <summary>
    ''' Rows cover no liquidations, no recaudaciones, and a liquidation in state 3; they expect
    ''' states 11, 11 and 13, with no conformity date or mode.
    ''' </summary>
    <Theory>
    <InlineData(New Double() {}, New Double() {50.0}, 0, 11)>
    <InlineData(New Double() {50.0}, New Double() {}, 0, 11)>
    <InlineData(New Double() {50.0}, New Double() {50.0}, 3, 13)>
    Public Sub SinDatosOBloqueadaQuedaPendiente(liquidado As Double(), recaudado As Double(), estadoLiquidacion As Integer, esperado As Integer)
        Dim c = Conciliacion(liquidado, recaudado, estadoLiquidacion)
        Comun.ProcesaConciliacion(c, 1, 1, Conformidad)
        Assert.Equal(esperado, c.Estado)
        Assert.Null(c.FechaConformidad)
        Assert.Null(c.ModoConciliacion)
    End Sub

    <Theory>
    <InlineData(600.0, 400.0, 1000.0, 0, 0)>
    <InlineData(1000.0, 0.0, 999.5, 1, 0)>
    <InlineData(1000.0, 0.0, 1010.0, 1, 1)>
    Public Sub DiferenciaAceptadaDaConformidad(liquidado1 As Double, liquidado2 As Double, recaudado As Double, minimo As Double, porcentaje As Integer)
        Dim c = Conciliacion({liquidado1, liquidado2}, {recaudado})
        ' This extra Estado 1 liquidation of 500 is left out of the expected Diferencia on the
        ' assert below.
        c.liquidaciones.Add(New liquidaciones With {.Importe = 500, .Estado = 1})
        Comun.ProcesaConciliacion(c, minimo, porcentaje, Conformidad)
        Assert.Equal(2, c.Estado)
        ' Row two gives 999.5 - 1000 = -0.5 with minimum 1; row three gives 1010 - 1000 = 10 with
        ' 1 percent of 1000 being 10; both are expected to be accepted.
        Assert.Equal(Math.Round(recaudado - liquidado1 - liquidado2, 2), c.Diferencia)
        Assert.Equal(Conformidad, c.FechaConformidad.Value)
        Assert.Equal(0, c.ModoConciliacion.Value)
    End Sub

    <Fact>
    Public Sub DiferenciaNoAceptadaEsIncidencia()
        ' A difference of 100 is over the minimum of 1 and over 5 percent of 1000 (50), so state
        ' 12 and no conformity date are expected.
        Dim c = Conciliacion({1000.0}, {1100.0})
        Comun.ProcesaConciliacion(c, 1, 5, Conformidad)
        Assert.Equal(12, c.Estado)
        Assert.Equal(100.0, c.Diferencia)
        Assert.Null(c.FechaConformidad)
    End Sub

    <Fact>
    Public Sub FacturaPendienteDescribeSuEstado()
        Dim f As New FacturaPendiente With {.Estado = Estados.EstadosFacturaPendiente.Facturada}
        Assert.Equal("Facturada", f.DescripcionEstado)
    End Sub
End Class

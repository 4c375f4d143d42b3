Imports bdVelsaNor
Imports Xunit

Public Class RegistrosRecaudacionesTests
    ' A line in the documented format: its content, then the SHA1 of that content.
    Private Shared Function Linea(contenido As String) As String
        ' The hash covers only the content, not the separator in front of it.
        Return contenido & ";" & tsl5.crypt.SHA1(contenido)
    End Function

    <Fact>
    Public Sub LineaCorrectaDeDeposito()
        ' Fields are sequence, time, operation code, accounting date as yyyyMMdd, notes, coins,
        ' operator and liquidator.
        Dim r As New RegistrosRecaudaciones(Linea("15;10:42:07;DEPOSIT;20240105;50.00;2.50;7;1234"), #1/6/2024#)
        Assert.True(r.Sha1Correcto)
        Assert.Equal(15, r.Secuencia)
        ' The date comes from the constructor's second argument (6 Jan), not from the accounting
        ' date field (5 Jan).
        Assert.Equal(#1/6/2024 10:42:07 AM#, r.FechaOperacion)
        Assert.Equal(TipoRecaudacion.eDeposito, r.Tipo)
        Assert.Equal("DEPOSIT", r.CodigoOperacion)
        Assert.Equal(#1/5/2024#, r.FechaContable.Value)
        Assert.Equal(50.0, r.ImporteBilletes)
        Assert.Equal(2.5, r.ImporteMonedas)
        ' Importe is expected as notes plus coins: 50.00 + 2.50.
        Assert.Equal(52.5, r.Importe)
        Assert.Equal(7, r.idOperador)
        Assert.Equal(1234, r.idLiquidador)
    End Sub

    <Fact>
    Public Sub LineaCorrectaDeRetiradaConCamposVacios()
        ' EXCHANGE is expected as a cash withdrawal, and the empty date and liquidator fields as
        ' Nothing; the amount is -70.00 + -3.10 = -73.1.
        Dim r As New RegistrosRecaudaciones(Linea("16;18:00:00;EXCHANGE;;-70.00;-3.10;9;"), #1/6/2024#)
        Assert.True(r.Sha1Correcto)
        Assert.Equal(TipoRecaudacion.eRetiradaEfectivo, r.Tipo)
        Assert.Null(r.FechaContable)
        Assert.Equal(-73.1, r.Importe)
        Assert.Null(r.idLiquidador)
    End Sub

    <Fact>
    Public Sub LineaAlteradaNoCuadraSha1()
        ' The amount is changed after hashing, so the stored hash no longer matches, yet the
        ' sequence still parses.
        Dim l = Linea("15;10:42:07;DEPOSIT;20240105;50.00;2.50;7;1234").Replace(";50.00;", ";500.00;")
        Dim r As New RegistrosRecaudaciones(l, #1/6/2024#)
        Assert.False(r.Sha1Correcto)
        Assert.Equal(15, r.Secuencia)
    End Sub
End Class

' Rows of the deposit and withdrawal lists, and the collecting machines' lines.
Imports System.Data.Entity
Imports System.Globalization

Namespace bdVelsaNor
    ' One row of the deposit and withdrawal lists: the tracked entity, and the columns the grids generate from this class.
    Public Class V_Recaudaciones
        Public Property Recaudacion As recaudaciones
        Public Property idRecaudacion As Integer
        Public Property idRecaudacionEfectivoDiario As Integer
        Public Property FechaLecturaContadora As Date?
        Public Property FechaContable As Date?
        Public Property NumeroConductor As Integer?
        Public Property NombreEntidad As String
        Public Property Importe As Double
        Public Property ImporteBilletes As Double
        Public Property ImporteMonedas As Double
        Public Property idConciliacion As Integer?
        Public Property NombreUsuario As String

        Protected Sub New(r As recaudaciones)
            Recaudacion = r
            idRecaudacion = r.idRecaudacion
            idRecaudacionEfectivoDiario = r.idRecaudacion
            FechaLecturaContadora = r.FechaLecturaContadora
            FechaContable = r.FechaContable
            NumeroConductor = r.NumeroConductor
            NombreEntidad = r.NombreEntidad
            Importe = r.Importe
            ImporteBilletes = r.ImporteBilletes
            ImporteMonedas = r.ImporteMonedas
            idConciliacion = r.idConciliacion
            NombreUsuario = r.NombreUsuario
        End Sub

        ' Runs the query here, in its order; the entities stay tracked by the query's context.
        Public Shared Function Crear(q As IQueryable(Of recaudaciones)) As List(Of V_Recaudaciones)
            Return Lee(q).Select(Function(r) New V_Recaudaciones(r)).ToList
        End Function

        ' Liquidador and creator come in the same query (Include does nothing on an in-memory query).
        Protected Shared Function Lee(q As IQueryable(Of recaudaciones)) As List(Of recaudaciones)
            Return q.Include("entidades").Include("usuarios").ToList
        End Function
    End Class

    ' One row per day (of FechaLecturaContadora) of the withdrawals given: Recaudacion is the day's first one,
    ' the amounts are the day's totals.
    Public Class V_RetiradasEfectivoDiaria
        Inherits V_Recaudaciones
        Public Property Fecha As Date
        Public Property NumeroRetiradas As Integer

        Private Sub New(dia As IGrouping(Of Date, recaudaciones))
            MyBase.New(dia.First)
            Fecha = dia.Key
            NumeroRetiradas = dia.Count
            Importe = Math.Round(dia.Sum(Function(r) r.Importe), 2)
            ImporteBilletes = Math.Round(dia.Sum(Function(r) r.ImporteBilletes), 2)
            ImporteMonedas = Math.Round(dia.Sum(Function(r) r.ImporteMonedas), 2)
        End Sub

        Public Shared Shadows Function Crear(q As IQueryable(Of recaudaciones)) As List(Of V_RetiradasEfectivoDiaria)
            Return Lee(q.Where(Function(r) r.FechaLecturaContadora.HasValue)).OrderBy(Function(r) r.FechaLecturaContadora.Value).
                GroupBy(Function(r) r.FechaLecturaContadora.Value.Date).Select(Function(d) New V_RetiradasEfectivoDiaria(d)).ToList
        End Function
    End Class

    ' One line of a collecting machine's .emt file (one file per machine and day), fields separated by ';':
    '   Secuencia;Hora;CodigoOperacion;FechaContable;ImporteBilletes;ImporteMonedas;idOperador;idLiquidador;SHA1
    ' Hora is HH:mm:ss on the file's day; FechaContable yyyyMMdd or empty; amounts signed (withdrawals negative)
    ' with '.' for decimals; ids empty when absent; SHA1 is tsl5.crypt.SHA1 of the line before its last ';'.
    ' DEPOSIT is a deposit, EXCHANGE a cash withdrawal, any other code eOtros; Importe = notes + coins.
    ' e.g. 15;10:42:07;DEPOSIT;20240105;50.00;2.50;7;1234;<sha1>
    Public Class RegistrosRecaudaciones
        Public ReadOnly Property Secuencia As Integer
        Public ReadOnly Property Sha1Correcto As Boolean
        Public ReadOnly Property FechaOperacion As Date
        Public ReadOnly Property Tipo As TipoRecaudacion
        Public ReadOnly Property CodigoOperacion As String
        Public ReadOnly Property FechaContable As Date?
        Public ReadOnly Property Importe As Double
        Public ReadOnly Property ImporteBilletes As Double
        Public ReadOnly Property ImporteMonedas As Double
        Public ReadOnly Property idOperador As Integer?
        Public ReadOnly Property idLiquidador As Integer?

        Public Sub New(linea As String, fecha As Date)
            Dim c = linea.Split(";"c), inv = CultureInfo.InvariantCulture
            If c.Length <> 9 Then Throw New FormatException("La línea tiene " & c.Length & " campos y no 9: " & linea)
            Sha1Correcto = String.Equals(tsl5.crypt.SHA1(linea.Substring(0, linea.LastIndexOf(";"c))), c(8).Trim, StringComparison.OrdinalIgnoreCase)
            Secuencia = Integer.Parse(c(0), inv)
            FechaOperacion = fecha.Date + TimeSpan.Parse(c(1).Trim, inv)
            CodigoOperacion = c(2).Trim
            Tipo = If(CodigoOperacion = "DEPOSIT", TipoRecaudacion.eDeposito, If(CodigoOperacion = "EXCHANGE", TipoRecaudacion.eRetiradaEfectivo, TipoRecaudacion.eOtros))
            If c(3).Trim <> "" Then FechaContable = Date.ParseExact(c(3).Trim, "yyyyMMdd", inv)
            ImporteBilletes = Double.Parse(c(4), inv)
            ImporteMonedas = Double.Parse(c(5), inv)
            Importe = Math.Round(ImporteBilletes + ImporteMonedas, 2)
            idOperador = Id(c(6))
            idLiquidador = Id(c(7))
        End Sub

        Private Shared Function Id(s As String) As Integer?
            If s.Trim = "" Then Return Nothing
            Return Integer.Parse(s, CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace

' Checks a reconciliation of settlements against collections and recomputes the stored balances of
' each entity. ProcesaConciliacion works in memory on one conciliaciones object, filling its
' totals, difference, state and, on acceptance, its FechaConformidad. RecalculaSaldos then runs
' two set-based SQL updates, first the provisional balance and then the reconciled balance, each
' behind its own splash screen. The reconciled update reads stored rows only, so a
' FechaConformidad set in memory counts there only once it is stored.
Imports System.Data.Entity
Imports System.Data.Objects.SqlClient
Imports System.Linq
Imports System.Data.Objects

Partial Public Class Comun


    ''' <summary>
    ''' MinimoAdmitible is an absolute tolerance and PorcentajeDiferencia a tolerance in percent.
    ''' Every early exit leaves the totals and difference filled but FechaConformidad unchanged.
    ''' </summary>
    Friend Shared Sub ProcesaConciliacion(c As bdVelsaNor.conciliaciones, MinimoAdmitible As Double, PorcentajeDiferencia As Integer, FechaConformidad As Date)
        With c

            .TotalLiquidacion = .liquidaciones.Where(Function(x) x.Estado = bdVelsaNor.Estados.EstadosLiquidacion.Conformada).Sum(Function(x) x.Importe)

            .TotalRecaudacion = .recaudaciones.Where(Function(x) x.Estado = bdVelsaNor.Estados.EstadosRecaudacion.Ninguno).Sum(Function(x) x.Importe)

            ' A positive difference means more was collected than settled. For example, 1000.00
            ' collected and 995.50 settled gives 4.5.
            .Diferencia = Math.Round(.TotalRecaudacion - .TotalLiquidacion, 2)

            ' Cleared first, so it stays Nothing on every exit except acceptance.
            .ModoConciliacion = Nothing

            ' The counts include entries of every Estado, while the totals sum only the counted
            ' ones (Conformada, Ninguno). With no settlements and nothing collected, this check is
            ' passed and the next one decides.
            If c.liquidaciones.Count = 0 And (c.TotalRecaudacion > 0) Then
                .Estado = bdVelsaNor.Estados.EstadosConciliacion.SinLiquidacionesORecaudaciones ' pte derivar Sin liquidaciones localizadas para conciliar
                Exit Sub
            End If
            ' Having no collections at all stops here even when settlements exist.
            If c.recaudaciones.Count = 0 Then
                .Estado = bdVelsaNor.Estados.EstadosConciliacion.SinLiquidacionesORecaudaciones ' pte derivar Sin recaudaciones localizadas para conciliar
                Exit Sub
            End If
            ' Discarded entries are left out of the totals but do not block. Any other state stops
            ' the reconciliation.
            If c.liquidaciones.Any(Function(x) x.Estado <> bdVelsaNor.Estados.EstadosLiquidacion.Conformada And x.Estado <> bdVelsaNor.Estados.EstadosLiquidacion.DESCARTADO) Or c.recaudaciones.Any(Function(x) x.Estado <> bdVelsaNor.Estados.EstadosRecaudacion.Ninguno And Not x.Estado = bdVelsaNor.Estados.EstadosRecaudacion.Descartado) Then
                .Estado = bdVelsaNor.Estados.EstadosConciliacion.eBloqueado ' pte derivar Incidencia conciliacion No se puede conciliar Existen incidencias sin conciliar
                Exit Sub
            End If

            ' There are three ways to accept: an exact match, a difference within the absolute
            ' minimum, or a difference within the percentage of both totals. For example, totals
            ' of 1000 and 1020 give a difference of 20. With a minimum of 10 and a percentage of
            ' 2, 20*100/1000=2 and 20*100/1020≈1.96 are both within 2, so it is accepted. OrElse
            ' skips the divisions when an earlier test already passes.
            If (.Diferencia = 0) OrElse (Math.Abs(.Diferencia) <= MinimoAdmitible) OrElse (Math.Abs(.Diferencia * 100 / .TotalLiquidacion) <= PorcentajeDiferencia And Math.Abs(.Diferencia * 100 / .TotalRecaudacion) <= PorcentajeDiferencia) Then
                .Estado = bdVelsaNor.Estados.EstadosConciliacion.CerradaSinDiferencias 'ConciliacionOK 
                .FechaConformidad = FechaConformidad
                ' Only accepted reconciliations get 0 here.
                .ModoConciliacion = 0
            Else
                ' FechaConformidad is left untouched, so a rejected reconciliation does not count
                ' toward the reconciled balance.
                .Estado = bdVelsaNor.Estados.EstadosConciliacion.DiferenciaNoAceptada ' Incidencia de conciliacion,"Error de conciliacion: Diferencia no aceptada"
                Exit Sub
            End If

        End With

    End Sub

    ''' <summary>
    ''' Provisional is recalculated before reconciled. Each call opens and closes its own splash
    ''' screen.
    ''' </summary>
    Friend Shared Sub RecalculaSaldos(bd As bdVelsaNor.velsanorEntities)
        RecalculaSaldoProvisional(bd)
        RecalculaSaldoConciliado(bd)

    End Sub
    Friend Shared Sub RecalculaSaldoProvisional(bd As bdVelsaNor.velsanorEntities)
        ' Closes any splash screen still open so that Show starts from none.
        If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()

        DevExpress.Xpf.Core.DXSplashScreen.SetState("Actualizando Saldo Provisional ...")
        ' Every entity gets SaldoInicial plus its settlements minus its collections, leaving out
        ' rows with estado 1 and rounding to 2 decimals. For example, 100 + 50 - 30 = 120. The
        ' left joins with isnull leave an entity with no rows at SaldoInicial.
        bd.ExecuteStoreCommand("update entidades set SaldoProvisional=Round(SaldoInicial+isnull(t.sumaLiquidaciones,0)-isnull(tr.sumaRecaudaciones,0),2) " &
                               "from entidades left join (select idLiquidador, SUM(liquidaciones.Importe) as sumaLiquidaciones " &
                                                                "from liquidaciones where liquidaciones.estado<>1 group by liquidaciones.idLiquidador) as t " &
                                        "ON T.idLiquidador=entidades.idEntidad   left join (select idLiquidador, SUM(Recaudaciones.Importe) as sumaRecaudaciones " &
                                                                                                    "from recaudaciones where recaudaciones.estado<>1 " &
                                                                                                    "group by recaudaciones.idLiquidador) as tr " &
                                        "ON tr.idLiquidador=entidades.idEntidad", Nothing)
        DevExpress.Xpf.Core.DXSplashScreen.Close()

    End Sub


    Friend Shared Sub RecalculaSaldoConciliado(bd As bdVelsaNor.velsanorEntities)

        If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()

        DevExpress.Xpf.Core.DXSplashScreen.SetState("Actualizando Saldo Provisional ...")
        ' The formula is the same as the provisional one, but only rows joined to a reconciliation
        ' with a FechaConformidad are counted. The inner join drops rows that have no
        ' reconciliation.
        bd.ExecuteStoreCommand("update entidades set SaldoConciliado=Round(SaldoInicial+isnull(t.sumaLiquidaciones,0)-isnull(tr.sumaRecaudaciones,0),2) " &
                               "from entidades left join (" &
                                                        "select liquidaciones.idLiquidador, SUM(liquidaciones.Importe) as sumaLiquidaciones " &
                                                        "from conciliaciones inner join liquidaciones on liquidaciones.idconciliacion=conciliaciones.idconciliacion  " &
                                                        "where liquidaciones.estado<>1 and conciliaciones.FechaConformidad is not null " &
                                                        "group by liquidaciones.idLiquidador) as t ON T.idLiquidador=entidades.idEntidad   " &
                                        "left join (" &
                                                        "select recaudaciones.idLiquidador, SUM(Recaudaciones.Importe) as sumaRecaudaciones " &
                                                        "from conciliaciones inner join recaudaciones on recaudaciones.idconciliacion=conciliaciones.idconciliacion " &
                                                        "where recaudaciones.estado<>1 and conciliaciones.FechaConformidad is not null " &
                                                        "group by recaudaciones.idLiquidador) as tr " &
                                        "ON tr.idLiquidador=entidades.idEntidad", Nothing)

        ' Closes the splash screen opened above once the update has run.
        DevExpress.Xpf.Core.DXSplashScreen.Close()
    End Sub

End Class

' Links settlements (liquidaciones) and deposits that have no reconciliation and are older than a
' configured number of days to reconciliation records keyed by accounting date. It reuses an
' existing record for that date or creates a new one, then passes each touched record to
' ProcesaConciliacion. Everything runs on the shared context bd. Changes are saved inside a
' transaction on a connection opened here, and balances are recalculated afterwards by
' RecalculaSaldos. Progress is shown on a splash screen. The function returns the touched
' reconciliations, or Nothing when there is nothing to do or an error occurs.
Imports System.Data.Entity
Imports tsl5.Extensiones

Partial Public Class Comun

    ''' <summary>
    ''' Incidencias is replaced at once with a new list, so a list passed in by the caller is never
    ''' appended to. Whatever was collected is still visible to the caller even when the function
    ''' returns Nothing after an error.
    ''' </summary>
    Friend Shared Function Conciliar(ByVal bd As bdVelsaNor.velsanorEntities, Optional ByRef Incidencias As List(Of IncidenciaConciliacion) = Nothing) As List(Of bdVelsaNor.conciliaciones)
        Try
            Dim conciliaciones As New List(Of bdVelsaNor.conciliaciones)
            Dim Errores As New List(Of IncidenciaConciliacion)
            Incidencias = Errores
            Dim Ahora = bdVelsaNor.Utilidades.AhoraSqlServer(bd)
            Dim LimiteDias As Double = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.LIMITEDIAS").ValorNumerico1
            ' The configured value is negated so AddDays moves back in time. For example, a limit
            ' of 3 with Ahora on the 10th gives a cut-off on the 7th, and only items dated on or
            ' before that day are taken.
            LimiteDias = LimiteDias * -1
            Dim FechaConciliacionIni As DateTime = Ahora.AddDays(LimiteDias)
            ' The lower bound is read from a text setting and converted with FechaStringADate.
            Dim FechaInicio As DateTime = bd.enumeraciones.First(Function(x) x.Codigo = "VAR.FECINICIO").ValorAlfabetico1.FechaStringADate(True)
            Dim FechaConciliacionFin As DateTime
            ' Both lists are ordered by FechaContable, so First is the earliest pending date and
            ' the progress text changes once per date.
            Dim liquidaciones As List(Of bdVelsaNor.liquidaciones) = bd.liquidaciones.Where(Function(x) x.idConciliacion = Nothing And x.FechaContable >= FechaInicio And x.FechaContable.Value <= FechaConciliacionIni).OrderBy(Function(x) x.FechaContable).Include("entidades").ToList
            ' Deposits are only taken when they carry an idLiquidador, which is then copied into
            ' any reconciliation they create.
            Dim recaudaciones As List(Of bdVelsaNor.recaudaciones) = bd.Depositos.Where(Function(x) x.idConciliacion = Nothing And x.FechaContable >= FechaInicio And x.FechaContable.Value <= FechaConciliacionIni And x.idLiquidador <> Nothing).OrderBy(Function(x) x.FechaContable).Include("entidades").ToList
            ' When liquidaciones is empty this stays at DateTime.MinValue, because Nothing for a
            ' DateTime is its default. The comparison on the next lines then keeps it, and the
            ' floor at FechaInicio applies. For example, earliest dates of the 5th and 3rd give
            ' the 3rd.
            FechaConciliacionFin = Nothing
            If liquidaciones.Count > 0 Then FechaConciliacionFin = liquidaciones.First.FechaContable
            If recaudaciones.Count > 0 Then FechaConciliacionFin = If(FechaConciliacionFin >= recaudaciones.First.FechaContable, recaudaciones.First.FechaContable, FechaConciliacionFin)
            If FechaInicio > FechaConciliacionFin Then FechaConciliacionFin = FechaInicio
            ' The connection is opened explicitly so the transaction and SaveChanges share it. The
            ' Finally block closes it.
            bd.Connection.Open()
            Dim tr = bd.Connection.BeginTransaction
            ' Candidates are reconciliations on or after the earliest pending date, plus any still
            ' without FechaConformidad, whatever their date.
            Dim ConciliacionesCandidatas = bd.conciliaciones.Where(Function(x) x.FechaContable >= FechaConciliacionFin Or x.FechaConformidad = Nothing).OrderBy(Function(x) x.FechaContable).Include("entidades").ToList
            If (liquidaciones.Count > 0) Or (recaudaciones.Count > 0) Or (ConciliacionesCandidatas.Count > 0) Then
                If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation:=Windows.WindowStartupLocation.CenterScreen)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Iniciando Conciliación")
                ' Starts at the DateTime default so the first item always updates the splash text.
                ' The value carries over between the loops.
                Dim FechaActual As New DateTime
                For Each li In liquidaciones
                    If li.FechaContable <> FechaActual Then
                        FechaActual = li.FechaContable
                        DevExpress.Xpf.Core.DXSplashScreen.SetState("Agregando Liquidaciones a Conciliaciones. Fecha " & FechaActual.ToString("dd/MM/yyyy"))
                    End If
                    ' When several candidates share a date, the earliest in the list is used. An
                    ' invoiced one is still linked, but it is marked as invoiced and recorded as
                    ' an incidence.
                    If ConciliacionesCandidatas.Any(Function(x) x.FechaContable = li.FechaContable) Then
                        Dim c = ConciliacionesCandidatas.First(Function(x) x.FechaContable = li.FechaContable)
                        li.conciliaciones = c
                        ' The identity check keeps a reconciliation from appearing twice in the
                        ' result when several items share its date.
                        If Not conciliaciones.Any(Function(x) x Is c) Then conciliaciones.Add(c)
                        If c.idFactura IsNot Nothing Then
                            c.Estado = bdVelsaNor.Estados.EstadosConciliacion.Conciliación_facturada
                            li.Estado = bdVelsaNor.Estados.EstadosLiquidaciones.Conciliada
                            Errores.Add(New IncidenciaConciliacion With {.id = li.idLiquidacion, .FechaContable = li.FechaContable, .Tipo = "LIQUIDACIÓN", .Incidencia = "Conciliación facturada"})
                        End If
                    Else
                        ' New records are added to the candidate list so that later settlements or
                        ' deposits with the same date reuse them. The Estado of records created
                        ' from settlements is not set here.
                        Dim c = New bdVelsaNor.conciliaciones With {.FechaCreacion = Ahora, .FechaContable = li.FechaContable, .idLiquidador = li.idLiquidador}
                        ConciliacionesCandidatas.Add(c)
                        bd.conciliaciones.AddObject(c)
                        conciliaciones.Add(c)
                        li.conciliaciones = c
                    End If
                Next
                For Each deposito In recaudaciones
                    If deposito.FechaContable <> FechaActual Then
                        FechaActual = deposito.FechaContable
                        DevExpress.Xpf.Core.DXSplashScreen.SetState("Agregando Depósitos a Conciliaciones. Fecha " & FechaActual.ToString("dd/MM/yyyy"))
                    End If
                    If ConciliacionesCandidatas.Any(Function(x) x.FechaContable = deposito.FechaContable) Then
                        Dim c = ConciliacionesCandidatas.First(Function(x) x.FechaContable = deposito.FechaContable)
                        deposito.conciliaciones = c
                        If Not conciliaciones.Any(Function(x) x Is c) Then conciliaciones.Add(c)
                        If c.idFactura IsNot Nothing Then
                            c.Estado = bdVelsaNor.Estados.EstadosConciliacion.Conciliación_facturada
                            deposito.Estado = bdVelsaNor.Estados.EstadosRecaudacion.Conciliada
                            Errores.Add(New IncidenciaConciliacion With {.id = deposito.idRecaudacion, .FechaContable = deposito.FechaContable, .Tipo = "RECAUDACIÓN", .Incidencia = "Conciliación facturada"})
                        End If
                    Else
                        ' Reconciliations created from a deposit start as Conforme.
                        Dim c = New bdVelsaNor.conciliaciones With {.FechaCreacion = Ahora, .FechaContable = deposito.FechaContable, .idLiquidador = deposito.idLiquidador, .Estado = bdVelsaNor.Estados.EstadosConciliacion.Conforme}
                        ConciliacionesCandidatas.Add(c)
                        bd.conciliaciones.AddObject(c)
                        conciliaciones.Add(c)
                        deposito.conciliaciones = c
                    End If
                Next
                ' These thresholds are passed on to ProcesaConciliacion for each reconciliation.
                Dim PorcentajeDiferencia As Integer = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.PORCENTAJEDIFERENCIA").ValorNumerico1
                Dim ImporteMinimoDiferencia As Double = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.MINIMOADMITIBLE").ValorNumerico1
                ' This list is only empty when candidates existed but no pending item matched or
                ' created one.
                If conciliaciones.Count = 0 Then
                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                    DevExpress.Xpf.Core.DXMessageBox.Show("No hay nada pendiente que conciliar")
                    Return Nothing
                End If
                For Each conciliacion In conciliaciones.OrderBy(Function(x) x.FechaContable)
                    If conciliacion.FechaContable <> FechaActual Then
                        FechaActual = conciliacion.FechaContable
                        DevExpress.Xpf.Core.DXSplashScreen.SetState("Conciliando. Fecha " & FechaActual.ToString("dd/MM/yyyy"))
                    End If
                    ProcesaConciliacion(conciliacion, ImporteMinimoDiferencia, PorcentajeDiferencia, Ahora)
                    ' Every state other than CerradaSinDiferencias is reported, using the enum
                    ' name as the incidence text.
                    If conciliacion.Estado <> bdVelsaNor.Estados.EstadosConciliacion.CerradaSinDiferencias Then Errores.Add(New IncidenciaConciliacion With {.id = conciliacion.idConciliacion, .FechaContable = conciliacion.FechaContable, .Tipo = "CONCILIACIÓN", .Incidencia = CType(conciliacion.Estado, bdVelsaNor.Estados.EstadosConciliacion).ToString})
                Next
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Guardando Cambios de Conciliaciones.")
                ' SaveChanges must run before Commit so the writes belong to the open transaction.
                ' RecalculaSaldos runs only after the commit.
                bd.SaveChanges()
                tr.Commit()
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Actualizando Saldos en Entidades.")
                RecalculaSaldos(bd)
                Return conciliaciones
            Else
                If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                DevExpress.Xpf.Core.DXMessageBox.Show("No hay nada pendiente que conciliar")
                Return Nothing
            End If
        Catch ex As Exception
            ' On any failure the splash is closed, the message is shown and Nothing is returned.
            ' The transaction is not committed.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
            Return Nothing
        Finally
            ' The splash screen is closed again here because the successful path leaves it open.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            If bd.Connection.State = ConnectionState.Open Then bd.Connection.Close()
        End Try
    End Function

End Class

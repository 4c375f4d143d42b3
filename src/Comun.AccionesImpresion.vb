' Shared helpers in Comun act on selections passed in from grids. They queue an email row, move
' deposits, settlements and cash withdrawals between states, and print report templates stored in
' the database. Each state-changing function validates the list first and throws an exception
' carrying a message for bad input. It then catches that itself, shows a DXMessageBox and returns
' False, so callers only branch on the Boolean. Changes are written with bd.SaveChanges on the
' caller's context. Printing passes from ImprimirPlantilla, which loads the layout, to
' ImprimeInforme, which hands the copy count to xr_StartPrint through NumeroCopias.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Serialization
Imports DevExpress.XtraReports.UI
Imports System.Data.Objects
Imports System.Data.OleDb
Imports System.Windows
Imports tsWPF


Partial Public Class Comun
    ''' <summary>
    ''' Genera correos pendientes de enviar
    ''' </summary>
    Friend Shared Sub GeneraRegistroCorreo(bd As bdVelsaNor.velsanorEntities, Asunto As String, Cuerpo As String, ByVal cuenta As bdVelsaNor.cuentascorreo, Destinatario As String)
        ' The row takes both its reply-to and its sender from the account's Remitente, and its
        ' creation time from the database server clock rather than the local one. Errors are
        ' written to debug output and rethrown, so the caller decides how to report them.
        Try
            Dim ErrorAlGenerar As String = ""
            Dim c As New bdVelsaNor.correos With {.Asunto = Asunto, .Cuerpo = Cuerpo,
                    .Destinatario = Destinatario, .DireccionRespuesta = cuenta.Remitente,
                    .FechaCreacion = bdVelsaNor.Utilidades.AhoraSqlServer(bd),
                    .idcuenta = cuenta.idCuenta,
                    .Remitente = cuenta.Remitente
                    }
            bd.correos.AddObject(c)
            ' SaveChanges commits everything pending on bd, not only this row, so any unsaved
            ' edits the caller holds on the same context are written too.
            bd.SaveChanges()
        Catch ex As Exception
            Debug.Write(ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Facturado deposits block the whole operation. Recaudado ones (no incidence) are allowed only
    ''' after the user confirms, and then every item in lr, with or without incidence, becomes
    ''' Descartado. Declining the prompt returns True without saving anything.
    ''' </summary>
    Friend Shared Function DescartaRecaudacionesConIncidencias(bd As bdVelsaNor.velsanorEntities, lr As List(Of bdVelsaNor.recaudaciones)) As Boolean
        Try
            Dim ahora As DateTime = bdVelsaNor.Utilidades.AhoraSqlServer(bd)

            If lr.Count = 0 Then Throw New Exception("Marque primero los depósitos")
            If lr.Any(Function(x) x.Estado = bdVelsaNor.Enumerados.EstadoRecaudacionEnum.Facturado) Then Throw New Exception("No se pueden seleccionar depósitos facturados")
            Dim DescartarDepositosSinIncidencia = True
            If lr.Any(Function(x) x.Estado = bdVelsaNor.Enumerados.EstadoRecaudacionEnum.Recaudado) Then DescartarDepositosSinIncidencia = DXMessageBox.Show("Ha seleccionado depósitos sin incidencias que se descartarán. ¿Desea Continuar?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes
            If DescartarDepositosSinIncidencia Then


                ' Reuses a splash screen that another caller may already have open.
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If
                DXSplashScreen.SetState("Descartando depósitos ...")


                For Each dc In lr
                    dc.Estado = bdVelsaNor.Enumerados.EstadoRecaudacionEnum.Descartado
                Next

                bd.SaveChanges()
            End If
            Return True
        Catch ex As Exception
            ' Closed before the message box so the dialog is not hidden behind the splash; the
            ' Finally block repeats the check for the success path.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Atención")
            Return False
        Finally
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Function

    ''' <summary>
    ''' Settlements already invoiced through their reconciliation, or already DESCARTADO, reject the
    ''' whole selection before any change; cancelling the confirmation returns False.
    ''' </summary>
    Friend Shared Function DescartaLiquidacionesConIncidencias(bd As bdVelsaNor.velsanorEntities, ll As List(Of bdVelsaNor.liquidaciones)) As Boolean
        Try
            If ll.Count = 0 Then Throw New Exception("Marque primero las liquidaciones")
            ' The rules ucLiquidacion applies when it discards one settlement.
            If ll.Any(Function(x) x.idConciliacion IsNot Nothing AndAlso x.conciliaciones.idFactura IsNot Nothing) Then Throw New Exception("No se puede descartar una liquidación ya incluida en una factura.")
            If ll.Any(Function(x) x.Estado = bdVelsaNor.Estados.EstadosLiquidacion.DESCARTADO) Then Throw New Exception("Ha seleccionado liquidaciones ya DESCARTADO")
            If DXMessageBox.Show("Va a descartar las liquidaciones seleccionadas. ¿Desea Continuar?", "Atención", MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Return False
            For Each l In ll
                l.Estado = bdVelsaNor.Estados.EstadosLiquidacion.DESCARTADO
            Next
            ' The discard is committed on its own first, so it stays saved even if reading the
            ' thresholds or reprocessing below fails and the function returns False.
            bd.SaveChanges()
            ' Their reconciliations lose their conformity and are processed again with the new states, as ucLiquidacion does.
            Dim MinimoAdmitible As Double = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.MINIMOADMITIBLE").ValorNumerico1
            Dim PorcentajeDiferencia As Integer = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.PORCENTAJEDIFERENCIA").ValorNumerico1
            Dim ahora As Date = bdVelsaNor.Utilidades.AhoraSqlServer(bd).Date
            ' Distinct makes a reconciliation shared by several selected settlements get cleared
            ' and processed once; ahora is the server date with the time dropped.
            For Each c In ll.Where(Function(x) x.idConciliacion IsNot Nothing).Select(Function(x) x.conciliaciones).Distinct.ToList
                c.FechaConformidad = Nothing
                ProcesaConciliacion(c, MinimoAdmitible, PorcentajeDiferencia, ahora)
            Next
            bd.SaveChanges()
            Return True
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Atención")
            Return False
        End Try
    End Function

    Public Shared Function MarcaRetiradasComoSupervisadas(bd As bdVelsaNor.velsanorEntities, lr As List(Of bdVelsaNor.V_Recaudaciones)) As Boolean
        Try
            Dim ahora As DateTime = bdVelsaNor.Utilidades.AhoraSqlServer(bd)

            If lr.Count = 0 Then Throw New Exception("Marque primero las retiradas")
            ' Rejects the selection if any row is already SupervisadoRetirada, so none is stamped
            ' twice.
            If lr.Any(Function(x) x.Recaudacion.Estado = bdVelsaNor.Enumerados.EstadoRecaudacionEnum.SupervisadoRetirada) Then Throw New Exception("Ha seleccionado algunas retiradas de efectivo ya supervisadas")
            If Not DXSplashScreen.IsActive Then
                DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            End If
            DXSplashScreen.SetState("Marcando Retiradas ...")

            ' Each row's underlying Recaudacion gets the state, the local machine time and the id
            ' of the current user from dsc; the view rows are only the route to those entities.
            For Each r In lr
                r.Recaudacion.Estado = bdVelsaNor.Enumerados.EstadoRecaudacionEnum.SupervisadoRetirada
                r.Recaudacion.FechaSupervision = Now
                r.Recaudacion.idUsuarioSupervisor = bdVelsaNor.Utilidades.dsc.idUsuario
            Next
            bd.SaveChanges()
            Return True
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Atención")
            Return False
        Finally
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Function

    Public Shared Function DesmarcaRetiradasComoSupervisadas(bd As bdVelsaNor.velsanorEntities, lr As List(Of bdVelsaNor.V_Recaudaciones)) As Boolean
        Try
            Dim ahora As DateTime = bdVelsaNor.Utilidades.AhoraSqlServer(bd)

            If lr.Count = 0 Then Throw New Exception("Marque primero las retiradas")
            ' Reverse of MarcaRetiradasComoSupervisadas: every row must currently be
            ' SupervisadoRetirada, and each goes back to Recaudado with its supervision date and
            ' supervisor cleared.
            If lr.Any(Function(x) x.Recaudacion.Estado <> bdVelsaNor.Enumerados.EstadoRecaudacionEnum.SupervisadoRetirada) Then Throw New Exception("Ha seleccionado algunas retiradas de efectivo no supervisadas")
            If Not DXSplashScreen.IsActive Then
                DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            End If
            DXSplashScreen.SetState("Marcando Retiradas ...")

            For Each r In lr
                r.Recaudacion.Estado = bdVelsaNor.Enumerados.EstadoRecaudacionEnum.Recaudado
                r.Recaudacion.FechaSupervision = Nothing
                r.Recaudacion.idUsuarioSupervisor = Nothing

            Next
            bd.SaveChanges()
            Return True
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Atención")
            Return False
        Finally
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds an XtraReport from the layout stored in the template's file bytes and prints it with
    ''' Datasource. Any failure, including idPlantilla 0 or an id that First cannot find, shows a
    ''' message instead of propagating.
    ''' </summary>
    Friend Shared Sub ImprimirPlantilla(bd As bdVelsaNor.velsanorEntities, idPlantilla As Integer, Datasource As Object, ImpresoraPredeterminada As Boolean, Copias As Integer)
        Try
            If idPlantilla = 0 Then Throw New Exception("Seleccione primero la plantilla a imprimir")
            Dim xr As New XtraReport

            ' OverwriteChanges makes the query replace values already cached in bd, so a template
            ' edited and saved elsewhere is read fresh.
            bd.plantillas.MergeOption = MergeOption.OverwriteChanges
            Dim plantilla = (From x In bd.plantillas Where x.idPlantilla = idPlantilla).First
            ' The stored bytes are decoded as UTF-8 text and then re-encoded by the StreamWriter
            ' into an in-memory stream that XtraReport.FromStream can read.
            Dim Cadena As String = System.Text.Encoding.UTF8.GetString(plantilla.ficheros.Fichero)

            Using writer As New IO.StreamWriter(New IO.MemoryStream())
                writer.Write(Cadena)
                writer.Flush()
                ' Writing leaves the position at the end; without rewinding, FromStream would read
                ' nothing.
                writer.BaseStream.Position = 0
                xr = XtraReport.FromStream(writer.BaseStream, True)
            End Using
            'Establece la fecha en la impresión
            Try
                ' First throws when the layout has no Fecha parameter; the empty Catch lets such
                ' templates print anyway.
                Dim p1 = (From p As DevExpress.XtraReports.Parameters.Parameter In xr.Parameters Where p.Name = "Fecha").First
                p1.Value = tsl5.bbdd.AhoraMysql(bd)
                p1.Visible = False
            Catch ex As Exception
            End Try

            ImprimeInforme(xr, ImpresoraPredeterminada, Copias, tsl5.bbdd.AhoraMysql(bd), Datasource)

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Atención", MessageBoxButton.OK, MessageBoxImage.Hand)
        End Try

    End Sub

    Friend Shared Sub ImprimeInforme(xr As XtraReport, ImpresoraPredeterminada As Boolean, Copias As Int32, Fecha As DateTime, Datos As Object)
        ' Hiding every parameter keeps preview and printing from prompting for values. Fecha is
        ' set again here for reports that did not come through ImprimirPlantilla.
        For Each p In xr.Parameters
            p.Visible = False
            If p.Name = "Fecha" Then p.Value = Fecha
        Next
        xr.DataSource = Datos
        xr.CreateDocument(True)
        If ImpresoraPredeterminada Then
            ' Copias of 0, 1 or a negative number prints one copy. For Copias = 3, NumeroCopias
            ' becomes 3 and xr_StartPrint copies it into PrinterSettings.Copies when printing
            ' starts.
            If Copias < 2 Then
                NumeroCopias = 1
                xr.Print()
            Else
                NumeroCopias = Copias
                AddHandler xr.PrintingSystem.StartPrint, AddressOf xr_StartPrint
                xr.Print()
            End If
        Else
            ' Without the default printer the user chooses printer and copies in the dialog, so
            ' Copias is ignored.
            xr.PrintDialog()
        End If
    End Sub
    ''' <summary>
    ''' Runs on StartPrint, once the print document exists, which is the point where its copy count
    ''' can be set.
    ''' </summary>
    Private Shared Sub xr_StartPrint(sender As Object, e As PrintDocumentEventArgs)
        e.PrintDocument.PrinterSettings.Copies = NumeroCopias
    End Sub

End Class

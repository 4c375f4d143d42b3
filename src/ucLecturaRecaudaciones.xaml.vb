' Downloads each enabled collection machine's daily .emt files over FTP, stores the new ones,
' turns their lines into recaudaciones rows and shows the deposits and cash withdrawals read, with
' any incidences, in two grids. EstableceDCPrincipal drives the whole read through
' LeeRecaudaciones, which needs the bd and bdRecaud contexts that ObtieneBD opens. The read runs
' in two passes: first it fetches and stores the files, then it processes every pending stored
' file line by line. For each line it checks sequence continuity, links operators and liquidators
' to entidades, updates conciliations and matches withdrawals against open deposits. The Recs
' field is shared by the main grid, the discard action and the reload, while Enlazar opens detail
' screens from links in either grid.
Imports System.Data.Objects.SqlClient
Imports System.IO
Imports bdVelsaNor
Imports bdRecaudacion
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports tsl5
Imports tsl5.Extensiones
Imports DevExpress.Xpf.Editors.Settings
Imports bdVelsaNor.Utilidades
Imports FluentFTP
Imports DevExpress.Xpf.Core
Imports bdVelsaNor.Estados
Imports tsWPF

Public Class ucLecturaRecaudaciones
    Inherits tsUserControl

    ''' <summary>
    ''' Main context, set by ObtieneBD; every query and save in LeeRecaudaciones and in the link and
    ''' action handlers goes through it.
    ''' </summary>
    Dim bd As velsanorEntities
    ''' <summary>
    ''' Second context, opened on database index 2 and only passed to entidades.CrearEntidad when a
    ''' line names an operator or liquidator not yet in entidades.
    ''' </summary>
    Dim bdRecaud As RecaudacionEntities
    ''' <summary>
    ''' Records read in the current session that the main grid shows. LeeRecaudaciones appends to
    ''' this same list and returns it, so rows from an earlier call remain when EstableceDCPrincipal
    ''' assigns the result back.
    ''' </summary>
    Dim Recs As New List(Of recaudaciones)

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    ''' <summary>
    ''' Fixed identifiers the tsUserControl base reads for this screen, its description and its base
    ''' table.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "LecturaRecaudaciones"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Recaudaciones"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "recaudaciones"
        End Get
    End Property

    ''' <summary>
    ''' Fills the container's action combo with the single action, id 1, that EjecutarAccion
    ''' handles, and preselects it.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        Dim l As New List(Of Accion)
        l.Add(New Accion With {.idAccion = 1, .Descripcion = "DESCARTAR DEPÓSITOS CON INCIDENCIAS SELECCIONADOS"})
        ContenedorAplicacion.cbAcciones.ItemsSource = l
        ContenedorAplicacion.beAcciones.EditValue = l.First.idAccion
    End Sub
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Lectura Recaudaciones"
    End Sub
    ''' <summary>
    ''' The screen is read-only: saving and the state selector are hidden and refresh is disabled.
    ''' </summary>
    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
        HabilitarRefresco = False
    End Sub
    ''' <summary>
    ''' Loads the records and binds them to both the DataContext and the main grid. Any error from
    ''' the read is logged and shown, and eSoloLectura is returned in every case, so the screen
    ''' never enters an editing state.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False,
                                                   Optional Refrescar As Boolean = False) As EstadosAplicacion
        Try
            Recs = LeeRecaudaciones()
            Me.DataContext = Recs
            gc.ItemsSource = Recs
            HabilitarRefresco = False

        Catch ex As Exception
            ErrorNoControladoAp(ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
        Return EstadosAplicacion.eSoloLectura
    End Function

    ''' <summary>
    ''' Returns Recs after two passes. Pass one downloads, for each enabled machine, one file per
    ''' day up to today. Pass two parses every stored file that has no errors, is unprocessed and is
    ''' dated on or after VAR.FECINICIO. Problems are added to Incidencias, which is bound to the
    ''' incidence grid at the end. Any exception is wrapped and rethrown, and the splash screen is
    ''' closed in Finally.
    ''' </summary>
    Public Function LeeRecaudaciones() As List(Of recaudaciones)

        Try
            Dim contErrores As Integer = 0
            Dim NumOk As Integer = 0
            ' Server time is read once and reused as the timestamp for every file, record and
            ' incidence of this run.
            Dim Ahora As Date = AhoraSqlServer(bd)
            Dim Incidencias As New List(Of incidenciaslecturasrecaudaciones)
            ' A splash still open from an earlier step is closed so the new one starts cleanly.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXSplashScreen.Show(Of SplashScreenJalberen)()
            DXSplashScreen.SetState("Descargando Ficheros de las recaudadoras ...")
            entidades.ActualizaConductores(Comun.dcn.BasesDatos(2), Comun.dcn.BasesDatos(0))
            'Bajamos las recaudaciones del día
            Dim host As String = bd.enumeraciones.First(Function(x) x.Codigo = "FTP.SERVIDOR").ValorAlfabetico1
            ' FTP settings come from enumeraciones rows. First throws if any of the four codes is
            ' missing.
            Dim port As Integer = bd.enumeraciones.First(Function(x) x.Codigo = "FTP.PUERTO").ValorNumerico1
            Dim username As String = bd.enumeraciones.First(Function(x) x.Codigo = "FTP.USUARIO").ValorAlfabetico1
            Dim password As String = bd.enumeraciones.First(Function(x) x.Codigo = "FTP.PASSWD").ValorAlfabetico1
            Dim c As New FtpClient(host, port, username, password)

            ' AutoPassive lets FluentFTP try the passive connection modes the server supports.
            c.DataConnectionType = FtpDataConnectionType.AutoPassive
            Dim Maq As List(Of maquinasrecaudadoras) = bd.maquinasrecaudadoras.Where(Function(x) x.Deshabilitada = False).ToList
            For Each Maquina In Maq
                ' Downloads start at the date of the newest stored file for the machine, or at the
                ' machine's FechaInicio if it has none. The newest day is fetched again because
                ' that file may have grown since it was stored.
                Dim FechaRecFichero As Date = Maquina.FechaInicio
                Dim ff As ficherosrecaudadoras = bd.ficherosrecaudadoras.Where(Function(x) x.idMaquina = Maquina.idMaquina).OrderByDescending(Function(x) x.Fecha).FirstOrDefault
                If Not ff Is Nothing Then
                    FechaRecFichero = ff.Fecha
                End If
                ' Walks one day at a time up to today inclusive, building names of the form
                ' DirectorioDatos_yyyyMMdd.emt.
                While FechaRecFichero <= DateAndTime.Now.Date
                    Dim nf As String = Maquina.DirectorioDatos & "_" & FechaRecFichero.ToString("yyyyMMdd") & ".emt"
                    Try
                        Dim ms As New MemoryStream
                        If c.Download(ms, nf) Then
                            Dim sha1Fichero As String = crypt.SHA1(ms.ToArray)
                            ' A file is stored only if no row for the same machine and day has the
                            ' same SHA1. A re-downloaded unchanged file is skipped, while a
                            ' changed one for the same day is added as another row.
                            If Not bd.ficherosrecaudadoras.Any(Function(x) x.idMaquina = Maquina.idMaquina And x.Fecha = FechaRecFichero And x.SHA1 = sha1Fichero) Then
                                Dim nff As New ficherosrecaudadoras
                                With nff
                                    bd.ficherosrecaudadoras.AddObject(nff)
                                    ' Only the part after the last "/" of the remote path is kept
                                    ' as the file name.
                                    .NombreFichero = nf.Split("/").Last
                                    .Fecha = FechaRecFichero
                                    .FechaLectura = Ahora
                                    .Fichero = ms.ToArray
                                    .maquinasrecaudadoras = Maquina
                                    .SHA1 = sha1Fichero
                                    .ContieneErrores = False
                                    .Version = ""
                                End With
                            End If
                        Else
                            ' A missing file counts as an incidence only for past days, since
                            ' today's file may not exist yet.
                            If FechaRecFichero < DateAndTime.Now.Date Then
                                contErrores += 1
                                Dim nin As New incidenciaslecturasrecaudaciones
                                nin.Incidencia = "No existe el fichero " & nf & " de la máquina " & Maquina.Descripcion & "."
                                nin.Fecha = Ahora
                                Incidencias.Add(nin)
                            End If
                        End If
                        ' Saving after each day keeps the files already downloaded even if a later
                        ' day fails.
                        bd.SaveChanges()
                    Catch ex As Exception
                        contErrores += 1
                        Dim nin As New incidenciaslecturasrecaudaciones
                        ' The exception message is cut to at most 400 characters, so a
                        ' 1000-character message keeps its first 400.
                        nin.Incidencia = "Error en la copia del  fichero " & nf & " máquina " & Maquina.Descripcion & ". Error:" & ex.Message.Substring(0, Math.Min(400, ex.Message.Length))
                        nin.Fecha = Ahora
                        Incidencias.Add(nin)
                    End Try

                    FechaRecFichero = FechaRecFichero.AddDays(1)
                End While
            Next

            c.Disconnect()

            Dim ents = bd.entidades.ToList
            ' Start of the closing period. FechaStringADate returns a nullable, and .Value throws
            ' if the stored text yields no date.
            Dim FechaIniciodeCierre As Date = bd.enumeraciones.First(Function(x) x.Codigo = "VAR.FECINICIO").ValorAlfabetico1.FechaStringADate(True).Value
            Dim fr = bd.ficherosrecaudadoras.Where(Function(x) x.ContieneErrores = False And x.FechaProcesado Is Nothing And x.Fecha >= FechaIniciodeCierre).ToList
            NumOk = 0
            Dim idOrigen As String = ""
            For Each f In fr
                ' NumOk here is the position of the current file, used only in the progress text
                ' as "n of total".
                NumOk += 1
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
                DXSplashScreen.SetState("Procesando fichero " & f.NombreFichero & " (" & NumOk.ToString & " de " & fr.Count.ToString & ")")
                Dim NumeroLinea As Integer = 0
                Dim SecuenciaEsperada As Integer = 0
                ' OverwriteChanges makes the following queries refresh tracked recaudaciones from
                ' the store, so the records saved for earlier files are seen with their stored
                ' values.
                bd.recaudaciones.MergeOption = System.Data.Objects.MergeOption.OverwriteChanges
                ' The expected sequence starts after the highest idOrigen already stored for the
                ' machine. With no rows it stays 0, which the sequence check below treats as "take
                ' the first value read".
                Dim UltimoReg = bd.recaudaciones.Where(Function(X) X.ficherosrecaudadoras.idMaquina = f.idMaquina).OrderByDescending(Function(X) X.idOrigen).FirstOrDefault
                If Not UltimoReg Is Nothing Then
                    SecuenciaEsperada = UltimoReg.idOrigen + 1
                End If
                Try
                    Dim sr As New StreamReader(New MemoryStream(f.Fichero))
                    While sr.Peek <> -1
                        NumeroLinea += 1
                        Dim linea As String = sr.ReadLine()
                        DXSplashScreen.SetState("Procesando fichero " & f.NombreFichero & " (" & NumOk.ToString & " de " & fr.Count.ToString & ") Línea " & NumeroLinea.ToString)
                        Dim r As New RegistrosRecaudaciones(linea, f.Fecha)
                        ' An existing record is matched by sequence number and machine, not by
                        ' file, so the same line found again in a re-downloaded file is matched to
                        ' the record already stored.
                        Dim r1 As recaudaciones = bd.recaudaciones.Where(Function(x) x.idOrigen = r.Secuencia And x.ficherosrecaudadoras.idMaquina = f.idMaquina).FirstOrDefault
                        Dim Grabar As Boolean = True
                        ' A new sequence is only inserted when the line's SHA1 check passes.
                        ' Otherwise an incidence is raised and Grabar stays False.
                        If r1 Is Nothing Then
                            If r.Sha1Correcto Then
                                r1 = New recaudaciones
                                bd.recaudaciones.AddObject(r1)
                            Else
                                Dim ni As New incidenciaslecturasrecaudaciones
                                Incidencias.Add(ni)
                                ni.Fecha = Ahora
                                ni.ficherosrecaudadoras = f
                                ni.NumeroLineaError = NumeroLinea
                                ni.Linea = linea
                                ni.Incidencia = "Sha1 no corresponde."
                                Grabar = False
                                bd.SaveChanges()
                            End If
                        Else
                            ' For an existing record, an identical line is skipped silently. A
                            ' different line in the same file at the same line number is reported
                            ' as modified but still rewritten, because Grabar stays True. Any
                            ' other mismatch is reported and the line is not saved.
                            If r1.Linea <> linea Then
                                Dim ni As New incidenciaslecturasrecaudaciones
                                ni.Fecha = Ahora
                                ni.ficherosrecaudadoras = f
                                ni.NumeroLineaError = NumeroLinea
                                ni.Linea = linea
                                Incidencias.Add(ni)
                                If r1.ficherosrecaudadoras.NombreFichero = f.NombreFichero And NumeroLinea = r1.NumeroLineaFichero Then
                                    ni.Incidencia = "Linea modificada."
                                    ni.recaudaciones = r1
                                Else
                                    If r1.ficherosrecaudadoras.NombreFichero = f.NombreFichero Then
                                        ni.Incidencia = "registros insertados/eliminados."
                                    Else
                                        ni.Incidencia = "Secuencia " & r.Secuencia & " duplicada."
                                    End If
                                    Grabar = False
                                End If
                                bd.SaveChanges()
                            Else
                                Grabar = False
                            End If
                        End If
                        ' Every saved line starts as eNoLeida. The checks below may change Estado,
                        ' and any other final value marks the file as having errors.
                        If Grabar Then
                            Try
                                r1.FechaCreacion = Ahora
                                r1.idUsuarioCreador = idUsuario
                                r1.Estado = EstadosRecaudacion.eNoLeida

                                r1.EstadoLectura = EstadosRecaudacion.eNoLeida
                                r1.FormaInsercion = FormasInsercion.eLectura
                                r1.ficherosrecaudadoras = f
                                r1.Linea = linea
                                r1.FechaLecturaContadora = r.FechaOperacion
                                r1.idOrigen = r.Secuencia
                                r1.NumeroLineaFichero = NumeroLinea
                                r1.Tipo = r.Tipo
                                r1.CodigoOperacion = r.CodigoOperacion
                                r1.FechaContable = r.FechaContable
                                r1.Importe = r.Importe
                                r1.ImporteBilletes = r.ImporteBilletes
                                r1.ImporteMonedas = r.ImporteMonedas
                                ' Operators and liquidators of EXCHANGE lines are created as
                                ' TIPENT.EMPREC entities, and all others as TIPENT.CONDUCTORES.
                                Dim TipoEntidad As String = "TIPENT.CONDUCTORES"
                                If r1.CodigoOperacion = "EXCHANGE" Then
                                    TipoEntidad = "TIPENT.EMPREC"
                                End If
                                ' Entities are looked up by their origin id in the list loaded
                                ' once before the file loop. The list is passed to CrearEntidad
                                ' whenever an id is not found.
                                Dim ent As entidades = If(r.idOperador.HasValue, ents.FirstOrDefault(Function(x) x.idEntidadOrigen = r.idOperador), Nothing)
                                If ent Is Nothing And Not r.idOperador Is Nothing Then
                                    ent = entidades.CrearEntidad(bd, bdRecaud, r.idOperador, TipoEntidad, ents)
                                End If
                                If Not ent Is Nothing Then
                                    r1.idOperador = ent.idEntidad
                                    r1.entidades1 = ent
                                End If
                                ' A deposit needs both a liquidator and a FechaContable. Without
                                ' them it gets eErrorConductorNoExiste or eErrorFechaContableNula.
                                If r.Tipo = TipoRecaudacion.eDeposito Then
                                    If r.idLiquidador Is Nothing Then
                                        r1.Estado = EstadosRecaudacion.eErrorConductorNoExiste
                                        r1.NombrePersonaLeido = ""
                                    Else
                                        Dim ent2 As entidades = ents.FirstOrDefault(Function(x) x.idEntidadOrigen = r.idLiquidador)
                                        If ent2 Is Nothing Then
                                            ent2 = entidades.CrearEntidad(bd, bdRecaud, r.idLiquidador, TipoEntidad, ents)
                                        End If
                                        If Not r1.FechaContable Is Nothing Then
                                            r1.NombrePersonaLeido = ent2.Nombre
                                            r1.entidades = ent2
                                            r1.idLiquidador = ent2.idEntidad
                                            ' The accounting date must lie between the closing
                                            ' start date and today. The conciliation lookup below
                                            ' still runs and may change Estado again.
                                            If r.FechaContable < FechaIniciodeCierre Then
                                                r1.Estado = EstadosRecaudacion.eErrorFechaContableMenorFechaInicioCierre
                                            ElseIf r.FechaContable > Ahora.Date Then
                                                r1.Estado = EstadosRecaudacion.eErrorFechaContableMayorFechaActual
                                            End If
                                            ' A deposit joins the conciliation of its liquidator
                                            ' and accounting date if one exists. If that
                                            ' conciliation is already invoiced, the deposit is
                                            ' flagged eErrorPagoConfirmado and the conciliation is
                                            ' set back to ePreConciliado.
                                            If bd.conciliaciones.Any(Function(x) x.idLiquidador = ent2.idEntidad And x.FechaContable = r.FechaContable) Then
                                                Dim con As conciliaciones = bd.conciliaciones.First(Function(x) x.idLiquidador = ent2.idEntidad And x.FechaContable = r.FechaContable)
                                                r1.idConciliacion = con.idConciliacion
                                                If Not con.idFactura Is Nothing Then
                                                    r1.Estado = EstadosRecaudacion.eErrorPagoConfirmado
                                                    con.Estado = EstadosConciliacion.ePreConciliado
                                                Else
                                                    con.TotalRecaudacion += r1.Importe
                                                    ' The difference is the rounded sum of both totals.
                                                    ' For example, TotalRecaudacion 100.004 and
                                                    ' TotalLiquidacion -100 give Math.Round(0.004, 2) =
                                                    ' 0.
                                                    con.Diferencia = Math.Round(con.TotalRecaudacion + con.TotalLiquidacion, 2)
                                                    Dim MinimoAdmitible As Double = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.MINIMOADMITIBLE").ValorNumerico1
                                                    Dim PorcentajeDiferencia As Integer = bd.enumeraciones.First(Function(x) x.Codigo = "CONC.PORCENTAJEDIFERENCIA").ValorNumerico1
                                                    Comun.ProcesaConciliacion(con, MinimoAdmitible, PorcentajeDiferencia, AhoraSqlServer(Nothing).Date)
                                                    ' ProcesaConciliacion may leave the conciliation in
                                                    ' eBloqueado. It is moved to ePendiente here so it
                                                    ' stays open after the new deposit.
                                                    If con.Estado = EstadosConciliacion.eBloqueado Then
                                                        con.Estado = EstadosConciliacion.ePendiente
                                                    End If
                                                End If
                                            End If
                                        Else
                                            r1.Estado = EstadosRecaudacion.eErrorFechaContableNula
                                        End If
                                    End If
                                    ' EstadoLectura keeps the state reached at read time, while
                                    ' Estado may be changed later, for example by the withdrawal
                                    ' check below.
                                    r1.EstadoLectura = r1.Estado
                                Else
                                    ' For lines other than deposits the liquidator is optional and
                                    ' no date or conciliation checks are made.
                                    If Not r.idLiquidador Is Nothing Then
                                        Dim ent2 As entidades = ents.FirstOrDefault(Function(x) x.idEntidadOrigen = r.idLiquidador)
                                        If ent2 Is Nothing Then
                                            ent2 = entidades.CrearEntidad(bd, bdRecaud, r.idLiquidador, TipoEntidad, ents)
                                        End If
                                        r1.idLiquidador = ent2.idEntidad
                                        r1.NombrePersonaLeido = ent2.Nombre
                                        r1.entidades = ent2
                                    End If
                                    r1.FechaContable = r.FechaContable
                                End If
                                If r1.Estado <> EstadosRecaudacion.eNoLeida Then
                                    f.ContieneErrores = True
                                    f.FechaProcesado = Ahora
                                    Dim ni As New incidenciaslecturasrecaudaciones
                                    ni.Fecha = Ahora
                                    ' The incidence text is the state's enum name, with any
                                    ' underscores replaced by spaces.
                                    ni.Incidencia = CType(r1.Estado, EstadosRecaudacion).ToString.Replace("_", " ")
                                    ni.ficherosrecaudadoras = f
                                    ni.recaudaciones = r1
                                    ni.NumeroLineaError = NumeroLinea
                                    ni.Linea = linea
                                    Incidencias.Add(ni)
                                End If
                                ' Operation codes other than DEPOSIT and EXCHANGE are reported,
                                ' but the record is still saved.
                                If Not r.CodigoOperacion = "DEPOSIT" And Not r.CodigoOperacion = "EXCHANGE" Then
                                    Dim ninc As New incidenciaslecturasrecaudaciones
                                    ninc.Fecha = Ahora
                                    ninc.Incidencia = "Código de operación " & r.CodigoOperacion
                                    ninc.ficherosrecaudadoras = f
                                    ninc.recaudaciones = r1
                                    ninc.NumeroLineaError = NumeroLinea
                                    ninc.Linea = linea
                                    Incidencias.Add(ninc)
                                End If

                                ' A jump forward or backward is reported, and the expected value
                                ' goes on from the sequence read: expected 10 and read 10, 15 or 7
                                ' gives 11, 16 or 8.
                                If SecuenciaEsperada < r.Secuencia And SecuenciaEsperada > 0 Then
                                    Dim nin As New incidenciaslecturasrecaudaciones
                                    nin.Fecha = Ahora
                                    nin.Incidencia = "Hay un salto en la secuencia de registros. Se esperaba " & SecuenciaEsperada & " y se encontró " & r.Secuencia.ToString
                                    nin.ficherosrecaudadoras = f
                                    nin.recaudaciones = r1
                                    nin.NumeroLineaError = NumeroLinea
                                    nin.Linea = linea
                                    Incidencias.Add(nin)
                                    SecuenciaEsperada = r.Secuencia + 1
                                ElseIf SecuenciaEsperada > r.Secuencia Then
                                    Dim nin As New incidenciaslecturasrecaudaciones
                                    nin.Fecha = Ahora
                                    nin.Incidencia = "Secuencia " & r.Secuencia.ToString & " Leida menor de la que se esperaba (" & SecuenciaEsperada & ")"
                                    nin.ficherosrecaudadoras = f
                                    nin.NumeroLineaError = NumeroLinea
                                    nin.Linea = linea
                                    nin.recaudaciones = r1
                                    Incidencias.Add(nin)
                                    SecuenciaEsperada = r.Secuencia + 1
                                Else
                                    If SecuenciaEsperada = 0 Then
                                        SecuenciaEsperada = r.Secuencia + 1
                                    Else
                                        SecuenciaEsperada += 1
                                    End If
                                End If
                            Catch ex As Exception
                                ' A failure while filling the record flags the file as having
                                ' errors and processed. The message is kept up to 512 characters.
                                f.ContieneErrores = True
                                f.FechaProcesado = Ahora
                                contErrores += 1
                                Dim nin As New incidenciaslecturasrecaudaciones
                                nin.recaudaciones = r1
                                nin.Fecha = Ahora
                                nin.Incidencia = ex.Message.Substring(0, Math.Min(512, ex.Message.Length))
                                nin.ficherosrecaudadoras = f
                                nin.NumeroLineaError = NumeroLinea
                                nin.Linea = linea
                                Incidencias.Add(nin)
                            End Try
                            ' Saved before the withdrawal step. That step writes r1.idRecaudacion
                            ' into deposit rows, so the record must already be stored, in case its
                            ' key is generated by the database.
                            bd.SaveChanges()
                            If r.Tipo = TipoRecaudacion.eRetiradaEfectivo Then
                                If r.ImporteBilletes <> 0 Then
                                    ' A note withdrawal claims every deposit of the same machine
                                    ' not yet linked to a note withdrawal. It is flagged when the
                                    ' rounded sum of their note amounts plus the withdrawal's own
                                    ' amount is not zero. For example, deposits of 50 and 30.5
                                    ' give 80.5, so a withdrawal of -80.5 matches and one of 80.5
                                    ' does not.
                                    Dim l = (From x In bd.Depositos
                                            Where x.idRetiradaBilletes.HasValue = False And x.ficherosrecaudadoras.idMaquina = f.idMaquina).ToList
                                    Dim RetAjuste As Double = Math.Round(l.Sum(Function(x) x.ImporteBilletes), 2, MidpointRounding.AwayFromZero)
                                    For Each d As recaudaciones In l
                                        d.idRetiradaBilletes = r1.idRecaudacion
                                    Next
                                    If RetAjuste + r1.ImporteBilletes <> 0 Then
                                        Dim nRetirada = New incidenciaslecturasrecaudaciones
                                        nRetirada.Fecha = Ahora
                                        nRetirada.Incidencia = "La retirada de billetes no coincide con el importe depositado"
                                        nRetirada.ficherosrecaudadoras = f
                                        nRetirada.NumeroLineaError = NumeroLinea
                                        nRetirada.Linea = linea
                                        nRetirada.recaudaciones = r1
                                        Incidencias.Add(nRetirada)
                                        r1.Estado = EstadosRecaudacion.eErrorDepositosConRetiradas
                                    End If
                                    bd.SaveChanges()
                                End If
                                If r.ImporteMonedas <> 0 Then
                                    Dim l = (From x In bd.Depositos
                                            Where x.idRetiradaMonedas.HasValue = False And x.ficherosrecaudadoras.idMaquina = f.idMaquina).ToList
                                    Dim RetAjuste As Double = Math.Round(l.Sum(Function(x) x.ImporteMonedas), 2, MidpointRounding.AwayFromZero)
                                    For Each d As recaudaciones In l
                                        d.idRetiradaMonedas = r1.idRecaudacion
                                    Next
                                    ' Coins follow the same rule, except that a mismatch is only
                                    ' reported when the machine already has rows in
                                    ' RetiradasEfectivo.
                                    If RetAjuste + r1.ImporteMonedas <> 0 AndAlso
                                        (From x In bd.RetiradasEfectivo
                                         Where x.ficherosrecaudadoras.idMaquina = f.idMaquina).Any Then
                                        Dim nRetirada = New incidenciaslecturasrecaudaciones
                                        nRetirada.Fecha = Ahora
                                        nRetirada.Incidencia = "La retirada de monedas no coincide con el importe depositado"
                                        nRetirada.ficherosrecaudadoras = f
                                        nRetirada.NumeroLineaError = NumeroLinea
                                        nRetirada.Linea = linea
                                        nRetirada.recaudaciones = r1
                                        Incidencias.Add(nRetirada)
                                        r1.Estado = EstadosRecaudacion.eErrorDepositosConRetiradas
                                    End If
                                    bd.SaveChanges()
                                End If
                            End If

                            ' Only deposits and cash withdrawals are added to the grid list. Other
                            ' saved types are stored but not shown.
                            If r.Tipo = TipoRecaudacion.eRetiradaEfectivo Or r.Tipo = TipoRecaudacion.eDeposito Then
                                Recs.Add(r1)
                            End If
                        End If
                    End While

                    ' A file is marked processed after its last line, so the filter of pass two
                    ' skips it on later runs. A file that threw is also marked, and flagged as
                    ' having errors, in the Catch below.
                    f.FechaProcesado = Ahora
                    sr.Close()
                    bd.SaveChanges()
                Catch ex As Exception
                    f.ContieneErrores = True
                    f.FechaProcesado = Ahora
                    Dim nin As New incidenciaslecturasrecaudaciones
                    nin.Fecha = Ahora
                    nin.Incidencia = ex.Message.Substring(0, Math.Min(512, ex.Message.Length))
                    nin.ficherosrecaudadoras = f
                    ' NumeroLinea here is the last line reached before the exception.
                    nin.NumeroLineaError = NumeroLinea
                    Incidencias.Add(nin)
                    bd.SaveChanges()

                End Try
            Next

            ' The splash may have been closed during processing, so it is shown again for the
            ' provisional balance step.
            If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
            DXSplashScreen.SetState("Actualizando Saldo Provisional ...")
            ' The provisional balance is recalculated on every run, including runs that read no
            ' files.
            Comun.RecalculaSaldoProvisional(bd)

            ' The incidence group is expanded only when there is something to show.
            If Incidencias.Count > 0 Then
                lgIncidencias.IsCollapsed = False
                gcIncidencias.ItemsSource = Incidencias
            End If
            If Recs.Count = 0 Then
                ' The splash is closed first so it does not stay over the message box.
                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                DXMessageBox.Show("No hay recaudaciones pendientes de lectura", "Atención")
            End If
            Return Recs
        Catch ex As Exception
            ' The original exception is kept as InnerException. EstableceDCPrincipal catches this
            ' and shows the message.
            Throw New Exception(ex.Message, ex)
        Finally
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Function
    ''' <summary>
    ''' Opens both contexts. LeeRecaudaciones and ObtienePermisos use bd, so this must run before
    ''' them.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = bdVelsaNor.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), True)
        bdRecaud = bdRecaudacion.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(2))
        Return bd
    End Function
    ''' <summary>
    ''' Starts from the ADMINISTRATIVOS permissions for the user and removes delete, new and modify,
    ''' so the screen stays read-only whatever the group grants.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", idUsuario)
        p.Eliminar = False
        p.Nuevos = False
        p.Modificar = False
        Return p
    End Function
    ''' <summary>
    ''' Handles link clicks in both grids by comparing the lowercased column field name. For
    ''' idRecaudacion, the view named "tv" means the main grid and any other view means the
    ''' incidence grid.
    ''' </summary>
    Private Sub ucLecturaRecaudaciones_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Select Case Celda.Column.FieldName.ToLower
            Case ("idRecaudacion").ToLower
                Dim idRecaudacion As Integer?
                If Celda.View.Name.ToLower = "tv" Then
                    idRecaudacion = CType(gc.CurrentItem, recaudaciones).idRecaudacion
                Else
                    idRecaudacion = CType(gcIncidencias.CurrentItem, incidenciaslecturasrecaudaciones).idRecaudacion
                End If
                If idRecaudacion.HasValue Then
                    Dim r As recaudaciones = bd.recaudaciones.First(Function(x) x.idRecaudacion = idRecaudacion)
                    ' Deposits open the deposit screen and cash withdrawals the withdrawal screen.
                    ' Records of any other type open nothing.
                    Select Case r.Tipo
                        Case TipoRecaudacion.eDeposito
                            Dim l1 As New ucRecaudacion(idRecaudacion)
                            Comun.AbrirAP(l1, "")
                        Case TipoRecaudacion.eRetiradaEfectivo
                            Dim l1 As New ucRetiradaEfectivo(idRecaudacion)
                            Comun.AbrirAP(l1, "")
                    End Select
                End If
            Case ("entidades.nombre").ToLower
                ' The entity opened is the liquidator, whose name is shown through the entidades
                ' navigation.
                Dim idEnt As Integer? = CType(gc.CurrentItem, recaudaciones).idLiquidador
                If idEnt.HasValue Then
                    Dim l As New ucEntidad(idEnt)
                    Comun.AbrirAP(l, "")
                End If
            Case ("ficherosrecaudadoras.nombrefichero").ToLower
                Dim ni As incidenciaslecturasrecaudaciones = gcIncidencias.CurrentItem
                ' The stored file bytes are written to a random directory under the original name.
                ' Process.Start then opens the file with the program associated to its extension.
                Dim NomFichero As String = tsl5.Utilidades.ObtieneDirectorioAleatorio() & "\" & ni.ficherosrecaudadoras.NombreFichero
                tsl5.Utilidades.ByteArrayAFichero(ni.ficherosrecaudadoras.Fichero, NomFichero, True)
                Process.Start(NomFichero)

        End Select
    End Sub
    ''' <summary>
    ''' Only action 1, the discard action set up in EstableceDataContextSecundarios, is handled. The
    ''' grid is refreshed only when the discard reports success.
    ''' </summary>
    Private Sub ucLecturaRecaudaciones_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1
                'Descartar recaudaciones con incidencias
                If Comun.DescartaRecaudacionesConIncidencias(bd, ObtieneRecaudacionesSeleccionadas) Then
                    ObtieneRecaudacionesNoDescartadas()
                End If
        End Select
    End Sub
    Private Sub ObtieneRecaudacionesNoDescartadas()
        ' Filters the in-memory Recs by Estado without querying the database again. The grid gets
        ' a lazily evaluated sequence over Recs.
        gc.ItemsSource = Recs.Where(Function(x) x.Estado <> EstadosRecaudacion.eDesestimadoDepositoInvalido)
    End Sub
    Private Function ObtieneRecaudacionesSeleccionadas() As List(Of recaudaciones)
        ' The rows currently selected in the main grid, cast to recaudaciones.
        Return gc.ElementosSeleccionados.Cast(Of recaudaciones).ToList
    End Function
End Class

' Loads stored report layouts and shows them, lists the templates a user may see, and takes
' per-record edit locks, all through the bdVelsaNor entity model. The public MuestraImpresos turns
' a template id into its row and passes it to the private overload. That overload rebuilds the
' XtraReport from the layout bytes and fills its parameters and data source. It then either writes
' a PDF or opens a preview panel in the given document group. BloqueaRegistro opens its own
' connection and checks the lock holder's session against the current idSesion.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking

Partial Public Class Comun
    ''' <summary>
    ''' Errors, including a missing template, are shown in a message box and not passed to the
    ''' caller.
    ''' </summary>
    Friend Shared Sub MuestraImpresos(bd As bdVelsaNor.velsanorEntities, idPlantilla As Integer, Datasource As Object, GrupoDocumentos As DocumentGroup, dc As DevExpress.Xpf.Docking.DockController, FicheroDestino As String, Optional Parametros As System.Collections.Hashtable = Nothing, Optional MostrarPanelParametros As Boolean = False)
        Try

            ' For an Integer, Nothing compares as zero, so an id of 0 is refused here.
            If idPlantilla = Nothing Then
                Throw New Exception("Seleccione primero la plantilla a imprimir")
            End If

            ' OverwriteChanges makes the query reload the row from the store and replace any
            ' cached values, so layout edits saved elsewhere are picked up.
            bd.plantillas.MergeOption = Objects.MergeOption.OverwriteChanges
            ' First throws when no row has this id, and the Catch below reports it.
            Dim pl As bdVelsaNor.plantillas = bd.plantillas.Where(Function(x) x.idPlantilla = idPlantilla).First()
            Dim nombre As String = pl.enumeraciones.Codigo


            MuestraImpresos(bd, pl, Datasource, GrupoDocumentos, dc, FicheroDestino, Parametros, MostrarPanelParametros)

        Catch ex As Exception
            DXMessageBox.Show(ex.Message + vbCrLf + ex.ToString + vbCrLf + ex.StackTrace, "Atención", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Shared Sub MuestraImpresos(bd As bdVelsaNor.velsanorEntities, pl As bdVelsaNor.plantillas, Datasource As Object, GrupoDocumentos As DocumentGroup, dc As DevExpress.Xpf.Docking.DockController, FicheroDestino As String, Parametros As System.Collections.Hashtable, MostrarPanelParametros As Boolean)
        Dim Informe = New DevExpress.XtraReports.UI.XtraReport
        Try

            ' The stored bytes are decoded as UTF-8 text and written into a memory stream for
            ' FromStream to read.
            Dim DiseñoInforme As String = System.Text.ASCIIEncoding.UTF8.GetString(pl.ficheros.Fichero)

            Using writer As New System.IO.StreamWriter(New System.IO.MemoryStream())
                writer.Write(DiseñoInforme)
                writer.Flush()
                ' The stream must be rewound after writing, or FromStream would start reading at
                ' the end and find no layout.
                writer.BaseStream.Position = 0
                Try
                    Informe = DevExpress.XtraReports.UI.XtraReport.FromStream(writer.BaseStream, True)
                Catch exx As Reflection.ReflectionTypeLoadException
                    Dim Mensaje As String = ""
                    For Each exSub As Exception In exx.LoaderExceptions
                        Mensaje = Mensaje & exSub.Message & vbCrLf
                        If Not exSub.InnerException Is Nothing Then
                            Mensaje = Mensaje & exSub.InnerException.Message & vbCrLf
                        End If
                    Next
                    MsgBox(Mensaje)
                    Exit Sub
                End Try
            End Using

            Try
                ' If the layout has no "Fecha" parameter, First throws and the empty Catch ignores
                ' it, so such layouts still load.
                Dim prFecha = From p As DevExpress.XtraReports.Parameters.Parameter In Informe.Parameters
                             Where p.Name = "Fecha"
                             Select p
                prFecha.First.Value = Now
                prFecha.First.Visible = False
            Catch ex As Exception

            End Try

            If Parametros IsNot Nothing Then
                ' Each key is matched to a report parameter by name. A key with no match throws at
                ' First, is written to Debug, and the loop moves on to the next entry.
                For Each prm As DictionaryEntry In Parametros
                    Try
                        Dim prValue = From p As DevExpress.XtraReports.Parameters.Parameter In Informe.Parameters
                                      Where p.Name = prm.Key
                                      Select p
                        prValue.First.Value = prm.Value
                    Catch exx As Exception
                        Debug.Write(exx.Message)
                    End Try
                Next
            End If

            Informe.DataSource = Datasource

            ' VB string comparison treats Nothing as equal to "", so a missing or empty path both
            ' lead to the preview.
            If FicheroDestino <> "" Then
                Informe.ExportToPdf(FicheroDestino)
            Else
                Dim dp As New DevExpress.Xpf.Docking.DocumentPanel
                dp.Caption = pl.Descripcion

                Dim ModeloVistaPrevia As New tsWPF.tsXtraReportPreviewModel(Informe)
                ModeloVistaPrevia.IsParametersPanelVisible = MostrarPanelParametros
                ModeloVistaPrevia.AutoShowParametersPanel = MostrarPanelParametros
                ' The report's own parameter request follows the same flag as the panel, so
                ' parameters are only asked for when the panel is shown.
                Informe.RequestParameters = MostrarPanelParametros


                Dim vm As New tsWPF.ucVisualizadorInformesa
                vm.Visualizador.Model() = ModeloVistaPrevia

                ' True builds the pages in the background, so the panel can be added before every
                ' page is ready.
                Informe.CreateDocument(True)


                dp.Content = vm

                ' Closing the panel removes it from the group instead of keeping it hidden.
                dp.ClosingBehavior = ClosingBehavior.ImmediatelyRemove
                GrupoDocumentos.Items.Add(dp)
                dc.Activate(dp)
            End If

        Catch ex As Exception
            DXMessageBox.Show(ex.Message + vbCrLf + ex.ToString + vbCrLf + ex.StackTrace, "Atención", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
        End Try


    End Sub

    ''' <summary>
    ''' Only templates in group Grupo are returned, with listing-type ones left out when
    ''' IncluirTipoListado is False. Only id and description are copied out.
    ''' </summary>
    Friend Shared Function ObtienePlantillas(bd As bdVelsaNor.velsanorEntities, Grupo As String, Optional IncluirTipoListado As Boolean = True) As List(Of tsWPF.Plantilla)
        Dim lsPlantillas As IQueryable(Of bdVelsaNor.plantillas)

        If Not IncluirTipoListado Then
            lsPlantillas = From p In bd.plantillas
                           Where p.enumeraciones.Codigo = Grupo And p.TipoListado = False
        Else
            lsPlantillas = From p In bd.plantillas
                           Where p.enumeraciones.Codigo = Grupo
        End If
        Dim Lista As List(Of tsWPF.Plantilla) = New List(Of tsWPF.Plantilla)

        For Each item In lsPlantillas
            ' A template with no idPermiso is open to everyone. Otherwise the current user needs
            ' the Otros right on that permission.
            If item.idPermiso Is Nothing OrElse ObtienePermisos(bd, item.idPermiso, bdVelsaNor.Utilidades.dsc.idUsuario).Otros Then 'Nivel 1-Permiso de ver la opción
                If Not item.Oculta Then
                    Dim a As New tsWPF.Plantilla
                    a.idPlantilla = item.idPlantilla
                    a.Descripcion = item.Descripcion
                    Lista.Add(a)
                End If
            End If
        Next

        Return Lista
    End Function

    ''' <summary>
    ''' The rows are loaded into memory first, so the group test below runs in .NET instead of in
    ''' the query.
    ''' </summary>
    Friend Shared Function ObtienePlantillas(bd As bdVelsaNor.velsanorEntities, Grupos As String(), Optional IncluirTipoListado As Boolean = True) As List(Of tsWPF.Plantilla)
        Dim lsPlantillas As List(Of bdVelsaNor.plantillas)

        If Not IncluirTipoListado Then
            lsPlantillas = (From p In bd.plantillas
                           Where p.TipoListado = False).ToList
        Else
            lsPlantillas = (From p In bd.plantillas).ToList
        End If
        Dim Lista As List(Of tsWPF.Plantilla) = New List(Of tsWPF.Plantilla)
        For Each item In lsPlantillas
            ' AndAlso short-circuits, so the group code is read only when idGrupo is set. The
            ' later checks run only for rows that pass the earlier ones.
            If item.idGrupo IsNot Nothing AndAlso Grupos.Contains(item.enumeraciones.Codigo) AndAlso (item.idPermiso Is Nothing OrElse ObtienePermisos(bd, item.idPermiso, bdVelsaNor.Utilidades.dsc.idUsuario).Otros) AndAlso Not item.Oculta Then 'Nivel 1-Permiso de ver la opción
                Dim a As New tsWPF.Plantilla
                a.idPlantilla = item.idPlantilla
                a.Descripcion = item.Descripcion
                Lista.Add(a)
            End If
        Next

        Return Lista
    End Function

    ''' <summary>
    ''' Returns True when this session holds the lock on exit. Any failure, including the "Registro
    ''' bloqueado" throw, is caught and returns False.
    ''' </summary>
    Friend Shared Function BloqueaRegistro(Aplicacion As String, idRegistro As Integer) As Boolean
        Try
            Dim lsBloqueos As List(Of bdVelsaNor.bloqueos)

            ' A separate context is used, so the lock is saved without touching pending changes in
            ' the caller's context.
            Dim bd As bdVelsaNor.velsanorEntities = bdVelsaNor.Utilidades.NuevaConexion(bdVelsaNor.Utilidades.CbdVelsanor, False)


            lsBloqueos = (From x In bd.bloqueos
                         Where x.idRegistroBloqueado = idRegistro And x.Aplicacion = Aplicacion).ToList

            ' When no lock exists for this application and record, a new one is saved for the
            ' current session.
            If lsBloqueos.Count = 0 Then
                Dim blk As New bdVelsaNor.bloqueos With {.Aplicacion = Aplicacion,
                                                             .idRegistroBloqueado = idRegistro,
                                                             .idSesion = idSesion}
                bd.bloqueos.AddObject(blk)
                bd.SaveChanges()
            Else
                ' Only the first matching lock is checked. If it already belongs to this session,
                ' the result is True and nothing changes.
                If lsBloqueos.First.Sesiones.idSesion = idSesion Then
                    'Ya estaba bloqueado por esta sesión
                Else
                    ' Server time is used so the age of the session does not depend on this
                    ' machine's clock. For example, a session that logged in 65 seconds ago gives
                    ' 65 > 60 and the record is taken over, while one from 30 seconds ago gives a
                    ' throw and False.
                    Dim FechaSql As DateTime = bd.ExecuteStoreQuery(Of DateTime)("SELECT GETDATE() AS CurrentDateTime").First
                    'Si han pasados menos de 60 segundos el registro queda bloqueado
                    If FechaSql.Subtract(lsBloqueos.First.Sesiones.FechaAutenticacion.Value).TotalSeconds > 60 Then
                        'Elimino el bloqueo
                        Try
                            bd.DeleteObject(bd.Sesiones.First(Function(x) x.idSesion = lsBloqueos.First.idSesion))
                        Catch ex As Exception
                            'Por si ya no existe la sessión
                        End Try
                        ' Its locks go with it, and this session takes the record.
                        bd.bloqueos.AddObject(New bdVelsaNor.bloqueos With {.Aplicacion = Aplicacion, .idRegistroBloqueado = idRegistro, .idSesion = idSesion})
                        bd.SaveChanges()
                    Else
                        ' This throw is caught below and turned into a False result.
                        Throw New Exception("Registro bloqueado")
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

End Class

' Shows one calendar day of cash withdrawals, the collections linked to them and their incidents,
' in a read-only view. The tsWPF base control drives it: ObtieneBD fills bd, which
' EstableceDCPrincipal, ObtienePermisos and the date validation all query, so bd stays Nothing
' until ObtieneBD has run. EstableceDCPrincipal makes the day's first withdrawal the data context
' and fills three grids. The title and record id then read that data context. Clicking id or name
' cells in the grids opens the matching detail control.
Imports tsl5.Extensiones

Public Class ucRetiradaEfectivoDiaria : Inherits tsWPF.tsUserControl

#Region "Variables Generales y Enumeraciones"
    Dim bd As bdVelsaNor.velsanorEntities
    ''' <summary>
    ''' Only the date part is used; any time of day is dropped when the range is built.
    ''' </summary>
    Dim _Fecha As Date
#End Region

#Region "Constructores"
    Sub New(ByVal Fecha As Date)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

        _Fecha = Fecha

    End Sub
#End Region

#Region "Eventos Formulario"
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.EstadosAplicacion

        ' A value of 14:30 on a day gives ini at midnight of that day and fin at midnight of the
        ' next, so the filters below keep readings where ini <= time < fin.
        Dim ini As New Date(_Fecha.Year, _Fecha.Month, _Fecha.Day, 0, 0, 0)
        Dim fin As Date = ini.AddDays(1)

        ' First throws when the day has no withdrawal, so the control cannot load an empty day.
        Dim x = bd.RetiradasEfectivo.First(Function(c) c.FechaLecturaContadora.Value >= ini And c.FechaLecturaContadora < fin)


        Me.DataContext = x

        ' l is a deferred query, so it is run again for the breakdown grid and again for the
        ' incidents grid.
        Dim l = bd.RetiradasEfectivo.Where(Function(c) c.FechaLecturaContadora.Value >= ini And c.FechaLecturaContadora < fin)

        gcDesglose.ItemsSource = bdVelsaNor.V_Recaudaciones.Crear(l)

        ' A collection is kept when either its recaudaciones2 or its recaudaciones3 link has a
        ' reading inside the day. Rows are ordered by the collection's own reading date.
        Dim lrec = From x1 In bd.recaudaciones
                   Where (x1.recaudaciones2.FechaLecturaContadora >= ini And
                         x1.recaudaciones2.FechaLecturaContadora < fin) Or (x1.recaudaciones3.FechaLecturaContadora >= ini And
                         x1.recaudaciones3.FechaLecturaContadora < fin)
                   Order By x1.FechaLecturaContadora



        gcRecaudaciones.ItemsSource = bdVelsaNor.V_Recaudaciones.Crear(lrec)

        ' ToList runs the query now, so the grid holds a fixed list of every incident of the day's
        ' withdrawals.
        gcIncidencias.ItemsSource = l.SelectMany(Function(x1) x1.incidenciaslecturasrecaudaciones).ToList

        Return tsWPF.EstadosAplicacion.ModificarRegistro

    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)


    End Sub

    Public Overrides Sub EstableceTitulo()

        ' Reads the data context as a recaudaciones entity, which is the object
        ' EstableceDCPrincipal assigned.
        If Estado = tsWPF.EstadosAplicacion.ModificarRegistro Then
            Dim x As bdVelsaNor.recaudaciones = Me.DataContext
            docpanel.Caption = "Retiradas Efectivo Día " & x.FechaLecturaContadora.Value.ToShortDateString
            docpanel.Tag = "Retiradas Efectivo Día " & x.FechaLecturaContadora.Value.ToShortDateString
        Else
            docpanel.Caption = "Retirada Efectivo Nuevo"
            docpanel.Tag = "Retirada Efectivo.Nuevo"
        End If


    End Sub

    Public Overrides Sub Cargado()


    End Sub


    Public Overrides Function ObtieneBD() As Object

        bd = bdVelsaNor.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd

    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        ' Starts from the ADMINISTRATIVOS group rights for the current user, then forces delete,
        ' new and modify off, whatever rights the user has.
        Dim per As tsWPF.Permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.idUsuario)
        per.Eliminar = False
        per.Nuevos = False
        per.Modificar = False

        Return per

    End Function

    Private Sub ucRetiradaEfectivoDiaria_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl

        ' The field name comes from a late-bound property on the editor's parent. Without it, no
        ' rule below is checked.
        Dim p As tsWPF.PropiedadesTS = sender.parent.propiedadests

        Try
            If Not p Is Nothing Then

                ' Clears any earlier error for this field, so a value that now passes leaves no
                ' stale error.
                ErroresValidacion.EliminaError("validando-" & p.NombreCampo)
                Dim c As bdVelsaNor.recaudaciones = Me.DataContext

                Select Case p.NombreCampo.ToLower

                    Case "fecha"
                        If e.Value Is Nothing Then
                            Throw New Exception("La Fecha es obligatoria")
                        End If


                        ' The lower bound is the VAR.FECINICIO enumeration's text parsed as a
                        ' date. The upper bound is the server's current date, so a future date
                        ' fails.
                        Dim iniVar As Date = bd.enumeraciones.First(Function(x) x.Codigo = "VAR.FECINICIO").ValorAlfabetico1.FechaStringADate(True).Value
                        Dim f As Date = e.Value
                        If f < iniVar Or f > bdVelsaNor.Utilidades.AhoraSqlServer(Nothing).Date Then Throw New Exception("La Fecha está fuera de los límites")


                End Select

            End If

        Catch ex As Exception
            ' Any exception, including a failed lookup or parse, becomes a critical validation
            ' error that shows its message.
            ev = New tsWPF.ErrorValidacion("validando-" & If(Not p Is Nothing, p.NombreCampo, ""), sender, ex.Message, ex, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            e.IsValid = False
        End Try

    End Sub

#End Region

#Region "Navegacion"

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = tsWPF.EstadosAplicacion.NuevoRegistro Then
                Return "Retiradas Efectivo.Nuevo"
            Else
                Dim c As bdVelsaNor.recaudaciones = Me.DataContext
                ' The record id is the reading date as a short date, so there is one id per day.
                Return "Retiradas Efectivo." & c.FechaLecturaContadora.Value.ToShortDateString
            End If

        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Retiradas Efectivo"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "recaudaciones"
        End Get
    End Property

#End Region

#Region "Enlazar y Desenlazar Controles"


    Private Sub ucRetiradaEfectivoDiaria_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        ' Strips the "recaudacion." prefix, so a column bound to Recaudacion.idRecaudacion matches
        ' "idrecaudacion".
        Select Case Celda.Column.FieldName.ToLower.Replace("recaudacion.", "")

            Case "idrecaudacion"
                Select Case Celda.View.Name
                    ' The breakdown grid opens the withdrawal detail. Any other view opens the
                    ' collection detail for the selected row.
                    Case "tvDesglose"
                        Dim idRec As Integer = CType(gcDesglose.CurrentItem, bdVelsaNor.V_Recaudaciones).Recaudacion.idRecaudacion
                        Dim AP As New ucRetiradaEfectivo(idRec)
                        Comun.AbrirAP(AP, "")

                    Case Else
                        Dim idRec As Integer = CType(gcRecaudaciones.CurrentItem, bdVelsaNor.V_Recaudaciones).Recaudacion.idRecaudacion
                        Dim AP As New ucRecaudacion(idRec)
                        Comun.AbrirAP(AP, "")

                End Select

            Case "idconciliacion"
                ' Value throws when the selected collection has no conciliation.
                Dim idCon As Integer = CType(gcRecaudaciones.CurrentItem, bdVelsaNor.V_Recaudaciones).Recaudacion.idConciliacion.Value
                Dim AP As New ucConciliacion(idCon)
                Comun.AbrirAP(AP, "")

            ' Both columns open the entity of the selected collection's liquidator.
            Case "nombreentidad", "numeroconductor"
                Dim idliq As Integer = CType(gcRecaudaciones.CurrentItem, bdVelsaNor.V_Recaudaciones).Recaudacion.idLiquidador.Value
                Dim AP As New ucEntidad(idliq)
                Comun.AbrirAP(AP, "")

        End Select

    End Sub



#End Region

End Class

' Hosts the reconciliation screen: it shows the rows returned by Comun.Conciliar in the main grid,
' and the incident list handed to that call in a second grid. The bd field is set only by
' ObtieneBD, and EstableceDCPrincipal and ObtienePermisos both read it, so ObtieneBD must run
' before either. Activating a grid cell opens a detail control for the current row.
Imports System
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Threading

Imports bdr = bdRecaudacion.recaudacionEntities

Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars

Imports tsWPF
Imports bdVelsaNor
Imports bdRecaudacion
Imports DevExpress.XtraReports.UI

Public Class ucConciliar
    Inherits tsWPF.tsUserControl
    Dim bd As bdVelsaNor.velsanorEntities
    Dim Recs As New List(Of recaudaciones)

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Conciliar"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Conciliaciones"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "conciliaciones"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Conciliando Liquidaciones con Recaudaciones"
    End Sub

    Public Overrides Sub Cargado()
        MyBase.HabilitarRefresco = False
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As EstadosAplicacion
        ' Starts as Nothing and is passed to Comun.Conciliar, then bound to the incidents grid as
        ' it stands after that call.
        Dim incidencias As List(Of IncidenciaConciliacion) = Nothing
        gc.ItemsSource = Comun.Conciliar(bd, incidencias)
        gcIncidencias.ItemsSource = incidencias
        Return EstadosAplicacion.Conciliar
    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Connects to the first database in Comun.dcn.BasesDatos, so whichever one is listed first
        ' is the one reconciled.
        bd = Utilidades.NuevaConexion(Comun.dcn.BasesDatos.Item(0), True)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim Perm As tsWPF.Permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", Utilidades.idUsuario)
        ' Whatever the ADMINISTRATIVOS profile grants, deleting and creating rows are always
        ' switched off on this screen.
        Perm.Eliminar = False
        Perm.Nuevos = False
        Return Perm
    End Function

    ''' <summary>
    ''' Both branches cast gc.CurrentItem to conciliaciones, so the main grid must hold those rows
    ''' or DirectCast throws. Clicks on any other column do nothing.
    ''' </summary>
    Private Sub ucConciliar_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        If Defecto Then
            'Estamos ejecutando una acción por defecto , en este caso se ejecutara la primera del grupo , que es editar el elemento actual
            Dim idConciliacion As Integer = DirectCast(gc.CurrentItem, bdVelsaNor.conciliaciones).idConciliacion
            Dim ucf As New ucConciliacion(idConciliacion)
            Comun.AbrirAP(ucf, "")
        Else
            Select Case Celda.Column.FieldName.ToLower
                Case "idconciliacion"
                    Dim idConciliacion As Integer = DirectCast(gc.CurrentItem, bdVelsaNor.conciliaciones).idConciliacion
                    Dim ucf As New ucConciliacion(idConciliacion)
                    Comun.AbrirAP(ucf, "")

                ' The column name is lowercased first, so a field such as "Entidades.Nombre" still
                ' opens the liquidator's entity.
                Case "entidades.nombre"
                    Dim idLiquidador As Integer = DirectCast(gc.CurrentItem, bdVelsaNor.conciliaciones).idLiquidador
                    Dim ucf As New ucEntidad(idLiquidador)
                    Comun.AbrirAP(ucf, "")
            End Select
        End If
    End Sub

    Private Sub ucConciliar_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
    End Sub
End Class

''' <summary>
''' One row of the incidents grid. FechaContable is nullable, so an incident with no accounting date
''' still gets a row.
''' </summary>
Public Class IncidenciaConciliacion
    Public Property Tipo As String
    Public Property FechaContable As Nullable(Of DateTime)
    Public Property id As Integer
    Public Property Incidencia As String
End Class

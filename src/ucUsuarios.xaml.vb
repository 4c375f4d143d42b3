' Lists every row of the usuarios table in grid gc and opens a ucUsuario editor for the row being
' linked. ObtieneBD fills the shared field bd with a new context, which EstableceDCPrincipal
' queries and ObtienePermisos passes on, so ObtieneBD must run before both. The loaded list serves
' as both DataContext and grid source.
Imports System.Data.Entity
Imports bdVelsaNor
Imports DevExpress.Data
Imports DevExpress.Printing.Core.PdfExport.Metafile
Imports System.Windows.Media.Animation
Imports System.Runtime.InteropServices
Imports DevExpress.Data.Filtering
Imports System.ComponentModel
Imports tsWPF

Public Class ucUsuarios
    Inherits tsUserControl

#Region "Variables y auxiliares"
    ''' <summary>
    ''' Stays Nothing until ObtieneBD assigns it.
    ''' </summary>
    Dim bd As velsanorEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Usuarios"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Usuarios"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "usuarios"
        End Get
    End Property

    Public Sub New()


        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

#End Region

#Region "Eventos De UserControl"

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Usuarios"
    End Sub

    Public Overrides Sub Cargado()

        HabilitarRefresco = True

    End Sub


    Private Sub uc_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        ' If no row is current, CType yields Nothing and reading idUsuario throws a
        ' NullReferenceException.
        Dim id As Integer = CType(gc.CurrentItem, usuarios).idUsuario
        AbrirAP(New ucUsuario(id), OtrosParametros)

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion

        ' The identity Select keeps every row, and ToList gives the grid an in-memory list instead
        ' of a deferred query.
        Dim dc = bd.usuarios.Select(Function(u) u).ToList
        Me.DataContext = dc

        gc.ItemsSource = dc

        Return EstadosAplicacion.Normal

    End Function

    Public Overrides Function ObtieneBD() As Object

        ' Always connects to the first entry of dcn.BasesDatos.
        bd = Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd

    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        ' Permissions come from the "AP.ADMINISTRADORES" key for the current user.
        Return Comun.ObtienePermisos(bd, "AP.ADMINISTRADORES", Utilidades.idUsuario)

    End Function

#End Region

End Class

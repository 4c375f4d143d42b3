' Lists stored recaudadora files in a grid, filtered by a name search and a date range, and lets
' the user open one file or print the selected rows with a template. ObtieneBD stores a new
' context in the shared field bd, which the query, permission and printing code all read, so it
' must run before them. A background refresh or the search button calls
' ObtieneFicherosRecaudadorasAsync. That method reads the filter editors, runs the query in
' ObtieneFicherosRecaudadoras and binds the result to both the grid and the DataContext.
Imports System.Windows

Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraPrinting
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports tsWPF

Imports bdVelsaNor
Imports DevExpress.Xpf.Docking

Partial Public Class ucFicherosRecaudadoras
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Set only by ObtieneBD, and replaced by a fresh connection on each call.
    ''' </summary>
    Private bd As bdVelsaNor.velsanorEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "FicherosRecaudadoras"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Fichero de Recaudadora"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "ficherosrecaudadoras"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption =
                    "Ficheros de Recaudadoras"
    End Sub

    Public Overrides Sub Cargado()
        ' The default range runs from 90 days before today up to today, both at midnight.
        teFechaInicial.EditValue = Now.Date.AddDays(-90)
        teFechaFinal.EditValue = Now.Date
        ContenedorAplicacion.siEstado.IsVisible = False
        ' Gives the base control the grid to use for row selection.
        GridSeleccion = gc
    End Sub

    ''' <summary>
    ''' Loads data only when Background is True and always reports the Lectura state, whatever the
    ''' flags are.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As tsWPF.EstadosAplicacion
        If Background Then
            ' This is an Async Sub and is not awaited, so the function returns before the grid is
            ' filled.
            ObtieneFicherosRecaudadorasAsync(bd, Background)
        End If

        Return EstadosAplicacion.Lectura
    End Function

    Public Function ObtieneFicherosRecaudadoras(ByRef DataContext As Object, ByVal BackGround As Boolean, ByVal TextoBusqueda As String, ByVal FechaInicio As Date?, ByVal FechaFin As Date?) As List(Of ficherosrecaudadoras)

        Dim ficherosrecaudadoras As IQueryable(Of ficherosrecaudadoras)
        Dim ficherosrecaudadorasList As New List(Of ficherosrecaudadoras)
        Dim reintentos = 0
        ' Makes at most four attempts in a row with no delay. The fourth failure is thrown to the
        ' caller, which shows it.
        While True

            Try

                ' The search text becomes a Dynamic LINQ where-string over NombreFichero. An empty
                ' text skips it and starts from the whole table.
                If TextoBusqueda <> "" Then
                    Dim argmts(0) As Object
                    Dim Campos() As String = {"NombreFichero"}

                    Dim cWhere As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, , Campos)

                    ficherosrecaudadoras = bd.ficherosrecaudadoras.Where(cWhere, argmts).AsQueryable()
                Else
                    ficherosrecaudadoras = bd.ficherosrecaudadoras.AsQueryable()
                End If

                ' Each bound that is Nothing is left out. When both are set, they combine as an
                ' inclusive range.
                If FechaInicio IsNot Nothing Then
                    ficherosrecaudadoras = ficherosrecaudadoras.Where(Function(l) l.Fecha >= FechaInicio)
                End If
                If FechaFin IsNot Nothing Then
                    ficherosrecaudadoras = ficherosrecaudadoras.Where(Function(l) l.Fecha <= FechaFin)
                End If

                ' The query runs here, so failures in the database call are raised inside the Try
                ' and counted by the retry loop.
                ficherosrecaudadorasList = ficherosrecaudadoras.ToList()

            Catch ex As Exception
                reintentos += 1
                If reintentos > 3 Then
                    Throw
                End If
                Continue While

            End Try
            ' This is reached only after a successful ToList.
            Exit While
        End While

        Return ficherosrecaudadorasList
    End Function

    Public Async Sub ObtieneFicherosRecaudadorasAsync(ByVal bd As bdVelsaNor.velsanorEntities, ByVal Background As Boolean)
        Try
            Dim ficherosrecaudadorasList As New List(Of ficherosrecaudadoras)
            ' The editor values are read on the UI thread before Task.Run, because WPF controls
            ' cannot be read from the worker thread.
            Dim TextoBusqueda As String = tsl5.Extensiones.ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Date? = teFechaInicial.EditValue
            Dim FechaFin As Date? = teFechaFinal.EditValue

            ' The background path disables the container and runs the query on a worker thread.
            ' The other path shows a splash screen and queries on the UI thread.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   ficherosrecaudadorasList = ObtieneFicherosRecaudadoras(bd, Background, TextoBusqueda, FechaInicio, FechaFin)
                               End Sub)
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando ficherosrecaudadoras Emitidas ...")
                ficherosrecaudadorasList = ObtieneFicherosRecaudadoras(bd, Background, TextoBusqueda, FechaInicio, FechaFin)
            End If

            ' This runs after the await, back on the calling UI context, so setting the grid
            ' source from here is allowed.
            gc.ItemsSource = ficherosrecaudadorasList
            Me.DataContext = ficherosrecaudadorasList
        Catch ex As Exception
            ' The splash is closed before the message box so the error is not left behind it.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Re-enables the container on every path, including the foreground one that never
            ' disabled it.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Public Overrides Function ObtieneBD() As Object
        ' Always connects to the first entry of Comun.dcn.BasesDatos.
        bd = bdVelsaNor.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.idUsuario)
        ' Delete and create are switched off whatever the group grants, so the list can only be
        ' viewed.
        permisos.Eliminar = False
        permisos.Nuevos = False
        Return permisos
    End Function

    ''' <summary>
    ''' Writes the current row's bytes into a new random temporary directory, then opens the file
    ''' with its shell-associated program.
    ''' </summary>
    Private Sub ucFicherosRecaudadoras_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar

        Dim ficherosrecaudadora As ficherosrecaudadoras
        ficherosrecaudadora = gc.CurrentItem

        Dim DirectorioTemporal As String = tsl5.Utilidades.ObtieneDirectorioAleatorio
        ' GetFileName drops any folders from the stored name. For example, "C:\in\a.txt" becomes
        ' "a.txt" inside the temp directory.
        Dim FicheroTemporal = DirectorioTemporal & "\" & System.IO.Path.GetFileName(ficherosrecaudadora.NombreFichero)
        ' The resolved parent folder must be the temp directory itself. A stored name of ".."
        ' resolves outside it, so the method returns without writing or opening anything.
        If Not String.Equals(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(FicheroTemporal)),
                             System.IO.Path.GetFullPath(DirectorioTemporal).TrimEnd("\"c),
                             StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If
        tsl5.Utilidades.ByteArrayAFichero(ficherosrecaudadora.Fichero, FicheroTemporal, True)
        Process.Start(FicheroTemporal)
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneFicherosRecaudadorasAsync(bd, False)
    End Sub

    Private Sub ucFicherosRecaudadoras_ImprimirPlantilla(sender As Object, e As ItemClickEventArgs, idPlantilla As Integer) Handles Me.ImprimirPlantilla

        ' A template id of zero or less means none is chosen.
        If idPlantilla > 0 Then
            Dim ficherosrecaudadoras As List(Of ficherosrecaudadoras) = ObtieneFicherosRecaudadorasSeleccionadas(True)

            Comun.MuestraImpresos(bd, idPlantilla, ficherosrecaudadoras, Comun.dg, ApCabLin.dm.DockController, "", Nothing, False)
        Else
            DXMessageBox.Show("Seleccione antes la plantilla a imprimir", "Atención")
        End If
    End Sub

    Private Function ObtieneFicherosRecaudadorasSeleccionadas(Optional ByVal UsarAgrupamiento As Boolean = False) As List(Of ficherosrecaudadoras)
        ' Cast throws if any selected item is not a ficherosrecaudadoras row. The UsarAgrupamiento
        ' flag is not read.
        Return gc.ElementosSeleccionados.Cast(Of ficherosrecaudadoras)().ToList()
    End Function
End Class

Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports System.Timers
Imports System.Windows
Imports System.Windows.Input
Imports tsl5
Imports tsl5.Datos
Imports tsWPF
Imports System.Threading
Imports bdVelsaNor

''' <summary>
''' Main window that runs sign-in from its constructor, then builds the navigation panel and menus
''' from the menus table filtered by the user's permissions, and runs actions stored in each item's
''' Tag. CargaConfiguracionAplicacion registers three database descriptors, opens the velsanor
''' context and loops over the login dialog until a user matches or the user cancels. It then fills
''' the session data, applies the user's theme and zoom, builds the panel and starts the timer. The
''' timer keeps a Sesiones row that Closed deletes. Two key handlers zoom the dock layout in 0.05
''' steps.
''' </summary>
Public Class dxwInicio

#Region " Temporizador "

  ''' <summary>
  ''' Started only after a successful login. Elapsed is raised on a thread-pool thread, so its
  ''' handler opens its own context instead of using bd.
  ''' </summary>
  Private WithEvents Temporizador As New Timers.Timer
  ''' <summary>
  ''' Opened in CargaConfiguracionAplicacion and used for the login query and for the menu and
  ''' navigation queries.
  ''' </summary>
  Private bd As velsanorEntities

  '------------------------------------------
  Public Sub New()
    InitializeComponent()
    ' Runs before Loaded, so the login dialog and menu building happen before the es-ES culture
    ' and the Configuracion settings below are applied.
    CargaConfiguracionAplicacion()
  End Sub

  '------------------------------------------
  Private Sub DXWindow1_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    Try
      Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-ES")
      Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("es-ES")
      ' Shared references to this window and to grupodoc are stored here for code that looks them
      ' up later.
      dwi = Me
      dg = grupodoc
      Configuracion.ModoBusquedaAND = True
      Configuracion.ComportamientoValidacion = DevExpress.Xpf.Editors.Validation.InvalidValueBehavior.AllowLeaveEditor
      Configuracion.ModoEventosContextoSavingChanges = ModoContextoSavingChangesEnum.VerdaderoAntesFalsoDespues
      Configuracion.MostrarBotonCerrarEnPestaña = True
    Catch ex As Exception
      DXMessageBox.Show(ex.Message, "Error")
    End Try
  End Sub

  '------------------------------------------
  Public Sub GeneraGruposNavegacion(NBC As DevExpress.Xpf.NavBar.NavBarControl, Evento As DevExpress.Xpf.Bars.ItemClickEventHandler)
    Dim nbg As DevExpress.Xpf.NavBar.NavBarGroup
    ' Top-level groups need Consultar on their idPermiso, with no HasValue shortcut. Groups are
    ' added in Orden order, and the Evento argument is not used because the items are wired to
    ' AccionClick.
    For Each mn In From m In bd.menus Where (m.idGrupoMenu = dsc.IdGrupoMenu) And (m.MostrarEnPanel = True) Order By m.Orden Select m
      If ObtienePermisos(bd, mn.idPermiso, dsc.IdUsuario).Consultar Then
        nbg = New DevExpress.Xpf.NavBar.NavBarGroup
        nbg.Header = mn.Texto.Replace("&", "")
        GeneraElementosNavegacion(nbg, mn, AddressOf AccionClick)
        NBC.Groups.Add(nbg)
      End If
    Next
  End Sub

  '------------------------------------------
  Public Sub GeneraElementosNavegacion(ByRef nbg As DevExpress.Xpf.NavBar.NavBarGroup, mi As menus, evento As EventHandler)
    Dim nbi As DevExpress.Xpf.NavBar.NavBarItem
    ' Descends one level only: children with an empty Accion are skipped, not expanded. An item
    ' with no idPermiso is shown without a permission check.
    For Each md As menus In From m In bd.menus Where (m.idMenuPadre = mi.idMenus) And (m.MostrarEnPanel = True) Order By m.Orden Select m
      If md.Accion.Trim <> "" Then
        If Not md.idPermiso.HasValue OrElse ObtienePermisos(bd, md.idPermiso, dsc.IdUsuario).Consultar Then
          nbi = New DevExpress.Xpf.NavBar.NavBarItem
          ' The & access-key marks are stripped because the panel shows plain text.
          nbi.Content = md.Texto.Replace("&", "")
          nbi.Tag = md.Accion
          AddHandler nbi.Click, evento
          nbg.Items.Add(nbi)
        End If
      End If

    Next
  End Sub

  '------------------------------------------
  Private Sub AccionClick(sender As Object, e As EventArgs)
    Try
      ' The Tag holds an action string read by key (CLASE, ENS, SUB, PAR). If CLASE is empty the
      ' click does nothing.
      Dim clase As String = tsWPF.Rutinas.Ttagi(sender.tag, "CLASE")
      If clase <> "" Then
        Dim tipo As Type
        Dim ens As String = tsWPF.Rutinas.Ttagi(sender.tag, "ENS")
        If ens <> "" Then
          Dim prog As AppDomain
          ' ENS names an assembly file. Its bytes are loaded through a new AppDomain, and the
          ' class is resolved without throwing and ignoring case.
          prog = AppDomain.CreateDomain("prueba2", Nothing)

          Dim dll As Byte()
          dll = IO.File.ReadAllBytes(ens)
          tipo = prog.Load(dll).GetType(clase, False, True)
          Try
            ' Calls SUB as a parameterless static method. On success the domain is unloaded and
            ' the click ends. On any failure the exception is swallowed and execution falls
            ' through to the SUB/PAR call below with the same tipo.
            tipo.GetMethod(tsWPF.Rutinas.Ttagi(sender.tag, "SUB")).Invoke(Nothing, Nothing)
            AppDomain.Unload(prog)
            tipo = Nothing
            Exit Sub
          Catch ex As Exception
          End Try

        Else
          tipo = tsWPF.Rutinas.FindType(clase)
        End If

        Dim sub1, par As String
        sub1 = tsWPF.Rutinas.Ttagi(sender.tag, "SUB")
        par = tsWPF.Rutinas.Ttagi(sender.tag, "PAR")
        ' A PAR containing uccambiocontrasenna (any case) opens that control directly, whatever
        ' SUB says.
        If par.ToLower.Contains("uccambiocontrasenna") Then
          AbrirAP(New ucCambioContrasenna, "")
          Exit Sub
        End If

        ' SUB must be Shared. Without PAR it gets (window, tag). With PAR it gets (par, window,
        ' tag), so the target method's signature must match the presence of PAR.
        If par = "" Then
          tipo.GetMethod(sub1).Invoke(Nothing, {Me, sender.tag})
        Else
          tipo.GetMethod(sub1).Invoke(Nothing, {par, Me, sender.tag})
        End If
      End If

    Catch ex As Exception
      ' Any failure here, including a missing type or method, is shown as a message and does not
      ' propagate.
      MsgBox(ex.Message)
    End Try
  End Sub
#End Region

#Region " Generacion Menu Barra "

  '------------------------------------------
  Public Shared Sub GeneraMenus(bd As velsanorEntities, BarraMenu As DevExpress.Xpf.Bars.Bar, dcn As DatosConexionCliente, dsc As DatosSesionCliente, Evento As DevExpress.Xpf.Bars.ItemClickEventHandler)
    Dim sbi As DevExpress.Xpf.Bars.BarSubItem

    ' Unlike the panel, top-level menus ignore MostrarEnPanel. Each permitted one becomes a
    ' submenu.
    For Each md As menus In From m In bd.menus Where m.idGrupoMenu = dsc.IdGrupoMenu Order By m.Orden Select m
      If ObtienePermisos(bd, md.idPermiso, dsc.IdUsuario).Consultar Then
        sbi = New DevExpress.Xpf.Bars.BarSubItem
        ' & becomes _ because WPF uses the underscore as the access-key marker.
        sbi.Content = md.Texto.Replace("&", "_")
        generamenurecursivo(bd, sbi, md, Evento, dsc.IdUsuario)
        BarraMenu.ItemLinks.Add(sbi)
      End If
    Next

  End Sub

  '------------------------------------------
  Private Shared Sub generamenurecursivo(bd As velsanorEntities, ByRef bsi As DevExpress.Xpf.Bars.BarSubItem, mi As menus, Evento As DevExpress.Xpf.Bars.ItemClickEventHandler, idUsuario As Integer)
    Dim sbi As DevExpress.Xpf.Bars.BarSubItem
    Dim bbi As DevExpress.Xpf.Bars.BarButtonItem

    ' Recurses to any depth: a child with an Accion becomes a button that carries it in Tag, and
    ' any other child becomes a submenu filled by a recursive call. A branch whose children are
    ' all denied still appears as an empty submenu.
    For Each md As menus In From m In bd.menus Where (m.idMenuPadre = mi.idMenus) Order By m.Orden Select m
      If Not md.idPermiso.HasValue OrElse ObtienePermisos(bd, md.idPermiso, idUsuario).Consultar Then
        If md.Accion.Trim <> "" Then
          bbi = New DevExpress.Xpf.Bars.BarButtonItem
          bbi.Content = md.Texto.Replace("&", "_")
          bbi.Tag = md.Accion
          AddHandler bbi.ItemClick, Evento
          bsi.ItemLinks.Add(bbi)
        Else
          sbi = New DevExpress.Xpf.Bars.BarSubItem
          sbi.Content = md.Texto.Replace("&", "_")
          generamenurecursivo(bd, sbi, md, Evento, idUsuario)
          bsi.ItemLinks.Add(sbi)
        End If
      End If
    Next

  End Sub

#End Region

#Region " Configuración de Aplicación "

  ' Carga Datos de Aplicación
  '------------------------------------------
  Private Sub CargaConfiguracionAplicacion()
    DXSplashScreen.Show(Of SplashScreenJalberen)()
    DXSplashScreen.SetState("Conectando a servidor ...")
    Dim servidor As String = "db.example"
    Dim puerto As Integer = 41433

    ' Each descriptor is added to dcn.BasesDatos. Only velsanor is opened here, into bd.
    CbdVelsanor = New BBDD
    CbdVelsanor.DataBase = "velsanor"
    CbdVelsanor.Password = crypt.FEncS("<DB_PASSWORD>", "[JO1]", "[JD1]", 875421649)
    CbdVelsanor.Usuario = "appuser"
    CbdVelsanor.Tipo = tsl5.Enumeraciones.TipoBD.SQLServer
    CbdVelsanor.Servidor = servidor
    CbdVelsanor.Puerto = puerto
    dcn.BasesDatos.Add(CbdVelsanor)

    bd = NuevaConexion(CbdVelsanor, False)
    bdtsproc = New BBDD
    bdtsproc.DataBase = "TsProduccion"
    bdtsproc.Password = crypt.FEncS("<PRODUCTION_DB_PASSWORD>", "[JO1]", "[JD1]", 875421649)
    bdtsproc.Usuario = "readuser"
    bdtsproc.Tipo = tsl5.Enumeraciones.TipoBD.SQLServer
    ' This database gets the port inside the server string in SQL Server's "server,port" form
    ' instead of through Puerto.
    bdtsproc.Servidor = servidor & "," & puerto.ToString
    dcn.BasesDatos.Add(bdtsproc)

    Dim ServidorRecaud As String
    ' The Recaudacion server is chosen by whether that local directory exists.
    If System.IO.Directory.Exists("c:\jalberen.tfs") Then
      ServidorRecaud = "203.0.113.10"
    Else
      ServidorRecaud = "192.168.10.17"
    End If

    Dim PuertoRecaud As Integer = 1433
    bdRecaud = New BBDD
    bdRecaud.DataBase = "Recaudacion"
    bdRecaud.Password = crypt.FEncS("<COLLECTION_DB_PASSWORD>", "[JO1]", "[JD1]", 875421649)
    bdRecaud.Usuario = "collectionuser"
    bdRecaud.Tipo = tsl5.Enumeraciones.TipoBD.SQLServer
    bdRecaud.Servidor = ServidorRecaud
    dcn.BasesDatos.Add(bdRecaud)

    If DXSplashScreen.IsActive Then DXSplashScreen.Close()

    Dim Identificacion As tsWPF.dxwIdentificacion = Nothing
    Dim usuario, contraseña As String
    usuario = ""
    contraseña = ""

    ' Repeats until a user matches (Exit Do) or the dialog is cancelled, which ends the process
    ' with exit code 0.
    Do
      Try

        Identificacion = New dxwIdentificacion
        Identificacion.Icon = Me.Icon
        Identificacion.Version = "Versión " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        Me.tbVersion.Text = "Versión " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        Identificacion.ShowDialog()

        If Not Identificacion.Cancelar Then
          usuario = If(Identificacion.teUsuario.EditValue Is Nothing, "", Identificacion.teUsuario.EditValue.ToString)
          ' The stored hash is SHA1 of a fixed prefix plus the typed password. An empty field
          ' gives "", which the query below rejects through the contraseña <> "" test.
          contraseña = If(Identificacion.pbeContrasenna.EditValue Is Nothing, "", crypt.SHA1("GarsaNor." & Identificacion.pbeContrasenna.EditValue.ToString))
          Dim usr As List(Of usuarios) = (From u In bd.usuarios Where (u.Usuario = usuario) And (u.SHA1Passwd = contraseña) And (contraseña <> "")).ToList
          If usr.Count > 0 Then
            DXSplashScreen.Show(Of SplashScreenJalberen)()
            DXSplashScreen.SetState("Cargando Aplicación ...")
            With usr.First
              dsc = New DatosSesionCliente
              dsc.IdGruboBD = .idGrupobd
              dsc.IdGrupoMenu = .gruposusuarios.idGrupoMenu
              dsc.IdUsuario = .idUsuario
              dsc.IdSesion = 0
              idUsuario = .idUsuario
              If .idTema.HasValue Then
                ' The theme name comes from the user's linked enumeraciones row.
                ApplicationThemeHelper.ApplicationThemeName = .enumeraciones.ValorAlfabetico1
              End If

              ' The zoom the user saved (ucCambioContrasenna), on the dock that the zoom keys scale.
              If .Escala > 0 Then DockLayoutManager1.LayoutTransform = New System.Windows.Media.ScaleTransform(.Escala, .Escala)
              GeneraGruposNavegacion(Me.PanelNavegacion, Nothing)
              ' Records the session and keeps it fresh for the 60-second lock rule.
              Temporizador.Interval = 20000
              Temporizador.Start()
            End With
            Exit Do
          Else
            ' Caught below: the dialog is closed, the message shown, and the loop opens a fresh
            ' dialog.
            Throw New Exception("Usuario o contraseña no válidos")
          End If
        Else
          Environment.Exit(0)
        End If
      Catch ex As Exception
        Identificacion.Close()
        DXMessageBox.Show(ex.Message, "Atención", MessageBoxButton.OK)
      Finally
        ' Closes the loading splash on both success and failure.
        If DXSplashScreen.IsActive Then DXSplashScreen.Close()
      End Try

    Loop

  End Sub

  '--------------------------------------------
  Private Sub dxwInicio_Closed(sender As Object, e As EventArgs) Handles Me.Closed
    Try
      ' Deletes the row the timer created, using a fresh context. Failures are ignored so closing
      ' never stops on them.
      If idSesion > 0 Then
        Dim bdt As velsanorEntities = NuevaConexion(CbdVelsanor, False)
        bdt.DeleteObject(bdt.Sesiones.First(Function(x) x.idSesion = idSesion))
        bdt.SaveChanges()
      End If
    Catch ex As Exception

    End Try
  End Sub

  Private Sub Temporizador_Elapsed(sender As Object, e As ElapsedEventArgs) Handles Temporizador.Elapsed
    Try
      Dim bdt As velsanorEntities = NuevaConexion(CbdVelsanor, False)

      Dim Usu As usuarios = bdt.usuarios.First(Function(x) x.idUsuario = dsc.idUsuario)
      ' Times come from the database server clock, not the client's.
      Dim fecha As DateTime = bdt.ExecuteStoreQuery(Of DateTime)("SELECT GETDATE() AS CurrentDateTime").First

      ' A new row is made when none has been created yet or the row was removed elsewhere. For
      ' example, after the Closed handler of another process deletes it, the next tick inserts a
      ' new one with a new idSesion.
      If (idSesion = 0) OrElse (Not bdt.Sesiones.Any(Function(x) x.idSesion = idSesion)) Then
        ' Records the client address as SQL Server sees the connection.
        Dim ip As String = bdt.ExecuteStoreQuery(Of String)("select CONNECTIONPROPERTY('client_net_address') AS client_net_address").First
        Dim ss As New Sesiones() With {.FechaInicio = fecha, .Usuario = Usu.Nombre, .FechaAutenticacion = fecha, .ip = ip}
        bdt.Sesiones.AddObject(ss)
        bdt.SaveChanges()

        ' The identity value is read after SaveChanges, which fills it in.
        idSesion = ss.idSesion
      Else
        Dim ss As Sesiones = bdt.Sesiones.First(Function(x) x.idSesion = idSesion)
        ss.FechaAutenticacion = fecha
        bdt.SaveChanges()
      End If

    Catch ex As Exception
      ' Errors are only written to debug output, and the next tick tries again.
      System.Diagnostics.Debug.WriteLine(ex.Message)
    End Try
  End Sub

  Private Sub DockLayoutManager1_PreviewKeyDown(sender As Object, e As KeyEventArgs)

    ' Ctrl+A grows and Ctrl+R shrinks the sender's scale by 0.05 with no bounds, unlike the Shift
    ' handler below. For example, 1.0 becomes 1.05 or 0.95.
    If (e.Key = System.Windows.Input.Key.A Or e.Key = System.Windows.Input.Key.R) And Keyboard.Modifiers = ModifierKeys.Control Then
      Dim st = TryCast(sender.LayoutTransform, System.Windows.Media.ScaleTransform)

      If st Is Nothing Then
        st = New System.Windows.Media.ScaleTransform(1, 1)
        sender.LayoutTransform = st
      End If

      If e.Key = System.Windows.Input.Key.A Then
        st.ScaleX += 0.05
        st.ScaleY += 0.05
      Else
        st.ScaleX -= 0.05
        st.ScaleY -= 0.05
      End If
      ' Clearing any animation lets the new base value show.
      st.BeginAnimation(System.Windows.Media.ScaleTransform.ScaleXProperty, Nothing)
      st.BeginAnimation(System.Windows.Media.ScaleTransform.ScaleYProperty, Nothing)
    End If

  End Sub

  Private Sub dxwInicio_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

    ' Shift with numpad + or - zooms the dock layout. It is skipped when the focused element's tag
    ' is webbrowser.
    If (e.Key = Key.Subtract Or e.Key = Key.Add) And Keyboard.Modifiers = ModifierKeys.Shift Then
      Dim gfe As Object = FocusManager.GetFocusedElement(Me)

      If gfe IsNot Nothing Then
        If gfe.tag <> "webbrowser" Then

          Dim st = TryCast(DockLayoutManager1.LayoutTransform, System.Windows.Media.ScaleTransform)

          If st Is Nothing Then
            st = New System.Windows.Media.ScaleTransform(1, 1)
            DockLayoutManager1.LayoutTransform = st
          End If

          If e.Key = Key.Add Then

            ' The checks come before the step, so the scale stops growing at about 2.5 and stops
            ' shrinking at about 0.1. For example, from 2.45 one more + gives 2.5, and further
            ' presses do nothing.
            If st.ScaleX < 2.5 Then
              st.ScaleX += 0.05
              st.ScaleY += 0.05
            End If
          Else
            If st.ScaleX > 0.1 Then
              st.ScaleX -= 0.05
              st.ScaleY -= 0.05
            End If

          End If
          st.BeginAnimation(System.Windows.Media.ScaleTransform.ScaleXProperty, Nothing)
          st.BeginAnimation(System.Windows.Media.ScaleTransform.ScaleYProperty, Nothing)
          ' Marks the key handled so the focused control does not also receive it.
          e.Handled = True
        End If
      End If
    End If

  End Sub

#End Region

End Class

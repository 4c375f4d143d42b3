Imports bdVelsaNor
Imports tsl5.Datos
Imports tsl5
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports tsWPF

''' <summary>
''' Screen where the logged-in user edits their own usuarios row to change password and theme.
''' </summary>
Public Class ucCambioContrasenna
    Inherits tsUserControl
    ''' <summary>
    ''' Assigned only in ObtieneBD, and used by the query, data context and permission overrides
    ''' below.
    ''' </summary>
    Dim bd As velsanorEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "CambioContraseña"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Usuario"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "usuarios"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)
        ' Theme choices are the enumeraciones rows whose group is TEMAS.
        cbTema.ItemsSource = (From en As enumeraciones In bd.enumeraciones Where en.gruposenumeraciones.Grupo = "TEMAS").ToList
    End Sub
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Cambio Contraseña"
    End Sub
    Public Overrides Sub Cargado()

    End Sub

    Private Sub ucCambioContrasenna_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        Dim r As usuarios = DataContext
        ' After saving, the chosen theme's ValorAlfabetico1 becomes the application theme name;
        ' with no theme id the current theme stays.
        If r.idTema.HasValue Then
            ApplicationThemeHelper.ApplicationThemeName = r.enumeraciones.ValorAlfabetico1
        End If
    End Sub


    Private Sub ucCambioContrasenna_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
        Dim r As usuarios = DataContext
        Dim actual As String = TryCast(pbeContraseñaActual.EditValue, String)
        Dim passwd As String = TryCast(pbeContraseña.EditValue, String)
        Dim rep As String = TryCast(pbeRepeticion.EditValue, String)
        Dim errores As New Hashtable


        ' When all three password boxes are empty the checks are skipped and only other fields,
        ' such as theme and scale, are saved.
        If passwd <> "" Or actual <> "" Or rep <> "" Then
            ' The current password is hashed with the same fixed prefix used when storing, then
            ' compared with the stored hash.
            If crypt.SHA1("GarsaNor." & actual) <> r.SHA1Passwd Then
                errores.Add("ALMACENAR-CONTRASEÑA_ACTUAL_INCORRECTA", "La contraseña actual no es correcta")
            End If

            If passwd <> "" Then
                If passwd <> rep Then
                    errores.Add("ALMACENAR-CONTRASEÑA_NO_COINCIDE", "La contraseña no coincide con la repetición")
                End If
            Else
                errores.Add("ALMACENAR-CONTRASEÑA_OBLIGATORIA", "La contraseña es obligatoria")
            End If

            ' Any error cancels the save and returns messages keyed by code, so a wrong current
            ' password plus a mismatched repetition yields two entries.
            If errores.Count > 0 Then
                MensajesError = errores
                Cancelar = True
            Else
                Dim hash As String = crypt.SHA1("GarsaNor." & passwd)
                r.SHA1Passwd = hash
                ' A successful change also sets idGrupobd to 1.
                r.idGrupobd = 1
            End If
        End If

        Dim ap As dxwInicio = Comun.dwi
        ' Scale is stored from ScaleX only when the layout transform is a ScaleTransform, and this
        ' step runs even when the save was cancelled above.
        If TypeOf (ap.DockLayoutManager1.LayoutTransform) Is ScaleTransform Then
            Dim s As ScaleTransform = ap.DockLayoutManager1.LayoutTransform
            r.Escala = s.ScaleX
        End If
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        ' First throws when no row matches the current user id.
        DataContext = (From p As usuarios In bd.usuarios Where p.idUsuario = bdVelsaNor.Utilidades.idUsuario).First
        ' The screen always opens in query state.
        Return EstadosAplicacion.Consulta
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdVelsaNor.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos = Comun.ObtienePermisos(bd, "ADMINISTRATIVOS", bdVelsaNor.Utilidades.idUsuario)
        ' Creating new records is turned off whatever the ADMINISTRATIVOS permissions allow.
        p.Nuevos = False
        Return p
    End Function


End Class

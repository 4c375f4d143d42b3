' Replacement of the maker's tsWPF library: states, permissions, actions, templates, validation errors, configuration and tag routines.
Imports System.Reflection
Imports DevExpress.XtraEditors.DXErrorProvider

' 0 (Ninguna) is what a failed EstableceDCPrincipal returns.
Public Enum EstadosAplicacion
    Ninguna = 0
    AccesoDirecto
    Alta
    Cargado
    Conciliar
    Consulta
    Correcto
    Edicion
    Editar
    eSoloLectura
    Existente
    Insertar
    Lectura
    Lista
    Modificacion
    Modificando
    Modificar
    ModificarRegistro
    ModoVista
    Navegar
    Normal
    Nuevo
    NuevoRegistro
    Todos
    Visualizando
End Enum

' Handlers may declare EstadoCambiado with this enum: its values are those of the matching EstadosAplicacion.
Public Enum EstadosCablin
    ParaCabeceraLineas = EstadosAplicacion.Modificacion
    SinSeleccionar = EstadosAplicacion.Nuevo
End Enum

Public Enum TiposModificacion
    Modificable
    SoloLecturaUsuarioTotal
End Enum

' The screen's events (AntesGuardar/DespuesGuardar) are raised only around Guardar's own save:
' the saving flag is True before SaveChanges and False after it.
Public Enum ModoContextoSavingChangesEnum
    VerdaderoAntesFalsoDespues
End Enum

Public Class Permisos
    Public Property Consultar As Boolean
    Public Property Nuevos As Boolean
    Public Property Modificar As Boolean
    Public Property Eliminar As Boolean
    Public Property Impresion As Boolean
    Public Property Exportar As Boolean
    Public Property Otros As Boolean
End Class

Public Class Plantilla
    Public Property idPlantilla As Integer
    Public Property Descripcion As String
End Class

Public Class Accion
    Public Property idAccion As Integer
    Public Property Descripcion As String
End Class

Public Class ErrorValidacion
    Public Property Clave As String
    Public Property Control As Object
    Public Property Mensaje As String
    Public Property Excepcion As Exception
    Public Property Tipo As ErrorType

    Public Sub New(Clave As String, Control As Object, Mensaje As String, Excepcion As Exception, Tipo As ErrorType)
        Me.Clave = Clave : Me.Control = Control : Me.Mensaje = Mensaje : Me.Excepcion = Excepcion : Me.Tipo = Tipo
    End Sub
End Class

' Field and save errors of a screen, one per key.
Public Class ListaErroresValidacion
    Inherits System.Collections.ObjectModel.ObservableCollection(Of ErrorValidacion)

    Public Sub AgregaError(ev As ErrorValidacion, Optional Control As Object = Nothing)
        If ev Is Nothing Then Return
        If Control IsNot Nothing Then ev.Control = Control
        EliminaError(ev.Clave)
        Add(ev)
    End Sub

    Public Sub EliminaError(Clave As String)
        For Each ev In Me.Where(Function(x) String.Equals(x.Clave, Clave, StringComparison.OrdinalIgnoreCase)).ToList
            Remove(ev)
        Next
    End Sub

    Public Function Texto() As String
        Return String.Join(Environment.NewLine, Me.Select(Function(x) x.Mensaje))
    End Function
End Class

' Set by the program after login; read when used. ComportamientoValidacion and MostrarBotonCerrarEnPestaña are kept
' only: the editors always let the user leave them and the tabs always show their close button.
Public Class Configuracion
    Public Shared Property ModoBusquedaAND As Boolean = True
    Public Shared Property ComportamientoValidacion As DevExpress.Xpf.Editors.Validation.InvalidValueBehavior = DevExpress.Xpf.Editors.Validation.InvalidValueBehavior.AllowLeaveEditor
    Public Shared Property ModoEventosContextoSavingChanges As ModoContextoSavingChangesEnum = ModoContextoSavingChangesEnum.VerdaderoAntesFalsoDespues
    Public Shared Property MostrarBotonCerrarEnPestaña As Boolean = True
End Class

Public Class Rutinas
    ' Menu tags: "KEY=VALUE;KEY=VALUE". Keys match case-insensitively; "" when the key is absent.
    Public Shared Function Ttagi(tag As Object, clave As String) As String
        If tag Is Nothing Then Return ""
        For Each par In tag.ToString.Split(";"c)
            Dim i = par.IndexOf("="c)
            If i > 0 AndAlso String.Equals(par.Substring(0, i).Trim, clave.Trim, StringComparison.OrdinalIgnoreCase) Then Return par.Substring(i + 1).Trim
        Next
        Return ""
    End Function

    ' A type by full or simple name, case-insensitive, across the loaded assemblies; Nothing when not found.
    Public Shared Function FindType(nombre As String) As Type
        If String.IsNullOrWhiteSpace(nombre) Then Return Nothing
        nombre = nombre.Trim
        For Each ens In AppDomain.CurrentDomain.GetAssemblies
            Dim t = ens.GetType(nombre, False, True)
            If t IsNot Nothing Then Return t
        Next
        For Each ens In AppDomain.CurrentDomain.GetAssemblies
            Dim tipos As Type()
            Try
                tipos = ens.GetTypes
            Catch ex As ReflectionTypeLoadException
                tipos = ex.Types.Where(Function(x) x IsNot Nothing).ToArray
            Catch
                Continue For
            End Try
            Dim t = tipos.FirstOrDefault(Function(x) String.Equals(x.Name, nombre, StringComparison.OrdinalIgnoreCase))
            If t IsNot Nothing Then Return t
        Next
        Return Nothing
    End Function
End Class

Namespace Utilidades
    Public Module Varias
        ' A System.Linq.Dynamic predicate, self-contained (no @n parameters): each word of Texto must
        ' (Configuracion.ModoBusquedaAND) or may match a numeric field (whole numbers, equality) or
        ' contain itself in a text field. The last two parameters are accepted and unused.
        Public Function GeneraExpresionBusqueda(Texto As String, Optional CamposNumericos As String() = Nothing, Optional CamposTexto As String() = Nothing, Optional Otros As Object = Nothing, Optional Opciones As Object = Nothing) As String
            Dim partes As New List(Of String)
            For Each palabra In If(Texto, "").Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                Dim o As New List(Of String)
                Dim n As Long
                If CamposNumericos IsNot Nothing AndAlso Long.TryParse(palabra, n) Then o.AddRange(CamposNumericos.Select(Function(c) c & " = " & n.ToString))
                If CamposTexto IsNot Nothing Then o.AddRange(CamposTexto.Select(Function(c) c & ".Contains(""" & palabra.Replace("""", """""") & """)"))
                partes.Add(If(o.Count = 0, "false", "(" & String.Join(" or ", o) & ")"))
            Next
            If partes.Count = 0 Then Return "true"
            Return String.Join(If(Configuracion.ModoBusquedaAND, " and ", " or "), partes)
        End Function
    End Module
End Namespace

Namespace ContenedoresSecundariosControles
    ' The namespace is declared by a screen's XAML; nothing in it is used.
    Public Class ContenedorSecundario
        Inherits System.Windows.Controls.ContentControl
    End Class
End Namespace

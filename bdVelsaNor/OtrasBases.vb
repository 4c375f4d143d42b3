' Contexts of the other two databases the program reads: Recaudacion (staff) and TsProduccion.
Imports System.Data.EntityClient
Imports System.Data.Metadata.Edm
Imports System.Data.Objects
Imports tsl5

Namespace bdRecaudacion
    Public Class RecaudacionEntities
        Inherits ObjectContext

        ''' <summary>
        ''' This model has only TblPersonal, keyed by idPersonal. It is built once and kept apart
        ''' from the velsanor model.
        ''' </summary>
        Private Shared ReadOnly Espacio As New Lazy(Of MetadataWorkspace)(Function() bdVelsaNor.Modelos.Construye(Sub(mb) mb.Entity(Of TblPersonal).HasKey(Function(x) x.idPersonal)))

        Public Sub New(conexion As EntityConnection)
            MyBase.New(conexion)
            ContextOptions.LazyLoadingEnabled = True
        End Sub

        ''' <summary>
        ''' Because this constructor is Friend, code outside the assembly reaches it through
        ''' UtilidadesRecaudacion.NuevaConexion.
        ''' </summary>
        Friend Sub New(cfg As BBDD)
            Me.New(bdVelsaNor.Modelos.Conexion(Espacio.Value, bdVelsaNor.Modelos.Cadena(cfg)))
        End Sub

        Public ReadOnly Property TblPersonal As ObjectSet(Of TblPersonal) = CreateObjectSet(Of TblPersonal)()
    End Class

    ' Staff of the fare-collection system; NTrafico is the driver number.
    Public Class TblPersonal
        Public Property idPersonal As Integer
        ''' <summary>
        ''' CrearEntidad converts the origin id to Short to compare with this column, so a value
        ''' above 32767 throws OverflowException there.
        ''' </summary>
        Public Property NTrafico As Short?
        Public Property Apellidos As String
        Public Property Nombre As String
    End Class
End Namespace

' A namespace, so that a bare "Utilidades" keeps meaning bdVelsaNor.Utilidades where both are imported.
Namespace bdRecaudacion.Utilidades
    Public Module UtilidadesRecaudacion
        Public Function NuevaConexion(cfg As BBDD) As RecaudacionEntities
            Return New RecaudacionEntities(cfg)
        End Function
    End Module
End Namespace

Namespace bdTsProduccion
    Public Class TsProduccionEntities
        Inherits ObjectContext

        ''' <summary>
        ''' Passing Nothing builds a model with no entities, and this class declares no entity sets.
        ''' </summary>
        Private Shared ReadOnly Espacio As New Lazy(Of MetadataWorkspace)(Function() bdVelsaNor.Modelos.Construye(Nothing))

        Public Sub New(conexion As EntityConnection)
            ' Unlike the other two contexts, this one leaves the context options as they are.
            MyBase.New(conexion)
        End Sub

        Friend Sub New(cfg As BBDD)
            Me.New(bdVelsaNor.Modelos.Conexion(Espacio.Value, bdVelsaNor.Modelos.Cadena(cfg)))
        End Sub
    End Class
End Namespace

Namespace bdTsProduccion.Utilidades
    Public Module UtilidadesTsProduccion
        ''' <summary>
        ''' This is the outside entry point: each call opens a fresh context that the caller must
        ''' dispose.
        ''' </summary>
        Public Function NuevaConexion(cfg As BBDD) As TsProduccionEntities
            Return New TsProduccionEntities(cfg)
        End Function
    End Module
End Namespace

' Entity Framework model of the velsanor database: code-first mapping compiled once, ObjectContext API.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.ModelConfiguration.Configuration
Imports System.Data.Entity.ModelConfiguration.Conventions
Imports System.Data.EntityClient
Imports System.Data.Metadata.Edm
Imports System.Data.Objects
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports tsl5

Namespace bdVelsaNor
    Partial Public Class velsanorEntities
        Inherits ObjectContext

        ''' <summary>
        ''' The model's metadata is built on first use and then shared by every context of this
        ''' class in the process. Lazy's default mode runs Construye only once even when threads
        ''' race.
        ''' </summary>
        Private Shared ReadOnly Espacio As New Lazy(Of MetadataWorkspace)(Function() Modelos.Construye(AddressOf Configura))

        ''' <summary>
        ''' Cadena gives the SQL connection string, and Conexion wraps it in an EntityConnection
        ''' over the shared metadata, so no model building happens per context.
        ''' </summary>
        Friend Sub New(cfg As BBDD)
            Me.New(Modelos.Conexion(Espacio.Value, Modelos.Cadena(cfg)))
        End Sub

        Public Sub New(conexion As EntityConnection)
            MyBase.New(conexion)
            ' Lazy loading is switched on here, so navigation properties such as
            ' recaudaciones.entidades query the database when first read.
            ContextOptions.LazyLoadingEnabled = True
            Enlaces.Registra(Me)
        End Sub

        ''' <summary>
        ''' These initializers run right after MyBase.New, so each context gets its own sets bound
        ''' to its own connection and metadata.
        ''' </summary>
        Public ReadOnly Property usuarios As ObjectSet(Of usuarios) = CreateObjectSet(Of usuarios)()
        Public ReadOnly Property gruposusuarios As ObjectSet(Of gruposusuarios) = CreateObjectSet(Of gruposusuarios)()
        Public ReadOnly Property gruposmenus As ObjectSet(Of gruposmenus) = CreateObjectSet(Of gruposmenus)()
        Public ReadOnly Property menus As ObjectSet(Of menus) = CreateObjectSet(Of menus)()
        Public ReadOnly Property permisos As ObjectSet(Of permisos) = CreateObjectSet(Of permisos)()
        Public ReadOnly Property autorizacionesusuarios As ObjectSet(Of autorizacionesusuarios) = CreateObjectSet(Of autorizacionesusuarios)()
        Public ReadOnly Property autorizacionesgrupos As ObjectSet(Of autorizacionesgrupos) = CreateObjectSet(Of autorizacionesgrupos)()
        Public ReadOnly Property enumeraciones As ObjectSet(Of enumeraciones) = CreateObjectSet(Of enumeraciones)()
        Public ReadOnly Property gruposenumeraciones As ObjectSet(Of gruposenumeraciones) = CreateObjectSet(Of gruposenumeraciones)()
        Public ReadOnly Property plantillas As ObjectSet(Of plantillas) = CreateObjectSet(Of plantillas)()
        Public ReadOnly Property ficheros As ObjectSet(Of ficheros) = CreateObjectSet(Of ficheros)()
        Public ReadOnly Property bloqueos As ObjectSet(Of bloqueos) = CreateObjectSet(Of bloqueos)()
        Public ReadOnly Property Sesiones As ObjectSet(Of Sesiones) = CreateObjectSet(Of Sesiones)()
        Public ReadOnly Property conciliaciones As ObjectSet(Of conciliaciones) = CreateObjectSet(Of conciliaciones)()
        Public ReadOnly Property liquidaciones As ObjectSet(Of liquidaciones) = CreateObjectSet(Of liquidaciones)()
        Public ReadOnly Property liquidacionestalonarios As ObjectSet(Of liquidacionestalonarios) = CreateObjectSet(Of liquidacionestalonarios)()
        Public ReadOnly Property talonarios As ObjectSet(Of talonarios) = CreateObjectSet(Of talonarios)()
        Public ReadOnly Property recaudaciones As ObjectSet(Of recaudaciones) = CreateObjectSet(Of recaudaciones)()
        Public ReadOnly Property entidades As ObjectSet(Of entidades) = CreateObjectSet(Of entidades)()
        Public ReadOnly Property facturas As ObjectSet(Of facturas) = CreateObjectSet(Of facturas)()
        Public ReadOnly Property correos As ObjectSet(Of correos) = CreateObjectSet(Of correos)()
        Public ReadOnly Property cuentascorreo As ObjectSet(Of cuentascorreo) = CreateObjectSet(Of cuentascorreo)()
        Public ReadOnly Property ficherosrecaudadoras As ObjectSet(Of ficherosrecaudadoras) = CreateObjectSet(Of ficherosrecaudadoras)()
        Public ReadOnly Property maquinasrecaudadoras As ObjectSet(Of maquinasrecaudadoras) = CreateObjectSet(Of maquinasrecaudadoras)()
        Public ReadOnly Property incidenciaslecturasrecaudaciones As ObjectSet(Of incidenciaslecturasrecaudaciones) = CreateObjectSet(Of incidenciaslecturasrecaudaciones)()
        Public ReadOnly Property incidenciaslecturasliquidaciones As ObjectSet(Of incidenciaslecturasliquidaciones) = CreateObjectSet(Of incidenciaslecturasliquidaciones)()
        ''' <summary>
        ''' The views are exposed as ObjectQuery with NoTracking. Their rows are not attached to the
        ''' context and cannot be added or saved through these properties.
        ''' </summary>
        Public ReadOnly Property v_depincretmat As ObjectQuery(Of v_depincretmat) = Vista(CreateObjectSet(Of v_depincretmat)())
        Public ReadOnly Property v_ventassindeposito As ObjectQuery(Of v_ventassindeposito) = Vista(CreateObjectSet(Of v_ventassindeposito)())
        Public ReadOnly Property v_depposretmaq As ObjectQuery(Of v_depposretmaq) = Vista(CreateObjectSet(Of v_depposretmaq)())

        ' The recaudaciones of each Tipo.
        Public ReadOnly Property Depositos As ObjectQuery(Of recaudaciones)
            Get
                ' Each read builds a new query filtered by Tipo, which callers can keep composing
                ' before it runs.
                Return DeTipo(Estados.TipoRecaudacion.eDeposito)
            End Get
        End Property

        Public ReadOnly Property RetiradasEfectivo As ObjectQuery(Of recaudaciones)
            Get
                Return DeTipo(Estados.TipoRecaudacion.eRetiradaEfectivo)
            End Get
        End Property

        Public Sub AddToentidades(e As entidades)
            entidades.AddObject(e)
        End Sub

        ''' <summary>
        ''' The lambda captures tipo, so the filter goes to SQL with tipo as its value. An enum
        ''' argument widens to Integer implicitly.
        ''' </summary>
        Private Function DeTipo(tipo As Integer) As ObjectQuery(Of recaudaciones)
            Return recaudaciones.Where(Function(r) r.Tipo = tipo)
        End Function

        Private Shared Function Vista(Of T As Class)(s As ObjectSet(Of T)) As ObjectQuery(Of T)
            ' The merge option is set on the set itself, so every query started from this property
            ' inherits NoTracking.
            s.MergeOption = MergeOption.NoTracking
            Return s
        End Function

        Private Shared Sub Configura(mb As DbModelBuilder)
            ' Keys are declared for every mapped class, and each view uses idFila as its key.
            mb.Entity(Of usuarios).HasKey(Function(x) x.idUsuario)
            mb.Entity(Of gruposusuarios).HasKey(Function(x) x.idGrupo)
            mb.Entity(Of gruposmenus).HasKey(Function(x) x.idGrupoMenu)
            mb.Entity(Of menus).HasKey(Function(x) x.idMenus)
            mb.Entity(Of permisos).HasKey(Function(x) x.idPermiso)
            mb.Entity(Of autorizacionesusuarios).HasKey(Function(x) x.idAutorizacionUsuario)
            mb.Entity(Of autorizacionesgrupos).HasKey(Function(x) x.idAutorizacionGrupo)
            mb.Entity(Of enumeraciones).HasKey(Function(x) x.idEnumeracion)
            mb.Entity(Of gruposenumeraciones).HasKey(Function(x) x.idGrupoEnumeracion)
            mb.Entity(Of plantillas).HasKey(Function(x) x.idPlantilla)
            mb.Entity(Of ficheros).HasKey(Function(x) x.idFichero)
            mb.Entity(Of bloqueos).HasKey(Function(x) x.idBloqueo)
            mb.Entity(Of Sesiones).HasKey(Function(x) x.idSesion)
            mb.Entity(Of conciliaciones).HasKey(Function(x) x.idConciliacion)
            mb.Entity(Of liquidaciones).HasKey(Function(x) x.idLiquidacion)
            mb.Entity(Of liquidacionestalonarios).HasKey(Function(x) x.idLiquidacionTalonario)
            mb.Entity(Of talonarios).HasKey(Function(x) x.idTalonario)
            mb.Entity(Of recaudaciones).HasKey(Function(x) x.idRecaudacion)
            mb.Entity(Of entidades).HasKey(Function(x) x.idEntidad)
            mb.Entity(Of facturas).HasKey(Function(x) x.idFactura)
            mb.Entity(Of correos).HasKey(Function(x) x.idCorreo)
            mb.Entity(Of cuentascorreo).HasKey(Function(x) x.idCuenta)
            mb.Entity(Of ficherosrecaudadoras).HasKey(Function(x) x.idFichero)
            mb.Entity(Of maquinasrecaudadoras).HasKey(Function(x) x.idMaquina)
            mb.Entity(Of incidenciaslecturasrecaudaciones).HasKey(Function(x) x.idIncidencia_LecturaRecaudacion)
            mb.Entity(Of incidenciaslecturasliquidaciones).HasKey(Function(x) x.idIncidencia_LecturaLiquidacion)
            mb.Entity(Of v_depincretmat).HasKey(Function(x) x.idFila)
            mb.Entity(Of v_ventassindeposito).HasKey(Function(x) x.idFila)
            mb.Entity(Of v_depposretmaq).HasKey(Function(x) x.idFila)

            ' The overload is picked by the type of the key property: Integer makes the relation
            ' required, and Integer? makes it optional. For example, if usuarios.idGrupo were
            ' Integer?, this same call would take the optional overload.
            Rel(mb, Function(x As usuarios) x.gruposusuarios, Function(p) p.usuarios, Function(x) x.idGrupo)
            Ref(mb, Function(x As usuarios) x.enumeraciones, Function(x) x.idTema)
            Rel(mb, Function(x As autorizacionesusuarios) x.permisos, Function(p) p.autorizacionesusuarios, Function(x) x.idPermiso)
            Rel(mb, Function(x As autorizacionesgrupos) x.permisos, Function(p) p.autorizacionesgrupos, Function(x) x.idPermiso)
            Rel(mb, Function(x As enumeraciones) x.gruposenumeraciones, Function(p) p.enumeraciones, Function(x) x.idGrupoEnumeracion)
            Ref(mb, Function(x As plantillas) x.enumeraciones, Function(x) x.idGrupo)
            Ref(mb, Function(x As plantillas) x.ficheros, Function(x) x.idFichero)
            ' Deleting a session removes its locks.
            Rel(mb, Function(x As bloqueos) x.Sesiones, Function(p) p.bloqueos, Function(x) x.idSesion).WillCascadeOnDelete(True)
            Rel(mb, Function(x As conciliaciones) x.entidades, Function(p) p.conciliaciones, Function(x) x.idLiquidador)
            Rel(mb, Function(x As conciliaciones) x.facturas, Function(p) p.conciliaciones, Function(x) x.idFactura)
            Rel(mb, Function(x As liquidaciones) x.entidades, Function(p) p.liquidaciones, Function(x) x.idLiquidador)
            Rel(mb, Function(x As liquidaciones) x.conciliaciones, Function(p) p.liquidaciones, Function(x) x.idConciliacion)
            ' Two references to enumeraciones need distinct navigation names. Here enumeraciones
            ' follows idOrigenRegistro and enumeraciones1 follows idTipo.
            Ref(mb, Function(x As liquidaciones) x.enumeraciones, Function(x) x.idOrigenRegistro)
            Ref(mb, Function(x As liquidaciones) x.enumeraciones1, Function(x) x.idTipo)
            Rel(mb, Function(x As liquidacionestalonarios) x.liquidaciones, Function(p) p.liquidacionestalonarios, Function(x) x.idLiquidacion)
            Rel(mb, Function(x As liquidacionestalonarios) x.talonarios, Function(p) p.liquidacionestalonarios, Function(x) x.idTalonario)
            Rel(mb, Function(x As talonarios) x.entidades, Function(p) p.talonarios, Function(x) x.idEntidad)
            ' The liquidador (idLiquidador) has the inverse collection entidades.recaudaciones.
            ' The operator (idOperador, entidades1) has no inverse.
            Rel(mb, Function(x As recaudaciones) x.entidades, Function(p) p.recaudaciones, Function(x) x.idLiquidador)
            Ref(mb, Function(x As recaudaciones) x.entidades1, Function(x) x.idOperador)
            Rel(mb, Function(x As recaudaciones) x.conciliaciones, Function(p) p.recaudaciones, Function(x) x.idConciliacion)
            Ref(mb, Function(x As recaudaciones) x.ficherosrecaudadoras, Function(x) x.idFichero)
            Ref(mb, Function(x As recaudaciones) x.usuarios, Function(x) x.idUsuarioCreador)
            ' recaudaciones2 and recaudaciones3 point back into the same table, to the rows named
            ' by idRetiradaBilletes and idRetiradaMonedas.
            Ref(mb, Function(x As recaudaciones) x.recaudaciones2, Function(x) x.idRetiradaBilletes)
            Ref(mb, Function(x As recaudaciones) x.recaudaciones3, Function(x) x.idRetiradaMonedas)
            Ref(mb, Function(x As entidades) x.enumeraciones, Function(x) x.idTipo)
            Ref(mb, Function(x As ficherosrecaudadoras) x.maquinasrecaudadoras, Function(x) x.idMaquina)
            Rel(mb, Function(x As incidenciaslecturasrecaudaciones) x.ficherosrecaudadoras, Function(p) p.incidenciaslecturasrecaudaciones, Function(x) x.idFichero)
            Rel(mb, Function(x As incidenciaslecturasrecaudaciones) x.recaudaciones, Function(p) p.incidenciaslecturasrecaudaciones, Function(x) x.idRecaudacion)
            Rel(mb, Function(x As incidenciaslecturasliquidaciones) x.liquidaciones, Function(p) p.incidenciaslecturasliquidaciones, Function(x) x.idLiquidacion)
        End Sub

        ' Many-to-one from T to P through the foreign key fk (optional when fk is nullable), col the inverse.
        Private Shared Function Rel(Of T As Class, P As Class)(mb As DbModelBuilder, nav As Expression(Of Func(Of T, P)), col As Expression(Of Func(Of P, ICollection(Of T))), fk As Expression(Of Func(Of T, Integer))) As CascadableNavigationPropertyConfiguration
            ' The configuration is returned so that a caller can chain WillCascadeOnDelete, as the
            ' bloqueos relation does.
            Return mb.Entity(Of T).HasRequired(nav).WithMany(col).HasForeignKey(fk)
        End Function

        Private Shared Function Rel(Of T As Class, P As Class)(mb As DbModelBuilder, nav As Expression(Of Func(Of T, P)), col As Expression(Of Func(Of P, ICollection(Of T))), fk As Expression(Of Func(Of T, Integer?))) As CascadableNavigationPropertyConfiguration
            Return mb.Entity(Of T).HasOptional(nav).WithMany(col).HasForeignKey(fk)
        End Function

        ' The same without an inverse collection.
        Private Shared Sub Ref(Of T As Class, P As Class)(mb As DbModelBuilder, nav As Expression(Of Func(Of T, P)), fk As Expression(Of Func(Of T, Integer)))
            ' WithMany() with no argument leaves the principal without a collection back to T.
            mb.Entity(Of T).HasRequired(nav).WithMany().HasForeignKey(fk)
        End Sub

        Private Shared Sub Ref(Of T As Class, P As Class)(mb As DbModelBuilder, nav As Expression(Of Func(Of T, P)), fk As Expression(Of Func(Of T, Integer?)))
            mb.Entity(Of T).HasOptional(nav).WithMany().HasForeignKey(fk)
        End Sub
    End Class

    ' Model building and connections shared by the contexts of this assembly.
    Friend Module Modelos
        ' Builds the model for SQL Server once and returns its metadata.
        Function Construye(configura As Action(Of DbModelBuilder)) As MetadataWorkspace
            ' A new builder is used per call, so each context class passed here gets a separate
            ' model.
            Dim mb As New DbModelBuilder
            ' Without the pluralizing conventions, table and entity set names equal the class
            ' names, for example usuarios maps to the table usuarios.
            mb.Conventions.Remove(Of PluralizingTableNameConvention)()
            mb.Conventions.Remove(Of PluralizingEntitySetNameConvention)()
            ' Without this convention, deletes cascade only where a relation asks for it
            ' explicitly.
            mb.Conventions.Remove(Of OneToManyCascadeDeleteConvention)()
            ' Configura may be Nothing, as TsProduccionEntities passes, which gives a model with
            ' no entities.
            configura?.Invoke(mb)
            ' The provider name and the manifest token "2008" let the model build for SQL Server
            ' without connecting to one.
            Dim modelo = mb.Build(New DbProviderInfo("System.Data.SqlClient", "2008")).Compile()
            ' A throwaway ObjectContext is made over a new, unused SqlConnection only to take its
            ' MetadataWorkspace, which the real contexts then reuse.
            Return modelo.CreateObjectContext(Of ObjectContext)(New SqlConnection).MetadataWorkspace
        End Function

        Function Conexion(espacio As MetadataWorkspace, cadena As String) As EntityConnection
            Return New EntityConnection(espacio, New SqlConnection(cadena))
        End Function

        ' SQL Server connection string from a tsl5 descriptor; Servidor may already carry ",puerto".
        ' The setting VELSANOR_SERVIDOR (environment), when present, replaces the server the program names.
        Function Cadena(cfg As BBDD) As String
            ' VELSANOR_SERVIDOR, when set, replaces the whole data source and the port is then
            ' ignored. Otherwise, Servidor "srv" with Puerto 1433 gives "srv,1433", and Puerto 0
            ' gives "srv". MultipleActiveResultSets lets lazy loading query while another reader
            ' is still open.
            Dim b As New SqlConnectionStringBuilder With {
                .DataSource = If(Environment.GetEnvironmentVariable("VELSANOR_SERVIDOR"), If(cfg.Puerto > 0, cfg.Servidor & "," & cfg.Puerto, cfg.Servidor)),
                .InitialCatalog = cfg.DataBase, .UserID = cfg.Usuario, .Password = cfg.Password,
                .MultipleActiveResultSets = True}
            Return b.ConnectionString
        End Function
    End Module
End Namespace

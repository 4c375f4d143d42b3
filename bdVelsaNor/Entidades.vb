' Entities of the velsanor database (POCO; navigations Overridable for lazy loading).
Namespace bdVelsaNor
    Partial Public Class usuarios
        ''' <summary>
        ''' Each key-and-reference pair in these classes follows one pattern: the key setter stores
        ''' the value and then asks Sigue to follow it, and the reference setter calls Fija to keep
        ''' the owner's collection in step and then copies the owner's id into the key.
        ''' </summary>
        Public Property idUsuario As Integer
        Public Property Usuario As String
        Public Property SHA1Passwd As String
        Public Property Nombre As String
        Private _idGrupo As Integer?
        ''' <summary>
        ''' The backing field is written before Sigue runs. Sigue acts only when this user is
        ''' tracked by a context given to Registra and the value is not Nothing. It then finds a
        ''' tracked, non-deleted gruposusuarios with that key and, if it differs from the current
        ''' field, assigns it through the gruposusuarios setter. An untracked user, or a key with no
        ''' tracked match, leaves the reference where it was.
        ''' </summary>
        Public Property idGrupo As Integer?
            Get
                Return _idGrupo
            End Get
            Set(v As Integer?)
                _idGrupo = v
                ' Sigue receives the current field, not the new key's entity. When it sets the
                ' reference, that setter assigns idGrupo again with the same number and Sigue runs
                ' a second time; that call stops because the field now holds the tracked entity
                ' itself.
                Sigue(Me, _gruposusuarios, v, NameOf(gruposusuarios))
            End Set
        End Property
        Public Property idGrupobd As Integer
        Public Property idTema As Integer?
        Public Property Escala As Double
        Private _gruposusuarios As gruposusuarios
        ''' <summary>
        ''' Setting the group moves this user from the old group's usuarios collection to the new
        ''' group's. The Add runs Coleccion.InsertItem, which assigns this same group back through
        ''' this setter. That nested Fija returns at once because the field already holds the group,
        ''' so the user is added once.
        ''' </summary>
        Public Overridable Property gruposusuarios As gruposusuarios
            Get
                Return _gruposusuarios
            End Get
            Set(v As gruposusuarios)
                Fija(Me, _gruposusuarios, v, NameOf(gruposusuarios))
                ' The key is copied only from a group whose idGrupo is above zero. A group not yet
                ' saved (id 0) leaves idGrupo untouched, and clearing the reference to Nothing
                ' also keeps the old key, since Nothing > 0 is not True. Example: assigning a
                ' group with idGrupo 7 sets idGrupo to 7.
                If v?.idGrupo > 0 Then idGrupo = v.idGrupo
            End Set
        End Property
        ''' <summary>
        ''' Plain auto-property: assigning it runs neither Fija nor Sigue, so no collection on
        ''' enumeraciones is updated.
        ''' </summary>
        Public Overridable Property enumeraciones As enumeraciones
    End Class

    Partial Public Class gruposusuarios
        Public Property idGrupo As Integer
        Public Property idGrupoMenu As Integer
        Public Property Descripcion As String
        ''' <summary>
        ''' Col runs during construction, with Me as the new group. It registers the collection
        ''' under "usuarios.gruposusuarios", the same key Fija builds from the item type and
        ''' NameOf(gruposusuarios). The string must spell the reference property on usuarios
        ''' exactly, because it is both a case-sensitive dictionary key and the member Coleccion
        ''' sets by CallByName. Assigning another collection here does not change what Fija updates,
        ''' since the registry keeps this one.
        ''' </summary>
        Public Overridable Property usuarios As ICollection(Of usuarios) = Col(Of usuarios)(Me, "gruposusuarios")
    End Class

    Partial Public Class gruposmenus
        Public Property idGrupoMenu As Integer
        Public Property Descripcion As String
    End Class

    Partial Public Class menus
        ''' <summary>
        ''' Bare ids only: idGrupoMenu, idMenuPadre and idPermiso have no reference property here,
        ''' so setting them moves nothing.
        ''' </summary>
        Public Property idMenus As Integer
        Public Property idGrupoMenu As Integer?
        Public Property idMenuPadre As Integer?
        Public Property MostrarEnPanel As Boolean
        Public Property Orden As Integer
        Public Property Texto As String
        Public Property Accion As String
        Public Property idPermiso As Integer?
    End Class

    Partial Public Class permisos
        Public Property idPermiso As Integer
        Public Property CodigoPermiso As String
        Public Property Descripcion As String
        ''' <summary>
        ''' Two collections on one owner stay apart because the registry key starts with the item
        ''' type: "autorizacionesgrupos.permisos" and "autorizacionesusuarios.permisos".
        ''' </summary>
        Public Overridable Property autorizacionesgrupos As ICollection(Of autorizacionesgrupos) = Col(Of autorizacionesgrupos)(Me, "permisos")
        Public Overridable Property autorizacionesusuarios As ICollection(Of autorizacionesusuarios) = Col(Of autorizacionesusuarios)(Me, "permisos")
    End Class

    ' Rights of a user (autorizacionesusuarios) or of a group (autorizacionesgrupos) on a permiso.
    Partial Public Class autorizacionesusuarios
        Public Property idAutorizacionUsuario As Integer
        Public Property idUsuario As Integer
        Private _idPermiso As Integer
        ''' <summary>
        ''' The key is a plain Integer, so Sigue always gets a value and never returns early on
        ''' Nothing. Even 0 is looked up as an EntityKey; the reference changes only if a permisos
        ''' with that key is tracked and is not deleted.
        ''' </summary>
        Public Property idPermiso As Integer
            Get
                Return _idPermiso
            End Get
            Set(v As Integer)
                _idPermiso = v
                Sigue(Me, _permisos, v, NameOf(permisos))
            End Set
        End Property
        Public Property PermitirConsultas As Boolean
        Public Property PermitirEliminaciones As Boolean
        Public Property PermitirNuevos As Boolean
        Public Property PermitirModificaciones As Boolean
        Public Property PermitirImpresiones As Boolean
        Public Property PermitirExportar As Boolean
        Public Property OtrosPermisos As Boolean
        Private _permisos As permisos
        Public Overridable Property permisos As permisos
            Get
                Return _permisos
            End Get
            Set(v As permisos)
                ' Fija removes this row from the old permiso's autorizacionesusuarios and adds it
                ' to the new one's, whose InsertItem sets this property back to the same object.
                Fija(Me, _permisos, v, NameOf(permisos))
                ' Example: assigning a permiso whose idPermiso is 3 sets idPermiso to 3. That runs
                ' Sigue, which finds either no tracked entry or this same permiso, so the
                ' reference is not reassigned.
                If v?.idPermiso > 0 Then idPermiso = v.idPermiso
            End Set
        End Property
    End Class

    Partial Public Class autorizacionesgrupos
        Public Property idAutorizacionGrupo As Integer
        ''' <summary>
        ''' idGrupo here is a bare id with no reference property, unlike idPermiso.
        ''' </summary>
        Public Property idGrupo As Integer
        Private _idPermiso As Integer
        Public Property idPermiso As Integer
            Get
                Return _idPermiso
            End Get
            Set(v As Integer)
                _idPermiso = v
                ' This is the same path as in autorizacionesusuarios. The two row types land in
                ' different collections of the permiso because their type names differ in the
                ' registry key.
                Sigue(Me, _permisos, v, NameOf(permisos))
            End Set
        End Property
        Public Property PermitirConsultas As Boolean
        Public Property PermitirEliminaciones As Boolean
        Public Property PermitirNuevos As Boolean
        Public Property PermitirModificaciones As Boolean
        Public Property PermitirImpresiones As Boolean
        Public Property PermitirExportar As Boolean
        Public Property OtrosPermisos As Boolean
        Private _permisos As permisos
        Public Overridable Property permisos As permisos
            Get
                Return _permisos
            End Get
            Set(v As permisos)
                Fija(Me, _permisos, v, NameOf(permisos))
                ' Clearing the reference to Nothing keeps the last idPermiso, because the
                ' comparison with Nothing is not True.
                If v?.idPermiso > 0 Then idPermiso = v.idPermiso
            End Set
        End Property
    End Class

    Partial Public Class enumeraciones
        Public Property idEnumeracion As Integer
        Private _idGrupoEnumeracion As Integer
        ''' <summary>
        ''' Same key-then-Sigue step. Because the key is a plain Integer, a group id of 0 is still
        ''' looked up, and it matches only if such an entity is tracked.
        ''' </summary>
        Public Property idGrupoEnumeracion As Integer
            Get
                Return _idGrupoEnumeracion
            End Get
            Set(v As Integer)
                _idGrupoEnumeracion = v
                Sigue(Me, _gruposenumeraciones, v, NameOf(gruposenumeraciones))
            End Set
        End Property
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property ValorNumerico1 As Double
        Public Property ValorNumerico2 As Double
        Public Property ValorAlfabetico1 As String
        ' Display name of the combos that show it as "Nombre".
        Public ReadOnly Property Nombre As String
            Get
                Return Descripcion
            End Get
        End Property
        Private _gruposenumeraciones As gruposenumeraciones
        Public Overridable Property gruposenumeraciones As gruposenumeraciones
            Get
                Return _gruposenumeraciones
            End Get
            Set(v As gruposenumeraciones)
                ' Fija moves the entry between the gruposenumeraciones.enumeraciones collections;
                ' the key is copied afterwards only for a saved group (id above zero).
                Fija(Me, _gruposenumeraciones, v, NameOf(gruposenumeraciones))
                If v?.idGrupoEnumeracion > 0 Then idGrupoEnumeracion = v.idGrupoEnumeracion
            End Set
        End Property
    End Class

    Partial Public Class gruposenumeraciones
        Public Property idGrupoEnumeracion As Integer
        Public Property Grupo As String
        Public Property Oculto As Boolean
        ''' <summary>
        ''' The key is "enumeraciones.gruposenumeraciones". The enumeraciones properties on
        ''' usuarios, plantillas, entidades and liquidaciones are plain properties and never add to
        ''' this collection.
        ''' </summary>
        Public Overridable Property enumeraciones As ICollection(Of enumeraciones) = Col(Of enumeraciones)(Me, "gruposenumeraciones")
    End Class

    Partial Public Class plantillas
        Public Property idPlantilla As Integer
        Public Property Descripcion As String
        Public Property Codigo As String
        Public Property idGrupo As Integer?
        Public Property idPermiso As Integer?
        Public Property Oculta As Boolean
        Public Property TipoListado As Boolean
        Public Property Observaciones As String
        Public Property idFichero As Integer?
        ''' <summary>
        ''' Both references are plain. Setting ficheros does not write idFichero, and setting
        ''' idFichero does not move ficheros.
        ''' </summary>
        Public Overridable Property enumeraciones As enumeraciones
        Public Overridable Property ficheros As ficheros
    End Class

    Partial Public Class ficheros
        Public Property idFichero As Integer
        Public Property Fichero As Byte()
        Public Property FechaCreacion As Date
        Public Property Descripcion As String
        Public Property NombreFichero As String
        Public Property idTipo As Integer
    End Class

    Partial Public Class bloqueos
        Public Property idBloqueo As Integer
        Public Property Aplicacion As String
        Public Property idRegistroBloqueado As Integer
        Private _idSesion As Integer
        ''' <summary>
        ''' Setting idSesion on a tracked lock points Sesiones at the tracked session with that id,
        ''' if one exists and is not deleted.
        ''' </summary>
        Public Property idSesion As Integer
            Get
                Return _idSesion
            End Get
            Set(v As Integer)
                _idSesion = v
                Sigue(Me, _Sesiones, v, NameOf(Sesiones))
            End Set
        End Property
        Private _Sesiones As Sesiones
        Public Overridable Property Sesiones As Sesiones
            Get
                Return _Sesiones
            End Get
            Set(v As Sesiones)
                Fija(Me, _Sesiones, v, NameOf(Sesiones))
                ' Example: assigning a session with idSesion 12 removes this lock from the old
                ' session's bloqueos, adds it to the new one's and sets idSesion to 12.
                If v?.idSesion > 0 Then idSesion = v.idSesion
            End Set
        End Property
    End Class

    Partial Public Class Sesiones
        Public Property idSesion As Integer
        Public Property FechaInicio As Date
        Public Property Usuario As String
        Public Property FechaAutenticacion As Date?
        Public Property ip As String
        ''' <summary>
        ''' The ref is "Sesiones" with a capital S to match the reference property on bloqueos. Any
        ''' other spelling would give a registry key that Fija never builds, and the lock would not
        ''' appear here.
        ''' </summary>
        Public Overridable Property bloqueos As ICollection(Of bloqueos) = Col(Of bloqueos)(Me, "Sesiones")
    End Class

    Partial Public Class conciliaciones
        Public Property idConciliacion As Integer
        Public Property FechaContable As Date
        Public Property FechaCreacion As Date
        Private _idLiquidador As Integer?
        ''' <summary>
        ''' The reference that follows this key is entidades, not a property named after the key.
        ''' Sigue is passed NameOf(entidades), so a tracked entidades whose key equals this value
        ''' becomes the reference.
        ''' </summary>
        Public Property idLiquidador As Integer?
            Get
                Return _idLiquidador
            End Get
            Set(v As Integer?)
                _idLiquidador = v
                Sigue(Me, _entidades, v, NameOf(entidades))
            End Set
        End Property
        Public Property Estado As Integer
        Private _idFactura As Integer?
        Public Property idFactura As Integer?
            Get
                Return _idFactura
            End Get
            Set(v As Integer?)
                _idFactura = v
                ' Same step for the invoice key: a tracked facturas with this id becomes the
                ' reference, and otherwise the reference is kept.
                Sigue(Me, _facturas, v, NameOf(facturas))
            End Set
        End Property
        Public Property FechaConformidad As Date?
        Public Property ModoConciliacion As Integer?
        Public Property TotalLiquidacion As Double
        Public Property TotalRecaudacion As Double
        Public Property Diferencia As Double
        ' Difference as a percentage of the settled total.
        Public ReadOnly Property PorcentajeDiferencia As Double
            Get
                ' Example: Diferencia 25 with TotalLiquidacion 500 gives 25 * 100 / 500 = 5. A
                ' zero total returns 0 rather than the Infinity or NaN that Double division by
                ' zero would give.
                Return If(TotalLiquidacion = 0, 0, Diferencia * 100 / TotalLiquidacion)
            End Get
        End Property
        Private _entidades As entidades
        Public Overridable Property entidades As entidades
            Get
                Return _entidades
            End Get
            Set(v As entidades)
                Fija(Me, _entidades, v, NameOf(entidades))
                ' The key filled from idEntidad is idLiquidador. The collection joined is
                ' entidades.conciliaciones, registered as "conciliaciones.entidades".
                If v?.idEntidad > 0 Then idLiquidador = v.idEntidad
            End Set
        End Property
        Private _facturas As facturas
        Public Overridable Property facturas As facturas
            Get
                Return _facturas
            End Get
            Set(v As facturas)
                Fija(Me, _facturas, v, NameOf(facturas))
                ' Moves this reconciliation between facturas.conciliaciones collections. idFactura
                ' is copied only from a saved invoice, so a new invoice leaves the key as it was.
                If v?.idFactura > 0 Then idFactura = v.idFactura
            End Set
        End Property
        ''' <summary>
        ''' Items join these collections when their conciliaciones reference is set, and adding an
        ''' item here sets that reference on it.
        ''' </summary>
        Public Overridable Property liquidaciones As ICollection(Of liquidaciones) = Col(Of liquidaciones)(Me, "conciliaciones")
        Public Overridable Property recaudaciones As ICollection(Of recaudaciones) = Col(Of recaudaciones)(Me, "conciliaciones")
    End Class

    Partial Public Class liquidaciones
        Public Property idLiquidacion As Integer
        Public Property FechaContable As Date?
        Private _idConciliacion As Integer?
        ''' <summary>
        ''' A liquidaciones row has two followed keys. Each calls Sigue with its own reference field
        ''' and property name, so they update independently.
        ''' </summary>
        Public Property idConciliacion As Integer?
            Get
                Return _idConciliacion
            End Get
            Set(v As Integer?)
                _idConciliacion = v
                Sigue(Me, _conciliaciones, v, NameOf(conciliaciones))
            End Set
        End Property
        Private _idLiquidador As Integer?
        Public Property idLiquidador As Integer?
            Get
                Return _idLiquidador
            End Get
            Set(v As Integer?)
                _idLiquidador = v
                Sigue(Me, _entidades, v, NameOf(entidades))
            End Set
        End Property
        Public Property Estado As Integer
        Public Property Importe As Double
        Public Property idOrigen As Integer?
        Public Property FormaInsercion As Integer
        Public Property Cerrado As Integer
        Public Property idTipo As Integer
        Public Property idOrigenRegistro As Integer?
        Public Property FechaGrabacion As Date?
        Public Property FechaContableLeida As Date?
        Public Property ImporteLeido As Double?
        Private _entidades As entidades
        Public Overridable Property entidades As entidades
            Get
                Return _entidades
            End Get
            Set(v As entidades)
                Fija(Me, _entidades, v, NameOf(entidades))
                ' As in conciliaciones, idEntidad of the chosen entity is stored in idLiquidador.
                ' This keeps the key and the entidades.liquidaciones membership in step.
                If v?.idEntidad > 0 Then idLiquidador = v.idEntidad
            End Set
        End Property
        Private _conciliaciones As conciliaciones
        Public Overridable Property conciliaciones As conciliaciones
            Get
                Return _conciliaciones
            End Get
            Set(v As conciliaciones)
                Fija(Me, _conciliaciones, v, NameOf(conciliaciones))
                ' Moves this row between conciliaciones.liquidaciones collections, then copies
                ' idConciliacion when it is above zero.
                If v?.idConciliacion > 0 Then idConciliacion = v.idConciliacion
            End Set
        End Property
        ' Origin of the record (ORIREGLIQ.*) and type (TIPLIQ.*).
        Public Overridable Property enumeraciones As enumeraciones
        ''' <summary>
        ''' Both enumeraciones references are plain auto-properties with no collection on the other
        ''' side.
        ''' </summary>
        Public Overridable Property enumeraciones1 As enumeraciones
        ''' <summary>
        ''' Each child collection uses the ref "liquidaciones", matching the reference property on
        ''' both child types. Their type names keep the two registry keys apart.
        ''' </summary>
        Public Overridable Property incidenciaslecturasliquidaciones As ICollection(Of incidenciaslecturasliquidaciones) = Col(Of incidenciaslecturasliquidaciones)(Me, "liquidaciones")
        Public Overridable Property liquidacionestalonarios As ICollection(Of liquidacionestalonarios) = Col(Of liquidacionestalonarios)(Me, "liquidaciones")
    End Class

    Partial Public Class liquidacionestalonarios
        Public Property idLiquidacionTalonario As Integer
        Private _idTalonario As Integer
        ''' <summary>
        ''' Both keys of this link row are plain Integers, so each assignment always reaches Sigue
        ''' with a value.
        ''' </summary>
        Public Property idTalonario As Integer
            Get
                Return _idTalonario
            End Get
            Set(v As Integer)
                _idTalonario = v
                Sigue(Me, _talonarios, v, NameOf(talonarios))
            End Set
        End Property
        Private _idLiquidacion As Integer
        Public Property idLiquidacion As Integer
            Get
                Return _idLiquidacion
            End Get
            Set(v As Integer)
                _idLiquidacion = v
                Sigue(Me, _liquidaciones, v, NameOf(liquidaciones))
            End Set
        End Property
        Public Property NumeroInicial As Integer
        Public Property NumeroFinal As Integer
        Public Property NumeroBilletes As Integer
        Public Property Precio As Double
        Public Property Importe As Double
        Private _liquidaciones As liquidaciones
        Public Overridable Property liquidaciones As liquidaciones
            Get
                Return _liquidaciones
            End Get
            Set(v As liquidaciones)
                ' This row sits in two collections at once, liquidaciones.liquidacionestalonarios
                ' and talonarios.liquidacionestalonarios. Changing one reference moves it only
                ' within that parent's collections.
                Fija(Me, _liquidaciones, v, NameOf(liquidaciones))
                If v?.idLiquidacion > 0 Then idLiquidacion = v.idLiquidacion
            End Set
        End Property
        Private _talonarios As talonarios
        Public Overridable Property talonarios As talonarios
            Get
                Return _talonarios
            End Get
            Set(v As talonarios)
                Fija(Me, _talonarios, v, NameOf(talonarios))
                ' Copies idTalonario only from a saved talonario, so a new one leaves the key at
                ' its previous value.
                If v?.idTalonario > 0 Then idTalonario = v.idTalonario
            End Set
        End Property
    End Class

    Partial Public Class talonarios
        Public Property idTalonario As Integer
        Private _idEntidad As Integer
        ''' <summary>
        ''' Setting idEntidad on a tracked talonario points entidades at the tracked entity with
        ''' that id, when one is tracked and not deleted.
        ''' </summary>
        Public Property idEntidad As Integer
            Get
                Return _idEntidad
            End Get
            Set(v As Integer)
                _idEntidad = v
                Sigue(Me, _entidades, v, NameOf(entidades))
            End Set
        End Property
        Public Property FechaFinalizado As Date?
        Public Property FechaDevolucion As Date?
        Public Property idTarifa As Integer
        Public Property NumeroInicial As Integer
        Public Property NumeroFinal As Integer
        Public Property NumeroBilletes As Integer
        Public Property BilletesSinVender As Integer
        Public Property BilletesVendidos As Integer
        Public Property FechaEntrega As Date
        Private _entidades As entidades
        Public Overridable Property entidades As entidades
            Get
                Return _entidades
            End Get
            Set(v As entidades)
                Fija(Me, _entidades, v, NameOf(entidades))
                If v?.idEntidad > 0 Then idEntidad = v.idEntidad
            End Set
        End Property
        ''' <summary>
        ''' Registered as "liquidacionestalonarios.talonarios". Removing a row here clears its
        ''' talonarios reference only if it still points to this talonario, and its idTalonario
        ''' stays as it was.
        ''' </summary>
        Public Overridable Property liquidacionestalonarios As ICollection(Of liquidacionestalonarios) = Col(Of liquidacionestalonarios)(Me, "talonarios")
    End Class

    ' Deposits, cash withdrawals and other machine lines, told apart by Tipo (Estados.TipoRecaudacion).
    Partial Public Class recaudaciones
        Public Property idRecaudacion As Integer
        Public Property Tipo As Integer
        Public Property FechaContable As Date?
        Private _idConciliacion As Integer?
        ''' <summary>
        ''' Same key-then-Sigue step as in liquidaciones, for the reconciliation this line belongs
        ''' to.
        ''' </summary>
        Public Property idConciliacion As Integer?
            Get
                Return _idConciliacion
            End Get
            Set(v As Integer?)
                _idConciliacion = v
                Sigue(Me, _conciliaciones, v, NameOf(conciliaciones))
            End Set
        End Property
        Private _idLiquidador As Integer?
        Public Property idLiquidador As Integer?
            Get
                Return _idLiquidador
            End Get
            Set(v As Integer?)
                _idLiquidador = v
                Sigue(Me, _entidades, v, NameOf(entidades))
            End Set
        End Property
        Public Property idOperador As Integer?
        Public Property Estado As Integer
        Public Property EstadoLectura As Integer
        Public Property Importe As Double
        Public Property ImporteBilletes As Double
        Public Property ImporteMonedas As Double
        Public Property FechaCreacion As Date
        Public Property idUsuarioCreador As Integer?
        Public Property FormaInsercion As Integer
        Public Property Linea As String
        Public Property FechaLecturaContadora As Date?
        Public Property idOrigen As Integer
        Public Property NumeroLineaFichero As Integer
        Public Property CodigoOperacion As String
        Public Property NombrePersonaLeido As String
        Public Property idFichero As Integer?
        Public Property idRetiradaBilletes As Integer?
        Public Property idRetiradaMonedas As Integer?
        Public Property FechaSupervision As Date?
        Public Property idUsuarioSupervisor As Integer?
        Public Property ObservacionesAdministracion As String
        Public Property CodigoBarras As String
        ' Liquidador's name and driver number, creator's name (grid columns).
        Public ReadOnly Property NombreEntidad As String
            Get
                ' Reads through the entidades property, not the backing field, and gives Nothing
                ' when no entity is set.
                Return entidades?.Nombre
            End Get
        End Property
        Public ReadOnly Property NumeroConductor As Integer?
            Get
                ' NumeroConductor is idEntidadOrigen of the liquidador. It is Nothing when either
                ' the reference or that value is missing.
                Return entidades?.idEntidadOrigen
            End Get
        End Property
        Public ReadOnly Property NombreUsuario As String
            Get
                ' usuarios is a plain auto-property, so this name stays Nothing until something
                ' assigns that reference directly.
                Return usuarios?.Nombre
            End Get
        End Property
        Private _entidades As entidades
        Public Overridable Property entidades As entidades
            Get
                Return _entidades
            End Get
            Set(v As entidades)
                Fija(Me, _entidades, v, NameOf(entidades))
                ' Moves the line between entidades.recaudaciones collections and stores idEntidad
                ' in idLiquidador. entidades1 is kept apart and not touched by this.
                If v?.idEntidad > 0 Then idLiquidador = v.idEntidad
            End Set
        End Property
        Private _conciliaciones As conciliaciones
        Public Overridable Property conciliaciones As conciliaciones
            Get
                Return _conciliaciones
            End Get
            Set(v As conciliaciones)
                Fija(Me, _conciliaciones, v, NameOf(conciliaciones))
                ' Moves the line between conciliaciones.recaudaciones collections, then copies
                ' idConciliacion when it is above zero.
                If v?.idConciliacion > 0 Then idConciliacion = v.idConciliacion
            End Set
        End Property
        ' Operator, source file, creator and the notes/coins withdrawals a deposit is tied to.
        Public Overridable Property entidades1 As entidades
        ''' <summary>
        ''' These references are plain. Setting them does not write idOrigen, idFichero,
        ''' idUsuarioCreador, idRetiradaBilletes or idRetiradaMonedas, and those ids do not move the
        ''' references.
        ''' </summary>
        Public Overridable Property ficherosrecaudadoras As ficherosrecaudadoras
        Public Overridable Property usuarios As usuarios
        Public Overridable Property recaudaciones2 As recaudaciones
        Public Overridable Property recaudaciones3 As recaudaciones
        ''' <summary>
        ''' The collection uses the ref "recaudaciones", the reference property on
        ''' incidenciaslecturasrecaudaciones, and is registered as
        ''' "incidenciaslecturasrecaudaciones.recaudaciones".
        ''' </summary>
        Public Overridable Property incidenciaslecturasrecaudaciones As ICollection(Of incidenciaslecturasrecaudaciones) = Col(Of incidenciaslecturasrecaudaciones)(Me, "recaudaciones")
    End Class

    ' Drivers, ticket sellers and companies.
    Partial Public Class entidades
        Public Property idEntidad As Integer
        Public Property Nombre As String
        Public Property idEntidadOrigen As Integer?
        Public Property idTipo As Integer
        Public Property SaldoInicial As Double
        Public Property SaldoConciliado As Double
        Public Property SaldoProvisional As Double
        Public Property FechaSaldoInicial As Date?
        Public Property Nif As String
        Public Property Baja As Boolean
        Public Property Idcentro As Integer?
        Public Property FechaUltimaLiq As Date?
        Public Overridable Property enumeraciones As enumeraciones
        ''' <summary>
        ''' Each collection is keyed "&lt;item type&gt;.entidades", matching the entidades reference
        ''' on liquidaciones, recaudaciones, conciliaciones and talonarios. Setting that reference
        ''' on any of them adds the item here.
        ''' </summary>
        Public Overridable Property liquidaciones As ICollection(Of liquidaciones) = Col(Of liquidaciones)(Me, "entidades")
        Public Overridable Property recaudaciones As ICollection(Of recaudaciones) = Col(Of recaudaciones)(Me, "entidades")
        Public Overridable Property conciliaciones As ICollection(Of conciliaciones) = Col(Of conciliaciones)(Me, "entidades")
        Public Overridable Property talonarios As ICollection(Of talonarios) = Col(Of talonarios)(Me, "entidades")
    End Class

    Partial Public Class facturas
        Public Property idFactura As Integer
        Public Property NumeroFactura As String
        Public Property FechaFactura As Date
        Public Property FechaContable As Date
        Public Property BaseImponible As Double
        Public Property PorcentajeIVA As Double
        Public Property IVA As Double
        Public Property TotalFactura As Double
        Public Property TotalRecaudaciones As Double
        Public Property FechaCreacion As Date
        ''' <summary>
        ''' Fed by conciliaciones.facturas. Adding a reconciliation here sets its facturas
        ''' reference, and that copies idFactura when this invoice's id is above zero.
        ''' </summary>
        Public Overridable Property conciliaciones As ICollection(Of conciliaciones) = Col(Of conciliaciones)(Me, "facturas")
    End Class

    Partial Public Class correos
        ''' <summary>
        ''' Plain rows: idcuenta has no reference property, so nothing follows it.
        ''' </summary>
        Public Property idCorreo As Integer
        Public Property idcuenta As Integer
        Public Property Asunto As String
        Public Property Cuerpo As String
        Public Property Destinatario As String
        Public Property DireccionRespuesta As String
        Public Property Remitente As String
        Public Property FechaCreacion As Date
    End Class

    Partial Public Class cuentascorreo
        Public Property idCuenta As Integer
        Public Property Remitente As String
    End Class

    ' Files downloaded from the collecting machines.
    Partial Public Class ficherosrecaudadoras
        Public Property idFichero As Integer
        Public Property idMaquina As Integer
        Public Property Fecha As Date
        Public Property SHA1 As String
        Public Property NombreFichero As String
        Public Property FechaLectura As Date
        Public Property Fichero As Byte()
        Public Property ContieneErrores As Boolean
        Public Property Version As String
        Public Property FechaProcesado As Date?
        Public Overridable Property maquinasrecaudadoras As maquinasrecaudadoras
        ''' <summary>
        ''' Registered as "incidenciaslecturasrecaudaciones.ficherosrecaudadoras".
        ''' maquinasrecaudadoras above is plain, with no collection on the machine.
        ''' </summary>
        Public Overridable Property incidenciaslecturasrecaudaciones As ICollection(Of incidenciaslecturasrecaudaciones) = Col(Of incidenciaslecturasrecaudaciones)(Me, "ficherosrecaudadoras")
    End Class

    Partial Public Class maquinasrecaudadoras
        Public Property idMaquina As Integer
        Public Property Deshabilitada As Boolean
        Public Property FechaInicio As Date
        Public Property DirectorioDatos As String
        Public Property Descripcion As String
    End Class

    Partial Public Class incidenciaslecturasrecaudaciones
        Public Property idIncidencia_LecturaRecaudacion As Integer
        Private _idFichero As Integer?
        ''' <summary>
        ''' An incident has two followed keys, to the file and to the collected line. Each resolves
        ''' only against entities tracked in the incident's own context.
        ''' </summary>
        Public Property idFichero As Integer?
            Get
                Return _idFichero
            End Get
            Set(v As Integer?)
                _idFichero = v
                Sigue(Me, _ficherosrecaudadoras, v, NameOf(ficherosrecaudadoras))
            End Set
        End Property
        Private _idRecaudacion As Integer?
        Public Property idRecaudacion As Integer?
            Get
                Return _idRecaudacion
            End Get
            Set(v As Integer?)
                _idRecaudacion = v
                Sigue(Me, _recaudaciones, v, NameOf(recaudaciones))
            End Set
        End Property
        Public Property Incidencia As String
        Public Property Fecha As Date
        Public Property NumeroLineaError As Integer
        Public Property Linea As String
        Public Property FechaArchivado As Date?
        Public Property idUsuarioArchivo As Integer?
        Private _ficherosrecaudadoras As ficherosrecaudadoras
        Public Overridable Property ficherosrecaudadoras As ficherosrecaudadoras
            Get
                Return _ficherosrecaudadoras
            End Get
            Set(v As ficherosrecaudadoras)
                Fija(Me, _ficherosrecaudadoras, v, NameOf(ficherosrecaudadoras))
                ' Copies idFichero only from a saved file. Clearing the reference to Nothing
                ' leaves the previous idFichero.
                If v?.idFichero > 0 Then idFichero = v.idFichero
            End Set
        End Property
        Private _recaudaciones As recaudaciones
        Public Overridable Property recaudaciones As recaudaciones
            Get
                Return _recaudaciones
            End Get
            Set(v As recaudaciones)
                Fija(Me, _recaudaciones, v, NameOf(recaudaciones))
                ' Moves the incident between recaudaciones.incidenciaslecturasrecaudaciones
                ' collections before copying idRecaudacion.
                If v?.idRecaudacion > 0 Then idRecaudacion = v.idRecaudacion
            End Set
        End Property
    End Class

    Partial Public Class incidenciaslecturasliquidaciones
        Public Property idIncidencia_LecturaLiquidacion As Integer
        Private _idLiquidacion As Integer?
        ''' <summary>
        ''' A nullable key, so setting it to Nothing makes Sigue return at once and keeps the
        ''' current liquidaciones reference.
        ''' </summary>
        Public Property idLiquidacion As Integer?
            Get
                Return _idLiquidacion
            End Get
            Set(v As Integer?)
                _idLiquidacion = v
                Sigue(Me, _liquidaciones, v, NameOf(liquidaciones))
            End Set
        End Property
        Public Property Incidencia As String
        Public Property Fecha As Date
        Public Property FechaArchivado As Date?
        Public Property idUsuarioArchivo As Integer?
        Private _liquidaciones As liquidaciones
        Public Overridable Property liquidaciones As liquidaciones
            Get
                Return _liquidaciones
            End Get
            Set(v As liquidaciones)
                Fija(Me, _liquidaciones, v, NameOf(liquidaciones))
                ' Moves the incident between liquidaciones.incidenciaslecturasliquidaciones
                ' collections; idLiquidacion is copied only when it is above zero.
                If v?.idLiquidacion > 0 Then idLiquidacion = v.idLiquidacion
            End Set
        End Property
    End Class

    ' Read-only views of the sales summary; idFila is the row number the view gives as key.
    Partial Public Class v_depincretmat
        ''' <summary>
        ''' Plain value rows with no reference properties or collections, so none of the fix-up in
        ''' Enlaces applies to them.
        ''' </summary>
        Public Property idFila As Long
        Public Property FechaContable As Date?
        Public Property NConductor As Integer
        Public Property FechaLecturaContadora As Date?
    End Class

    Partial Public Class v_ventassindeposito
        Public Property idFila As Long
        Public Property FechaContable As Date?
        Public Property NConductor As Integer
        Public Property FechaLecturaContadora As Date?
    End Class

    Partial Public Class v_depposretmaq
        Public Property idFila As Long
        Public Property FechaContable As Date?
        Public Property NConductor As Integer
        Public Property FechaLecturaContadora As Date?
    End Class
End Namespace

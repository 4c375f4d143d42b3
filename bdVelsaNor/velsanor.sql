-- velsanor database (SQL Server 2008 or later, case-insensitive collation): tables, views and start-up rows.
-- Run in the target database (UTF-8 text: sqlcmd -f 65001). Tables and columns are named as the entity classes of bdVelsaNor.

CREATE TABLE dbo.gruposmenus (
  idGrupoMenu int IDENTITY PRIMARY KEY,
  Descripcion nvarchar(255) NULL)

CREATE TABLE dbo.permisos (
  idPermiso int IDENTITY PRIMARY KEY,
  CodigoPermiso nvarchar(100) NULL,
  Descripcion nvarchar(255) NULL)

CREATE TABLE dbo.gruposusuarios (
  idGrupo int IDENTITY PRIMARY KEY,
  idGrupoMenu int NOT NULL REFERENCES gruposmenus(idGrupoMenu),
  Descripcion nvarchar(255) NULL)

CREATE TABLE dbo.gruposenumeraciones (
  idGrupoEnumeracion int IDENTITY PRIMARY KEY,
  Grupo nvarchar(50) NULL,
  Oculto bit NOT NULL DEFAULT 0)

CREATE TABLE dbo.enumeraciones (
  idEnumeracion int IDENTITY PRIMARY KEY,
  idGrupoEnumeracion int NOT NULL REFERENCES gruposenumeraciones(idGrupoEnumeracion),
  Codigo nvarchar(100) NULL,
  Descripcion nvarchar(255) NULL,
  ValorNumerico1 float NOT NULL DEFAULT 0,
  ValorNumerico2 float NOT NULL DEFAULT 0,
  ValorAlfabetico1 nvarchar(255) NULL)

-- SHA1Passwd: lower-case hex SHA-1 of the UTF-8 text 'GarsaNor.' + password (crypt.SHA1, as the login compares it).
CREATE TABLE dbo.usuarios (
  idUsuario int IDENTITY PRIMARY KEY,
  Usuario nvarchar(50) NULL,
  SHA1Passwd nvarchar(64) NULL,
  Nombre nvarchar(100) NULL,
  idGrupo int NULL REFERENCES gruposusuarios(idGrupo),
  idGrupobd int NOT NULL DEFAULT 1,
  idTema int NULL REFERENCES enumeraciones(idEnumeracion),
  Escala float NOT NULL DEFAULT 1)

-- Panel/bar menus: roots carry idGrupoMenu, children idMenuPadre; Accion is a tag (KEY=VALUE;...) or ''.
CREATE TABLE dbo.menus (
  idMenus int IDENTITY PRIMARY KEY,
  idGrupoMenu int NULL REFERENCES gruposmenus(idGrupoMenu),
  idMenuPadre int NULL REFERENCES menus(idMenus),
  MostrarEnPanel bit NOT NULL DEFAULT 1,
  Orden int NOT NULL DEFAULT 0,
  Texto nvarchar(100) NULL,
  Accion nvarchar(500) NULL DEFAULT '',
  idPermiso int NULL REFERENCES permisos(idPermiso))

CREATE TABLE dbo.autorizacionesusuarios (
  idAutorizacionUsuario int IDENTITY PRIMARY KEY,
  idUsuario int NOT NULL REFERENCES usuarios(idUsuario),
  idPermiso int NOT NULL REFERENCES permisos(idPermiso),
  PermitirConsultas bit NOT NULL DEFAULT 0,
  PermitirEliminaciones bit NOT NULL DEFAULT 0,
  PermitirNuevos bit NOT NULL DEFAULT 0,
  PermitirModificaciones bit NOT NULL DEFAULT 0,
  PermitirImpresiones bit NOT NULL DEFAULT 0,
  PermitirExportar bit NOT NULL DEFAULT 0,
  OtrosPermisos bit NOT NULL DEFAULT 0)

CREATE TABLE dbo.autorizacionesgrupos (
  idAutorizacionGrupo int IDENTITY PRIMARY KEY,
  idGrupo int NOT NULL REFERENCES gruposusuarios(idGrupo),
  idPermiso int NOT NULL REFERENCES permisos(idPermiso),
  PermitirConsultas bit NOT NULL DEFAULT 0,
  PermitirEliminaciones bit NOT NULL DEFAULT 0,
  PermitirNuevos bit NOT NULL DEFAULT 0,
  PermitirModificaciones bit NOT NULL DEFAULT 0,
  PermitirImpresiones bit NOT NULL DEFAULT 0,
  PermitirExportar bit NOT NULL DEFAULT 0,
  OtrosPermisos bit NOT NULL DEFAULT 0)

CREATE TABLE dbo.ficheros (
  idFichero int IDENTITY PRIMARY KEY,
  Fichero varbinary(max) NULL,
  FechaCreacion datetime NOT NULL,
  Descripcion nvarchar(255) NULL,
  NombreFichero nvarchar(255) NULL,
  idTipo int NOT NULL REFERENCES enumeraciones(idEnumeracion))

-- idGrupo: the GRUPLA.* enumeracion of the template.
CREATE TABLE dbo.plantillas (
  idPlantilla int IDENTITY PRIMARY KEY,
  Descripcion nvarchar(255) NULL,
  Codigo nvarchar(100) NULL,
  idGrupo int NULL REFERENCES enumeraciones(idEnumeracion),
  idPermiso int NULL REFERENCES permisos(idPermiso),
  Oculta bit NOT NULL DEFAULT 0,
  TipoListado bit NOT NULL DEFAULT 0,
  Observaciones nvarchar(max) NULL,
  idFichero int NULL REFERENCES ficheros(idFichero))

CREATE TABLE dbo.Sesiones (
  idSesion int IDENTITY PRIMARY KEY,
  FechaInicio datetime NOT NULL,
  Usuario nvarchar(100) NULL,
  FechaAutenticacion datetime NULL,
  ip nvarchar(50) NULL)

-- Deleting a session removes its locks.
CREATE TABLE dbo.bloqueos (
  idBloqueo int IDENTITY PRIMARY KEY,
  Aplicacion nvarchar(100) NULL,
  idRegistroBloqueado int NOT NULL,
  idSesion int NOT NULL REFERENCES Sesiones(idSesion) ON DELETE CASCADE)

-- Drivers, ticket sellers and companies; idTipo is a TIPENT.* enumeracion.
CREATE TABLE dbo.entidades (
  idEntidad int IDENTITY PRIMARY KEY,
  Nombre nvarchar(255) NULL,
  idEntidadOrigen int NULL,
  idTipo int NOT NULL REFERENCES enumeraciones(idEnumeracion),
  SaldoInicial float NOT NULL DEFAULT 0,
  SaldoConciliado float NOT NULL DEFAULT 0,
  SaldoProvisional float NOT NULL DEFAULT 0,
  FechaSaldoInicial datetime NULL,
  Nif nvarchar(20) NULL,
  Baja bit NOT NULL DEFAULT 0,
  Idcentro int NULL,
  FechaUltimaLiq datetime NULL)

CREATE TABLE dbo.facturas (
  idFactura int IDENTITY PRIMARY KEY,
  NumeroFactura nvarchar(50) NULL,
  FechaFactura datetime NOT NULL,
  FechaContable datetime NOT NULL,
  BaseImponible float NOT NULL,
  PorcentajeIVA float NOT NULL,
  IVA float NOT NULL,
  TotalFactura float NOT NULL,
  TotalRecaudaciones float NOT NULL,
  FechaCreacion datetime NOT NULL)

-- Estado: Estados.EstadosConciliacion (2 agreed; 11, 12, 13 pending).
CREATE TABLE dbo.conciliaciones (
  idConciliacion int IDENTITY PRIMARY KEY,
  FechaContable datetime NOT NULL,
  FechaCreacion datetime NOT NULL,
  idLiquidador int NULL REFERENCES entidades(idEntidad),
  Estado int NOT NULL DEFAULT 0,
  idFactura int NULL REFERENCES facturas(idFactura),
  FechaConformidad datetime NULL,
  ModoConciliacion int NULL,
  TotalLiquidacion float NOT NULL DEFAULT 0,
  TotalRecaudacion float NOT NULL DEFAULT 0,
  Diferencia float NOT NULL DEFAULT 0)

-- Settlements; Estado: Estados.EstadosLiquidacion (1 discarded); idOrigenRegistro ORIREGLIQ.*, idTipo TIPLIQ.*.
CREATE TABLE dbo.liquidaciones (
  idLiquidacion int IDENTITY PRIMARY KEY,
  FechaContable datetime NULL,
  idConciliacion int NULL REFERENCES conciliaciones(idConciliacion),
  idLiquidador int NULL REFERENCES entidades(idEntidad),
  Estado int NOT NULL DEFAULT 0,
  Importe float NOT NULL DEFAULT 0,
  idOrigen int NULL,
  FormaInsercion int NOT NULL DEFAULT 0,
  Cerrado int NOT NULL DEFAULT 0,
  idTipo int NOT NULL REFERENCES enumeraciones(idEnumeracion),
  idOrigenRegistro int NULL REFERENCES enumeraciones(idEnumeracion),
  FechaGrabacion datetime NULL,
  FechaContableLeida datetime NULL,
  ImporteLeido float NULL)

-- Ticket books handed to an entity; idTarifa is a TARIFAS enumeracion.
CREATE TABLE dbo.talonarios (
  idTalonario int IDENTITY PRIMARY KEY,
  idEntidad int NOT NULL REFERENCES entidades(idEntidad),
  FechaFinalizado datetime NULL,
  FechaDevolucion datetime NULL,
  idTarifa int NOT NULL,
  NumeroInicial int NOT NULL,
  NumeroFinal int NOT NULL,
  NumeroBilletes int NOT NULL,
  BilletesSinVender int NOT NULL DEFAULT 0,
  BilletesVendidos int NOT NULL DEFAULT 0,
  FechaEntrega datetime NOT NULL)

CREATE TABLE dbo.liquidacionestalonarios (
  idLiquidacionTalonario int IDENTITY PRIMARY KEY,
  idTalonario int NOT NULL REFERENCES talonarios(idTalonario),
  idLiquidacion int NOT NULL REFERENCES liquidaciones(idLiquidacion),
  NumeroInicial int NOT NULL,
  NumeroFinal int NOT NULL,
  NumeroBilletes int NOT NULL,
  Precio float NOT NULL,
  Importe float NOT NULL)

-- Collecting machines: no screen adds them; insert a row per machine. ucLecturaRecaudaciones reads those with
-- Deshabilitada = 0, downloading <DirectorioDatos>_yyyyMMdd.emt from the FTP server for each day from FechaInicio.
CREATE TABLE dbo.maquinasrecaudadoras (
  idMaquina int IDENTITY PRIMARY KEY,
  Deshabilitada bit NOT NULL DEFAULT 0,
  FechaInicio datetime NOT NULL,
  DirectorioDatos nvarchar(255) NULL,
  Descripcion nvarchar(255) NULL)

CREATE TABLE dbo.ficherosrecaudadoras (
  idFichero int IDENTITY PRIMARY KEY,
  idMaquina int NOT NULL REFERENCES maquinasrecaudadoras(idMaquina),
  Fecha datetime NOT NULL,
  SHA1 nvarchar(64) NULL,
  NombreFichero nvarchar(255) NULL,
  FechaLectura datetime NOT NULL,
  Fichero varbinary(max) NULL,
  ContieneErrores bit NOT NULL DEFAULT 0,
  Version nvarchar(50) NULL,
  FechaProcesado datetime NULL)

-- Deposits (Tipo 0), cash withdrawals (1) and other machine lines (2): Estados.TipoRecaudacion.
-- Estado: Estados.EstadosRecaudacion (0 normal, 1 discarded). A deposit points to the withdrawals that emptied it.
CREATE TABLE dbo.recaudaciones (
  idRecaudacion int IDENTITY PRIMARY KEY,
  Tipo int NOT NULL DEFAULT 0,
  FechaContable datetime NULL,
  idConciliacion int NULL REFERENCES conciliaciones(idConciliacion),
  idLiquidador int NULL REFERENCES entidades(idEntidad),
  idOperador int NULL REFERENCES entidades(idEntidad),
  Estado int NOT NULL DEFAULT 0,
  EstadoLectura int NOT NULL DEFAULT 0,
  Importe float NOT NULL DEFAULT 0,
  ImporteBilletes float NOT NULL DEFAULT 0,
  ImporteMonedas float NOT NULL DEFAULT 0,
  FechaCreacion datetime NOT NULL,
  idUsuarioCreador int NULL REFERENCES usuarios(idUsuario),
  FormaInsercion int NOT NULL DEFAULT 0,
  Linea nvarchar(max) NULL,
  FechaLecturaContadora datetime NULL,
  idOrigen int NOT NULL DEFAULT 0,
  NumeroLineaFichero int NOT NULL DEFAULT 0,
  CodigoOperacion nvarchar(50) NULL,
  NombrePersonaLeido nvarchar(255) NULL,
  idFichero int NULL REFERENCES ficherosrecaudadoras(idFichero),
  idRetiradaBilletes int NULL REFERENCES recaudaciones(idRecaudacion),
  idRetiradaMonedas int NULL REFERENCES recaudaciones(idRecaudacion),
  FechaSupervision datetime NULL,
  idUsuarioSupervisor int NULL,
  ObservacionesAdministracion nvarchar(max) NULL,
  CodigoBarras nvarchar(100) NULL)

CREATE TABLE dbo.incidenciaslecturasrecaudaciones (
  idIncidencia_LecturaRecaudacion int IDENTITY PRIMARY KEY,
  idFichero int NULL REFERENCES ficherosrecaudadoras(idFichero),
  idRecaudacion int NULL REFERENCES recaudaciones(idRecaudacion),
  Incidencia nvarchar(max) NULL,
  Fecha datetime NOT NULL,
  NumeroLineaError int NOT NULL DEFAULT 0,
  Linea nvarchar(max) NULL,
  FechaArchivado datetime NULL,
  idUsuarioArchivo int NULL)

CREATE TABLE dbo.incidenciaslecturasliquidaciones (
  idIncidencia_LecturaLiquidacion int IDENTITY PRIMARY KEY,
  idLiquidacion int NULL REFERENCES liquidaciones(idLiquidacion),
  Incidencia nvarchar(max) NULL,
  Fecha datetime NOT NULL,
  FechaArchivado datetime NULL,
  idUsuarioArchivo int NULL)

CREATE TABLE dbo.cuentascorreo (
  idCuenta int IDENTITY PRIMARY KEY,
  Remitente nvarchar(255) NULL)

CREATE TABLE dbo.correos (
  idCorreo int IDENTITY PRIMARY KEY,
  idcuenta int NOT NULL REFERENCES cuentascorreo(idCuenta),
  Asunto nvarchar(255) NULL,
  Cuerpo nvarchar(max) NULL,
  Destinatario nvarchar(255) NULL,
  DireccionRespuesta nvarchar(255) NULL,
  Remitente nvarchar(255) NULL,
  FechaCreacion datetime NOT NULL)
GO

-- Sales summary (ucResumenVentas). NConductor is the driver's number (entidades.idEntidadOrigen); idFila is the key.
-- Deposits already emptied by a withdrawal of their machine.
CREATE VIEW dbo.v_depincretmat AS
SELECT ROW_NUMBER() OVER (ORDER BY r.idRecaudacion) AS idFila, r.FechaContable, e.idEntidadOrigen AS NConductor, r.FechaLecturaContadora
FROM recaudaciones r JOIN entidades e ON e.idEntidad = r.idLiquidador
WHERE r.Tipo = 0 AND r.Estado <> 1 AND e.idEntidadOrigen IS NOT NULL
  AND (r.idRetiradaBilletes IS NOT NULL OR r.idRetiradaMonedas IS NOT NULL)
GO

-- Deposits made after the last withdrawal of their machine (not yet emptied).
CREATE VIEW dbo.v_depposretmaq AS
SELECT ROW_NUMBER() OVER (ORDER BY r.idRecaudacion) AS idFila, r.FechaContable, e.idEntidadOrigen AS NConductor, r.FechaLecturaContadora
FROM recaudaciones r JOIN entidades e ON e.idEntidad = r.idLiquidador
WHERE r.Tipo = 0 AND r.Estado <> 1 AND e.idEntidadOrigen IS NOT NULL
  AND r.idRetiradaBilletes IS NULL AND r.idRetiradaMonedas IS NULL
GO

-- Settlements (sales) with no deposit of the same driver on the same accounting date; FechaLecturaContadora is the capture time.
CREATE VIEW dbo.v_ventassindeposito AS
SELECT ROW_NUMBER() OVER (ORDER BY l.idLiquidacion) AS idFila, l.FechaContable, e.idEntidadOrigen AS NConductor, l.FechaGrabacion AS FechaLecturaContadora
FROM liquidaciones l JOIN entidades e ON e.idEntidad = l.idLiquidador
WHERE l.Estado <> 1 AND e.idEntidadOrigen IS NOT NULL
  AND NOT EXISTS (SELECT 1 FROM recaudaciones r WHERE r.Tipo = 0 AND r.Estado <> 1
                  AND r.idLiquidador = l.idLiquidador AND r.FechaContable = l.FechaContable)
GO

-- Start-up rows.
SET IDENTITY_INSERT gruposmenus ON
INSERT gruposmenus (idGrupoMenu, Descripcion) VALUES (1, N'General')
SET IDENTITY_INSERT gruposmenus OFF

-- GRUPLA.* codes are also permissions: printing rights on each template group.
SET IDENTITY_INSERT permisos ON
INSERT permisos (idPermiso, CodigoPermiso, Descripcion) VALUES
 (1, N'ADMINISTRATIVOS', N'Gestión administrativa'),
 (2, N'AP.ADMINISTRADORES', N'Administración de la aplicación'),
 (3, N'GRUPLA.FACTURA', N'Plantillas de facturas'),
 (4, N'GRUPLA.DOCX', N'Plantillas Word (docx)'),
 (5, N'GRUPLA.ODT', N'Plantillas OpenDocument (odt)'),
 (6, N'GRUPLA.XHTML', N'Plantillas XHTML')
SET IDENTITY_INSERT permisos OFF

SET IDENTITY_INSERT gruposusuarios ON
INSERT gruposusuarios (idGrupo, idGrupoMenu, Descripcion) VALUES (1, 1, N'Administradores'), (2, 1, N'Administrativos')
SET IDENTITY_INSERT gruposusuarios OFF

-- Administradores: every right on every permission; Administrativos: every right on ADMINISTRATIVOS.
INSERT autorizacionesgrupos (idGrupo, idPermiso, PermitirConsultas, PermitirEliminaciones, PermitirNuevos, PermitirModificaciones, PermitirImpresiones, PermitirExportar, OtrosPermisos)
SELECT g.idGrupo, p.idPermiso, 1, 1, 1, 1, 1, 1, 1
FROM gruposusuarios g JOIN permisos p ON g.idGrupo = 1 OR p.idPermiso = 1

SET IDENTITY_INSERT gruposenumeraciones ON
INSERT gruposenumeraciones (idGrupoEnumeracion, Grupo) VALUES
 (1, N'VAR'), (2, N'CONC'), (3, N'FTP'), (4, N'TIPENT'), (5, N'TIPFIC'), (6, N'ORIREGLIQ'), (7, N'TIPLIQ'), (8, N'GRUPLA'), (9, N'TEMAS'), (10, N'TARIFAS')
SET IDENTITY_INSERT gruposenumeraciones OFF

-- Configuration. FTP.*: fill in the collecting machines' FTP server. TIPENT: ValorNumerico1 = 1 may settle/pay,
-- ValorNumerico2 = 1 company (0 ticket agent). TEMAS: theme name. TARIFAS: no screen adds them; insert rows with
-- idGrupoEnumeracion 10: ucEntidad offers them by Descripcion for a ticket book, ucliquidacion takes the price from ValorNumerico1.
INSERT enumeraciones (idGrupoEnumeracion, Codigo, Descripcion, ValorNumerico1, ValorNumerico2, ValorAlfabetico1) VALUES
 (1, N'VAR.FECINICIO', N'Fecha de inicio de cierres y facturación (aaaammdd)', 0, 0, N'20240101'),
 (1, N'VAR.IVA', N'Porcentaje de IVA', 21, 0, NULL),
 (1, N'VAR.LIMDIASFAC', N'Días de espera para facturar', 2, 0, NULL),
 (1, N'VAR.FRA', N'Serie y contador de facturas', 0, 0, N'A'),
 (2, N'CONC.LIMITEDIAS', N'Días de espera para conciliar', 1, 0, NULL),
 (2, N'CONC.PORCENTAJEDIFERENCIA', N'Porcentaje de diferencia admitido', 1, 0, NULL),
 (2, N'CONC.MINIMOADMITIBLE', N'Diferencia admitida en euros', 1, 0, NULL),
 (3, N'FTP.SERVIDOR', N'Servidor FTP de las recaudadoras', 0, 0, N'<FTP_HOST>'),
 (3, N'FTP.PUERTO', N'Puerto FTP', 21, 0, NULL),
 (3, N'FTP.USUARIO', N'Usuario FTP', 0, 0, N'<FTP_USER>'),
 (3, N'FTP.PASSWD', N'Contraseña FTP', 0, 0, N'<FTP_PASSWORD>'),
 (4, N'TIPENT.CONDUCTORES', N'Conductores', 1, 0, NULL),
 (4, N'TIPENT.EMPREC', N'Empresas recaudadoras', 0, 1, NULL),
 (5, N'TIPFIC.PLANTILLA', N'Plantilla', 0, 0, NULL),
 (6, N'ORIREGLIQ.MANUAL', N'Manual', 0, 0, NULL),
 (7, N'TIPLIQ.OTROS', N'Otros', 0, 0, NULL),
 (7, N'TIPLIQ.TAQUILLA', N'Taquilla', 0, 0, NULL),
 (8, N'GRUPLA.FACTURA', N'Facturas', 0, 0, NULL),
 (8, N'GRUPLA.DOCX', N'Documentos Word', 0, 0, NULL),
 (8, N'GRUPLA.ODT', N'Documentos OpenDocument', 0, 0, NULL),
 (8, N'GRUPLA.XHTML', N'Documentos XHTML', 0, 0, NULL),
 (9, N'TEMAS.OFFICE2016WHITE', N'Office 2016 blanco', 0, 0, N'Office2016White'),
 (9, N'TEMAS.OFFICE2016BLACK', N'Office 2016 negro', 0, 0, N'Office2016Black')

-- The first invoice template, with no layout yet: ucPlantillas' edit designs it; ucFacturas and ucFactura print with it.
INSERT plantillas (Descripcion, Codigo, idGrupo)
SELECT N'Factura', N'FACTURA', idEnumeracion FROM enumeraciones WHERE Codigo = N'GRUPLA.FACTURA'

-- Initial user supervisor / password 'supervisor' (change it at once): SHA-1 hex of 'GarsaNor.supervisor'.
INSERT usuarios (Usuario, SHA1Passwd, Nombre, idGrupo, idGrupobd, Escala)
VALUES (N'supervisor', 'cf502af6ef46200e2b2ffd14ba590d6ead71b1c9', N'Supervisor', 1, 1, 1)

-- Navigation panel: one group per area (idGrupoMenu, shown with Consultar on its idPermiso) and its screens.
DECLARE @a nvarchar(100) = N'CLASE=GestionVelsaNor.FuncionesDinamicas;SUB=AbrirAplicacion;PAR=GestionVelsaNor.'
SET IDENTITY_INSERT menus ON
INSERT menus (idMenus, idGrupoMenu, idMenuPadre, Orden, Texto, Accion, idPermiso) VALUES
 (1, 1, NULL, 1, N'Recaudaciones', N'', 1),
 (2, 1, NULL, 2, N'Liquidaciones', N'', 1),
 (3, 1, NULL, 3, N'Conciliación', N'', 1),
 (4, 1, NULL, 4, N'Facturación', N'', 1),
 (5, 1, NULL, 5, N'Entidades', N'', 1),
 (6, 1, NULL, 6, N'Administración', N'', 2),
 (7, 1, NULL, 7, N'Sesión', N'', 1),
 (11, NULL, 1, 1, N'Lectura de Recaudaciones', @a + N'ucLecturaRecaudaciones', NULL),
 (12, NULL, 1, 2, N'Depósitos', @a + N'ucRecaudaciones', NULL),
 (13, NULL, 1, 3, N'Retiradas de Efectivo', @a + N'ucRetiradasEfectivo', NULL),
 (14, NULL, 1, 4, N'Retiradas de Efectivo Diarias', @a + N'ucRetiradasEfectivoDiarias', NULL),
 (15, NULL, 1, 5, N'Incidencias de Recaudaciones', @a + N'ucIncidenciasRecaudaciones', NULL),
 (16, NULL, 1, 6, N'Ficheros de Recaudadoras', @a + N'ucFicherosRecaudadoras', NULL),
 (21, NULL, 2, 1, N'Liquidaciones', @a + N'ucLiquidaciones', NULL),
 (22, NULL, 2, 2, N'Incidencias de Liquidaciones', @a + N'ucincidenciasliquidaciones', NULL),
 (31, NULL, 3, 1, N'Conciliar', @a + N'ucConciliar', NULL),
 (32, NULL, 3, 2, N'Conciliaciones', @a + N'ucConciliaciones', NULL),
 (41, NULL, 4, 1, N'Facturas Pendientes', @a + N'ucFacturasPendientes', NULL),
 (42, NULL, 4, 2, N'Facturas', @a + N'ucFacturas', NULL),
 (51, NULL, 5, 1, N'Entidades', @a + N'ucEntidades', NULL),
 (52, NULL, 5, 2, N'Resumen de Ventas', @a + N'ucResumenVentas', NULL),
 (61, NULL, 6, 1, N'Usuarios', @a + N'ucUsuarios', NULL),
 (62, NULL, 6, 2, N'Grupos de Usuarios', @a + N'ucGruposUsuarios', NULL),
 (63, NULL, 6, 3, N'Permisos', @a + N'ucPermisos', NULL),
 (64, NULL, 6, 4, N'Enumeraciones', @a + N'ucGruposEnumeraciones', NULL),
 (65, NULL, 6, 5, N'Plantillas', @a + N'ucPlantillas', NULL),
 (71, NULL, 7, 1, N'Cambio de Contraseña', @a + N'ucCambioContrasenna', NULL),
 (72, NULL, 7, 2, N'Salir', N'CLASE=GestionVelsaNor.FuncionesDinamicas;SUB=Salir', NULL)
SET IDENTITY_INSERT menus OFF
GO

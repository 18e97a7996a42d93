-- Base de datos de la empresa (SQLite en lugar de SQL Server): esquema y datos de ejemplo.
create table gen_config (id integer primary key, parametro varchar, modulo varchar, valor varchar);
create table doc_estadoTipoDocumento (id integer primary key, estadoTipoDocumento varchar, color varchar);
create table doc_motivoestado (id integer primary key, motivoestado varchar);
create table ter_tercero (id integer primary key, tercero varchar);
create table cat_catalogo (id integer primary key, catalogo varchar, actividad bit);
create table doc_centroCosto (id integer primary key, centroCosto varchar, active bit);
-- Total de los items con que trabaja cada estado: 1 O_EJE, 2 Y_EJE, 3 O_PLA, 4 Y_PLA, 0 no permite guardar.
create table doc_flujodocumento (id integer primary key, id_flujo int, id_subtipoDocumento int, id_estadoTipoDocumento int, replicarItems int, replicarItemsActividades int);
create table doc_documento (id integer primary key, documento varchar, prefijo varchar, documento_numero int, id_tipodocumento int,
  id_subtipoDocumento int, id_estadoTipoDocumento int, id_motivoestado int, id_tercero_cliente int);
create table [doc_documento.ot] (id integer primary key, porcentajeCliente float, porcentajeDistribuidor float, porcentajeFabricante float, distribuyeCentros bit);
create table [doc_documento.ot_centroCosto] (id integer primary key, [id_documento.ot] int, id_centroCosto int, [documento.ot_centroCosto] varchar, porcentaje float, active bit);
create view [vw_doc_documento.ot_centroCosto] as select o.*, c.centroCosto as doc_centroCosto_centroCosto
  from [doc_documento.ot_centroCosto] o join doc_centroCosto c on c.id = o.id_centroCosto;
-- id_catalogo 0: categoria que agrupa los items cuyo id_itemDocumento_superior es su id.
create table doc_itemDocumento (id integer primary key, itemDocumento varchar, id_itemDocumento_superior int, porcentajeCliente float, porcentajeDistribuidor float,
  porcentajeFabricante float, totalEjecutado float, totalPlaneado float, id_catalogo int, id_documento int);

insert into gen_config values (1, 'salariominimo', 'ots', '1300000'), (2, 'idGuardarItemsEnFlujosDocumentos', 'ots', '1');
insert into doc_estadoTipoDocumento values (1, 'En ejecución', '33CC66'), (2, 'Cerrada', 'CC3333');
insert into doc_motivoestado values (1, 'Garantía de fábrica');
insert into ter_tercero values (1, 'Transportes del Valle S.A.'), (2, 'Lucía Gómez');
insert into cat_catalogo values (1, 'Revisión de frenos', 1), (2, 'Cambio de aceite', 1), (3, 'Pastillas de freno', 0), (4, 'Filtro de aceite', 0);
insert into doc_centroCosto values (1, 'Taller', 1), (2, 'Administración', 1), (3, 'Ventas', 1), (4, 'Bodega', 0), (5, 'Flota', 1);
insert into doc_flujodocumento values (1, 1, 1, 1, 1, 3), (2, 1, 1, 2, 0, 0);
insert into doc_documento values
  (1, 'Mantenimiento de frenos y aceite', 'OT', 101, 1, 1, 1, 1, 1),
  (2, 'Revisión de garantía', 'OT', 102, 1, 1, 1, 0, 2),
  (3, 'Reparación cerrada', 'OT', 103, 1, 1, 2, 0, 1);
insert into [doc_documento.ot] values (1, 0, 0, 0, 0), (2, 50, 30, 20, 0), (3, 0, 0, 0, 0);
insert into [doc_documento.ot_centroCosto] values (1, 1, 1, 'Taller', 60, 1), (2, 1, 2, 'Administración', 40, 1), (3, 1, 3, 'Ventas', 0, 0);
insert into doc_itemDocumento values
  (1, 'Mano de obra', 0, 100, 0, 0, 250000, 300000, 0, 1),
  (2, 'Revisión de frenos', 1, 100, 0, 0, 100000, 120000, 1, 1),
  (3, 'Cambio de aceite', 1, 100, 0, 0, 150000, 180000, 2, 1),
  (4, 'Repuestos', 0, 100, 0, 0, 200000, 260000, 0, 1),
  (5, 'Pastillas de freno', 4, 100, 0, 0, 120000, 160000, 3, 1),
  (6, 'Filtro de aceite', 4, 100, 0, 0, 80000, 100000, 4, 1),
  (7, 'Revisión de frenos', 0, 100, 0, 0, 90000, 110000, 1, 1),
  (8, 'Repuestos', 0, 100, 0, 0, 200000, 260000, 0, 2),
  (9, 'Pastillas de freno', 8, 100, 0, 0, 120000, 160000, 3, 2),
  (10, 'Filtro de aceite', 8, 100, 0, 0, 80000, 100000, 4, 2),
  (11, 'Cambio de aceite', 0, 100, 0, 0, 150000, 180000, 2, 2),
  (12, 'Filtro de aceite', 0, 100, 0, 0, 80000, 100000, 4, 3);

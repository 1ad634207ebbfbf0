-- Schema and seed data of the availability events page (MariaDB). Loaded into an empty database by ./start.
set names utf8mb4;

create table equ_tipoFalla (id int auto_increment primary key, tipoFalla varchar(50) not null);
create table equ_tipoTrazabilidad (id int primary key, tipoTrazabilidad varchar(50) not null);
create table seg_usuario (id int auto_increment primary key, nombre varchar(100) not null);
create table seg_permiso (id int auto_increment primary key, rol varchar(50) not null, objeto varchar(50) not null, accion varchar(50) not null);
create table ter_sucursal (id int auto_increment primary key, sucursal varchar(100) not null, id_usuario_tecnico int not null default 0);
create table equ_catalogo_equipo (id int auto_increment primary key, catalogo_equipo varchar(100) not null, manejaHorometro tinyint(1) not null default 0);
create table equ_estadoEquipo (id int auto_increment primary key, estadoEquipo varchar(100) not null);
create table equ_equipo (id int auto_increment primary key, equipo varchar(100) not null, id_sucursal int not null default 0, id_estadoEquipo int not null default 0, id_catalogo_equipo int not null default 0);
create table dis_motivoEvento (id int auto_increment primary key, motivoEvento varchar(100) not null, esFalla tinyint(1) not null default 0);
create table dis_estadoEvento (id int auto_increment primary key, estadoEvento varchar(100) not null);
create table equ_falla (id int auto_increment primary key, falla varchar(100) not null, id_tipofalla int not null);
create table dis_metodoDeteccion (id int auto_increment primary key, metodoDeteccion varchar(100) not null);
create table cat_sistema (id int auto_increment primary key, sistema varchar(100) not null);
create table cat_subtipoCatalogo (id int auto_increment primary key, subtipoCatalogo varchar(100) not null);
create table cat_catalogo (id int auto_increment primary key, catalogo varchar(100) not null, id_subtipoCatalogo int not null, active tinyint(1) not null default 1);
create table dis_obra_equipo (id int auto_increment primary key, id_obra int not null, id_equipo int not null, active tinyint(1) not null default 1);
create table dis_obra_catalogo (id int auto_increment primary key, id_obra int not null, id_catalogo int not null, valorMinimo double not null default 0, valorMaximo double not null default 0, active tinyint(1) not null default 1);
create table doc_documento_ot (id int auto_increment primary key, documento_ot varchar(100) not null, id_equipo int not null default 0);
create table doc_Alquiler (id int auto_increment primary key, id_equipo int not null, fechaInicio date not null, fechaFin date not null, active tinyint(1) not null default 1);
create table gen_config (id int auto_increment primary key, config varchar(100) not null, valor varchar(100) not null);
create table dis_turno (id int auto_increment primary key, turno varchar(50) not null, horaInicio varchar(5) not null);
create table dis_evento (id int auto_increment primary key, codigo varchar(50) not null default '', evento varchar(250) not null default '',
  notas varchar(1000) not null default '', fechaHoraInicio_ff datetime not null, duracion_hh datetime not null default '1900-01-01',
  fechaHoraEstimada_fh datetime not null default '1900-01-01', eventoTipo int not null default 0, afectaCliente tinyint(1) not null default 0,
  afectaProduccion tinyint(1) not null default 0, id_equipo int not null, id_motivoEvento int not null default 0, id_usuario int not null default 0,
  id_estadoEquipo int not null default 0, id_estadoEvento int not null default 0, id_falla int not null default 0,
  id_falla_causa int not null default 0, id_metodoDeteccion int not null default 0);
create table dis_evento_estadoEvento (id int auto_increment primary key, id_evento int not null, id_estadoEvento int not null default 0,
  fechaHoraRegistro_fh datetime not null, evento_estadoEvento varchar(1000) not null default '', afectaCliente tinyint(1) not null default 0,
  id_sistema int not null default 0, id_usuario int not null default 0);
create table dis_evento_catalogo (id int auto_increment primary key, id_evento int not null, id_catalogo int not null, cantidad double not null default 0,
  valorUnitario double not null default 0, equipoAuxiliar tinyint(1) not null default 0, observaciones varchar(1000) not null default '',
  active tinyint(1) not null default 1);
create table equ_trazabilidad (id int auto_increment primary key, id_equipo int not null, fecha_ff datetime not null, horometro double not null,
  id_tipoTrazabilidad int not null, id_evento int not null default 0, id_ot int not null default 0, id_usuario int not null default 0);

create view view_dis_evento as select e.*, u.nombre as seg_usuario_nombre, m.motivoEvento as dis_motivoEvento_motivoEvento
  from dis_evento e left join seg_usuario u on u.id = e.id_usuario left join dis_motivoEvento m on m.id = e.id_motivoEvento;
create view view_dis_evento_catalogo as select c.*, k.catalogo as cat_catalogo_catalogo, k.id_subtipoCatalogo as cat_catalogo_id_subtipoCatalogo,
  c.cantidad * c.valorUnitario as total from dis_evento_catalogo c join cat_catalogo k on k.id = c.id_catalogo;
create view view_dis_obra_catalogo as select o.*, k.catalogo as cat_catalogo_catalogo, k.id_subtipoCatalogo as cat_catalogo_id_subtipoCatalogo
  from dis_obra_catalogo o join cat_catalogo k on k.id = o.id_catalogo;
create view view_dis_evento_estadoEvento as select s.*, d.estadoEvento as dis_estadoEvento_estadoEvento, c.sistema as cat_sistema_sistema
  from dis_evento_estadoEvento s left join dis_estadoEvento d on d.id = s.id_estadoEvento left join cat_sistema c on c.id = s.id_sistema;
create view view_equ_equipo as select q.*, s.estadoEquipo as equ_estadoEquipo_estadoEquipo from equ_equipo q left join equ_estadoEquipo s on s.id = q.id_estadoEquipo;
create view view_dis_motivoEvento as select * from dis_motivoEvento;
create view view_equ_trazabilidad as select * from equ_trazabilidad;
create view view_gen_config as select * from gen_config;
create view view_equ_falla as select * from equ_falla;
create view view_dis_metodoDeteccion as select * from dis_metodoDeteccion;
create view view_seg_usuario as select * from seg_usuario;
create view view_equ_estadoEquipo as select * from equ_estadoEquipo;
create view view_doc_documento_ot as select * from doc_documento_ot;
create view view_dis_estadoEvento as select * from dis_estadoEvento;
create view view_cat_sistema as select * from cat_sistema;
create view view_cat_catalogo as select * from cat_catalogo;
create view view_dis_turno as select * from dis_turno;

insert into equ_tipoFalla values (1, 'Falla'), (2, 'Causa');
insert into equ_tipoTrazabilidad values (1, 'Corrección'), (2, 'Evento'), (3, 'Turno');
insert into seg_usuario values (1, 'Técnico de guardia');
insert into seg_permiso (rol, objeto, accion) values ('administrador', 'equ_equipo', 'imprimir');
insert into ter_sucursal values (1, 'Sucursal central', 1);
insert into equ_catalogo_equipo values (1, 'Excavadora', 1), (2, 'Generador', 0);
insert into equ_estadoEquipo values (1, 'Operativo'), (2, 'Detenido');
insert into equ_equipo values (1, 'Excavadora EX-01', 1, 1, 1), (2, 'Generador GE-01', 1, 1, 2);
insert into dis_estadoEvento values (1, 'Pendiente'), (2, 'Resuelto');
insert into dis_motivoEvento values (1, 'Mantenimiento preventivo', 0), (2, 'Falla mecánica', 1);
insert into equ_falla values (1, 'Rotura de manguera hidráulica', 1), (2, 'Desgaste de sellos', 2);
insert into dis_metodoDeteccion values (1, 'Inspección visual');
insert into cat_sistema values (1, 'Sistema hidráulico');
insert into cat_subtipoCatalogo values (1, 'Mano de obra'), (2, 'Repuestos');
insert into cat_catalogo (id, catalogo, id_subtipoCatalogo) values (1, 'Cambio de aceite', 1), (2, 'Filtro de aceite', 2);
insert into dis_obra_equipo (id_obra, id_equipo) values (1, 1);
insert into dis_obra_catalogo (id_obra, id_catalogo, valorMinimo, valorMaximo) values (1, 1, 0, 10), (1, 2, 0, 0);
insert into dis_turno values (1, 'Mañana', '06:00'), (2, 'Tarde', '14:00'), (3, 'Noche', '22:00');

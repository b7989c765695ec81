-- The outside ERP (a SQL Server database in production) as Pers_IntegrationWithERP sees it: employees, departments and
-- their delegations, expense subaccounts by delegation (-1 = any), expense lines, clients, holidays and clock-ins.
create table departamentos (iddepartamento int primary key, descrip varchar(100), iddelegacion int);
create table empleados_datos (idempleado int primary key, idestado int not null default 0, nombre varchar(100), apellidos varchar(150),
  e_mail varchar(250), telefonotrabajo varchar(50), sexoh boolean, fechanacimiento timestamp, pais varchar(50), direccion varchar(250),
  provincia varchar(100), ciudad varchar(100), codpostal varchar(20), nif varchar(50), telefonocasa varchar(50), nhijos int,
  idsituacionfamiliar int, iddepartamento int);
create table tiposgastos_delegaciones (iddelegacion int, idtipogasto varchar(20), subcuenta varchar(20), primary key (iddelegacion, idtipogasto));
create table tiposgastos_lineas (idlineagasto int primary key, idtipogasto varchar(20), numgasto int, fecha timestamp, documento varchar(100),
  descrip varchar(250), idempresa int, importe numeric(18,2), idempleado int, cantidad numeric(18,2), importeunit numeric(18,2), idmoneda int,
  cambio numeric(18,6), importeunit_moneda numeric(18,2), importe_moneda numeric(18,2), subcuenta varchar(20), iddomiciliacionemp int);
create table clientes_datos (idcliente varchar(20) primary key, cliente varchar(250));
create table vacaciones (idvacacion serial primary key, idempleado int, fecha timestamp, idtipo varchar(20), descrip text);
create table fichajes (idempleado int, fecha timestamp, horas numeric(5,2), primary key (idempleado, fecha));

-- The portal's approved holidays written into the ERP (also in OBRIVIA.WebApp/emp/integration/script.sql).
create or replace function pvuelca_vacaciones(idempleado int, fecha timestamp, idtipo varchar, descrip text default null)
  returns table (idvacacion int) language sql as
  'insert into vacaciones (idempleado, fecha, idtipo, descrip) values ($1, $2, $3, $4) returning idvacacion';

insert into departamentos values (10, 'Administración', 1), (20, 'Comercial', 2);
-- IdEstado 0 active, -1 blocked; SexoH true = man (portal "H").
insert into empleados_datos values
  (901, 0, 'Ana', 'Ruiz', 'ana.ruiz@erp.example', '910000001', false, '1985-03-01', 'España', 'C/ Mayor 1', 'Madrid', 'Madrid', '28001',
   '12.345.678-Z', '600000001', 1, 3, 10),
  (902, 0, 'Luis', 'Gómez', 'luis.gomez@erp.example', '910000002', true, '1979-11-20', 'FR', '2 rue Haute', 'Gironde', 'Bordeaux', '33000',
   null, null, 0, 4, 20),
  (903, -1, 'Eva', 'Sanz', 'eva.sanz@erp.example', null, false, '1990-06-15', 'ES', null, null, null, null, '87654321X', null, 0, 0, 10);
insert into tiposgastos_delegaciones values (-1, 'KM', '6290000'), (-1, 'DIETA', '6290100'), (1, 'DIETA', '6290101'), (1, 'KM', '6290001');
insert into clientes_datos values ('C001', 'Cliente Uno'), ('C002', 'Cliente Dos');

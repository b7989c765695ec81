-- ERP objects of the portal integration, run by Pers_IntegrationWithERP.setERPdb one batch at a time (a line holding GO ends a batch).
-- Presences: clock-in hours with the employee name.
create or replace view vpresencias_empleados as
  select f.idempleado, e.nombre, e.apellidos, f.fecha, f.horas from fichajes f join empleados_datos e on e.idempleado = f.idempleado
GO
-- The portal approved holidays written into the ERP (pVuelca_Vacaciones).
create or replace function pvuelca_vacaciones(idempleado int, fecha timestamp, idtipo varchar, descrip text default null)
  returns table (idvacacion int) language sql as
  'insert into vacaciones (idempleado, fecha, idtipo, descrip) values ($1, $2, $3, $4) returning idvacacion'

-- ERP-side entities (ERPConnectionString) and the presence / time-tracking objects the ERP and Tribus integrations
-- switch on (inactive until then). TribusConnectionString names the time-tracking database, not part of this set-up.
insert into objects (objectname, tablename, keyfields, connstringid, active, iscollection, defaultchild) values
  ('emp_EmpleadoERP', 'Empleados_Datos', 'IdEmpleado', 'ERPConnectionString', false, false, null),
  ('emp_EmpleadosERP', 'Empleados_Datos', 'IdEmpleado', 'ERPConnectionString', false, true, 'emp_EmpleadoERP'),
  ('emp_TiposGastos_Linea', 'TiposGastos_Lineas', 'IdLineaGasto', 'ERPConnectionString', false, false, null),
  ('emp_TiposGastos_Lineas', 'TiposGastos_Lineas', 'IdLineaGasto', 'ERPConnectionString', false, true, 'emp_TiposGastos_Linea'),
  ('emp_PresenceEmployee', 'vPresencias_Empleados', 'IdEmpleado,Fecha', 'ERPConnectionString', false, false, null),
  ('emp_PresencesEmployees', 'vPresencias_Empleados', 'IdEmpleado,Fecha', 'ERPConnectionString', false, true, 'emp_PresenceEmployee'),
  ('emp_TribusTracing', 'Tracings', 'TracingId', 'TribusConnectionString', false, false, null),
  ('emp_TribusTracings', 'Tracings', 'TracingId', 'TribusConnectionString', false, true, 'emp_TribusTracing');

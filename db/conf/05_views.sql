-- Named views and templates of objects, property descriptions, the view log (EntityController GetView, GetTemplate*); seed of the web tests.
-- A view is a select list over its object's table: SELECT columnlist FROM table WHERE (the object's rows) AND (filter). A collection's views are its items'.
create table views (objectname varchar(100), viewname varchar(100), columnlist text not null, primary key (objectname, viewname));
create table templates (templateid uuid primary key default gen_random_uuid(), objectname varchar(100) not null, typeid varchar(50) not null,
  dataviewname varchar(100));
-- descripsql: scalar subquery giving the description of the property's value on a row of the object's table ([Table].[Column]).
alter table objects_properties add column descripsql text;
create table objects_viewlog (id serial primary key, objectname varchar(100), objectwhere text, userid varchar(128),
  viewdate timestamp not null default localtimestamp);

insert into objects (objectname, tablename, keyfields, connstringid) values ('sysTemplate', 'templates', 'TemplateId', 'ConfConnectionString'),
  ('flxUsers', 'aspnetusers', 'Id', 'ConfConnectionString');
-- The new-request form: saved by its process, which hands back the script opening the actions list.
insert into objects (objectname, tablename, keyfields, identityfield, inserttype, insertprocessname)
  values ('emp_Request_New', 'Requests', 'RequestId', 'RequestId', 'dll', 'Emp_Requests.InsertRequest');
insert into objects_properties (objectname, propertyname, clientreadonly, canedit, canview, descripsql) values
  ('flxUsers', 'PasswordHash', true, false, false, null), ('flxUsers', 'SecurityStamp', true, false, false, null),
  ('emp_Employee_Holiday', 'StatusId', true, true, true, null), ('emp_Employee_Holiday', 'ApprovedBy', false, false, true, null),
  ('emp_Employee_Holiday', 'Type', false, true, true, 'SELECT [Descrip] FROM [Holidays_Types] WHERE [Holidays_Types].[Type] = [Employees_Holidays].[Type]'),
  ('emp_Employee_Holiday', 'EmployeeId', false, true, true, 'SELECT [FullName] FROM [Employees] WHERE [Employees].[EmployeeId] = [Employees_Holidays].[EmployeeId]');
insert into views values
  ('emp_Employee_Holiday', 'Calendar', '[Employees_Holidays].[RegId], [Employees_Holidays].[EmployeeId], [Employees_Holidays].[Date], [Employees_Holidays].[Type]'),
  ('emp_Employee', 'Card', '[EmployeeId], [FullName], [Mail]');
insert into templates (objectname, typeid, dataviewname) values ('emp_Employees_Holidays', 'calendar', 'Calendar'),
  ('emp_Employees_Holidays', 'list', null), ('emp_Employee', 'view', 'Card');

-- Repeating a reservation closes its parameter dialog and confirms.
update processes set confirmoktext = true, closedialogonok = true, targetid = 'current' where processname = 'Emp_RepeatReserves';
-- Webhooks: expiring contracts for signed-in callers; a guest one limited to a partner's domain.
insert into webhooks (webhookid, defaultprocess, limitedtodomain, isauthuser) values ('wh_contracts', 'Emp_HHRRNotifications.ExpiredContracts', '', true),
  ('wh_guest', 'GoHome', 'partner.example', false);
-- A user without rights (role 'visitors' has no objects_permissions rows); password 'visitor'.
insert into aspnetusers (id, username, email, emailconfirmed, passwordhash, securitystamp, roleid, cultureid) values ('visitor1', 'visitor',
  'visitor@localhost', true, 'AJ1QWz3VirWZDrdNLg0v31O+tpHtHycdivvWAIfhT6JTBjf1tgYxfo4vzZWXgA9DJQ==', '0c6d3f0e-4b9a-4f7e-8a51-2d9e7c1b3a40', 'visitors', 'en-gb');

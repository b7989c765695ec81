-- Portal modules: settings per module, chatter, images, saved searches, menus by application.
-- Module settings: object shown; groupproperty = funnel stage / kanban column property; columnlist = kanban columns
-- 'value=Title,...'; titleproperty, idproperty, parentproperty = card / org chart node; folder = file browser root.
alter table modules add column objectname varchar(100), add column groupproperty varchar(100), add column columnlist text,
  add column titleproperty varchar(100), add column idproperty varchar(100), add column parentproperty varchar(100), add column folder varchar(200);
insert into modules (modulename, title, objectname, folder) values ('emp_EmployeeFiles', 'Employee files', 'emp_Employee', 'EmployeeFiles');
insert into modules (modulename, title, objectname, groupproperty) values ('emp_HolidaysFunnel', 'Holiday requests', 'emp_Employees_Holidays', 'StatusId');
insert into modules (modulename, title, objectname, groupproperty, columnlist, titleproperty) values
  ('emp_HolidaysKanban', 'Holidays board', 'emp_Employees_Holidays', 'StatusId', '2=Pending,1=Approved,3=Denied', 'Reason');
insert into modules (modulename, title, objectname, idproperty, parentproperty, titleproperty) values
  ('emp_OrgChart', 'Organization chart', 'emp_Employees', 'EmployeeId', 'ResponsableId', 'FullName');

-- Saved searches (OBRIVIA.Filtering.SearchCriteria): filter = where text added to the object's rows.
create table searches (searchid varchar(100) primary key, objectname varchar(100) not null, collectionname varchar(100), descrip varchar(250),
  iconclass varchar(100), filter text not null, active boolean not null default true, "order" int not null default 0);
insert into searches (searchid, objectname, descrip, filter) values ('emp_HolidaysAbsences', 'emp_Employees_Holidays', 'Absences', '[Type] = 1');

-- Chatter: messages on an object's row (replies point to their parent); attachments are documents of object sysChatterMessage.
create table chatter_messages (messageid varchar(50) primary key, objectname varchar(100) not null, objectid varchar(100) not null,
  parentmessageid varchar(50) references chatter_messages on delete cascade, content text not null, userid varchar(128), username varchar(256),
  created timestamp not null default localtimestamp, updated timestamp);

-- Images of an object's row by class; the file is the document docguid (object sysImage).
create table images (imageid serial primary key, objectname varchar(100) not null, objectid varchar(100) not null,
  imageclassid varchar(100) not null default '', name varchar(255) not null, docguid varchar(50) not null,
  mainimage boolean not null default false, ordernumber int not null default 0);

-- Menus: navigation nodes of an application.
alter table navigation_nodes add column appname varchar(100) not null default 'Portal';

insert into objects (objectname, tablename, keyfields, identityfield, connstringid) values
  ('sysChatterMessage', 'chatter_messages', 'MessageId', null, 'ConfConnectionString'),
  ('sysImage', 'images', 'ImageId', 'ImageId', 'ConfConnectionString'),
  ('sysNavigationNode', 'navigation_nodes', 'NodeId', 'NodeId', 'ConfConnectionString');

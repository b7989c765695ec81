-- Framework tables of the configuration database: objects, processes, users, and the system tables the processes write.
create table objects (
  objectname varchar(100) primary key,
  tablename varchar(100),                 -- table or view holding the rows
  keyfields varchar(200),                 -- comma-separated key property names
  identityfield varchar(100),             -- key the database generates on insert, else null
  connstringid varchar(100) not null default 'DataConnectionString',
  iscollection boolean not null default false,
  defaultchild varchar(100),              -- collection: object name of its items
  wherefilter text,                       -- collection: fixed filter
  orderby text,
  active boolean not null default true,
  inserttype varchar(20) not null default 'standard', insertprocessname varchar(100),   -- 'dll' → run process
  updatetype varchar(20) not null default 'standard', updateprocessname varchar(100));
create table objects_properties (
  objectname varchar(100), propertyname varchar(100),
  isrequired boolean not null default false, clientreadonly boolean not null default false,
  canedit boolean not null default true, canview boolean not null default true, hide boolean not null default false,
  typeid varchar(50), custompropname varchar(100), defaultvalue text,
  primary key (objectname, propertyname));
create table objects_properties_dependencies (objectname varchar(100), propertyname varchar(100), dependingpropertyname varchar(100) not null default '',
  "order" int not null default 0, active boolean not null default true, sqlvalue text, connstringid varchar(100), originid int,
  primary key (objectname, propertyname, dependingpropertyname));
create table objects_permissions (objectname varchar(100), roleid varchar(100),
  canview boolean, caninsert boolean, canupdate boolean, candelete boolean, primary key (objectname, roleid));
create table processes (
  processname varchar(100) primary key,
  typeid int not null default 0,          -- 0 Dll, 1 Stored, 2 Container
  assemblyname varchar(200), classname varchar(200), methodname varchar(100),
  procedurename varchar(100),
  connstringid varchar(100) not null default 'DataConnectionString',
  confirmoktext boolean not null default false, closedialogonok boolean not null default false,
  targetid varchar(100), refresh boolean not null default false, active boolean not null default true);
create table processes_params (processname varchar(100), paramname varchar(100), defaultvalue text,
  hide boolean default false, typeid varchar(50), detachedfromprocess boolean default false,
  custompropname varchar(100), connstringid varchar(100), primary key (processname, paramname));
create table processes_params_dependencies (processname varchar(100), paramname varchar(100), dependingparamname varchar(100) not null default '',
  "order" int not null default 0, active boolean not null default true, sqlvalue text, connstringid varchar(100), originid int,
  primary key (processname, paramname, dependingparamname));

create table aspnetusers (id varchar(128) primary key, username varchar(256) not null unique, email varchar(256),
  emailconfirmed boolean not null default false, passwordhash text, securitystamp text, phonenumber text,
  phonenumberconfirmed boolean not null default false, twofactorenabled boolean not null default false,
  lockoutenddateutc timestamp, lockoutenabled boolean not null default false, accessfailedcount int not null default 0,
  reference varchar(50), roleid varchar(100), profilename varchar(100), cultureid varchar(20));
insert into aspnetusers (id, username, email, emailconfirmed, reference, roleid, cultureid)
  values ('1', 'admin', 'admin@localhost', true, '1', 'admins', 'en-gb');

-- Pages' modules, modules, scheduled jobs and menu nodes (switched on by the ERP / Tribus integrations).
create table modules (modulename varchar(100) primary key, title varchar(200), htmltext text);
create table pages_modules (pagename varchar(100), modulename varchar(100), layoutpositionid varchar(50), "order" int not null default 0,
  connstringid varchar(100), primary key (pagename, modulename));
create table jobs (jobname varchar(100) primary key, enabled boolean not null default false);
create table navigation_nodes (nodeid serial primary key, parentnodeid int, title varchar(200), "order" int not null default 0,
  enabled boolean not null default true);
insert into modules (modulename, title, htmltext) values ('Emp_acctions_RRHH_buttons', 'HR actions',
  '<flx-navbutton type=''openpagename'' pagename=''emp__PayrollPage'' targetid=''current'' excludehist=''false''><button class=''btn btn-outstanding''>{{translate|Payroll and Documents}}</button></flx-navbutton>');
insert into jobs (jobname, enabled) values ('emp_GastosErp', false), ('emp_Holidays_ERP', false);
insert into navigation_nodes (title, enabled) values ('Import ERP Employees', false), ('Admin Control Pannel', false);

insert into objects (objectname, tablename, keyfields, connstringid) values
  ('sysPageModules', 'pages_modules', 'PageName,ModuleName', 'ConfConnectionString'),
  ('sysModules', 'modules', 'ModuleName', 'ConfConnectionString'),
  ('sysObjectProperties', 'objects_properties', 'ObjectName,PropertyName', 'ConfConnectionString'),
  ('sysObjectPropertyDependencies', 'objects_properties_dependencies', 'ObjectName,PropertyName,DependingPropertyName', 'ConfConnectionString'),
  ('sysProcessParams', 'processes_params', 'ProcessName,ParamName', 'ConfConnectionString'),
  ('sysProcessParamDependencies', 'processes_params_dependencies', 'ProcessName,ParamName,DependingParamName', 'ConfConnectionString');

-- System tables of the configuration database: cultures and translations, documents, notices, outgoing mail.
create table cultures (cultureid varchar(20) primary key, descrip varchar(100), active boolean not null default false);
insert into cultures values ('en-gb', 'English (United Kingdom)', true), ('es-es', 'Español (España)', false);

-- Texts by culture and area (eTranslation_Areas name); origin: who owns the entry (1 = application).
create table translations (cultureid varchar(20) not null references cultures, area varchar(50) not null default 'Global',
  origin int not null default 1, "text" text not null, translation text, primary key (cultureid, area, "text"));

-- Entries of origin present for en-gb that culture cultureid lacks (no row or an empty translation).
create function pnet_testcultureentries(cultureid varchar, origin int default 1) returns table (area varchar, "text" text)
language sql stable as $$
  select e.area, e.text from translations e
  where e.cultureid = 'en-gb' and e.origin = pnet_testcultureentries.origin
    and not exists (select 1 from translations t where t.cultureid = pnet_testcultureentries.cultureid
                    and t.area = e.area and t.text = e.text and coalesce(t.translation, '') <> '')
  order by e.area, e.text $$;

-- Documents (Name without extension), their revisions (files under the documents folder, FilePath relative to it),
-- the objects they belong to, and file extensions by Origin (upper-case extension without dot).
create table documents (docguid varchar(50) primary key, name varchar(255), description text, categoryid varchar(100),
  creationdate timestamp not null default localtimestamp);
create table documents_versions (docguid varchar(50) not null references documents on delete cascade, revision int not null default 0,
  filepath varchar(500), downloadlink varchar(500), documenttypename varchar(50), inprogress boolean not null default false,
  origin varchar(20), comment text, inserted timestamp not null default localtimestamp, primary key (docguid, revision));
create table documents_objects (docguid varchar(50) not null references documents on delete cascade, objectname varchar(100) not null,
  objectid varchar(100) not null, primary key (docguid, objectname, objectid));
create table documents_extensions (origin varchar(20) primary key, extension varchar(20));
insert into documents_extensions values ('PDF', '.pdf'), ('PNG', '.png'), ('JPG', '.jpg'), ('JPEG', '.jpeg'), ('GIF', '.gif'),
  ('DOC', '.doc'), ('DOCX', '.docx'), ('XLS', '.xls'), ('XLSX', '.xlsx'), ('TXT', '.txt'), ('CSV', '.csv'), ('ZIP', '.zip');

-- Notices shown in the application, to all users or to the users of sysnoticeuser.
create table sysnotice (noticeid serial primary key, title varchar(500), message text, remindertime timestamp, expirytime timestamp,
  allusers boolean not null default false, allusersissent boolean not null default false, methodname varchar(50),
  typeid varchar(50), pagetypeid varchar(50), objectname varchar(100), objectwhere text, targetid varchar(100),
  insertdate timestamp not null default localtimestamp, pagename varchar(100));
create table sysnoticeuser (noticeid int not null references sysnotice on delete cascade, userid varchar(128) not null,
  primary key (noticeid, userid));

-- Outgoing mail queue (Status 1 = to send) and its attachments (Path = physical file path).
create table sysoutboxmail (id serial primary key, subject varchar(500), "to" text, fromemail varchar(256), fromname varchar(256),
  body text, status int not null default 1, objectname varchar(100), objectwhere text, userid varchar(128), senddate timestamp);
create table sysoutboxmailattachment (id serial primary key, mailid int not null references sysoutboxmail on delete cascade,
  path varchar(500), filename varchar(255));

insert into objects (objectname, tablename, keyfields, identityfield, connstringid, iscollection, defaultchild) values
  ('sysNotice', 'sysnotice', 'NoticeId', 'NoticeId', 'ConfConnectionString', false, null),
  ('sysNoticeUser', 'sysnoticeuser', 'NoticeId,UserId', null, 'ConfConnectionString', false, null),
  ('sysOutboxMail', 'sysoutboxmail', 'Id', 'Id', 'ConfConnectionString', false, null),
  ('sysOutboxMailAttachment', 'sysoutboxmailattachment', 'Id', 'Id', 'ConfConnectionString', false, null),
  ('Document', 'documents', 'DocGuid', null, 'ConfConnectionString', false, null),
  ('Document_Version', 'documents_versions', 'DocGuid,Revision', null, 'ConfConnectionString', false, null),
  ('Document_Object', 'documents_objects', 'DocGuid,ObjectName,ObjectId', null, 'ConfConnectionString', false, null),
  ('Documents_object', 'documents_objects', 'DocGuid,ObjectName,ObjectId', null, 'ConfConnectionString', true, 'Document_Object');

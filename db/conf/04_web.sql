-- Web application: sign-in log, error log, call limits, access tokens, webhooks; the admin user's password.
create table syslogins (id serial primary key, logdate timestamp not null default localtimestamp, username varchar(256), result varchar(30));
create table syserrors (id serial primary key, logdate timestamp not null default localtimestamp, severity varchar(20), source varchar(200),
  objectname varchar(100), objectwhere text, connstringid varchar(100), message text, error text, username varchar(256), userid varchar(128), detail text);
-- Call limits: listkind 'Strict' refuses past maxcalls within periodseconds, 'LogAndAlert' only logs; functionname = Controller.Action; counted per caller (client address).
create table blacklists (listkind varchar(30), functionname varchar(200), maxcalls int not null, periodseconds int not null,
  primary key (listkind, functionname));
create table blacklists_calls (id serial primary key, listkind varchar(30), functionname varchar(200), calldate timestamp not null default localtimestamp,
  caller varchar(45) not null default '');
create table useraccesstokens (token varchar(200) primary key, userid varchar(128) not null, expiresutc timestamp);
-- Webhooks: the process run for an id; isauthuser = reached through the signed-in route; limitedtodomain = text the request header of that name must contain.
create table webhooks (webhookid varchar(100) primary key, defaultprocess varchar(100) not null, limitedtodomain varchar(200) not null default '',
  isauthuser boolean not null default true, active boolean not null default true);
create function flx_getwebhook(webhookid varchar, isauthuser boolean) returns table (defaultprocess varchar, limitedtodomain varchar)
  language sql stable as $$
  select w.defaultprocess, w.limitedtodomain from webhooks w
  where w.webhookid = flx_getwebhook.webhookid and w.isauthuser = flx_getwebhook.isauthuser and w.active $$;

-- Password 'obrivia' (PBKDF2-SHA1, 1000 rounds, ASP.NET Identity v2 format).
update aspnetusers set passwordhash = 'AKwDIIPc0kbAUv8Bg3SIA58EeRdy5rBMZq/FSbO0p3/aq5Xe9zUvFdBU5pe6rDX1iA==', securitystamp = '6f1c0b7e-2b51-4d8e-9a53-0f4f7a9e2c11'
  where username = 'admin';

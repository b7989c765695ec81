-- Mail module (OBRIVIA.UI.Mail): each user's IMAP account (security = MailKit SecureSocketOptions name:
-- None, Auto, SslOnConnect, StartTls, StartTlsWhenAvailable); the test account is scripts/mailbox.sh's Dovecot user.
create table mail_accounts (userid varchar(128) primary key references aspnetusers on delete cascade, server varchar(200) not null,
  port int not null default 143, security varchar(30) not null default 'Auto', username varchar(256) not null, password varchar(256) not null);
insert into mail_accounts values ('1', '127.0.0.1', 1143, 'None', 'admin@localhost', 'obrivia-mail');

-- Headers that DownloadMails stored, by user and folder; a new uidvalidity of the folder voids its rows; body = text for the Body filter.
create table mail_headers (userid varchar(128) not null, folder varchar(200) not null, uid bigint not null, uidvalidity bigint not null,
  messageid varchar(500), fromaddress varchar(256), fromname varchar(256), toaddress text, subject text, body text, maildate timestamp,
  seen boolean not null default false, attachments int not null default 0, primary key (userid, folder, uid));

-- Mail module settings: folder shown first, page size; addressproperty = property of the module object's row holding the address its mails are about.
alter table modules add column pagesize int, add column addressproperty varchar(100);
insert into modules (modulename, title, objectname, folder, pagesize, addressproperty) values ('emp_Mail', 'Mail', 'emp_Employee', 'INBOX', 20, 'Mail');

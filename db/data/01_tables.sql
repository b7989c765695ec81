-- Data database (DataConnectionString): the HR tables. No foreign keys (tests delete parents first).
-- Keys the tests and processes compute as max+1 are plain int; keys the database must generate are serial.
create table employees (employeeid int primary key, name varchar(100), surname varchar(150), fullname varchar(250), mail varchar(250), phone varchar(50),
  responsableid int, gender varchar(1), department int, area int, category int, wpd boolean, gprd boolean, blocked boolean not null default false,
  insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table employees_personaldata (employeeid int primary key, status int, birthdate timestamp, country varchar(50), address varchar(250), "province-state" varchar(100),
  city varchar(100), postalcode varchar(20), idnumber varchar(50), personalemail varchar(250), personalphone varchar(50), children int, drivinglicense varchar(50),
  insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table employees_experience (employeeid int primary key, experience text, insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table employees_contractdata (contractid int primary key, employeeid int, contracttype int, startdate timestamp, enddate timestamp, anualsalary numeric(18,2),
  incentive numeric(18,2), plus numeric(18,2), paymentes int, holidaysnumber int, ssnumber varchar(50), iban varchar(50), banknumberentity varchar(10),
  banknumberoffice varchar(10), banknumbercd varchar(10), banknumber varchar(20), insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table teams (teamid int primary key, descrip varchar(250), insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table employees_teams (employeeid int, teamid int, insertedby int, updateby int, inserted timestamp, lastupdate timestamp, primary key (employeeid, teamid));
create table performance_evaluations (redid int primary key, employeeid int, evaluationdate timestamp, result varchar(100), improvement text, evaluatedbyid int,
  insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table areas (area int primary key, descrip varchar(250));
create table departments (department int primary key, descrip varchar(250), externalid varchar(50));
create table settings (idsettings varchar(100) primary key, content text);

-- Holidays: one row per day; StatusId 1 approved, 2 pending, 3 denied.
create table holidays_types (type int primary key, descrip varchar(250), responsablevalidation boolean not null default false, hhrrvalidation boolean not null default false,
  externalcode varchar(50));
create table employees_holidays (regid serial primary key, employeeid int, date timestamp, inittime time, endtime time, type int, reason text, statusid int not null default 2,
  sent boolean not null default false, responsablevalidated boolean, hhrrvalidated boolean, approvedby int, approveddate timestamp, hhrrapprovedby int,
  hhrrapproveddate timestamp, denyreason text, hhrrdenyreason text, insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table employees_holidays_totals (employeeid int, year int, holidays int, holidayslastyears int, permissions int, primary key (employeeid, year));
create table holidays_totals (year int primary key, defaulttotaldays int);

-- Expenses
create table part_expenses (partid int primary key, employeeid int, date timestamp, client varchar(250), idclient varchar(50), statusid int not null default 0);
create table part_expenses_lines (lineid int primary key, partid int, expensestypeid int, documentnumber varchar(100), descrip varchar(250), numpeople int,
  totalamount numeric(18,2), paymenttype int, factura boolean, statusid int not null default 0, externalid int);
create table expenses_types (expensestypeid int primary key, descrip varchar(250), codexpenses varchar(50));
create table payment_types (paymenttypeid int primary key, descrip varchar(250), erpdirectdebitid varchar(50));
create view vpartexpenseserp as
  select l.partid, l.lineid, t.codexpenses, p.date, l.documentnumber, p.client, l.totalamount, p.employeeid, 1 as units, l.totalamount as unitamount,
    pt.erpdirectdebitid, e.fullname
  from part_expenses_lines l join part_expenses p on p.partid = l.partid left join expenses_types t on t.expensestypeid = l.expensestypeid
    left join payment_types pt on pt.paymenttypeid = l.paymenttype left join employees e on e.employeeid = p.employeeid
  where l.statusid = 0;

-- Courses
create table courses_categories (categoryid int primary key, descrip varchar(250), insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table courses_folders (folderid int primary key, categoryid int, descrip varchar(250), insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table courses (courseid int primary key, categoryid int, folderid int, status int, startdate timestamp, enddatedate timestamp, endinscripciondate timestamp,
  maxatendants int, title varchar(250), descrip text, address varchar(250), type int, mainteacher int, coursecontent text, costtype int, price numeric(18,2),
  originid int, insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table courses_assistants (regid int primary key, courseid int, employeeid int, confirmed boolean not null default false, confirmeddate timestamp,
  insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table courses_timetable (regid int primary key, courseid int, start timestamp, "end" timestamp, descrip varchar(250), originid int,
  insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table courses_program (regid int primary key, courseid int, title varchar(250), descrip text, date timestamp, teacher int, originid int,
  insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table courses_evaluations (courseid int, employeeid int, satisfaction int, comment text, inserted timestamp, primary key (courseid, employeeid));

-- News and documents (knowledge base)
create table news_categories (categoryid int primary key, descrip varchar(250), insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table news_articles (newsid int primary key, categoryid int, title varchar(250), descrip text, pubdate timestamp, enddate timestamp, typeid int, statusid int,
  insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table news_reads (newsid int, employeeid int, firstreaddate timestamp, lastreaddate timestamp, readtimes int not null default 0, likes int not null default 0,
  nolikes int not null default 0, primary key (newsid, employeeid));
create table documents_categories (categoryid int primary key, descrip varchar(250), insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table documents_folders (folderid int primary key, categoryid int, descrip varchar(250), insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table documents_articles (articleid int primary key, folderid int, categoryid int, descrip varchar(250), fulltext text,
  insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table documents_reads (articleid int, employeeid int, firstreaddate timestamp, lastreaddate timestamp, readtimes int not null default 0, likes int not null default 0,
  nolikes int not null default 0, primary key (articleid, employeeid));
create table documents_articles_areas (articleid int, areaid int, articleview boolean, edit boolean, primary key (articleid, areaid));
create table documents_articles_employees (articleid int, employeeid int, articleview boolean, edit boolean, primary key (articleid, employeeid));

-- Reserves, travels
create table reserves_resources (resourceid int primary key, descrip varchar(250));
create table reserves (reserveid int primary key, reservedate timestamp, initdate timestamp, enddate timestamp, allday boolean, resourceid int, employeeid int, type int,
  insertedby int, updatedby int, inserted timestamp, lastupdate timestamp);
create table travels (travelid int primary key, name varchar(250), client varchar(250), idclient varchar(50), statusid int, departuredate timestamp, arrivaldate timestamp,
  transportcheck boolean, transportcomment text, hotelcheck boolean, hotelcomment text, rentalcarcheck boolean, rentalcarcomment text, comments text, originid int,
  insertedby int, updateby int, inserted timestamp, lastupdate timestamp);
create table travels_mates (travelid int, employeeid int, primary key (travelid, employeeid));

-- Requests, suggestions, health surveillance
create table requests_types (typeid int primary key, descrip varchar(250), loadactions boolean not null default false);
create table requests (requestid serial primary key, requesttype int, statusid varchar(20), deadline timestamp, existinguser boolean, receiveremployeeid int,
  name varchar(250), area int, department int, observations text, replycomments text, insertedby int, updatedby int, inserted timestamp, lastupdate timestamp);
create table requests_actions (requestid int, actionid int, area int, primary key (requestid, actionid));
create table requests_types_notifieds (regid serial primary key, requesttype int, employeeid int, email varchar(250));
create table suggestions_mailbox (suggestionid serial primary key, employeeid int, title varchar(250), descrip text, typeid int, statusid varchar(20),
  public boolean, comments text, createddate timestamp);
create table health_surveillances_employees (regid serial primary key, surveillanceid int, employeeid int, resultid int);

-- Stored procedures of the data database as functions (called with named notation; parameter names = BaseCollection/KeyValuePairs keys).
-- Parameters win over same-named columns (#variable_conflict use_variable), so columns are always written table-qualified.

-- One pending holiday row per day from date1 to date2; returns the new RegIds as "12,13". RegId (-1) is ignored.
create function pemp_choose_holidays(employeeid int, date1 timestamp, date2 timestamp, regid int default null, reason text default null, type int default null,
  approvedby int default null, approveddate timestamp default null, insertedby int default null, updateby int default null, inserted timestamp default null,
  lastupdate timestamp default null, time1 time default null, time2 time default null) returns table (holidaysid text) language plpgsql as $$
#variable_conflict use_variable
begin
  return query with n as (
    insert into employees_holidays (employeeid, date, inittime, endtime, type, reason, statusid, approvedby, approveddate, insertedby, updateby, inserted, lastupdate)
    select employeeid, d, time1, time2, type, reason, 2, approvedby, approveddate, insertedby, updateby, coalesce(inserted, now()), coalesce(lastupdate, now())
    from generate_series(date1::date, date2::date, interval '1 day') d returning employees_holidays.regid)
  select string_agg(n.regid::text, ',' order by n.regid) from n;
end $$;

-- Deletes the employee's holiday days from FistDate to EndDate (days, time ignored); returns the count.
create function pemp_delete_holidays(employeeid int, fistdate timestamp, enddate timestamp) returns int language plpgsql as $$
#variable_conflict use_variable
declare n int;
begin
  delete from employees_holidays h where h.employeeid = employeeid and h.date::date between fistdate::date and enddate::date;
  get diagnostics n = row_count; return n;
end $$;

create function pemp_change_status_holidays(employeeid int, firstdate timestamp, enddate timestamp, statusid int, lastupdate timestamp default null,
  updateby int default null) returns int language plpgsql as $$
#variable_conflict use_variable
declare n int;
begin
  update employees_holidays h set statusid = statusid, lastupdate = coalesce(lastupdate, now()), updateby = coalesce(updateby, h.updateby)
  where h.employeeid = employeeid and h.date::date between firstdate::date and enddate::date;
  get diagnostics n = row_count; return n;
end $$;

create function pemp_confirmation_courseassistance(regid int, lastupdate timestamp default null, confirmeddate timestamp default null) returns int language plpgsql as $$
#variable_conflict use_variable
begin
  update courses_assistants a set confirmed = true, confirmeddate = coalesce(confirmeddate, now()), lastupdate = coalesce(lastupdate, now()) where a.regid = regid;
  return regid;
end $$;

-- The employee's rating of a course (one per course and employee).
create function pemp_evaluation_course(courseid int, employeeid int, satisfaction int, comment text default null, inserted timestamp default null) returns int language plpgsql as $$
#variable_conflict use_variable
begin
  insert into courses_evaluations values (courseid, employeeid, satisfaction, comment, coalesce(inserted, now()))
  on conflict on constraint courses_evaluations_pkey do update set satisfaction = excluded.satisfaction, comment = excluded.comment, inserted = excluded.inserted;
  return satisfaction;
end $$;

-- Reads and likes of a document article / news article by an employee: one row per pair; a read counts, a like or dislike replaces the other.
create function pemp_viewsarticles(articleid int, employeeid int, lastreaddate timestamp default null) returns int language plpgsql as $$
#variable_conflict use_variable
begin
  insert into documents_reads values (articleid, employeeid, coalesce(lastreaddate, now()), coalesce(lastreaddate, now()), 1, 0, 0)
  on conflict on constraint documents_reads_pkey do update set lastreaddate = excluded.lastreaddate, readtimes = documents_reads.readtimes + 1;
  return articleid;
end $$;
create function pemp_likearticle(articleid int, employeeid int) returns int language plpgsql as $$
#variable_conflict use_variable
begin
  insert into documents_reads values (articleid, employeeid, now(), now(), 1, 1, 0) on conflict on constraint documents_reads_pkey do update set likes = 1, nolikes = 0;
  return articleid;
end $$;
create function pemp_dislikearticle(articleid int, employeeid int) returns int language plpgsql as $$
#variable_conflict use_variable
begin
  insert into documents_reads values (articleid, employeeid, now(), now(), 1, 0, 1) on conflict on constraint documents_reads_pkey do update set likes = 0, nolikes = 1;
  return articleid;
end $$;
create function pemp_reads_news_article(newsid int, employeeid int, firstreaddate timestamp default null, lastreaddate timestamp default null) returns int language plpgsql as $$
#variable_conflict use_variable
begin
  insert into news_reads values (newsid, employeeid, coalesce(firstreaddate, now()), coalesce(lastreaddate, now()), 1, 0, 0)
  on conflict on constraint news_reads_pkey do update set lastreaddate = excluded.lastreaddate, readtimes = news_reads.readtimes + 1;
  return newsid;
end $$;
create function pemp_likes_news_article(newsid int, employeeid int) returns int language plpgsql as $$
#variable_conflict use_variable
begin
  insert into news_reads values (newsid, employeeid, now(), now(), 1, 1, 0) on conflict on constraint news_reads_pkey do update set likes = 1, nolikes = 0;
  return newsid;
end $$;
create function pemp_nolikes_news_article(newsid int, employeeid int) returns int language plpgsql as $$
#variable_conflict use_variable
begin
  insert into news_reads values (newsid, employeeid, now(), now(), 1, 0, 1) on conflict on constraint news_reads_pkey do update set likes = 0, nolikes = 1;
  return newsid;
end $$;

-- Health surveillance: cancelling removes the enrolment; a result is stored on it.
create function pemp_cancelsubscription_surveillance(surveillanceid int, employeeid int) returns int language plpgsql as $$
#variable_conflict use_variable
declare n int;
begin
  delete from health_surveillances_employees h where h.surveillanceid = surveillanceid and h.employeeid = employeeid;
  get diagnostics n = row_count; return n;
end $$;
create function pemp_surveillance_employee_result(resultid int, regid int) returns int language plpgsql as $$
#variable_conflict use_variable
begin
  update health_surveillances_employees h set resultid = resultid where h.regid = regid;
  return regid;
end $$;

create function pemp_insertrequest(requesttype int, statusid varchar default null, deadline timestamp default null, existinguser boolean default null,
  receiveremployeeid int default null, name varchar default null, area int default null, department int default null, observations text default null,
  insertedby int default null, updatedby int default null, inserted timestamp default null, lastupdate timestamp default null) returns table (requestid int) language plpgsql as $$
#variable_conflict use_variable
begin
  return query insert into requests (requesttype, statusid, deadline, existinguser, receiveremployeeid, name, area, department, observations, insertedby, updatedby, inserted, lastupdate)
  values (requesttype, statusid, deadline, existinguser, receiveremployeeid, name, area, department, observations, insertedby, updatedby, coalesce(inserted, now()),
    coalesce(lastupdate, now())) returning requests.requestid;
end $$;

-- Actions: json array of {"ActionId": n} (the table-valued parameter).
create function pemp_insertactions(requestid int, area int, actions json) returns int language plpgsql as $$
#variable_conflict use_variable
declare n int;
begin
  insert into requests_actions (requestid, actionid, area)
  select requestid, coalesce(a->>'ActionId', a->>'actionid')::int, area from json_array_elements(actions) a on conflict do nothing;
  get diagnostics n = row_count; return n;
end $$;

create function pemp_insertsuggestion(employeeid int, title varchar, descrip text default null, typeid int default null, statusid varchar default null,
  public boolean default null, comments text default null, createddate timestamp default null) returns table (suggestionid int) language plpgsql as $$
#variable_conflict use_variable
begin
  return query insert into suggestions_mailbox (employeeid, title, descrip, typeid, statusid, public, comments, createddate)
  values (employeeid, title, descrip, typeid, statusid, public, comments, coalesce(createddate, now())) returning suggestions_mailbox.suggestionid;
end $$;

-- Saves an emp_Employee (every column of Employees) or emp_EmployeePersonalData (every column of Employees_PersonalData, "Province-State" as
-- provincestate): insert when IsNew = 1, else update by EmployeeId.
create function pemp_updateemployee(employeeid int, isnew int, name varchar default null, surname varchar default null, fullname varchar default null,
  mail varchar default null, phone varchar default null, responsableid int default null, gender varchar default null, department int default null, area int default null,
  category int default null, wpd boolean default null, gprd boolean default null, blocked boolean default false, insertedby int default null, updateby int default null,
  inserted timestamp default null, lastupdate timestamp default null) returns int language plpgsql as $$
#variable_conflict use_variable
begin
  if isnew = 1 then
    insert into employees values (employeeid, name, surname, fullname, mail, phone, responsableid, gender, department, area, category, wpd, gprd, coalesce(blocked, false),
      insertedby, updateby, coalesce(inserted, now()), coalesce(lastupdate, now()));
  else
    update employees e set name = name, surname = surname, fullname = fullname, mail = mail, phone = phone, responsableid = responsableid, gender = gender,
      department = department, area = area, category = category, wpd = wpd, gprd = gprd, blocked = coalesce(blocked, false), insertedby = insertedby,
      updateby = updateby, inserted = inserted, lastupdate = coalesce(lastupdate, now()) where e.employeeid = employeeid;
  end if;
  return employeeid;
end $$;
create function pemp_updateemployeedata(employeeid int, isnew int, status int default null, birthdate timestamp default null, country varchar default null,
  address varchar default null, provincestate varchar default null, city varchar default null, postalcode varchar default null, idnumber varchar default null,
  personalemail varchar default null, personalphone varchar default null, children int default null, drivinglicense varchar default null, insertedby int default null,
  updateby int default null, inserted timestamp default null, lastupdate timestamp default null) returns int language plpgsql as $$
#variable_conflict use_variable
begin
  if isnew = 1 then
    insert into employees_personaldata values (employeeid, status, birthdate, country, address, provincestate, city, postalcode, idnumber, personalemail, personalphone,
      children, drivinglicense, insertedby, updateby, coalesce(inserted, now()), coalesce(lastupdate, now()));
  else
    update employees_personaldata p set status = status, birthdate = birthdate, country = country, address = address, "province-state" = provincestate, city = city,
      postalcode = postalcode, idnumber = idnumber, personalemail = personalemail, personalphone = personalphone, children = children, drivinglicense = drivinglicense,
      insertedby = insertedby, updateby = updateby, inserted = inserted, lastupdate = coalesce(lastupdate, now()) where p.employeeid = employeeid;
  end if;
  return employeeid;
end $$;

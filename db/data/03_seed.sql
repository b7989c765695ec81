-- Plainest seed data the jobs and tests need.
insert into employees (employeeid, name, surname, fullname, mail, gender, department, area, category, wpd, gprd, blocked, insertedby, updateby, inserted, lastupdate)
  values (1, 'Admin', 'Obrivia', 'Admin Obrivia', 'admin@localhost', 'M', 0, 0, 0, false, false, false, 1, 1, now(), now());
insert into employees_experience (employeeid, experience, insertedby, updateby, inserted, lastupdate) values (-1, '', -1, -1, now(), now());
insert into areas values (0, 'General');
insert into departments values (0, 'General', null);
insert into holidays_types (type, descrip, responsablevalidation, hhrrvalidation) values (0, 'Holidays', true, true), (1, 'Absence', true, false);
insert into holidays_totals select extract(year from now())::int + y, 22 from generate_series(-1, 1) y;
insert into reserves_resources values (1, 'Meeting room');
insert into settings values ('pathApplication', 'http://127.0.0.1:8080/'), ('travelsManager', '1');

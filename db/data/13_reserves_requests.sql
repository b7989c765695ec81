-- Request types (LoadActions: the actions list opens once the request is filed) and who is told when a request of a type is approved
-- (an employee gets a mail and a notice, an address alone a mail).
insert into requests_types (typeid, descrip, loadactions) values (1, 'General', false), (2, 'Equipment', true);
insert into requests_types_notifieds (requesttype, employeeid, email) values (2, 1, 'admin@localhost'), (2, null, 'hr.requests@localhost');

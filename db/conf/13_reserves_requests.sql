-- Role 'employees' files requests and answers them (a responsable approves those of his people).
insert into objects_permissions (objectname, roleid, canview, caninsert, canupdate, candelete)
  values ('emp_Request', 'employees', true, true, true, false) on conflict do nothing;
-- Employees file requests through the new-request form (its insert runs Emp_Requests.InsertRequest).
insert into objects_permissions (objectname, roleid, canview, caninsert, canupdate, candelete)
  values ('emp_Request_New', 'employees', true, true, false, false) on conflict do nothing;

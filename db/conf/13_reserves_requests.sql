-- Role 'employees' files requests and answers them (a responsable approves those of his people).
insert into objects_permissions (objectname, roleid, canview, caninsert, canupdate, candelete)
  values ('emp_Request', 'employees', true, true, true, false) on conflict do nothing;

-- Role 'admins' may view, insert, update and delete every object.
insert into objects_permissions (objectname, roleid, canview, caninsert, canupdate, candelete)
  select objectname, 'admins', true, true, true, true from objects on conflict do nothing;

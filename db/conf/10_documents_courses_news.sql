-- A user whose role may only view courses: Emp_CloneCourses refuses it (no insert rights on emp_Course).
insert into aspnetusers (id, username, email, emailconfirmed, reference, roleid, cultureid)
  values ('1001', 'courses.reader', 'courses.reader@localhost', true, '1', 'course_readers', 'en-gb');
insert into objects_permissions (objectname, roleid, canview, caninsert, canupdate, candelete)
  values ('emp_Course', 'course_readers', true, false, false, false);

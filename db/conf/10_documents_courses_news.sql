-- A user whose role may only view courses: Emp_CloneCourses refuses it (no insert rights on emp_Course).
insert into aspnetusers (id, username, email, emailconfirmed, reference, roleid, cultureid)
  values ('1001', 'courses.reader', 'courses.reader@localhost', true, '1', 'course_readers', 'en-gb');
insert into objects_permissions (objectname, roleid, canview, caninsert, canupdate, candelete)
  values ('emp_Course', 'course_readers', true, false, false, false);
-- Saves through the portal run the notice processes: a course update, a news insert and update.
update objects set updatetype = 'dll', updateprocessname = 'Emp_CoursesNotices.UpdateCourses' where objectname = 'emp_Course';
update objects set inserttype = 'dll', insertprocessname = 'Emp_NewsNotices.InsertNews', updatetype = 'dll', updateprocessname = 'Emp_NewsNotices.UpdateNews'
  where objectname = 'emp_News_Article';

-- An HR user (role 'hresources'): the HR notices and mails (Emp_HHRRNotifications, Emp_SuggestionsMailbox) go to these users.
insert into aspnetusers (id, username, email, emailconfirmed, roleid, cultureid) values ('1101', 'hr.notifications', 'hr.notifications@localhost', true, 'hresources', 'en-gb');

-- An HR user (role 'hresources'): the HR notices and mails (Emp_HHRRNotifications, Emp_SuggestionsMailbox) go to these users.
insert into aspnetusers (id, username, email, emailconfirmed, roleid, cultureid) values ('1101', 'hr.notifications', 'hr.notifications@localhost', true, 'hresources', 'en-gb');
-- A suggestion inserted through the portal (either name of the object) is saved by its process, which notifies HR.
update objects set inserttype = 'dll', insertprocessname = 'Emp_SuggestionsMailbox.NewSuggestion' where objectname in ('emp_Suggestion_Mailbox', 'emp_Suggestions_Mailbox');

-- Entity objects and processes of the HR data database (obrivia_data).
insert into objects (objectname, tablename, keyfields, identityfield) values
  ('emp_Employee', 'Employees', 'EmployeeId', null), ('emp_Employees', 'Employees', 'EmployeeId', null),
  ('emp_EmployeePersonalData', 'Employees_PersonalData', 'EmployeeId', null), ('emp_Employee_Experience', 'Employees_Experience', 'EmployeeId', null),
  ('emp_Employee_ContractData', 'Employees_ContractData', 'ContractId', null), ('emp_Team', 'Teams', 'TeamId', null),
  ('emp_Employee_Team', 'Employees_Teams', 'EmployeeId,TeamId', null), ('emp_Performance_Evaluation', 'Performance_Evaluations', 'RedId', null),
  ('emp_Employee_Holiday', 'Employees_Holidays', 'RegId', 'RegId'), ('emp_Employee_Holiday_Total', 'Employees_Holidays_Totals', 'EmployeeId,Year', null),
  ('emp_Holidays_Totals', 'Holidays_Totals', 'Year', null), ('emp_Part_Expenses', 'Part_Expenses', 'PartId', null),
  ('emp_Part_Expenses_Line', 'Part_Expenses_Lines', 'LineId', null), ('emp_Part_Expenses_Lines', 'Part_Expenses_Lines', 'LineId', null),
  ('emp_Expenses_Type', 'Expenses_Types', 'ExpensesTypeId', null), ('emp_Course', 'Courses', 'CourseId', null),
  ('emp_Courses_Category', 'Courses_Categories', 'CategoryId', null), ('emp_Courses_Folder', 'Courses_Folders', 'FolderId', null),
  ('emp_Courses_Assistant', 'Courses_Assistants', 'RegId', null), ('emp_Courses_TimeTable', 'Courses_TimeTable', 'RegId', null),
  ('emp_Courses_Program', 'Courses_Program', 'RegId', null), ('emp_Course_Program', 'Courses_Program', 'RegId', null),
  ('emp_Courses_Evaluation', 'Courses_Evaluations', 'CourseId,EmployeeId', null), ('emp_News_Category', 'News_Categories', 'CategoryId', null),
  ('emp_News_Article', 'News_Articles', 'NewsId', null), ('emp_Documents_Category', 'Documents_Categories', 'CategoryId', null),
  ('emp_Document_Folder', 'Documents_Folders', 'FolderId', null), ('emp_Documents_Article', 'Documents_Articles', 'ArticleId', null),
  ('emp_Documents_Read', 'Documents_Reads', 'ArticleId,EmployeeId', null), ('emp_Doc_Art_Area_Access', 'Documents_Articles_Areas', 'ArticleId,AreaId', null),
  ('emp_Doc_Art_Employee_Access', 'Documents_Articles_Employees', 'ArticleId,EmployeeId', null), ('emp_Reserve', 'Reserves', 'ReserveId', null),
  ('emp_Travel', 'Travels', 'TravelId', null), ('emp_Health_Surveillances_Employee', 'Health_Surveillances_Employees', 'RegId', 'RegId'),
  ('emp_Request_Type', 'Requests_Types', 'TypeId', null), ('emp_Request', 'Requests', 'RequestId', 'RequestId'),
  ('emp_Suggestions_Mailbox', 'Suggestions_Mailbox', 'SuggestionId', 'SuggestionId'), ('emp_Suggestion_Mailbox', 'Suggestions_Mailbox', 'SuggestionId', 'SuggestionId');
insert into objects (objectname, tablename, keyfields, identityfield, iscollection, defaultchild) values
  ('emp_Employees_ContractData', 'Employees_ContractData', 'ContractId', null, true, 'emp_Employee_ContractData'),
  ('emp_Employees_Holidays', 'Employees_Holidays', 'RegId', 'RegId', true, 'emp_Employee_Holiday'),
  ('emp_Performance_Evaluations', 'Performance_Evaluations', 'RedId', null, true, 'emp_Performance_Evaluation'),
  ('emp_Expenses_Types', 'Expenses_Types', 'ExpensesTypeId', null, true, 'emp_Expenses_Type'),
  ('emp_Travels', 'Travels', 'TravelId', null, true, 'emp_Travel');
-- Properties the ERP integration switches (Pers_IntegrationWithERP.EnableOneObjectClient, SetProperties).
insert into objects_properties (objectname, propertyname, hide, isrequired) values ('emp_Part_Expenses', 'Client', false, false), ('emp_Part_Expenses', 'IdClient', true, false),
  ('emp_Travel', 'Client', false, false), ('emp_Travel', 'IdClient', true, false), ('emp_Expenses_Type', 'CodExpenses', false, true);
insert into objects_properties_dependencies (objectname, propertyname, dependingpropertyname, "order", active, sqlvalue, connstringid)
  select o, 'IdClient', 'Client', 1, false, 'Select Cliente FROM Clientes_Datos Where IdCliente=''{{IdClient}}''', 'ERPConnectionString'
  from unnest(array['emp_Part_Expenses', 'emp_Travel']) o;

-- Processes: Dll (0) = Public Shared functions of Obrivia_Brasafen_processes; Stored (1) = functions of obrivia_data; Container (2) = run by the client only.
insert into processes (processname, typeid, assemblyname, classname, methodname)
select n, 0, 'Obrivia_Brasafen_processes', 'Obrivia_Brasafen_processes.' || c, m from (values
  ('Emp_AddPayroll', 'Emp_AddPayroll', 'InsertPayRoll'), ('Emp_AddPayroll.Delete', 'Emp_AddPayroll', 'Delete'),
  ('Emp_CloneCourses', 'Emp_CloneCourses', 'CloneCourse'), ('Emp_CoursesNotices.UpdateCourses', 'Emp_CoursesNotices', 'UpdateCourses'),
  ('Emp_HHRRNotifications.ExpiredContracts', 'Emp_HHRRNotifications', 'ExpiredContracts'),
  ('Emp_HHRRNotifications.ChangeBankAccount', 'Emp_HHRRNotifications', 'ChangeBankAccount'),
  ('Emp_Health_Surveillances.CancelSubscriptionEmployee', 'Emp_Health_Surveillances', 'CancelSubscriptionEmployee'),
  ('Emp_Health_Surveillances.RejectSubscriptionEmployee', 'Emp_Health_Surveillances', 'RejectSubscriptionEmployee'),
  ('Emp_Holidays.HolidayRequest', 'Emp_Holidays', 'HolidayRequest'),
  ('Emp_NewsNotices.InsertNews', 'Emp_NewsNotices', 'InsertNews'), ('Emp_NewsNotices.UpdateNews', 'Emp_NewsNotices', 'UpdateNews'),
  ('Emp_PerformanceEvaluations.UpdateQuestionResult', 'Emp_PerformanceEvaluations', 'UpdateQuestionResult'),
  ('Emp_RepeatReserves', 'Emp_RepeatReserves', 'Repeat'),
  ('Emp_Requests.InsertRequest', 'Emp_Requests', 'InsertRequest'), ('Emp_Requests.AddActions', 'Emp_Requests', 'AddActions'),
  ('Emp_Requests.ChangeStatusRequest', 'Emp_Requests', 'ChangeStatusRequest'),
  ('Emp_SuggestionsMailbox.NewSuggestion', 'Emp_SuggestionsMailbox', 'NewSuggestion'),
  ('Emp_SuggestionsMailbox.ChangueStatusSuggestion', 'Emp_SuggestionsMailbox', 'ChangueStatusSuggestion'),
  ('Emp_TotalHolidays.FillHolidays', 'Emp_TotalHolidays', 'FillHolidays'),
  ('Emp_RequestTravel', 'Emp_Travels', 'RequestTravels'), ('Emp_Travels.ChangeTravelStatus', 'Emp_Travels', 'ChangeTravelStatus'),
  ('Pers_IntegrationWithERP.IntegrationERP', 'Pers_IntegrationWithERP', 'IntegrationERP'),
  ('Pers_IntegrationWithERP.InsertERPModules', 'Pers_IntegrationWithERP', 'InsertERPModules'),
  ('Pers_IntegrationWithERP.EnableAllClients', 'Pers_IntegrationWithERP', 'EnableAllClients'),
  ('Pers_IntegrationWithERP.AddERPEmployees', 'Pers_IntegrationWithERP', 'AddERPEmployees'),
  ('Emp_UpdateEmployee', 'Pers_IntegrationWithERP', 'UpdateEmployee'),
  ('Pers_IntegrationWithERP.insertPartsExpenses', 'Pers_IntegrationWithERP', 'insertPartsExpenses'),
  ('Pers_IntegrationWithERP.EditPart', 'Pers_IntegrationWithERP', 'EditPart'), ('Pers_IntegrationWithERP.EditPartLines', 'Pers_IntegrationWithERP', 'EditPartLines'),
  ('Pers_IntegrationWithERP.sendConfirmedHolidays', 'Pers_IntegrationWithERP', 'sendConfirmedHolidays'),
  ('Pers_IntegrationWithERP.setERPdb', 'Pers_IntegrationWithERP', 'setERPdb'),
  ('Pers_IntegrationWithERP.EnableOneObjectClient', 'Pers_IntegrationWithERP', 'EnableOneObjectClient'),
  ('Pers_IntegrationWithERP.EnableOneProcessClient', 'Pers_IntegrationWithERP', 'EnableOneProcessClient'),
  ('Pers_IntegrationWithERP.SetProperties', 'Pers_IntegrationWithERP', 'SetProperties'),
  ('Pers_IntegrationWithTribus.InsertTribusModules', 'Pers_IntegrationWithTribus', 'InsertTribusModules'),
  ('Pers_IntegrationWithTribus.DeleteTribusModules', 'Pers_IntegrationWithTribus', 'DeleteTribusModules'),
  ('TeamHolidaysValidation.AcceptAll', 'TeamHolidaysValidation', 'AcceptAll'), ('TeamHolidaysValidation.DenyAll', 'TeamHolidaysValidation', 'DenyAll'),
  ('TeamHolidaysValidation.ChangeStatusPendingHolidays', 'TeamHolidaysValidation', 'ChangeStatusPendingHolidays'),
  ('TeamHolidaysValidation.SolicitedHolidays', 'TeamHolidaysValidation', 'SolicitedHolidays'),
  ('TeamHolidaysValidation.ValidationHoliday', 'TeamHolidaysValidation', 'ValidationHoliday')) p (n, c, m);
insert into processes (processname, typeid, procedurename) select n, 1, n from unnest(array['pEmp_Choose_holidays', 'pEmp_Delete_holidays',
  'pEmp_Change_Status_holidays', 'pEmp_confirmation_CourseAssistance', 'pEmp_evaluation_Course', 'pEmp_ViewsArticles', 'pEmp_Likearticle',
  'pEmp_disLikeArticle', 'pEmp_reads_News_Article', 'pEmp_likes_News_Article', 'pEmp_noLikes_News_Article']) n;
insert into processes (processname, typeid, targetid, refresh) values ('GoHome', 2, 'current', false), ('pEmp_reloadPage', 2, 'current', true),
  ('pEmp_Expenses_Edit', 2, 'popup800x600', false), ('pEmp_Expenses_Lines_Edit', 2, 'popup1450x600', false);
-- Parameters the ERP integration switches (Pers_IntegrationWithERP.EnableOneProcessClient on Emp_RequestTravel).
insert into processes_params (processname, paramname, hide) values ('Emp_RequestTravel', 'Client', false), ('Emp_RequestTravel', 'IdClient', true);

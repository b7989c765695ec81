-- Processes of OBRIVIA.Services: the first file of Files (JSON array of {CurrFolder, Name, Info}) stored in the
-- blob storage and read by the form recognition service (HelpDemo: general read, result to the page; ModelId: a custom model).
insert into processes (processname, typeid, assemblyname, classname, methodname)
select 'FormRecognizer.' || m, 0, 'OBRIVIA.Services', 'OBRIVIA.FormRecognizer', m from unnest(array['HelpDemo', 'CreateAndReadDocument']) m;

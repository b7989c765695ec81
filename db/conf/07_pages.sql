-- Pages: a user awaiting e-mail confirmation (link code = security stamp), the Confirm page's texts and messages
-- by culture, its call limit, the Azure directory processes and the user object their registration inserts.
insert into aspnetusers (id, username, email, emailconfirmed, securitystamp, cultureid)
  values ('newuser', 'newuser', 'newuser@localhost', false, 'confirm-newuser', 'en-gb');

insert into translations (cultureid, area, "text", translation) values
  ('en-gb', 'Confirm', 'Password', 'Password'), ('es-es', 'Confirm', 'Password', 'Contraseña'),
  ('en-gb', 'Confirm', 'Confirm', 'Confirm the password'), ('es-es', 'Confirm', 'Confirm', 'Repita la contraseña'),
  ('en-gb', 'Confirm', 'ConfirmPassword', 'The passwords differ.'), ('es-es', 'Confirm', 'ConfirmPassword', 'Las contraseñas no coinciden.'),
  ('en-gb', 'Confirm', 'MainButton', 'Confirm account'), ('es-es', 'Confirm', 'MainButton', 'Confirmar cuenta'),
  ('en-gb', 'Confirm', 'Login', 'Sign in'), ('es-es', 'Confirm', 'Login', 'Iniciar sesión'),
  ('en-gb', 'Confirm', 'Message', 'Your account is confirmed.'), ('es-es', 'Confirm', 'Message', 'Su cuenta está confirmada.'),
  ('en-gb', 'ConfirmMessages', 'NullPassError', 'The link or the password is not valid.'),
  ('es-es', 'ConfirmMessages', 'NullPassError', 'El enlace o la contraseña no son válidos.'),
  ('en-gb', 'ConfirmMessages', 'The e-mail could not be confirmed.', 'The e-mail could not be confirmed.'),
  ('es-es', 'ConfirmMessages', 'The e-mail could not be confirmed.', 'No se pudo confirmar el correo electrónico.');

insert into blacklists (listkind, functionname, maxcalls, periodseconds) values ('Strict', 'Confirm.SecureBypass', 5, 300);

insert into processes (processname, typeid, assemblyname, classname, methodname, connstringid) values
  ('AzureAuth_LogOut', 0, 'OBRIVIA.WebApp', 'OBRIVIA.AzureAuth', 'LogOut', 'ConfConnectionString'),
  ('AzureAuth_Register', 0, 'OBRIVIA.WebApp', 'OBRIVIA.Authentication.AzureRegister', 'Register', 'ConfConnectionString');
insert into objects (objectname, tablename, keyfields, connstringid) values ('sys_User', 'aspnetusers', 'Id', 'ConfConnectionString');

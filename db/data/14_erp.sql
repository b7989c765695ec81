-- ERP codes of the portal's masters: department → Departamentos.IdDepartamento, payment type → direct-debit id,
-- holiday type → ERP holiday type, expense type → TiposGastos_Delegaciones.IdTipoGasto.
insert into departments values (1, 'Administración', '10');
insert into payment_types values (0, 'Efectivo', '1'), (1, 'Tarjeta', '2');
update holidays_types set externalcode = 'VAC' where type = 0;
update holidays_types set externalcode = 'AUS' where type = 1;
insert into expenses_types values (3, 'Kilometraje', 'KM') on conflict do nothing;

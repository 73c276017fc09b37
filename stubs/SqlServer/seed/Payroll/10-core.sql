-- Core data: the companies, a role with an account and sub-modules.
-- Ids: structure.identity 5001, cluster.identity.company 5012, field.identif.name 101,
-- field.identif.account 5161, privileges.submodules 22, language English 50, Deutsch 51.
INSERT INTO [Relation] VALUES (5001, 5012, 100020), (5001, 5012, 100021);
INSERT INTO [ShortText] VALUES (100020, 101, 'Acme Ltd'), (100021, 101, 'Beta Traders');

INSERT INTO [Relation] VALUES (100040, 5161, 10001), (100040, 22, 100041), (100040, 22, 100042);
INSERT INTO [ShortText] VALUES (100040, 101, 'Payroll officer'), (10001, 50, 'Administration'), (10001, 51, 'Verwaltung'),
  (100041, 101, 'Payslips'), (100042, 101, 'Timesheets');

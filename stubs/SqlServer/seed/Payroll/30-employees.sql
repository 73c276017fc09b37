-- Employees for a payroll month (2024-06): three employees of the companies of 10-core.sql, their
-- contracts, dossiers, loans, memberships and arrears.
-- Ids: employees 30001-30003; contracts 3010x; dossiers 3020x; details 3030x; welfare 3040x;
-- scales 30501, 30711; loan 30601, repayments 3061x; memberships 3070x; arrears 3080x;
-- accounts 13xxx (label rows: field 50 English, 51 Deutsch).

-- Accounts
INSERT INTO [ShortText] VALUES
  (13001, 50, 'Accountant'), (13001, 51, 'Buchhalter'), (13002, 50, 'Driver'), (13002, 51, 'Fahrer'),
  (13003, 50, 'Clerk'), (13003, 51, 'Sachbearbeiter'),
  (13101, 50, 'Employment contract'), (13101, 51, 'Arbeitsvertrag'), (13105, 50, 'Termination'), (13105, 51, 'Kündigung'),
  (13201, 50, 'Housing allowance'), (13201, 51, 'Wohngeld'), (13202, 50, 'Transport allowance'), (13202, 51, 'Fahrgeld'),
  (13301, 50, 'Salary advance'), (13301, 51, 'Gehaltsvorschuss'),
  (13401, 50, 'Trade union'), (13401, 51, 'Gewerkschaft'), (13402, 50, 'Staff welfare fund'), (13402, 51, 'Sozialkasse'),
  (13501, 50, 'Overtime'), (13501, 51, 'Überstunden');
-- An allowance without a scale takes its amount from its account.
INSERT INTO [Decimal] VALUES (13202, 5181, 50000);

-- Employees (structure.identity 5001, cluster.identity.employee 5013), also registered as persons
-- (5011); name 101, account 5161, company 5163.
INSERT INTO [Relation] VALUES
  (5001, 5013, 30001), (5001, 5013, 30002), (5001, 5013, 30003),
  (5001, 5011, 30001), (5001, 5011, 30002), (5001, 5011, 30003),
  (30001, 5161, 13001), (30002, 5161, 13002), (30003, 5161, 13003),
  (30001, 5163, 100020), (30002, 5163, 100020), (30003, 5163, 100021);
INSERT INTO [ShortText] VALUES (30001, 101, 'John Mwita'), (30002, 101, 'Grace Njeri'), (30003, 101, 'Peter Otieno');

-- Contracts: documents of cluster.document.contracts (5002, 5021), reached as
-- employee -dossier 5134-> dossier -document 5164-> contract; the employee also names its
-- contract (5132). Branch: company 5163; details 5133.
INSERT INTO [Relation] VALUES
  (5002, 5021, 30101), (5002, 5021, 30102), (5002, 5021, 30103),
  (30001, 5134, 30201), (30002, 5134, 30202), (30003, 5134, 30203), (30003, 5134, 30204),
  (30201, 5164, 30101), (30202, 5164, 30102), (30203, 5164, 30103),
  (30201, 5161, 13101), (30202, 5161, 13101), (30203, 5161, 13101), (30204, 5161, 13105),
  (30001, 5132, 30101), (30002, 5132, 30102), (30003, 5132, 30103),
  (30101, 5163, 100020), (30102, 5163, 100020), (30103, 5163, 100021),
  (30101, 5133, 30301), (30102, 5133, 30302), (30103, 5133, 30303);
INSERT INTO [ShortText] VALUES
  (30101, 101, 'Contract 2024/01 John Mwita'), (30102, 101, 'Contract 2023/07 Grace Njeri'),
  (30103, 101, 'Contract 2022/03 Peter Otieno'), (30204, 5122, 'Resigned');
-- Dossier dates (field.chrono.date 5111); Peter Otieno is terminated on 2024-05-31.
INSERT INTO [Date] VALUES
  (30201, 5111, '2024-01-01'), (30202, 5111, '2023-07-01'), (30203, 5111, '2022-03-01'), (30204, 5111, '2024-05-31');

-- Details: salary 5142, work schedule 5170, welfare 5143 -> allowance 5141 (account), scale 5151.
INSERT INTO [Decimal] VALUES (30301, 5142, 1200000), (30302, 5142, 850000), (30303, 5142, 700000);
INSERT INTO [ShortText] VALUES (30301, 5170, 'Office.Standard'), (30302, 5170, 'Office.Standard'), (30303, 5170, 'Office.Standard');
INSERT INTO [Relation] VALUES
  (30301, 5143, 30401), (30301, 5143, 30402), (30302, 5143, 30403),
  (30401, 5141, 13201), (30402, 5141, 13202), (30403, 5141, 13202),
  (30401, 5151, 30501);
-- Scale: a rate (5166) on a base earning (type 5152 = field.employment.salary 5142).
INSERT INTO [ShortText] VALUES (30501, 101, '10% of salary');
INSERT INTO [Decimal] VALUES (30501, 5166, 0.10);
INSERT INTO [Relation] VALUES (30501, 5152, 5142);

-- Loan of John Mwita (loan 5135, also registered as (5002, 5135, loan)): amount 5181, tenure 5182,
-- date 5111, two repayments 5137.
INSERT INTO [Relation] VALUES (30001, 5135, 30601), (5002, 5135, 30601), (30601, 5161, 13301),
  (30601, 5137, 30611), (30601, 5137, 30612);
INSERT INTO [ShortText] VALUES (30601, 101, 'Salary advance 2024');
INSERT INTO [Decimal] VALUES (30601, 5181, 600000), (30611, 5181, 100000), (30612, 5181, 100000);
INSERT INTO [Integer] VALUES (30601, 5182, 6);
INSERT INTO [Date] VALUES (30601, 5111, '2024-03-15'), (30611, 5111, '2024-04-15'), (30612, 5111, '2024-05-15');

-- Memberships 5136: type 5152, start 5113, end 5112; a scale, or an amount of its own.
INSERT INTO [Relation] VALUES (30001, 5136, 30701), (30002, 5136, 30702),
  (30701, 5152, 13401), (30702, 5152, 13402), (30701, 5151, 30711), (30711, 5152, 5142);
INSERT INTO [ShortText] VALUES (30711, 101, '2% of salary');
INSERT INTO [Decimal] VALUES (30711, 5166, 0.02), (30702, 5181, 10000);
INSERT INTO [Date] VALUES (30701, 5113, '2024-01-01'), (30701, 5112, '2024-12-31'), (30702, 5113, '2023-07-01');

-- Arrears 5131 of John Mwita: account 5161, start 5113 and end 5112 in the Time table.
INSERT INTO [Relation] VALUES (30001, 5131, 30801), (30001, 5131, 30802), (30801, 5161, 13501), (30802, 5161, 13501);
INSERT INTO [Time] VALUES (30801, 5113, '2024-06-08 08:00:00'), (30801, 5112, '2024-06-08 12:30:00'),
  (30802, 5113, '2024-06-15 09:00:00'), (30802, 5112, '2024-06-15 11:00:00');

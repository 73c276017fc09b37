-- The payroll cycle for June 2024 (issue 8). Ids 80000-89999.
-- Ids: structure.earning 5003, cluster.earning.payroll 5031, field.chrono.period 5114,
-- datestart 5113, dateend 5112, field.identif.name 101.
INSERT INTO [Relation] VALUES (5003, 5031, 80001), (80001, 5114, 80002);
INSERT INTO [ShortText] VALUES (80001, 101, 'Payroll June 2024');
INSERT INTO [Date] VALUES (80002, 5113, '2024-06-01'), (80002, 5112, '2024-06-30');

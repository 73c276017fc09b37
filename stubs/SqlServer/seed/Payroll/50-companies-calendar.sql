-- Companies, the calendar, settings and rates (issue 7). Ids 50000-59999, accounts 15000-15999.
-- Ids: structure.identity 5001, cluster.identity.events 5014, field.identif.name 101, company 5163,
-- account 5161, address 5162, settings 5169, setup 5170, rate 5166; setup.settings 43, setup.rates 44;
-- properties.color 42; field.chrono.date 5111, recurrence 5115; English 50, Deutsch 51.

-- Company 100020: address, settings and rates. Sites linked to the companies (for _company.AsTable).
INSERT INTO [Xml] VALUES
 (100020, 5162, '<AddressList><Person><Address type="Personal"><Cards><Card date="2019-01-01"><Street Value="12 Samora Avenue"/><City Value="Dar es Salaam"/><Country Value="Tanzania"/></Card></Cards></Address></Person></AddressList>'),
 (100020, 43, '<Settings><Defaults><Currency>TZS</Currency><PayDay>25</PayDay></Defaults></Settings>'),
 (100020, 44, '<Rates><Overtime><Proclamation><Date>2020-01-01</Date><Category type="Workingday"><Range value="1.5"/></Category></Proclamation></Overtime></Rates>');
INSERT INTO [Relation] VALUES (50010, 5163, 100020), (50011, 5163, 100020), (50012, 5163, 100021);
INSERT INTO [ShortText] VALUES (50010, 101, 'Head office'), (50011, 101, 'Arusha branch'), (50012, 101, 'Mwanza depot');

-- Calendar. Recurrence: 2 type letters, MMDD (0001 Easter, 0002 Good Friday), '-', interval in minutes.
INSERT INTO [ShortText] VALUES (15000, 50, 'Public holidays'), (15000, 51, 'Feiertage'),
 (15001, 50, 'Company events'), (15001, 51, 'Firmentermine');
INSERT INTO [Relation] VALUES (5001, 5014, 50100), (5001, 5014, 50101), (5001, 5014, 50102), (5001, 5014, 50103),
 (5001, 5014, 50104), (5001, 5014, 50105), (5001, 5014, 50106),
 (50100, 5161, 15000), (50101, 5161, 15000), (50102, 5161, 15000), (50103, 5161, 15000),
 (50104, 5161, 15000), (50105, 5161, 15000), (50106, 5161, 15001);
INSERT INTO [ShortText] VALUES
 (50100, 50, 'New Year'), (50100, 51, 'Neujahr'), (50100, 5115, 'YR0101-525600'), (50100, 42, '#c62828'),
 (50101, 50, 'Good Friday'), (50101, 51, 'Karfreitag'), (50101, 5115, 'YR0002-525600'), (50101, 42, '#6a1b9a'),
 (50102, 50, 'Easter'), (50102, 51, 'Ostern'), (50102, 5115, 'YR0001-525600'), (50102, 42, '#6a1b9a'),
 (50103, 50, 'Union Day'), (50103, 51, 'Unionstag'), (50103, 5115, 'YR0426-525600'), (50103, 42, '#c62828'),
 (50104, 50, 'Independence Day'), (50104, 51, 'Unabhängigkeitstag'), (50104, 5115, 'YR1209-525600'), (50104, 42, '#c62828'),
 (50105, 50, 'Eid al-Adha'), (50105, 51, 'Opferfest'), (50105, 42, '#2e7d32'),
 (50106, 50, 'Staff meeting'), (50106, 51, 'Teamsitzung'), (50106, 5115, 'WK0101-10080'), (50106, 42, '#1565c0');
INSERT INTO [Date] VALUES (50105, 5111, '2024-06-17');

-- Settings: object 100010 holds settings object 50000 with the settings and rates XML.
INSERT INTO [Relation] VALUES (100010, 5169, 50000);
INSERT INTO [ShortText] VALUES (50000, 101, 'Payroll settings');
INSERT INTO [Xml] VALUES (50000, 5170, '<Settings>
 <Defaults><Currency>TZS</Currency><PayDay>25</PayDay><HoursPerDay>8</HoursPerDay></Defaults>
 <WorkShedule name="Office">
  <Shedule name="Standard"><Date>2020-01-01</Date><Set><Time name="08:00" value="31"/><Time name="17:00" value="31"/></Set></Shedule>
  <Shedule name="Standard"><Date>2024-07-01</Date><Set><Time name="08:00" value="63"/><Time name="13:00" value="32"/><Time name="17:00" value="31"/></Set></Shedule>
 </WorkShedule>
 <WorkShedule name="Depot">
  <Shedule name="Shift"><Date>FirstDate</Date><Set><Time name="06:00" value="63"/><Time name="14:00" value="63"/></Set></Shedule>
 </WorkShedule>
</Settings>'),
 (50000, 5166, '<Rates>
 <SalaryTax>
  <Proclamation><Date>2020-07-01</Date><Range max="270000" value="0"/><Range max="520000" value="0.09"/><Range max="760000" value="0.2"/><Range max="1000000" value="0.25"/><Range value="0.3"/></Proclamation>
  <Proclamation><Date>2022-07-01</Date><Range max="270000" value="0"/><Range max="520000" value="0.08"/><Range max="760000" value="0.2"/><Range max="1000000" value="0.25"/><Range value="0.3"/></Proclamation>
 </SalaryTax>
 <PSSSF>
  <Proclamation><Date>2018-08-01</Date><Rates><Employee><Rate on="Basic Salary" value="0.05"/></Employee><Employer><Rate on="Basic Salary" value="0.15"/></Employer></Rates></Proclamation>
 </PSSSF>
 <Overtime>
  <Proclamation><Date>2020-01-01</Date><Category type="Workingday"><Range value="1.5"/></Category><Category type="Restday"><Range value="2"/></Category></Proclamation>
 </Overtime>
 <Allowances>
  <Proclamation><Date>2020-01-01</Date><TRates><Item name="Transport"><Date date="2020-01-01" value="0.05"/><Date date="2024-01-01" value="0.07"/></Item><Item name="Housing"><Date date="2020-01-01" value="0.1"/></Item></TRates></Proclamation>
 </Allowances>
 <SDL>
  <Proclamation><Date>2020-07-01</Date><Rules><Rule name="Rate" value="0.035"/><Rule name="MinEmployees" value="10"/></Rules></Proclamation>
 </SDL>
</Rates>');

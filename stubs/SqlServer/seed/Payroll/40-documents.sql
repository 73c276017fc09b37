-- Documents and disciplinary records (issue 6). Ids 40000-49999, accounts 14000-14999.
-- Ids: structure.document 5002, name 101, account 5161, date 5111, recipient 5167, sender 5168,
-- description 5121, text 5123, note 5122, details 5133, dossier 5134, document 5164,
-- type 5152, amount 5181, datestart 5113; languages English 50, Deutsch 51.

-- Collection 40000 under structure.document; documents 40001-40003 (40003 has no subject or text).
INSERT INTO [ShortText] VALUES (40000, 101, 'Correspondence');
INSERT INTO [Relation] VALUES (5002, 40000, 40001), (5002, 40000, 40002), (5002, 40000, 40003);
INSERT INTO [ShortText] VALUES (40001, 101, 'Offer letter'), (40002, 101, 'Written warning'), (40003, 101, 'Memo');
INSERT INTO [Relation] VALUES
  (40001, 5161, 14001), (40001, 5167, 40020), (40001, 5168, 100020), (40001, 5133, 40030),
  (40002, 5161, 14002), (40002, 5167, 40021), (40002, 5168, 100020),
  (40003, 5161, 14001), (40003, 5167, 40021), (40003, 5168, 100021);
INSERT INTO [Date] VALUES (40001, 5111, '2024-01-15'), (40002, 5111, '2024-03-10'), (40003, 5111, '2024-04-02');
INSERT INTO [LongText] VALUES
  (40001, 5121, 'Job offer'), (40001, 5123, 'We are pleased to offer you the post.'),
  (40002, 5121, 'Late arrivals'), (40002, 5123, 'You arrived late five times in February.');

-- Details object 40030 of the offer letter: a relation, a decimal and a date row.
INSERT INTO [Relation] VALUES (40030, 5152, 14003);
INSERT INTO [Decimal] VALUES (40030, 5181, 2500.5);
INSERT INTO [Date] VALUES (40030, 5113, '2024-02-01');

-- Recipients (senders are the core companies).
INSERT INTO [ShortText] VALUES (40020, 101, 'Jane Roe'), (40021, 101, 'John Doe');

-- Accounts: labels in English and Deutsch.
INSERT INTO [ShortText] VALUES (14001, 50, 'Letter'), (14001, 51, 'Brief'), (14002, 50, 'Warning letter'),
  (14002, 51, 'Abmahnungsschreiben'), (14003, 50, 'Full time'), (14003, 51, 'Vollzeit'),
  (14010, 50, 'Warning'), (14010, 51, 'Abmahnung'), (14011, 50, 'Suspension'), (14011, 51, 'Suspendierung'),
  (14012, 50, 'Commendation'), (14012, 51, 'Belobigung');

-- Dossiers of 40021: a warning with a note and the written warning, a suspension with the memo and
-- no note, and a commendation (not disciplinary).
INSERT INTO [Relation] VALUES (40021, 5134, 40041), (40021, 5134, 40042), (40021, 5134, 40043),
  (40041, 5161, 14010), (40041, 5164, 40002), (40042, 5161, 14011), (40042, 5164, 40003), (40043, 5161, 14012);
INSERT INTO [Date] VALUES (40041, 5111, '2024-03-10'), (40042, 5111, '2024-05-02'), (40043, 5111, '2024-06-01');
INSERT INTO [ShortText] VALUES (40041, 5122, 'Late arrivals');

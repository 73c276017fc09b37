-- The documents catalog that _bitmap.ReadBitMap reads (its own connection: dbserver.example\PAYROLL).
-- Rows: two files with data ('payslip-2022-01.txt' = "January payslip", 'contract-2022.txt' =
-- "Contract 2022"), one with null data, and one whose name climbs out of the target folder.
CREATE TABLE [hrdocuments_tran] ([filename] nvarchar(255) COLLATE NOCASE, [file_data] varbinary);
INSERT INTO [hrdocuments_tran] VALUES
  ('payslip-2022-01.txt', X'4A616E7561727920706179736C6970'),
  ('contract-2022.txt', X'436F6E74726163742032303232'),
  ('scan-missing.pdf', NULL),
  ('../outside.txt', X'6F757473696465');

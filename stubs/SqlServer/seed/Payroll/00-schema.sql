-- License tables of the Payroll catalog, in SQLite's dialect.
-- Declared types are what the stand-in reports to clients, so write SQL Server type names:
-- int, nvarchar(n), decimal(p,s), datetime, xml, ... SQLite cannot parse "(max)": an nvarchar
-- (or varbinary) without a length is reported as nvarchar(max). xml is stored as text and reported
-- as nvarchar(max). COLLATE NOCASE mimics SQL Server's case-insensitive default collation.

CREATE TABLE [Relation]  ([object] int, [field] int, [value] int);
CREATE TABLE [ShortText] ([object] int, [field] int, [value] nvarchar(255) COLLATE NOCASE);
CREATE TABLE [LongText]  ([object] int, [field] int, [value] nvarchar COLLATE NOCASE);
CREATE TABLE [Integer]   ([object] int, [field] int, [value] int);
CREATE TABLE [Decimal]   ([object] int, [field] int, [value] decimal(18,4));
CREATE TABLE [Date]      ([object] int, [field] int, [value] datetime);
CREATE TABLE [Time]      ([object] int, [field] int, [value] datetime);
CREATE TABLE [Xml]       ([object] int, [field] int, [value] xml);

-- Artwork: the FileTable GraphicDesign and the folder (field.identif.folder 5165) of object 100003.
-- A hierarchyid is kept as its text (/1/, /1/2/); a top item has no parent_path_locator; file_type
-- is the extension (NULL for folders); stream ids are upper case, as SQL Server converts them.
-- Brand holds Logos (an RGB and a CMYK variant of one logo) and Icons\Small; Other must not appear.
CREATE TABLE [GraphicDesign] ([stream_id] uniqueidentifier COLLATE NOCASE, [file_stream] varbinary,
  [name] nvarchar(255) COLLATE NOCASE, [path_locator] hierarchyid, [parent_path_locator] hierarchyid,
  [file_type] nvarchar(255) COLLATE NOCASE, [is_directory] bit);
INSERT INTO [GraphicDesign] VALUES
  ('F0000000-0000-0000-0000-000000000001', NULL, 'Brand', '/1/', NULL, NULL, 1),
  ('F0000000-0000-0000-0000-000000000002', NULL, 'Logos', '/1/1/', '/1/', NULL, 1),
  ('F0000000-0000-0000-0000-000000000003', '<svg id="logo-rgb"/>', 'logo-RGB.svg', '/1/1/1/', '/1/1/', 'svg', 0),
  ('F0000000-0000-0000-0000-000000000004', '<svg id="logo-cmyk"/>', 'logo-CMYK.svg', '/1/1/2/', '/1/1/', 'svg', 0),
  ('F0000000-0000-0000-0000-000000000005', X'89504E470D0A1A0A', 'logo-RGB.png', '/1/1/3/', '/1/1/', 'png', 0),
  ('F0000000-0000-0000-0000-000000000006', NULL, 'Icons', '/1/2/', '/1/', NULL, 1),
  ('F0000000-0000-0000-0000-000000000007', NULL, 'Small', '/1/2/1/', '/1/2/', NULL, 1),
  ('F0000000-0000-0000-0000-000000000008', '<svg id="home"/>', 'home.svg', '/1/2/1/1/', '/1/2/1/', 'svg', 0),
  ('F0000000-0000-0000-0000-000000000009', NULL, 'Other', '/2/', NULL, NULL, 1),
  ('F0000000-0000-0000-0000-00000000000A', NULL, 'Logos', '/2/1/', '/2/', NULL, 1),
  ('F0000000-0000-0000-0000-00000000000B', '<svg id="old"/>', 'old.svg', '/2/1/1/', '/2/1/', 'svg', 0);
INSERT INTO [ShortText] VALUES (100003, 5165, 'F0000000-0000-0000-0000-000000000001');

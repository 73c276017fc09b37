-- Navigation: a sidebar 90000 (the user's Sidebar id), a context menu 90400 and the sidebar groups.
-- Ids: name 101, English 50, Deutsch 51, Element.Group 10, Child 11; SideBarComponents CntxMenu 70,
-- Group 71; SideBarElements Navigator 72; SideBarSections Section 73, Header 79, Footer 80;
-- UiComponents Tree 74; Parameters Filter 75, Column 82; Panels Panel 76, Grid 81; Properties
-- Color 42, Caption 77; ColumnProperties Width 78; cluster.identity.employee 5013;
-- CntxMenuAction 5211, CntxMenuObject 5212, CntxMenuSeparator 5213; root.sidebarelements 61.

-- The sidebar: two labelled entries, each with a navigator; a group component; a section.
INSERT INTO [Relation] VALUES (90000, 10, 90010), (90000, 10, 90020), (90000, 71, 90100), (90000, 73, 90200),
  (90010, 72, 90011), (90020, 72, 90021),
  (90011, 76, 90012), (90011, 81, 90013), (90012, 75, 5013), (90012, 70, 90400), (90013, 82, 90014), (90013, 82, 90015),
  (90021, 76, 90022), (90022, 75, 74), (90022, 82, 90014),
  (90200, 79, 90201), (90200, 80, 90202), (90201, 76, 90022);
INSERT INTO [ShortText] VALUES (90000, 101, 'Main'),
  (90010, 50, 'Staff'), (90010, 51, 'Personal'), (90020, 50, 'Companies'), (90020, 51, 'Firmen'),
  (90011, 101, 'StaffNavigator'), (90012, 101, 'StaffPanel'), (90013, 101, 'StaffGrid'),
  (90014, 101, 'NameColumn'), (90014, 77, 'Name'), (90015, 101, 'HiredColumn'), (90015, 77, 'Hired'), (90015, 42, 'Grey'),
  (90021, 101, 'CompanyNavigator'), (90022, 101, 'CompanyPanel'),
  (90200, 101, 'Layout'), (90201, 101, 'SearchBar'), (90202, 101, 'StatusBar');
INSERT INTO [Integer] VALUES (90014, 78, 120), (90015, 78, 80);

-- The group component and the sidebar groups under root.sidebarelements, with their members.
INSERT INTO [Relation] VALUES (90100, 10, 90110), (90100, 10, 90120),
  (90110, 11, 90112), (90110, 11, 90113), (90120, 10, 90121), (90121, 11, 90122),
  (61, 10, 90110), (61, 10, 90120), (61, 90110, 90130), (61, 90110, 90131);
INSERT INTO [ShortText] VALUES (90100, 101, 'Folders'), (90110, 101, 'Departments'), (90112, 101, 'Sales'),
  (90113, 101, 'Finance'), (90120, 101, 'Regions'), (90121, 101, 'North'), (90122, 101, 'Leeds'),
  (90130, 101, 'Ann Baker'), (90131, 101, 'Carl Dunn');

-- The context menu: a labelled group with a leaf, a separator, an action and an unlabelled leaf;
-- an unlabelled group; a labelled group without children; a nested menu object.
INSERT INTO [Relation] VALUES (90400, 10, 90410), (90400, 10, 90420), (90400, 10, 90430), (90400, 5212, 90450),
  (90410, 11, 90411), (90410, 11, 90412), (90410, 11, 90413), (90410, 11, 90415),
  (90412, 5211, 5213), (90413, 5211, 90414), (90420, 11, 90421), (90450, 11, 90451);
INSERT INTO [ShortText] VALUES (90400, 101, 'RecordMenu'),
  (90410, 101, 'Edit'), (90410, 50, 'Edit'), (90410, 51, 'Bearbeiten'),
  (90411, 101, 'Copy'), (90411, 50, 'Copy'), (90411, 51, 'Kopieren'),
  (90412, 101, 'Separator1'), (90413, 101, 'Delete'), (90413, 50, 'Delete record'), (90413, 51, 'Löschen'),
  (90414, 101, 'DeleteRecord'), (90415, 101, 'Print'),
  (90420, 101, 'More'), (90421, 101, 'Export'), (90421, 50, 'Export'), (90421, 51, 'Exportieren'),
  (90430, 101, 'Refresh'), (90430, 50, 'Refresh'), (90430, 51, 'Aktualisieren'),
  (90450, 101, 'SubMenu'), (90451, 101, 'Properties'), (90451, 50, 'Properties'), (90451, 51, 'Eigenschaften');

-- The SQL Server side of the sample (door.db): row 1 of the default tables, rows the migration
-- replaces, and the same DataBaseVer as the Access side.
INSERT INTO UserList VALUES (1, 'sqladmin'), (2, 'olduser');
INSERT INTO Department VALUES (1, 0, 'SQL head office');
INSERT INTO Location VALUES (1, 0, 'SQL site');
INSERT INTO Personnel VALUES (1, 1, 0, 'old person');
INSERT INTO CardList VALUES (1, 'old card');
INSERT INTO SystemInfo VALUES ('DataBaseVer', '㘀2'), ('CompanyName', 'SQL Server');

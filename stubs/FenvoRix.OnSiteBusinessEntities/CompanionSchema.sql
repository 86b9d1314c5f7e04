-- Stand-in schema of the OnSite Companion database: only the tables and columns that the
-- stand-in entities read and write. Plain T-SQL, one statement a line.
CREATE TABLE [dbo].[User] ([UserID] uniqueidentifier NOT NULL PRIMARY KEY, [FullName] nvarchar(200) NULL, [WorkEmail] nvarchar(250) NULL);
CREATE TABLE [dbo].[ExecutiveReport] ([ReportID] uniqueidentifier NOT NULL PRIMARY KEY, [Name] nvarchar(200) NOT NULL, [ReportType] int NOT NULL);
CREATE TABLE [dbo].[StoredSearchFilter] ([StoredSearchFilterID] uniqueidentifier NOT NULL PRIMARY KEY, [OwnerUserID] uniqueidentifier NOT NULL, [Name] nvarchar(200) NOT NULL, [Identifier] nvarchar(100) NOT NULL, [FilterValues] nvarchar(max) NULL);

-- Case database stand-in (SQLite), part 2: clients, matters (cases), look-up lists, document folders.
CREATE TABLE [clients] ([code] VARCHAR(10) COLLATE NOCASE PRIMARY KEY, [name] VARCHAR(100), [address] VARCHAR(255), [email] VARCHAR(100));
CREATE TABLE [departments] ([code] VARCHAR(10) COLLATE NOCASE PRIMARY KEY, [description] VARCHAR(50));
CREATE TABLE [worktypes] ([code] VARCHAR(10) COLLATE NOCASE PRIMARY KEY, [description] VARCHAR(50));
CREATE TABLE [matters] ([uniqueid] INTEGER PRIMARY KEY, [code] VARCHAR(20) COLLATE NOCASE UNIQUE NOT NULL,
  [clientcode] VARCHAR(10) COLLATE NOCASE, [description] VARCHAR(255), [feecode] VARCHAR(10) COLLATE NOCASE,
  [dept] VARCHAR(10) COLLATE NOCASE, [worktype] VARCHAR(10) COLLATE NOCASE, [closed] BIT NOT NULL DEFAULT 0,
  [oldref] VARCHAR(50), [yourref] VARCHAR(50), [user1] VARCHAR(50), [user2] VARCHAR(50), [user3] VARCHAR(50),
  [FileColour] VARCHAR(20), [FileRGBColour] INT, [BackgroundColour] VARCHAR(20));
-- the matters a handler used last (the "Time" of the matter search; recent-matter search)
CREATE TABLE [RecentMatters] ([handler] VARCHAR(10) COLLATE NOCASE, [matter] VARCHAR(20) COLLATE NOCASE, [LastUsed] DATETIME);
CREATE TABLE [DocumentClasses] ([ClassCode] VARCHAR(10) COLLATE NOCASE PRIMARY KEY, [ClassDescription] VARCHAR(50));
-- the actions a work type offers for a new diary entry
CREATE TABLE [TemplateActions] ([WorkType] VARCHAR(10) COLLATE NOCASE, [ActionCode] VARCHAR(10) COLLATE NOCASE, [DESC] VARCHAR(100),
  [ActionCategory] VARCHAR(10), [Status] VARCHAR(10), [Priority] VARCHAR(10), [Publisher] VARCHAR(10), [Highlighted] VARCHAR(1),
  [Billable] VARCHAR(1));
-- document folders (matter NULL: a folder every matter has)
CREATE TABLE [DocFolders] ([ID] INTEGER PRIMARY KEY, [matter] VARCHAR(20) COLLATE NOCASE, [ParentID] INT, [Name] VARCHAR(100), [ImageID] INT);
CREATE TABLE [DocFolderUploadedImages] ([id] INTEGER PRIMARY KEY, [image] VARBINARY);
CREATE VIEW [SearchMatters] AS
SELECT [M].[code] AS [Code], [M].[description] AS [Description], [C].[name] AS [Name], [C].[address] AS [Address], [C].[email] AS [Email],
       [M].[clientcode] AS [ClientCode], [M].[dept] AS [DepartmentCode], [D].[description] AS [Dept], [M].[feecode] AS [FeeCode],
       [H].[name] AS [Fe], [H].[team] AS [FeeEarnerTeam], [T].[description] AS [TeamName], [M].[worktype] AS [WorkType],
       [M].[oldref] AS [OldRef], [M].[yourref] AS [YourRef], [M].[user1] AS [User1], [M].[user2] AS [User2], [M].[user3] AS [User3],
       [M].[closed] AS [Closed], [M].[FileColour], [M].[FileRGBColour], [M].[BackgroundColour]
  FROM [matters] [M] LEFT JOIN [clients] [C] ON [C].[code] = [M].[clientcode] LEFT JOIN [departments] [D] ON [D].[code] = [M].[dept]
       LEFT JOIN [handlers] [H] ON [H].[code] = [M].[feecode] LEFT JOIN [teams] [T] ON [T].[code] = [H].[team];
-- one row per matter and searchable field
CREATE VIEW [SearchMatterFields] ([Code], [fld], [val]) AS
SELECT [Code], 'code', [Code] FROM [SearchMatters] UNION ALL SELECT [Code], 'description', [Description] FROM [SearchMatters]
UNION ALL SELECT [Code], 'name', [Name] FROM [SearchMatters] UNION ALL SELECT [Code], 'address', [Address] FROM [SearchMatters]
UNION ALL SELECT [Code], 'email', [Email] FROM [SearchMatters] UNION ALL SELECT [Code], 'oldref', [OldRef] FROM [SearchMatters]
UNION ALL SELECT [Code], 'yourref', [YourRef] FROM [SearchMatters] UNION ALL SELECT [Code], 'user1', [User1] FROM [SearchMatters]
UNION ALL SELECT [Code], 'user2', [User2] FROM [SearchMatters] UNION ALL SELECT [Code], 'user3', [User3] FROM [SearchMatters]
UNION ALL SELECT [Code], 'feecode', [FeeCode] FROM [SearchMatters] UNION ALL SELECT [Code], 'dept', [DepartmentCode] FROM [SearchMatters]
UNION ALL SELECT [Code], 'wtype', [WorkType] FROM [SearchMatters];

-- Matter search from the XML <search handler search closed which howmany [orderby order]><include><includefield name>True
-- ..</include><andor><andorfield name andor search/>..</andor></search> (KHData hands @includefield/@andorfield over as
-- JSON). The search text must be found in one included field (none included: the seven fields of a search without a
-- screen), each AND filter must match, and one OR filter if any.
-- closed Y: closed matters only, else open ones; which 2: the handler's recent matters first, else by code.
-- PROCEDURE ky_NETSPXMLMatterSearch2 @XML
WITH [F]([grp], [fld], [txt]) AS (
  SELECT 'S', json_extract([value], '$.name'), '%' || @search || '%' FROM json_each(COALESCE(@includefield, '[]'))
   WHERE COALESCE(@search, '') <> '' AND json_extract([value], '$.text') = 'True'
  UNION ALL
  SELECT 'S', [column1], '%' || @search || '%'
    FROM (VALUES ('description'), ('name'), ('address'), ('email'), ('oldref'), ('user1'), ('code'))
   WHERE COALESCE(@search, '') <> '' AND json_array_length(COALESCE(@includefield, '[]')) = 0
  UNION ALL
  SELECT CASE json_extract([value], '$.andor') WHEN 'AND' THEN 'A' || [key] ELSE 'O' END, json_extract([value], '$.name'),
         '%' || json_extract([value], '$.search') || '%' FROM json_each(COALESCE(@andorfield, '[]')))
SELECT [S].*, [R].[LastUsed] AS [Time]
  FROM [SearchMatters] [S] LEFT JOIN [RecentMatters] [R] ON [R].[matter] = [S].[Code] AND [R].[handler] = @handler
 WHERE [S].[Closed] = (COALESCE(@closed, 'N') = 'Y')
   AND NOT EXISTS (SELECT 1 FROM [F] [G] WHERE NOT EXISTS (SELECT 1 FROM [F] JOIN [SearchMatterFields] [V] ON [V].[fld] = [F].[fld]
                   WHERE [F].[grp] = [G].[grp] AND [V].[Code] = [S].[Code] AND [V].[val] LIKE [F].[txt]))
 ORDER BY CASE WHEN @which = '2' THEN COALESCE([R].[LastUsed], '') END DESC, CASE WHEN @order = 'DESC' THEN [S].[Code] END DESC, [S].[Code]
 LIMIT CAST(COALESCE(NULLIF(@howmany, ''), '-1') AS INTEGER);
-- END

-- The older search window's procedure (string table key AdvancedMatterSearch): flags 1/0 choose the fields the search
-- text is looked for in (the code always), @AndOr.. 1 = AND, 0 = OR with the text in @SearchAndOr..; @SearchWhat 0 all, 1 open, 2 closed.
-- PROCEDURE ky_AdvancedMatterSearch
WITH [F]([grp], [fld], [txt]) AS (
  SELECT 'S', [column1], '%' || @Search || '%' FROM (VALUES ('code', 1), ('description', @SearchMatterDesc), ('name', @SearchClientName),
         ('address', @SearchClientAddress), ('oldref', @SearchOldRef), ('user1', @SearchUser1), ('user2', @SearchUser2), ('user3', @SearchUser3))
   WHERE COALESCE(@Search, '') <> '' AND [column2] = 1
  UNION ALL
  SELECT CASE WHEN [column2] = 1 THEN 'A' || [column1] ELSE 'O' END, [column1], '%' || [column3] || '%' FROM (VALUES
         ('name', @AndOrClientName, @SearchAndOrClientName), ('description', @AndOrMatterDescription, @SearchAndOrMatterDescription),
         ('address', @AndOrClientAddress, @SearchAndOrClientAddress), ('code', @AndOrMatterCode, @SearchAndOrMatterCode),
         ('oldref', @AndOrMatterOldRef, @SearchAndOrMatterOldRef), ('yourref', @AndOrMatterYourRef, @SearchAndOrMatterYourRef),
         ('user1', @AndOrMatterUser1, @SearchAndOrMatterUser1), ('user2', @AndOrMatterUser2, @SearchAndOrMatterUser2),
         ('user3', @AndOrMatterUser3, @SearchAndOrMatterUser3), ('feecode', @AndOrMatterFECode, @SearchAndOrMatterFECode),
         ('dept', @AndOrMatterDept, @SearchAndOrMatterDept), ('wtype', @AndOrMatterWType, @SearchAndOrMatterWType))
   WHERE COALESCE([column3], '') <> '')
SELECT [S].[Description] AS [MatterDescription], [S].[Address] AS [ClientAddress], [S].[ClientCode], [S].[DepartmentCode],
       [S].[Dept] AS [Department], [S].[FeeCode] AS [FeeEarnerCode], [S].[Fe] AS [FeeEarner], [S].[Code] AS [MatterCode],
       [S].[Name] AS [ClientName], [S].[OldRef], [S].[FeeEarnerTeam], [S].[TeamName], [S].[User1], [S].[User2], [S].[User3]
  FROM [SearchMatters] [S]
 WHERE (COALESCE(@SearchWhat, 0) = 0 OR [S].[Closed] = (@SearchWhat = 2))
   AND NOT EXISTS (SELECT 1 FROM [F] [G] WHERE NOT EXISTS (SELECT 1 FROM [F] JOIN [SearchMatterFields] [V] ON [V].[fld] = [F].[fld]
                   WHERE [F].[grp] = [G].[grp] AND [V].[Code] = [S].[Code] AND [V].[val] LIKE [F].[txt]))
 ORDER BY [S].[Code] LIMIT COALESCE(@MaxResult, -1);
-- END

-- the matter whose code the text (an e-mail subject) holds; the longest code wins
-- PROCEDURE ky_NETSPMatterFromSubject @subject
SELECT [code] AS [Code], [description] AS [Description] FROM [matters] WHERE instr(lower(@subject), lower([code])) > 0 ORDER BY length([code]) DESC;
-- END

-- PROCEDURE ky_NETSPGetMatterDocFolderTree @matter
SELECT [ID], [ParentID], [Name], [ImageID] FROM [DocFolders] WHERE COALESCE([matter], @matter) = @matter ORDER BY [ParentID], [Name];
-- END

-- PROCEDURE ky_NETSPAddDocFolderUploadedImage @image
INSERT INTO [DocFolderUploadedImages] ([image]) VALUES (@image);
SELECT last_insert_rowid() AS [id];
-- END

-- PROCEDURE ky_NETSPGetDocFolderUploadedImage @id
SELECT [image] FROM [DocFolderUploadedImages] WHERE [id] = @id;
-- END

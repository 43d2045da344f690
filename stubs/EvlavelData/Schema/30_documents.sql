-- Case database stand-in (SQLite), part 3: diary entries (actions) of a matter, their documents (attachments, one
-- TrackReference each), stored versions, access log, checkouts and the document-field cross-references.
CREATE TABLE [diary] ([ACTIONID] INTEGER PRIMARY KEY, [CASECODE] VARCHAR(20) COLLATE NOCASE, [ACTIONCODE] VARCHAR(10) COLLATE NOCASE,
  [TEXT1] VARCHAR(255), [DATE] DATETIME, [FNCODE] VARCHAR(10) COLLATE NOCASE, [STATUS] VARCHAR(10), [ATTACHMENTS] VARCHAR(1) DEFAULT 'N');
-- TYPE: document, spreadsheet, presentation, pdf, ...; SOURCE: where the document came from
CREATE TABLE [DiaryAttachments] ([TrackReference] INTEGER PRIMARY KEY, [DiaryID] INT, [CASECODE] VARCHAR(20) COLLATE NOCASE,
  [NAME] VARCHAR(255), [FILEPATH] VARCHAR(500), [TYPE] VARCHAR(20) COLLATE NOCASE, [DOCCLASS] VARCHAR(10) COLLATE NOCASE,
  [SOURCE] VARCHAR(20), [DOCUMENTDATE] DATETIME, [ENTEREDBY] VARCHAR(10) COLLATE NOCASE, [DATEENTERED] DATETIME,
  [LASTACCESSDATE] DATETIME, [LASTACCESSBY] VARCHAR(10) COLLATE NOCASE, [DocFolderID] INT);
-- a document's stored versions; its current version is the highest
CREATE TABLE [DiaryAttachmentVersioning] ([TrackReference] INT, [Version] INT, [FilePath] VARCHAR(500), [ShortComments] VARCHAR(255),
  [Handler] VARCHAR(10) COLLATE NOCASE, [SavedDate] DATETIME, PRIMARY KEY ([TrackReference], [Version]));
-- Comment: Opened.., Inserted.., Updated.., Checked Out..
CREATE TABLE [DiaryAttachmentAccess] ([TrackReference] INT, [Handler] VARCHAR(10) COLLATE NOCASE, [AccessDate] DATETIME, [Comment] VARCHAR(100));
CREATE TABLE [DiaryAttachmentCheckouts] ([TrackReference] INT, [Handler] VARCHAR(10) COLLATE NOCASE, [LocalHost] VARCHAR(100) COLLATE NOCASE,
  [LocalPath] VARCHAR(500), [CheckedOutDate] DATETIME);
CREATE TABLE [SUFDocumentXRefs] ([TemplateCode] VARCHAR(10) COLLATE NOCASE, [Prefix] VARCHAR(5), [FullName] TEXT, [Type] VARCHAR(12), [Aggregate] VARCHAR(50));
CREATE VIEW [DocumentList] AS
SELECT [DA].[FILEPATH] AS [FilePath], [DA].[TrackReference], [DA].[SOURCE] AS [DocumentSource], [DA].[NAME] AS [Document],
       [DA].[DiaryID] AS [ACTIONID], [D].[DATE] AS [DiaryDate], [DA].[DOCUMENTDATE] AS [DocumentDate],
       [DC].[ClassDescription] AS [DocumentClassDescription], [DA].[CASECODE], [DA].[TYPE], [DA].[DocFolderID],
       (SELECT MAX([Version]) FROM [DiaryAttachmentVersioning] [V] WHERE [V].[TrackReference] = [DA].[TrackReference]) AS [CurrentVersion]
  FROM [DiaryAttachments] [DA] LEFT JOIN [diary] [D] ON [D].[ACTIONID] = [DA].[DiaryID]
       LEFT JOIN [DocumentClasses] [DC] ON [DC].[ClassCode] = [DA].[DOCCLASS];

-- <Documents matter pagenumber pagesize currenthandler><Filters><Types><Type Value/>..</Types></Filters></Documents>
-- PROCEDURE ky_NETSPGetDocumentsIM2 @XML
SELECT * FROM [DocumentList] WHERE [CASECODE] = @matter
   AND (@Type IS NULL OR [TYPE] IN (SELECT json_extract([value], '$.Value') FROM json_each(@Type)))
 ORDER BY [TrackReference] DESC LIMIT CAST(COALESCE(@pagesize, -1) AS INTEGER)
 OFFSET (CAST(COALESCE(@pagenumber, 1) AS INTEGER) - 1) * CAST(COALESCE(@pagesize, 0) AS INTEGER);
-- END

-- PROCEDURE ky_NETSPGetDocumentsIM @matter @actionid @docfolderid @imdocs
SELECT * FROM [DocumentList] WHERE [CASECODE] = @matter AND COALESCE(@actionid, 0) IN (0, [ACTIONID])
   AND COALESCE(@docfolderid, 0) IN (0, [DocFolderID]) ORDER BY [TrackReference] DESC;
-- END

-- PROCEDURE ky_NETSPGetDocumentVersioning @TrackReference @Handler
SELECT [TrackReference], [Version], [FilePath], [ShortComments], [Handler], [SavedDate] FROM [DiaryAttachmentVersioning]
 WHERE [TrackReference] = @TrackReference ORDER BY [Version] DESC;
-- END

-- the file of a version (no version: the document's file)
-- PROCEDURE ky_NETSPGetAzureDATInfo @TrackReference @Version
SELECT COALESCE((SELECT [FilePath] FROM [DiaryAttachmentVersioning] WHERE [TrackReference] = @TrackReference AND [Version] = @Version),
       [FILEPATH]) AS [FilePath] FROM [DiaryAttachments] WHERE [TrackReference] = @TrackReference;
-- END

-- the latest other handler who inserted or updated the document since @Handler last opened, inserted or updated it
-- PROCEDURE ky_NETSPGetLastDATUpdater @TrackReference @Handler
SELECT [A].[Handler], COALESCE(NULLIF(RTRIM([H].[name]), ''), 'Unknown Handler (' || RTRIM([A].[Handler]) || ')') AS [HandlerName]
  FROM [DiaryAttachmentAccess] [A] LEFT JOIN [handlers] [H] ON [H].[code] = [A].[Handler]
 WHERE [A].[TrackReference] = @TrackReference AND [A].[Handler] <> @Handler AND ([A].[Comment] LIKE 'Inserted%' OR [A].[Comment] LIKE 'Updated%')
   AND [A].[AccessDate] > COALESCE((SELECT MAX([AccessDate]) FROM [DiaryAttachmentAccess] WHERE [TrackReference] = @TrackReference
       AND [Handler] = @Handler AND ([Comment] LIKE 'Open%' OR [Comment] LIKE 'Inserted%' OR [Comment] LIKE 'Updated%')), '')
 ORDER BY [A].[AccessDate] DESC LIMIT 1;
-- END

-- whether @Handler still holds the checkout; else who holds it now or who came last (and when)
-- PROCEDURE ky_NETSPCheckMyCheckout @TrackReference @Handler
SELECT CAST(EXISTS (SELECT 1 FROM [DiaryAttachmentCheckouts] WHERE [TrackReference] = @TrackReference AND [Handler] = @Handler) AS BIT) AS [CheckedOutByMe],
       CAST(EXISTS (SELECT 1 FROM [DiaryAttachmentCheckouts] WHERE [TrackReference] = @TrackReference) AS BIT) AS [CurrentlyCheckedOut],
       [O].[Handler] AS [OverrideHandler], COALESCE([H].[name], [O].[Handler]) AS [OverrideHandlerName], [O].[At] AS [OverrideDateTime]
  FROM (SELECT 1) [X] LEFT JOIN (SELECT * FROM (SELECT [Handler], [CheckedOutDate] AS [At] FROM [DiaryAttachmentCheckouts]
       WHERE [TrackReference] = @TrackReference AND [Handler] <> @Handler UNION ALL SELECT [Handler], [AccessDate] FROM [DiaryAttachmentAccess]
       WHERE [TrackReference] = @TrackReference AND [Handler] <> @Handler) ORDER BY [At] DESC LIMIT 1) [O]
       LEFT JOIN [handlers] [H] ON [H].[code] = [O].[Handler];
-- END

-- PROCEDURE ky_NETSPMyLocalCheckouts @Handler @LocalHost
SELECT [TrackReference], [LocalPath] FROM [DiaryAttachmentCheckouts] WHERE [Handler] = @Handler AND [LocalHost] = @LocalHost;
-- END

-- PROCEDURE ky_NETSPUndoCheckoutTrackReference @TrackReference @Handler
DELETE FROM [DiaryAttachmentCheckouts] WHERE [TrackReference] = @TrackReference AND [Handler] = @Handler;
-- END

-- PROCEDURE ky_NETSPCreateSUFDocumentXRef @Prefix @FullName @Type @Aggregate @TemplateCode
INSERT INTO [SUFDocumentXRefs] ([TemplateCode], [Prefix], [FullName], [Type], [Aggregate]) VALUES (@TemplateCode, @Prefix, @FullName, @Type, @Aggregate);
-- END

-- PROCEDURE ky_NETSPRemoveSUFDocumentXRefs @TemplateCode
DELETE FROM [SUFDocumentXRefs] WHERE [TemplateCode] = @TemplateCode;
-- END

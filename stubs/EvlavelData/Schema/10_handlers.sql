-- Case database stand-in (SQLite), part 1: handlers, settings, per-handler control layouts.
-- Names as the project's SQL uses them (SQL Server's [dbo] schema is the attached file). KHData runs these files
-- once, when it creates the database; the "-- PROCEDURE name @Param ..." .. "-- END" blocks are procedure bodies.
CREATE TABLE [handlers] ([code] VARCHAR(10) COLLATE NOCASE PRIMARY KEY, [name] VARCHAR(50), [team] VARCHAR(10) COLLATE NOCASE,
  [logon] VARCHAR(100) COLLATE NOCASE, [retired] BIT NOT NULL DEFAULT 0);
CREATE TABLE [teams] ([code] VARCHAR(10) COLLATE NOCASE PRIMARY KEY, [description] VARCHAR(50));
-- KeyName: CaseMatterLabel, CaseLabel, MatterLabel, ClientLabel, AssociateLabel, UserPrompt1..3, YourRef,
-- UseTrackrefInEmails (Y/N), Framework (Y/N), SaveToPath, UNCPath
CREATE TABLE [Settings] ([KeyName] VARCHAR(50) COLLATE NOCASE PRIMARY KEY, [KeyValue] VARCHAR(255));
CREATE TABLE [DatabaseVersion] ([MajorVersion] INT, [MinorVersion] INT, [Build] INT, [Revision] INT);
INSERT INTO [DatabaseVersion] VALUES (5, 4, 2, 58);
CREATE TABLE [HandlerControlSettings] ([handler] VARCHAR(10) COLLATE NOCASE, [controlname] VARCHAR(255) COLLATE NOCASE,
  [ownername] VARCHAR(255) COLLATE NOCASE, [ControlSettings] TEXT, PRIMARY KEY ([handler], [controlname], [ownername]));

-- PROCEDURE ky_GetGlobalOutlookSettings
SELECT CAST(COALESCE(MAX([KeyValue] = 'Y'), 0) AS BIT) AS [UseTrackrefInEmails] FROM [Settings] WHERE [KeyName] = 'UseTrackrefInEmails';
-- END

-- PROCEDURE ky_NETSPGetHandlerControlSettings @handler @controlname @ownername
SELECT [ControlSettings] FROM [HandlerControlSettings]
 WHERE [handler] = @handler AND [controlname] = @controlname AND [ownername] = COALESCE(@ownername, '');
-- END

-- PROCEDURE ky_NETSPSaveHandlerControlSettings @handler @controlname @ownername @settings
INSERT OR REPLACE INTO [HandlerControlSettings] VALUES (@handler, @controlname, COALESCE(@ownername, ''), @settings);
-- END

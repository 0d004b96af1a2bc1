-- GalveTo: database GalveToDB with every table, column, schema, function and seed row the program reads.
-- Run once on the SQL Server:  sqlcmd -S <server> -i GalveToDB.sql
-- Conventions of the program: the key of table T is the identity column TID; CreateTime, ModifyTime,
-- CreatedBy and ModifiedBy are filled by the object writer; ModifyTime drives the background refresh.

IF DB_ID('GalveToDB') IS NULL CREATE DATABASE GalveToDB;
GO
USE GalveToDB;
GO

-- Schemas: [dbo] tables, [med] (never bulk-loaded), [stat] statistics views, [exe] statistics procedures.
IF SCHEMA_ID('med') IS NULL EXEC('CREATE SCHEMA med');
IF SCHEMA_ID('stat') IS NULL EXEC('CREATE SCHEMA stat');
IF SCHEMA_ID('exe') IS NULL EXEC('CREATE SCHEMA exe');
GO

-- ---------------------------------------------------------------- system, users and permissions

CREATE TABLE dbo.SysOpt (
   SysOptID int IDENTITY(1,1) PRIMARY KEY,
   Name nvarchar(100) NOT NULL,
   Value nvarchar(max) NULL,
   Description nvarchar(255) NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.Users (
   UsersID int IDENTITY(1,1) PRIMARY KEY,
   WindowsUserName nvarchar(100) NULL,
   Name nvarchar(100) NULL,
   SurName nvarchar(100) NULL,
   EMail nvarchar(255) NULL,
   Position nvarchar(100) NULL,
   IsInactive bit NOT NULL DEFAULT 0,
   LoginToken nvarchar(255) NULL,
   SyncRate int NULL,
   LogOffTime datetime NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.UserGroup (
   UserGroupID int IDENTITY(1,1) PRIMARY KEY,
   Name nvarchar(100) NOT NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.ACLOperation (
   ACLOperationID int IDENTITY(1,1) PRIMARY KEY,
   Name nvarchar(100) NOT NULL,
   Description nvarchar(255) NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.ACLResource (
   ACLResourceID int IDENTITY(1,1) PRIMARY KEY,
   Name nvarchar(255) NOT NULL,
   Description nvarchar(255) NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.ACL (
   ACLID int IDENTITY(1,1) PRIMARY KEY,
   ACLOperationID int NULL REFERENCES dbo.ACLOperation (ACLOperationID),
   ACLResourceID int NULL REFERENCES dbo.ACLResource (ACLResourceID),
   UserGroupID int NULL REFERENCES dbo.UserGroup (UserGroupID),
   UsersID int NULL REFERENCES dbo.Users (UsersID),
   IsUserACL bit NOT NULL DEFAULT 0,
   IsDenied bit NOT NULL DEFAULT 0,
   IsInactive bit NOT NULL DEFAULT 0,
   Description nvarchar(255) NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.AssignmentType (
   AssignmentTypeID int IDENTITY(1,1) PRIMARY KEY,
   Name nvarchar(100) NOT NULL,
   Description nvarchar(255) NULL,
   ReferencedTable nvarchar(100) NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.Assignment (
   AssignmentID int IDENTITY(1,1) PRIMARY KEY,
   UsersID int NULL REFERENCES dbo.Users (UsersID),
   AssignmentTypeID int NULL REFERENCES dbo.AssignmentType (AssignmentTypeID),
   ReferencedID int NULL,
   ReferencedTable nvarchar(100) NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

-- ---------------------------------------------------------------- lookups

CREATE TABLE dbo.ObjectType (
   ObjectTypeID int IDENTITY(1,1) PRIMARY KEY,
   TypeGroup nvarchar(100) NOT NULL,
   TypeText nvarchar(100) NOT NULL,
   TypeToken nvarchar(10) NULL,
   TypeColor nvarchar(20) NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.State (
   StateID int IDENTITY(1,1) PRIMARY KEY,
   StateTableName nvarchar(100) NULL,
   StateText nvarchar(100) NULL,
   StateColor nvarchar(20) NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.Dictionary (
   DictionaryID int IDENTITY(1,1) PRIMARY KEY,
   DictionaryName nvarchar(100) NOT NULL,
   DictionaryValue nvarchar(255) NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.Site (
   SiteID int IDENTITY(1,1) PRIMARY KEY,
   Name nvarchar(100) NOT NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.UNCPath (
   UNCPathID int IDENTITY(1,1) PRIMARY KEY,
   UNCPath nvarchar(500) NULL,
   UNCDescription nvarchar(255) NULL,
   UNCTypeID int NULL REFERENCES dbo.ObjectType (ObjectTypeID),
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.PrintRelation (
   PrintRelationID int IDENTITY(1,1) PRIMARY KEY,
   PrinterPathID int NULL REFERENCES dbo.UNCPath (UNCPathID),
   ReportPathID int NULL REFERENCES dbo.UNCPath (UNCPathID),
   UsersID int NULL REFERENCES dbo.Users (UsersID),
   NumberOfCopies int NULL,
   EMailSubject nvarchar(255) NULL,
   EMailMessage nvarchar(max) NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.DefaultSize (
   DefaultSizeID int IDENTITY(1,1) PRIMARY KEY,
   Description nvarchar(255) NULL,
   SizeX int NULL,
   SizeY int NULL,
   SizeZ int NULL,
   IsInactive bit NOT NULL DEFAULT 0,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

-- ---------------------------------------------------------------- stock

CREATE TABLE dbo.MaterialType (
   MaterialTypeID int IDENTITY(1,1) PRIMARY KEY,
   Name nvarchar(100) NOT NULL,
   Price decimal(18,4) NULL,
   Density decimal(18,4) NULL,
   Archived bit NOT NULL DEFAULT 0,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.ArticleGroup (
   ArticleGroupID int IDENTITY(1,1) PRIMARY KEY,
   Description nvarchar(255) NULL,
   Description2 nvarchar(255) NULL,
   IsInactive bit NOT NULL DEFAULT 0,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.Article (
   ArticleID int IDENTITY(1,1) PRIMARY KEY,
   ArticleNo nvarchar(50) NULL,
   Description nvarchar(255) NULL,
   Description2 nvarchar(255) NULL,
   SpecificWeight decimal(18,4) NULL,
   Price decimal(18,4) NULL,
   Density decimal(18,4) NULL,
   MaterialTypeID int NULL REFERENCES dbo.MaterialType (MaterialTypeID),
   MinimumAmount int NULL,
   Archived bit NOT NULL DEFAULT 0,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.ArticleTrackingNumber (
   ArticleTrackingNumberID int IDENTITY(1,1) PRIMARY KEY,
   ArticleID int NULL REFERENCES dbo.Article (ArticleID),
   TrackingNumber nvarchar(100) NULL,
   Cancellated bit NOT NULL DEFAULT 0,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.StockLocation (
   StockLocationID int IDENTITY(1,1) PRIMARY KEY,
   Name nvarchar(100) NOT NULL,
   Capacity decimal(18,2) NOT NULL DEFAULT 3500,
   ProductionLocation bit NOT NULL DEFAULT 0,
   SiteID int NULL REFERENCES dbo.Site (SiteID),
   Archived bit NOT NULL DEFAULT 0,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.Plate (
   PlateID int IDENTITY(1,1) PRIMARY KEY,
   ArticleID int NULL REFERENCES dbo.Article (ArticleID),
   StockLocationID int NULL REFERENCES dbo.StockLocation (StockLocationID),
   PreviousStockLocationID int NULL REFERENCES dbo.StockLocation (StockLocationID),
   SiteID int NULL REFERENCES dbo.Site (SiteID),
   Archived bit NOT NULL DEFAULT 0,
   Transport bit NOT NULL DEFAULT 0,
   Comment nvarchar(max) NULL,
   APZNo nvarchar(50) NULL,
   ReservedComment nvarchar(max) NULL,
   PalletNo nvarchar(50) NULL,
   SizeX int NULL,
   SizeY decimal(18,2) NULL,
   MeasuredZ decimal(18,2) NULL,
   ForeignMaterial bit NOT NULL DEFAULT 0,
   DeletedComment nvarchar(max) NULL,
   Weight decimal(18,3) NULL,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.Transport (
   TransportID int IDENTITY(1,1) PRIMARY KEY,
   PlateID int NULL REFERENCES dbo.Plate (PlateID),
   OriginSiteID int NOT NULL REFERENCES dbo.Site (SiteID),
   TargetSiteID int NOT NULL REFERENCES dbo.Site (SiteID),
   Complete bit NOT NULL DEFAULT 0,
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

CREATE TABLE dbo.StockRotation (
   StockRotationID int IDENTITY(1,1) PRIMARY KEY,
   PlateID int NULL REFERENCES dbo.Plate (PlateID),
   RotationTypeID int NULL REFERENCES dbo.ObjectType (ObjectTypeID),
   FromStockLocationID int NULL REFERENCES dbo.StockLocation (StockLocationID),
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);

-- Read by the dashboard's stock value charts (no record class).
CREATE TABLE dbo.InventoryValuation (
   InventoryValuationID int IDENTITY(1,1) PRIMARY KEY,
   ValuationDate date NOT NULL,
   MaterialTypeID int NULL REFERENCES dbo.MaterialType (MaterialTypeID),
   Quantity decimal(18,3) NULL,
   TotalValue decimal(18,2) NULL,
   SiteID int NULL REFERENCES dbo.Site (SiteID),
   CreateTime datetime NULL DEFAULT GETDATE(),
   ModifyTime datetime NULL DEFAULT GETDATE(),
   CreatedBy nvarchar(100) NULL,
   ModifiedBy nvarchar(100) NULL
);
GO

-- ---------------------------------------------------------------- licences
-- Windows users connected to the named database (DataBaseManager.GetActiveLicenseCount counts them).
CREATE FUNCTION dbo.UsedLicenses (@DatabaseName nvarchar(128))
RETURNS TABLE
AS
RETURN
   SELECT DISTINCT s.nt_user_name
   FROM sys.dm_exec_sessions AS s
   WHERE s.database_id = DB_ID(@DatabaseName) AND s.nt_user_name IS NOT NULL AND s.nt_user_name <> '';
GO

-- ---------------------------------------------------------------- statistics
-- The statistics page lists the views of [stat] and the procedures of [exe] under their MS_Description; a column
-- PlateID links to the plate list.
CREATE VIEW stat.PlatesInStock AS
   SELECT p.PlateID, p.ArticleID, a.ArticleNo, a.Description, p.StockLocationID, sl.Name AS StockLocation, p.Weight
   FROM dbo.Plate AS p
   LEFT JOIN dbo.Article AS a ON a.ArticleID = p.ArticleID
   LEFT JOIN dbo.StockLocation AS sl ON sl.StockLocationID = p.StockLocationID
   WHERE p.Archived = 0 AND p.Transport = 0;
GO
CREATE VIEW stat.PlatesPerArticle AS
   SELECT ArticleID, ArticleNo, Description, COUNT(*) AS CountPlates, SUM(Weight) AS TotalWeight
   FROM stat.PlatesInStock
   GROUP BY ArticleID, ArticleNo, Description;
GO
CREATE PROCEDURE exe.PlatesOfArticle @ArticleNo nvarchar(50)
AS
   SELECT * FROM stat.PlatesInStock WHERE ArticleNo = @ArticleNo;
GO
EXEC sp_addextendedproperty 'MS_Description', N'Platten im Lager', 'SCHEMA', 'stat', 'VIEW', 'PlatesInStock';
EXEC sp_addextendedproperty 'MS_Description', N'Platten je Artikel', 'SCHEMA', 'stat', 'VIEW', 'PlatesPerArticle';
EXEC sp_addextendedproperty 'MS_Description', N'Platten eines Artikels', 'SCHEMA', 'exe', 'PROCEDURE', 'PlatesOfArticle';
GO

-- ---------------------------------------------------------------- seed rows

SET IDENTITY_INSERT dbo.Site ON;
INSERT INTO dbo.Site (SiteID, Name) VALUES (1, 'Bronnen'), (2, 'Eching'), (3, 'Straubing');
SET IDENTITY_INSERT dbo.Site OFF;

-- Stock movements (ObjectType.StockRotationTypes: TypeText = description, TypeToken = its first letter;
-- 'E' and 'T' are also the tokens the dashboard adds for new plates and transports).
INSERT INTO dbo.ObjectType (TypeGroup, TypeText, TypeToken) VALUES
   ('StockRotation', 'Eingang', 'E'),
   ('StockRotation', 'Transport', 'T'),
   ('StockRotation', 'Archiviert', 'A'),
   ('StockRotation', N'Gelöscht', 'G'),
   ('StockRotation', 'Lager zu Produktion', 'L'),
   ('StockRotation', 'Produktion zu Lager', 'P'),
   ('StockRotation', 'Umlagerung', 'U'),
   ('UNCPath', 'Drucker', 'D'),
   ('UNCPath', 'Bericht', 'B'),
   ('Article', 'Standard', 'S');

INSERT INTO dbo.AssignmentType (Name, Description, ReferencedTable) VALUES
   ('AssignedToGroup', ' assigned to UserGroup', 'UserGroup'),
   ('GroupAssignedToTicket', ' assigned to Ticket', 'Ticket');

INSERT INTO dbo.ACLOperation (Name, Description) VALUES
   ('Any', 'Alle Operationen'),
   ('Read', 'Lesen'),
   ('Edit', 'Bearbeiten'),
   ('Delete', N'Löschen');

INSERT INTO dbo.UserGroup (Name) VALUES ('Default'), ('SuperAdmin');

-- Permissions (ACLController): one resource for ANY and for each name the program checks, i.e. the names of
-- ACLResource.ACLFunctionalResource and .TagResource and the table names BeginEdit checks. The IDs below are the ones
-- the server gives the seed rows of these new tables in their order: operation 1 Any, resource 1 ANY, group 2
-- SuperAdmin, assignment type 1 AssignedToGroup, user 1.
INSERT INTO dbo.ACLResource (Name) VALUES
   ('ANY'), ('Cost'),
   ('AutoUpdater'), ('ManualUpdater'), ('Plate'), ('PlateList'), ('Production'), ('Statistics'), ('MaterialType'),
   ('Transport'), ('StockLocation'), ('Dashboard_Extensive'),
   ('Article'), ('ArticleGroup'), ('ArticleTrackingNumber'), ('DefaultSize'), ('Dictionary'), ('ObjectType'),
   ('PrintRelation'), ('Site'), ('State'), ('StockRotation'), ('UNCPath'),
   ('Users'), ('UserGroup'), ('ACL'), ('ACLOperation'), ('ACLResource'), ('Assignment'), ('AssignmentType');

-- Group SuperAdmin may run every operation (Any) on every resource (ANY).
INSERT INTO dbo.ACL (ACLOperationID, ACLResourceID, UserGroupID, Description) VALUES
   (1, 1, 2, 'Gruppe SuperAdmin: Alle Operationen - ANY erlaubt');

-- The first administrator: the Windows user who runs this script, by the name without its domain that
-- Environment.UserName gives on that account, a member of SuperAdmin.
INSERT INTO dbo.Users (WindowsUserName, SurName)
   SELECT SUBSTRING(SUSER_SNAME(), CHARINDEX('\', SUSER_SNAME()) + 1, 100), 'Administrator';
INSERT INTO dbo.Assignment (UsersID, AssignmentTypeID, ReferencedID, ReferencedTable) VALUES (1, 1, 2, 'UserGroup');
GO

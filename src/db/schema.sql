-- Database objects the library's own jobs read and write, in their plainest form (only the columns they use).
-- Valid T-SQL; batches are separated by GO lines. The same script serves the data DB and the user/app-manager DB.
CREATE SCHEMA exact
GO
CREATE SCHEMA appmgr
GO

-- Settings (CommonRes.SettingObject) and the application menu tree (SystemConfiguration)
CREATE TABLE appmgr.tblPreferences (ID int IDENTITY(1,1) PRIMARY KEY, Name varchar(100) NOT NULL, Value nvarchar(max) NULL)
CREATE TABLE APPMGR (ID int IDENTITY(1,1) PRIMARY KEY, [FUNCTION] varchar(1) NOT NULL, [MODULE] varchar(50) NULL, GRP_SEQ int NULL,
    SEQ_Num int NULL, Serial int NULL, Caption nvarchar(100) NULL)

-- Formula constants, with their history (CommonRes.ConstDbl ... ConstDblToDate)
CREATE TABLE FormulaConst (Name varchar(100) NOT NULL PRIMARY KEY, Value nvarchar(100) NULL,
    ValidFrom datetime2 GENERATED ALWAYS AS ROW START NOT NULL, ValidTo datetime2 GENERATED ALWAYS AS ROW END NOT NULL,
    PERIOD FOR SYSTEM_TIME (ValidFrom, ValidTo))
    WITH (SYSTEM_VERSIONING = ON (HISTORY_TABLE = dbo.FormulaConstHistory))

-- Attributes (dimensions) and their value lists
CREATE TABLE Attributes (ID varchar(50) NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, DataType varchar(20) NULL, IsSystem bit NULL,
    Mode int NULL, RowMember varchar(100) NULL, BoundColumn varchar(100) NULL, DisplayedFields varchar(200) NULL,
    ColumnHeaders nvarchar(200) NULL, ParentChildRelation varchar(200) NULL, DescField nvarchar(500) NULL, DescField2 nvarchar(500) NULL)
CREATE TABLE AttrValueSetValues (ID int IDENTITY(1,1) PRIMARY KEY, AttrValueSetID int NULL, AttrID varchar(50) NULL, Value nvarchar(100) NULL,
    Description nvarchar(200) NULL, DescriptionEng nvarchar(200) NULL, Disabled bit NULL, Obsolete bit NULL, Serial int NULL)
CREATE TABLE AccGroupDetail (ID int IDENTITY(1,1) PRIMARY KEY, AccGroupID int NOT NULL, AttrID varchar(50) NOT NULL, Value nvarchar(100) NULL,
    Weight float NULL)
CREATE TABLE GLJournalDetailAttr (ID int IDENTITY(1,1) PRIMARY KEY, GLJournalDetailID int NOT NULL, AttrID varchar(50) NOT NULL,
    AttrValueSetID int NULL, Value nvarchar(100) NULL, Weight float NULL)

-- Entities behind Parameter.FormattedValue, Commands.ShowEntity and FormulaToSQL
CREATE TABLE Partners (PartnersID int IDENTITY(1,1) PRIMARY KEY, PartnerName nvarchar(200) NULL)
CREATE TABLE WarehouseMaster (WarehouseMasterID int IDENTITY(1,1) PRIMARY KEY, WarehouseName nvarchar(100) NULL)
CREATE TABLE EmployeeMaster (EmployeeNo int NOT NULL PRIMARY KEY, EmployeeName nvarchar(100) NULL, EmployeeFullName nvarchar(200) NULL)
CREATE TABLE Departments (DepartmentID int IDENTITY(1,1) PRIMARY KEY, DepartmentName nvarchar(100) NULL)
CREATE TABLE ProductCategory (ID int IDENTITY(1,1) PRIMARY KEY, NameBG nvarchar(100) NULL)
CREATE TABLE AccountMaster (AccountKey varchar(20) NOT NULL, [Year] int NOT NULL, AccountDescription nvarchar(200) NULL,
    PRIMARY KEY (AccountKey, [Year]))
CREATE TABLE Company (CompanyID int IDENTITY(1,1) PRIMARY KEY, CompanyName nvarchar(200) NULL)
CREATE TABLE PriceListHeader (ID int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(100) NULL)
CREATE TABLE BankAccounts (BankAccountID int IDENTITY(1,1) PRIMARY KEY, BankName nvarchar(100) NULL, IBAN varchar(34) NULL, Currency varchar(3) NULL)
CREATE TABLE SalesOrderHeader (SalesOrderHeaderID int IDENTITY(1,1) PRIMARY KEY, PartnersID int NULL, OrderDate datetime NULL)
CREATE TABLE EntityGroupType (ID int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(100) NULL)
CREATE TABLE EntityGroups (ID int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(100) NULL, EntityGroupTypeID int NULL)
CREATE TABLE PriceProfile (ID int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(100) NULL)
CREATE TABLE exact.ComponentFolder (ID int IDENTITY(1,1) PRIMARY KEY, ParentID int NULL, Name nvarchar(100) NOT NULL)
CREATE TABLE exact.Component (ID varchar(50) NOT NULL PRIMARY KEY, Description nvarchar(200) NULL, FolderID int NULL)
CREATE TABLE exact.ComponentAttr (ComponentID varchar(50) NOT NULL, AttrID varchar(50) NOT NULL, Value nvarchar(100) NULL,
    PRIMARY KEY (ComponentID, AttrID))

-- Rights and roles
CREATE TABLE EmployeeRole (ID int IDENTITY(1,1) PRIMARY KEY, Code varchar(50) NOT NULL, Name nvarchar(100) NULL)
CREATE TABLE EmployeeRoleMember (ID int IDENTITY(1,1) PRIMARY KEY, EmployeeRoleID int NOT NULL, EmployeeID int NOT NULL, Notes nvarchar(500) NULL)
CREATE TABLE SystemModule (ID int NOT NULL PRIMARY KEY, Name nvarchar(100) NULL)
CREATE TABLE EmployeeRoleItemAccess (ID int IDENTITY(1,1) PRIMARY KEY, EmployeeRoleID int NOT NULL, SystemItemID int NOT NULL,
    Allow int NOT NULL DEFAULT 0, [Deny] int NOT NULL DEFAULT 0)

-- Report check queries (CommonRes.ReportCheckQuery)
CREATE TABLE tblSys_CheckQueries (ReportName varchar(100) NOT NULL PRIMARY KEY, CheckQuery nvarchar(max) NULL, SuppressMsg bit NULL, MaxRecords int NULL)

-- Logs
CREATE TABLE LogChanges (ID int IDENTITY(1,1) PRIMARY KEY, curruser int NULL, currvalue nvarchar(max) NULL, NEWVALUE nvarchar(max) NULL,
    TABLENAME varchar(100) NULL, VIEWNAME varchar(200) NULL, FIELDNAME varchar(100) NULL, MasterPKValue nvarchar(100) NULL, [DATE] datetime NULL,
    Operation char(1) NULL, NOTE nvarchar(max) NULL, datamodel varchar(100) NULL)
CREATE TABLE LogChangesDetail (LogChangesID int NOT NULL, FieldName varchar(100) NULL, NewValue nvarchar(max) NULL)
CREATE TABLE LogAccess (ID int IDENTITY(1,1) PRIMARY KEY, ActionTime datetime NULL, EmployeeID int NULL, ActionType varchar(50) NULL,
    ObjectName nvarchar(200) NULL, OSVersion varchar(200) NULL, ComputerName varchar(100) NULL, MainResolution varchar(20) NULL)
CREATE TABLE LogUsers (ID int IDENTITY(1,1) PRIMARY KEY, UserName nvarchar(100) NULL, GroupName nvarchar(100) NULL, ChangeType varchar(50) NULL,
    ChangedBy nvarchar(100) NULL, ChangedOn datetime NULL, CurrentStatus varchar(50) NULL)
CREATE TABLE LogActions (ID int IDENTITY(1,1) PRIMARY KEY, ActionTime datetime NULL, EmployeeID int NULL, ActionType varchar(50) NULL,
    ObjectName nvarchar(200) NULL, ObjectID varchar(100) NULL, UNP varchar(50) NULL)
CREATE TABLE LogMail (ID int IDENTITY(1,1) PRIMARY KEY, Sender nvarchar(200) NULL, Receiver nvarchar(max) NULL, [Date] datetime NULL, About nvarchar(500) NULL)

-- Counters: the last number handed out per table and counter, and numbers given back for reuse
CREATE TABLE TableCounters (txtOwnerTable varchar(32) NOT NULL, txtCounterName varchar(32) NOT NULL, intCurrentValue int NOT NULL DEFAULT 0,
    PRIMARY KEY (txtOwnerTable, txtCounterName))
CREATE TABLE TableCountersReturned (txtOwnerTable varchar(32) NOT NULL, txtCounterName varchar(32) NOT NULL, intValue int NOT NULL,
    PRIMARY KEY (txtOwnerTable, txtCounterName, intValue))
GO

CREATE TYPE exact.DimensionsTableType AS TABLE (AttrID varchar(50) NULL, Value nvarchar(100) NULL)
GO

CREATE VIEW vEntityGroups AS
SELECT g.ID, g.Name, t.Name AS TypeName FROM EntityGroups g LEFT JOIN EntityGroupType t ON t.ID = g.EntityGroupTypeID
GO

-- Hands out the next number of every counter of a table: a number given back comes first, else the counter advances.
CREATE PROCEDURE MaintainTableCounters @ownertable char(32)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE TableCounters SET intCurrentValue = intCurrentValue + 1
    WHERE txtOwnerTable = RTRIM(@ownertable) AND NOT EXISTS (SELECT 1 FROM TableCountersReturned r
        WHERE r.txtOwnerTable = TableCounters.txtOwnerTable AND r.txtCounterName = TableCounters.txtCounterName);
    SELECT c.txtCounterName, ISNULL((SELECT MIN(r.intValue) FROM TableCountersReturned r
        WHERE r.txtOwnerTable = c.txtOwnerTable AND r.txtCounterName = c.txtCounterName), c.intCurrentValue) AS intCurrentValue
    FROM TableCounters c WHERE c.txtOwnerTable = RTRIM(@ownertable);
    DELETE FROM TableCountersReturned WHERE txtOwnerTable = RTRIM(@ownertable) AND intValue = (SELECT MIN(r.intValue)
        FROM TableCountersReturned r WHERE r.txtOwnerTable = TableCountersReturned.txtOwnerTable AND r.txtCounterName = TableCountersReturned.txtCounterName);
END
GO

-- Gives a number back: the last one handed out steps the counter back, any other is kept for reuse.
CREATE PROCEDURE ReturnTableCounters @counterowner char(32), @countername char(32), @returnedvalue int
AS
BEGIN
    IF EXISTS (SELECT 1 FROM TableCounters WHERE txtOwnerTable = RTRIM(@counterowner) AND txtCounterName = RTRIM(@countername)
        AND intCurrentValue = @returnedvalue)
        UPDATE TableCounters SET intCurrentValue = intCurrentValue - 1
        WHERE txtOwnerTable = RTRIM(@counterowner) AND txtCounterName = RTRIM(@countername);
    ELSE IF NOT EXISTS (SELECT 1 FROM TableCountersReturned WHERE txtOwnerTable = RTRIM(@counterowner)
        AND txtCounterName = RTRIM(@countername) AND intValue = @returnedvalue)
        INSERT INTO TableCountersReturned (txtOwnerTable, txtCounterName, intValue) VALUES (RTRIM(@counterowner), RTRIM(@countername), @returnedvalue);
END
GO

-- Description texts of an attribute value, and whether the attribute is a system one.
CREATE PROCEDURE procAttrDescriptions @AttrID varchar(50), @AttrValueSetID int = NULL, @Value nvarchar(100)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT v.Description, v.DescriptionEng AS Description2, a.IsSystem
    FROM Attributes a LEFT JOIN AttrValueSetValues v ON v.AttrID = a.ID AND v.Value = @Value
        AND (@AttrValueSetID IS NULL OR v.AttrValueSetID = @AttrValueSetID)
    WHERE a.ID = @AttrID;
END
GO

-- 1 when the employee holds the role; the default when no such role exists.
CREATE FUNCTION exact.IsInRole (@EmployeeID int, @RoleCode varchar(50), @Default bit)
RETURNS bit
AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM EmployeeRole WHERE Code = @RoleCode) RETURN @Default;
    IF EXISTS (SELECT 1 FROM EmployeeRoleMember m JOIN EmployeeRole r ON r.ID = m.EmployeeRoleID
        WHERE r.Code = @RoleCode AND m.EmployeeID = @EmployeeID) RETURN 1;
    RETURN 0;
END
GO

-- The notes of the employee's memberships in a role.
CREATE FUNCTION exact.RoleNotes (@EmployeeID int, @RoleCode varchar(50))
RETURNS TABLE
AS
RETURN (SELECT m.Notes FROM EmployeeRoleMember m JOIN EmployeeRole r ON r.ID = m.EmployeeRoleID
    WHERE r.Code = @RoleCode AND m.EmployeeID = @EmployeeID)
GO

-- 'Comp' for a component ID, NULL for anything unknown.
CREATE FUNCTION exact.GetEntityType (@EntityID varchar(50))
RETURNS varchar(10)
AS
BEGIN
    IF EXISTS (SELECT 1 FROM exact.Component WHERE ID = @EntityID) RETURN 'Comp';
    RETURN NULL;
END
GO

-- Description of an entity (a component); the type may be NULL.
CREATE FUNCTION exact.GetEntityDescription (@EntityType varchar(10), @EntityID varchar(50))
RETURNS nvarchar(200)
AS
BEGIN
    RETURN (SELECT Description FROM exact.Component WHERE ID = @EntityID AND (@EntityType IS NULL OR @EntityType = 'Comp'));
END
GO

-- Path of a component folder from the root, names joined by '\'.
CREATE FUNCTION exact.ComponentFolderFullName (@FolderID int)
RETURNS nvarchar(1000)
AS
BEGIN
    DECLARE @name nvarchar(1000), @parent int, @depth int = 0;
    SET @name = (SELECT Name FROM exact.ComponentFolder WHERE ID = @FolderID);
    SET @parent = (SELECT ParentID FROM exact.ComponentFolder WHERE ID = @FolderID);
    WHILE @parent IS NOT NULL AND @depth < 100
    BEGIN
        SET @name = CONCAT((SELECT Name FROM exact.ComponentFolder WHERE ID = @parent), '\', @name);
        SET @parent = (SELECT ParentID FROM exact.ComponentFolder WHERE ID = @parent);
        SET @depth = @depth + 1;
    END
    RETURN @name;
END
GO

-- A number from text with '.' or ',' as the decimal separator; NULL when it is not a number.
CREATE FUNCTION exact.ParseFloat (@Value nvarchar(100))
RETURNS float
AS
BEGIN
    RETURN TRY_CAST(REPLACE(@Value, ',', '.') AS float);
END
GO

-- Offline sync definition of the MdeNext app (117 SyncData/SyncHandler): which tables and columns an app
-- gets in its SQLite database, with the filters for online and offline mode.
-- Plainest form, T-SQL for SQL Server; statements separated by GO lines.
-- Incremental sync (bookmark > 0) needs a rowversion column named [Timestamp] in every synced table.
CREATE TABLE abaSyncDefinition (
    AppId INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AppName varchar(255) NOT NULL,
    AppVersion varchar(50) NULL,
    DbOverwriteBookmark int NULL
)
GO
CREATE TABLE abaSyncDefinitionTables (
    AppId int NOT NULL,
    TableName varchar(128) NOT NULL,
    TableJoin varchar(max) NULL,
    FilterOnline varchar(max) NULL,
    FilterOffline varchar(max) NULL,
    UserFieldsClass varchar(255) NULL,
    SyncAllUserFields smallint NULL,
    Error varchar(max) NULL,
    PRIMARY KEY (AppId, TableName)
)
GO
CREATE TABLE abaSyncDefinitionColumns (
    AppId int NOT NULL,
    TableName varchar(128) NOT NULL,
    ColumnName varchar(128) NOT NULL,
    PRIMARY KEY (AppId, TableName, ColumnName)
)
GO

-- Columns of a synced table: those listed in abaSyncDefinitionColumns, or all (but Timestamp) when none are listed.
CREATE FUNCTION abafSyncDefinitionColumns (@AppId int, @TableName varchar(128))
RETURNS TABLE
AS
RETURN
SELECT c.COLUMN_NAME, c.DATA_TYPE, c.ORDINAL_POSITION
FROM INFORMATION_SCHEMA.COLUMNS c
WHERE c.TABLE_NAME = @TableName AND c.COLUMN_NAME <> 'Timestamp'
  AND (NOT EXISTS (SELECT 1 FROM abaSyncDefinitionColumns d WHERE d.AppId = @AppId AND d.TableName = @TableName)
       OR EXISTS (SELECT 1 FROM abaSyncDefinitionColumns d WHERE d.AppId = @AppId AND d.TableName = @TableName AND d.ColumnName = c.COLUMN_NAME))
GO

-- SQLite "create table" statement for a synced table (117 SyncData.GetCreateDbScript).
CREATE FUNCTION abafSyncDefinitionCreateTableSqlight (@AppId int, @TableName varchar(128))
RETURNS varchar(max)
AS
BEGIN
    DECLARE @cols varchar(max), @pk varchar(max)
    SELECT @cols = STRING_AGG(CAST('[' + c.COLUMN_NAME + '] ' +
        CASE WHEN c.DATA_TYPE IN ('bit', 'tinyint', 'smallint', 'int', 'bigint') THEN 'integer'
             WHEN c.DATA_TYPE IN ('decimal', 'numeric', 'money', 'smallmoney', 'float', 'real') THEN 'real'
             WHEN c.DATA_TYPE IN ('binary', 'varbinary', 'image') THEN 'blob'
             ELSE 'text' END AS varchar(max)), ', ') WITHIN GROUP (ORDER BY c.ORDINAL_POSITION)
    FROM dbo.abafSyncDefinitionColumns(@AppId, @TableName) c
    SELECT @pk = STRING_AGG(CAST('[' + k.COLUMN_NAME + ']' AS varchar(max)), ', ')
    FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS t
    INNER JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE k ON k.CONSTRAINT_NAME = t.CONSTRAINT_NAME AND k.TABLE_NAME = t.TABLE_NAME
    WHERE t.TABLE_NAME = @TableName AND t.CONSTRAINT_TYPE = 'PRIMARY KEY'
    RETURN 'create table [' + @TableName + '] (' + @cols + ISNULL(', primary key (' + @pk + ')', '') + ')'
END
GO

-- SQLite "create index" statements for the indexes (not the primary key) of a synced table (GetCreateIndexScript).
CREATE FUNCTION abafSyncDefinitionCreateIndexSqlight (@AppId int, @TableName varchar(128))
RETURNS TABLE
AS
RETURN
SELECT 'create ' + CASE WHEN i.is_unique = 1 THEN 'unique ' ELSE '' END + 'index [' + @TableName + '_' + i.name + '] on ['
       + @TableName + '] (' + STRING_AGG(CAST('[' + c.name + ']' AS varchar(max)), ', ') WITHIN GROUP (ORDER BY ic.key_ordinal) + ')' AS indexText
FROM sys.indexes i
INNER JOIN sys.index_columns ic ON ic.object_id = i.object_id AND ic.index_id = i.index_id
INNER JOIN sys.columns c ON c.object_id = ic.object_id AND c.column_id = ic.column_id
WHERE i.object_id = OBJECT_ID(@TableName) AND i.is_primary_key = 0 AND i.type > 0
GROUP BY i.name, i.is_unique
GO

-- Rows of a synced table as SQLite value tuples (117 SyncData.GetDelta), one result set: first row the column
-- list, then one row per record, e.g. "'A-100',1,null". @tableJoin and @filter are appended to "from <table>" as given.
CREATE PROCEDURE abaProcSyncDefinitionGetInsertsValues
    @appId int, @tableName varchar(128), @tableJoin varchar(max), @filter varchar(max)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @cols varchar(max), @values varchar(max), @sql nvarchar(max)
    SELECT @cols = STRING_AGG(CAST('[' + c.COLUMN_NAME + ']' AS varchar(max)), ',') WITHIN GROUP (ORDER BY c.ORDINAL_POSITION),
           @values = STRING_AGG(CAST('ISNULL(' +
               CASE WHEN c.DATA_TYPE IN ('bit', 'tinyint', 'smallint', 'int', 'bigint', 'decimal', 'numeric', 'money', 'smallmoney', 'float', 'real')
                    THEN 'CONVERT(varchar(50), [' + @tableName + '].[' + c.COLUMN_NAME + '])'
                    WHEN c.DATA_TYPE IN ('datetime', 'datetime2', 'smalldatetime', 'date')
                    THEN '''''''''+CONVERT(varchar(23), [' + @tableName + '].[' + c.COLUMN_NAME + '], 121)+'''''''''
                    WHEN c.DATA_TYPE IN ('binary', 'varbinary', 'image')
                    THEN '''X''''''+CONVERT(varchar(max), [' + @tableName + '].[' + c.COLUMN_NAME + '], 2)+'''''''''
                    ELSE '''''''''+REPLACE(CONVERT(nvarchar(max), [' + @tableName + '].[' + c.COLUMN_NAME + ']), '''''''', '''''''''''')+'''''''''
               END + ', ''null'')' AS varchar(max)), '+'',''+') WITHIN GROUP (ORDER BY c.ORDINAL_POSITION)
    FROM dbo.abafSyncDefinitionColumns(@appId, @tableName) c

    -- one result set: the column list first, then the value tuples
    SET @sql = N'select Line from (select 0 as o, ''' + REPLACE(@cols, '''', '''''') + N''' as Line union all select 1, '
        + @values + N' from [' + @tableName + N'] ' + ISNULL(@tableJoin, N'') + N' ' + ISNULL(@filter, N'') + N') x order by o'
    EXEC sp_executesql @sql
END
GO

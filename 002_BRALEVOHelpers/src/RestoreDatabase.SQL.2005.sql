-- Restores a backup file as a database whose files go at the restore path
-- (.mdf and _log.ldf); SaaS.SqlServer.PerformRestore_GetSQL fills in the placeholders as string literals
-- (quotes doubled), and RESTORE takes them as variables. The columns of
-- RESTORE FILELISTONLY are those of SQL Server 2005.
DECLARE @database SYSNAME, @backup NVARCHAR(260), @target NVARCHAR(260)
SET @database = N'<RESTORE_TO_DATABASENAME>'
SET @backup = N'<PATH_TO_BACKUP_WITH_FILEEXTENSION>'
SET @target = N'<PATH_TO_RESTORE_WITHOUT_FILEEXTENSION>'

DECLARE @files TABLE (
    LogicalName NVARCHAR(128), PhysicalName NVARCHAR(260), [Type] CHAR(1), FileGroupName NVARCHAR(128),
    Size NUMERIC(20, 0), MaxSize NUMERIC(20, 0), FileId BIGINT, CreateLSN NUMERIC(25, 0), DropLSN NUMERIC(25, 0),
    UniqueId UNIQUEIDENTIFIER, ReadOnlyLSN NUMERIC(25, 0), ReadWriteLSN NUMERIC(25, 0), BackupSizeInBytes BIGINT,
    SourceBlockSize INT, FileGroupId INT, LogGroupGUID UNIQUEIDENTIFIER, DifferentialBaseLSN NUMERIC(25, 0),
    DifferentialBaseGUID UNIQUEIDENTIFIER, IsReadOnly BIT, IsPresent BIT
)
INSERT INTO @files EXEC sp_executesql N'RESTORE FILELISTONLY FROM DISK = @backup', N'@backup NVARCHAR(260)', @backup

DECLARE @data NVARCHAR(128), @log NVARCHAR(128), @dataFile NVARCHAR(270), @logFile NVARCHAR(270)
SELECT @data = LogicalName FROM @files WHERE [Type] = 'D'
SELECT @log = LogicalName FROM @files WHERE [Type] = 'L'
SET @dataFile = @target + N'.mdf'
SET @logFile = @target + N'_log.ldf'

RESTORE DATABASE @database
FROM DISK = @backup
WITH REPLACE,
    MOVE @data TO @dataFile,
    MOVE @log TO @logFile

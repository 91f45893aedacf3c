-- Restores a backup file as a database whose files go next to <PATH_TO_RESTORE_WITHOUT_FILEEXTENSION>
-- (.mdf and _log.ldf); SaaS.SqlServer.PerformRestore_GetSQL fills in the placeholders. The columns of
-- RESTORE FILELISTONLY are those of SQL Server 2008.
DECLARE @files TABLE (
    LogicalName NVARCHAR(128), PhysicalName NVARCHAR(260), [Type] CHAR(1), FileGroupName NVARCHAR(128),
    Size NUMERIC(20, 0), MaxSize NUMERIC(20, 0), FileId BIGINT, CreateLSN NUMERIC(25, 0), DropLSN NUMERIC(25, 0),
    UniqueId UNIQUEIDENTIFIER, ReadOnlyLSN NUMERIC(25, 0), ReadWriteLSN NUMERIC(25, 0), BackupSizeInBytes BIGINT,
    SourceBlockSize INT, FileGroupId INT, LogGroupGUID UNIQUEIDENTIFIER, DifferentialBaseLSN NUMERIC(25, 0),
    DifferentialBaseGUID UNIQUEIDENTIFIER, IsReadOnly BIT, IsPresent BIT,
    TDEThumbprint VARBINARY(32)
)
INSERT INTO @files EXEC ('RESTORE FILELISTONLY FROM DISK = N''<PATH_TO_BACKUP_WITH_FILEEXTENSION>''')

DECLARE @data NVARCHAR(128), @log NVARCHAR(128)
SELECT @data = LogicalName FROM @files WHERE [Type] = 'D'
SELECT @log = LogicalName FROM @files WHERE [Type] = 'L'

RESTORE DATABASE [<RESTORE_TO_DATABASENAME>]
FROM DISK = N'<PATH_TO_BACKUP_WITH_FILEEXTENSION>'
WITH REPLACE,
    MOVE @data TO N'<PATH_TO_RESTORE_WITHOUT_FILEEXTENSION>.mdf',
    MOVE @log TO N'<PATH_TO_RESTORE_WITHOUT_FILEEXTENSION>_log.ldf'

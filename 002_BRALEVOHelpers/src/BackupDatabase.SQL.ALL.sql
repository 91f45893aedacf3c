-- Full backup of one database to one file; SaaS.SqlServer.PerformBackup_GetSQL fills in the placeholders as
-- string literals (quotes doubled), and BACKUP takes them as variables.
DECLARE @database SYSNAME, @path NVARCHAR(260), @name NVARCHAR(300)
SET @database = N'<DATABASE_TO_BACKUP>'
SET @path = N'<PATH_TO_BACKUP_WITH_FILEEXTENSION>'
SET @name = @database + N' full backup'
BACKUP DATABASE @database
TO DISK = @path
WITH INIT, NAME = @name, STATS = 10

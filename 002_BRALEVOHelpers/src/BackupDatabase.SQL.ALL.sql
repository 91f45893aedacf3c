-- Full backup of one database to one file; SaaS.SqlServer.PerformBackup_GetSQL fills in the placeholders.
BACKUP DATABASE [<DATABASE_TO_BACKUP>]
TO DISK = N'<PATH_TO_BACKUP_WITH_FILEEXTENSION>'
WITH INIT, NAME = N'<DATABASE_TO_BACKUP> full backup', STATS = 10

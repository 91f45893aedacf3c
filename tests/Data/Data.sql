-- Test database for the data layer (003), run through the SQL Server stand-in.
CREATE TABLE Items (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(50) NOT NULL,
    Qty INT NULL,
    ParentID INT NULL,
    Added DATETIME NULL,
    IsActive BIT NOT NULL DEFAULT 1
)
GO
CREATE TABLE ContextLog (
    Data NVARCHAR(128) NULL
)
GO
CREATE PROCEDURE dbo.SetContextInfo @data NVARCHAR(128) AS
INSERT INTO ContextLog (Data) VALUES (@data)
GO
CREATE PROCEDURE ItemsNamed @Name NVARCHAR(50), @MinQty INT = 0 AS
SELECT * FROM Items WHERE Name = @Name AND Qty >= @MinQty
GO
CREATE PROCEDURE ItemsCount @Name NVARCHAR(50) AS
SELECT COUNT(*) FROM Items WHERE Name = @Name
GO

-- The shop's database (SQL Server). Every table and column that the UI's SQL names.

CREATE TABLE Brands (
    BrandID INT IDENTITY(1,1) PRIMARY KEY,
    BrandName NVARCHAR(100) NOT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE Categories (
    CategoryID INT IDENTITY(1,1) PRIMARY KEY,
    CategoryName NVARCHAR(100) NOT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE Colors (
    ColorID INT IDENTITY(1,1) PRIMARY KEY,
    Color NVARCHAR(50) NOT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE CoreDiameters (
    CoreDiameterID INT IDENTITY(1,1) PRIMARY KEY,
    CoreDiameter NVARCHAR(50) NOT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE LabelSizes (
    LabelSizeID INT IDENTITY(1,1) PRIMARY KEY,
    LabelSize NVARCHAR(50) NOT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE LabelColors (
    LabelColorID INT IDENTITY(1,1) PRIMARY KEY,
    LabelColor NVARCHAR(50) NOT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE PriceRanges (
    PriceRangeID INT IDENTITY(1,1) PRIMARY KEY,
    PriceRange NVARCHAR(50) NOT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE TapeColors (
    TapeColorID INT IDENTITY(1,1) PRIMARY KEY,
    TapeColor NVARCHAR(50) NOT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE TapeLengths (
    TapeLengthID INT IDENTITY(1,1) PRIMARY KEY,
    TapeLength NVARCHAR(50) NOT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE TapeWidths (
    TapeWidthID INT IDENTITY(1,1) PRIMARY KEY,
    TapeWidth NVARCHAR(50) NOT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE Products (
    ProductID INT IDENTITY(1,1) PRIMARY KEY,
    ProductName NVARCHAR(200) NOT NULL,
    BrandID INT NULL,
    CategoryID INT NULL,
    Price DECIMAL(18,2) NULL,
    FileIds NVARCHAR(200) NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE Inventory (
    InventoryID INT IDENTITY(1,1) PRIMARY KEY,
    ProductID INT NOT NULL,
    Quantity INT NULL,
    LastUpdatedDate DATETIME NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE InventoryAdjustmentSessions (
    InventorySessionID INT IDENTITY(1,1) PRIMARY KEY,
    SessionDescription NVARCHAR(200) NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE InventoryAdjustmentDetails (
    DetailID INT IDENTITY(1,1) PRIMARY KEY,
    InventorySessionID INT NULL,
    ProductID INT NULL,
    OriginalQuantity INT NULL,
    CountedQuantity FLOAT NULL,
    Difference FLOAT NULL,
    CountedDate DATETIME NULL,
    IsCounted BIT NULL,
    IsPosted BIT NULL,
    PostedDate DATETIME NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE FileUploads (
    FileID INT IDENTITY(1,1) PRIMARY KEY,
    FileName NVARCHAR(260) NULL,
    Section NVARCHAR(100) NULL,
    FileContentType NVARCHAR(100) NULL,
    IsPath BIT NULL,
    FilePath NVARCHAR(500) NULL,
    FileData VARBINARY(MAX) NULL,
    Description NVARCHAR(500) NULL,
    UploadedDate DATETIME NULL,
    UploadedByID INT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE Roles (
    UserTypeID INT IDENTITY(1,1) PRIMARY KEY,
    Role NVARCHAR(50) NOT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE Users (
    UserID INT IDENTITY(1,1) PRIMARY KEY,
    Username NVARCHAR(100) NOT NULL,
    Password NVARCHAR(100) NULL,
    FirstName NVARCHAR(100) NULL,
    LastName NVARCHAR(100) NULL,
    RoleID INT NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO

CREATE TABLE Accounts (
    AccountID INT IDENTITY(1,1) PRIMARY KEY,
    Email NVARCHAR(200) NOT NULL,
    Role NVARCHAR(50) NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsActive BIT NOT NULL DEFAULT 1
)
GO
-- Products and their pictures have no admin page: the shop starts with these.
INSERT INTO Brands (BrandName) VALUES ('House brand');
INSERT INTO Categories (CategoryName) VALUES ('Tapes');
INSERT INTO FileUploads (FileName, Section, FileContentType, IsPath, FilePath) VALUES ('tape-red.jpg', 'products', 'image/jpeg', 1, 'img/products/tape-red.jpg');
INSERT INTO FileUploads (FileName, Section, FileContentType, IsPath, FilePath) VALUES ('tape-blue.jpg', 'products', 'image/jpeg', 1, 'img/products/tape-blue.jpg');
INSERT INTO Products (ProductName, BrandID, CategoryID, Price, FileIds) VALUES ('Red tape', 1, 1, 4.50, '1');
INSERT INTO Products (ProductName, BrandID, CategoryID, Price, FileIds) VALUES ('Blue tape', 1, 1, 5.25, '2');
GO

-- The notifier's database (SQL Server): events, their rules and parameters, the people they reach, and the
-- messages that RaiseEvent queues and the NotificationManager delivers.
CREATE TABLE Events (
    EventID NVARCHAR(100) NOT NULL PRIMARY KEY,
    Name NVARCHAR(200) NOT NULL,
    Description NVARCHAR(500) NULL,
    EventCategoryID UNIQUEIDENTIFIER NULL,
    IsEnabled BIT NOT NULL DEFAULT 1,
    LicenseEnabled BIT NOT NULL DEFAULT 1,
    HasAppointment BIT NOT NULL DEFAULT 0,
    HasCustomer BIT NOT NULL DEFAULT 0,
    HasCustomerContact BIT NOT NULL DEFAULT 0,
    HasVendor BIT NOT NULL DEFAULT 0,
    HasVendorContact BIT NOT NULL DEFAULT 0,
    HasEmployee BIT NOT NULL DEFAULT 0,
    RedirectUrl NVARCHAR(500) NULL
)
GO
CREATE TABLE EventParameters (
    EventID NVARCHAR(100) NOT NULL,
    EventParameterID NVARCHAR(100) NOT NULL,
    Description NVARCHAR(200) NULL
)
GO
CREATE TABLE NotificationRules (
    NotificationRuleID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    EventID NVARCHAR(100) NOT NULL,
    RecipientType NVARCHAR(50) NULL,
    RecipientID NVARCHAR(100) NULL,
    Description NVARCHAR(500) NULL,
    Severity INT NOT NULL DEFAULT 1,
    NotificationMethodID NVARCHAR(20) NOT NULL DEFAULT 'Email',
    ShortMessage NVARCHAR(1000) NULL,
    Header NVARCHAR(MAX) NULL,
    Footer NVARCHAR(MAX) NULL,
    AllowAttachments BIT NOT NULL DEFAULT 0,
    UserConfirmationNeeded BIT NOT NULL DEFAULT 0,
    RedirectUser BIT NOT NULL DEFAULT 0,
    IsActive BIT NOT NULL DEFAULT 1,
    NotifyEventRelatedCustomer BIT NOT NULL DEFAULT 0,
    NotifyEventRelatedCustomerContact BIT NOT NULL DEFAULT 0,
    NotifyEventRelatedVendor BIT NOT NULL DEFAULT 0,
    NotifyEventRelatedVendorContact BIT NOT NULL DEFAULT 0,
    NotifiyEventRelatedEmployee BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE NotificationRulesParameters (
    NotificationRuleID UNIQUEIDENTIFIER NOT NULL,
    EventParameterID NVARCHAR(100) NOT NULL,
    Value NVARCHAR(500) NULL
)
GO
CREATE TABLE DistributionListMembers (
    DistributionListID NVARCHAR(100) NOT NULL,
    RecipientType NVARCHAR(50) NOT NULL,
    RecipientID NVARCHAR(100) NOT NULL
)
GO
CREATE TABLE Clients (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    CompanyName NVARCHAR(200) NULL,
    IndividualFirstName NVARCHAR(100) NULL,
    IndividualLastName NVARCHAR(100) NULL
)
GO
CREATE TABLE Contacts (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    CustomerContactID AS (ID),
    BelongsTo INT NOT NULL,
    FirstName NVARCHAR(100) NULL,
    LastName NVARCHAR(100) NULL,
    Email NVARCHAR(200) NULL,
    Phone_Mobile NVARCHAR(50) NULL,
    ReceiveNotificationMinSeverity INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE Vendors (
    VendorID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(200) NOT NULL
)
GO
CREATE TABLE VendorContacts (
    VendorContactID INT IDENTITY(1,1) PRIMARY KEY,
    VendorID INT NOT NULL,
    FirstName NVARCHAR(100) NULL,
    LastName NVARCHAR(100) NULL,
    Email NVARCHAR(200) NULL,
    PhoneCell NVARCHAR(50) NULL,
    ReceiveNotificationMinSeverity INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE Employees (
    EmployeeID INT IDENTITY(1,1) PRIMARY KEY,
    FirstName NVARCHAR(100) NULL,
    LastName NVARCHAR(100) NULL,
    Email NVARCHAR(200) NULL,
    PhoneCell NVARCHAR(50) NULL,
    ReceiveNotificationMinSeverity INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE NotificationMessages (
    NotificationMessageID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    EventID NVARCHAR(100) NULL,
    EventTime DATETIME NULL,
    NotificationMethodID NVARCHAR(20) NULL,
    NotifyAfter DATETIME NULL,
    NotificationExpiryDate DATETIME NULL,
    UserConfirmationNeeded BIT NULL,
    RecipientType NVARCHAR(50) NULL,
    RecipientID NVARCHAR(100) NULL,
    FirstName NVARCHAR(100) NULL,
    LastName NVARCHAR(100) NULL,
    Phone NVARCHAR(50) NULL,
    Email NVARCHAR(200) NULL,
    DeviceType NVARCHAR(50) NULL,
    DeviceID NVARCHAR(200) NULL,
    DeviceToken NVARCHAR(500) NULL,
    DeviceRegistrationID NVARCHAR(500) NULL,
    ShortMessage NVARCHAR(1000) NULL,
    DetailedMessage NVARCHAR(MAX) NULL,
    FileIDs NVARCHAR(500) NULL,
    CalendarStart DATETIME NULL,
    CalendarEnd DATETIME NULL,
    CalendarLocation NVARCHAR(500) NULL,
    RedirectURL NVARCHAR(500) NULL,
    CreatedDate DATETIME NOT NULL DEFAULT GETDATE(),
    IsReady BIT NOT NULL DEFAULT 0,
    ProcessorLockTime DATETIME NULL,
    IsCompleted BIT NOT NULL DEFAULT 0,
    IsNotified BIT NOT NULL DEFAULT 0,
    NotificationTime DATETIME NULL,
    FailedAttempts INT NOT NULL DEFAULT 0,
    ErrorDetails NVARCHAR(MAX) NULL,
    DeliveryGuaranteed BIT NOT NULL DEFAULT 0,
    IsUserConfirmed BIT NOT NULL DEFAULT 0,
    UserConfirmedTime DATETIME NULL,
    UserConfirmedUserID INT NULL
)
GO
-- The active rules of an event. @Params carries the event's parameters as name=value text; no rule here
-- is conditioned on them.
CREATE PROCEDURE dbo.Notifications_GetMatchingRules @EventID NVARCHAR(100), @Params NVARCHAR(MAX) = NULL AS
SELECT NotificationRuleID, RecipientType, RecipientID, Description, Severity, NotificationMethodID, ShortMessage, Header, Footer,
    AllowAttachments, UserConfirmationNeeded, RedirectUser, IsActive, NotifyEventRelatedCustomer, NotifyEventRelatedCustomerContact,
    NotifyEventRelatedVendor, NotifyEventRelatedVendorContact, NotifiyEventRelatedEmployee
FROM NotificationRules
WHERE EventID = @EventID AND IsActive = 1
GO

-- Achievements database schema (SQL Server T-SQL). Load with: sqlcmd -i schema.sql
CREATE TABLE tblCtcContact (
    ContactID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    OContactID INT NULL,
    ContactPerson INT NULL,
    RoleTag NVARCHAR(255) NULL,
    FilterCond NVARCHAR(MAX) NULL,
    FilterRoleTag NVARCHAR(255) NULL,
    TargetDate DATETIME NULL,
    EndDate DATETIME NULL,
    ActualStartDate DATETIME NULL,
    ActualEndDate DATETIME NULL,
    FromAddress NVARCHAR(255) NULL,
    BCCAddress NVARCHAR(MAX) NULL,
    Subject NVARCHAR(255) NULL,
    Message NVARCHAR(MAX) NULL,
    Medium NVARCHAR(50) NULL,
    URL NVARCHAR(500) NULL,
    CreatedDate DATETIME NULL,
    ModifiedDate DATETIME NULL,
    RecCount INT NULL,
    Misc NVARCHAR(255) NULL,
    Direction NVARCHAR(50) NULL,
    ProjectID NVARCHAR(50) NULL,
    Job NVARCHAR(100) NULL,
    Amount FLOAT NULL,
    InfoID INT NULL,
    FileID INT NULL,
    ReportID INT NULL,
    OStatus NVARCHAR(20) NULL,
    Category NVARCHAR(100) NULL
)
GO
CREATE TABLE tblCtcTempContact (
    TempCID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContactID INT NULL,
    OTempCID INT NULL,
    TemplateName NVARCHAR(100) NULL,
    CheckoutID INT NULL,
    EditDate DATETIME NULL,
    ContactPerson INT NULL,
    RoleTag NVARCHAR(255) NULL,
    FilterCond NVARCHAR(MAX) NULL,
    FilterRoleTag NVARCHAR(255) NULL,
    TargetDate DATETIME NULL,
    EndDate DATETIME NULL,
    ActualStartDate DATETIME NULL,
    ActualEndDate DATETIME NULL,
    FromAddress NVARCHAR(255) NULL,
    BCCAddress NVARCHAR(MAX) NULL,
    Subject NVARCHAR(255) NULL,
    Message NVARCHAR(MAX) NULL,
    Medium NVARCHAR(50) NULL,
    URL NVARCHAR(500) NULL,
    CreatedDate DATETIME NULL,
    RecCount INT NULL,
    Misc NVARCHAR(255) NULL,
    Direction NVARCHAR(50) NULL,
    ProjectID NVARCHAR(50) NULL,
    Job NVARCHAR(100) NULL,
    Amount FLOAT NULL,
    InfoID INT NULL,
    FileID INT NULL,
    ReportID INT NULL,
    OStatus NVARCHAR(20) NULL,
    Category NVARCHAR(100) NULL
)
GO
CREATE TABLE tblCtcContactInfo (
    ContactInfoID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContactID INT NOT NULL,
    RoleID INT NOT NULL,
    ContactDate DATETIME NULL,
    Status NVARCHAR(20) NULL,
    ContactedVia NVARCHAR(150) NULL,
    Remarks NVARCHAR(255) NULL
)
GO
CREATE TABLE tblCtcTempContactInfo (
    TempContactInfoID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TempCID INT NOT NULL REFERENCES tblCtcTempContact (TempCID) ON DELETE CASCADE,
    RoleID INT NOT NULL,
    ContactDate DATETIME NULL,
    Status NVARCHAR(20) NULL,
    ContactedVia NVARCHAR(150) NULL,
    Remarks NVARCHAR(255) NULL
)
GO
CREATE TABLE tblCtcContactSecurity (
    ContactSecurityID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContactID INT NOT NULL,
    Permission INT NOT NULL,
    Target NVARCHAR(MAX) NULL
)
GO
CREATE TABLE tblCtcTempContactSecurity (
    TempContactSecurityID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TempCID INT NOT NULL REFERENCES tblCtcTempContact (TempCID) ON DELETE CASCADE,
    Permission INT NOT NULL,
    Target NVARCHAR(MAX) NULL
)
GO
CREATE TABLE tblCtcPersons (
    PersonID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Salutation NVARCHAR(20) NULL,
    FirstName NVARCHAR(100) NULL,
    MiddleName NVARCHAR(100) NULL,
    LastName NVARCHAR(100) NULL,
    NickName NVARCHAR(100) NULL,
    DisplayName NVARCHAR(150) NULL,
    Gender NVARCHAR(10) NULL,
    Nationality NVARCHAR(50) NULL,
    IDNo NVARCHAR(50) NULL,
    BirthDate DATETIME NULL,
    Remarks NVARCHAR(255) NULL,
    LoginID INT NULL
)
GO
CREATE TABLE tblCtcRoles (
    RoleID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PersonID INT NOT NULL,
    RoleName NVARCHAR(100) NULL,
    Organisation NVARCHAR(150) NULL,
    Designation NVARCHAR(100) NULL,
    Department NVARCHAR(100) NULL,
    Address NVARCHAR(255) NULL,
    City NVARCHAR(100) NULL,
    State NVARCHAR(100) NULL,
    Country NVARCHAR(100) NULL,
    PostalCode NVARCHAR(20) NULL,
    Tel1 NVARCHAR(50) NULL,
    Tel2 NVARCHAR(50) NULL,
    Fax NVARCHAR(50) NULL,
    Mobile NVARCHAR(50) NULL,
    Email1 NVARCHAR(150) NULL,
    Email2 NVARCHAR(150) NULL
)
GO
CREATE VIEW vwCtcPRoles AS
SELECT r.RoleID, p.DisplayName, r.Organisation, r.Designation, r.Department, r.Address, r.City, r.State, r.Country,
       r.PostalCode, r.Tel1, r.Tel2, r.Fax, r.Mobile, r.Email1, r.Email2
FROM tblCtcRoles r INNER JOIN tblCtcPersons p ON r.PersonID = p.PersonID
GO
CREATE TABLE tblCtcLookup (
    LookupID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LookupCat NVARCHAR(50) NOT NULL,
    LookupKey NVARCHAR(50) NOT NULL,
    Description NVARCHAR(255) NULL,
    DispOrder INT NULL
)
GO
CREATE TABLE tblBPLookup (
    LookupID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LookupCat NVARCHAR(50) NOT NULL,
    LookupKey NVARCHAR(50) NOT NULL,
    Description NVARCHAR(255) NULL,
    DispOrder INT NULL
)
GO
CREATE TABLE tblCtcCategories (
    CategoryID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Category NVARCHAR(100) NOT NULL,
    TabCaption NVARCHAR(100) NULL,
    RelativeURL NVARCHAR(255) NULL,
    SortOrder INT NULL,
    Scope NVARCHAR(50) NULL
)
GO
CREATE TABLE tblAppLog (
    LogID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LogDate DATETIME NOT NULL,
    AppName NVARCHAR(50) NULL,
    Severity INT NULL,
    Data NVARCHAR(MAX) NULL
)
GO
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES (N'Status', N'P', N'Pending', 1);
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES (N'Status', N'X', N'Cancelled', 2);
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES (N'Permission', N'1', N'Change security', 1);
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES (N'Permission', N'2', N'Edit', 2);
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES (N'Permission', N'3', N'View details', 3);
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES (N'Permission', N'4', N'View', 4);
-- DefaultEvent: the template NewReminder copies by default; admin and each copy's creator (c{creator}) may change its security, edit and view it.
INSERT INTO tblCtcTempContact (TemplateName) VALUES (N'DefaultEvent');
INSERT INTO tblCtcTempContactSecurity (TempCID, Permission, Target) SELECT TempCID, 1, N'admin;c{creator}' FROM tblCtcTempContact WHERE TemplateName = N'DefaultEvent';
INSERT INTO tblCtcTempContactSecurity (TempCID, Permission, Target) SELECT TempCID, 2, N'admin;c{creator}' FROM tblCtcTempContact WHERE TemplateName = N'DefaultEvent';
INSERT INTO tblCtcTempContactSecurity (TempCID, Permission, Target) SELECT TempCID, 4, N'admin;c{creator}' FROM tblCtcTempContact WHERE TemplateName = N'DefaultEvent';
GO

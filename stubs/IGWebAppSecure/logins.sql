-- Logins table of the sign-in stand-in (stubs/IGWebAppSecure).
CREATE TABLE tblLogins (
    LoginID INT IDENTITY(1,1) PRIMARY KEY,
    UserName NVARCHAR(100) NOT NULL,
    DisplayName NVARCHAR(150) NULL
)
GO
-- The user whom src/Web.config's SignInUser setting names.
INSERT INTO tblLogins (UserName, DisplayName) VALUES (N'admin', N'Administrator')
GO

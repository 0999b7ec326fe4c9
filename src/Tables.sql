CREATE TABLE Users (UserID INT IDENTITY(1,1) PRIMARY KEY, UserName NVARCHAR(50), UserActive INT, UserLastLogin DATETIME, UserPasswordExpiry DATETIME);
CREATE TABLE Permissions (UserFullName NVARCHAR(100), UserProject INT, UserType NVARCHAR(20), UserModule NVARCHAR(50));
CREATE TABLE Param (TableName NVARCHAR(100) PRIMARY KEY, Sequence INT);

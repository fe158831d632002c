-- The tables that the report page's data layer reads and writes.
CREATE TABLE Users (
    UserID INT PRIMARY KEY,
    UserName VARCHAR(100) NOT NULL UNIQUE,
    FirstName VARCHAR(100) NOT NULL,
    Surname VARCHAR(100) NOT NULL,
    UserCultureInfo VARCHAR(20) NOT NULL DEFAULT ''
);

CREATE TABLE SecurityAdminRoles (
    UserID INT NOT NULL,
    Role VARCHAR(100) NOT NULL,
    PRIMARY KEY (UserID, Role)
);

CREATE TABLE SecurityGroups (
    SecurityGroupID INT PRIMARY KEY,
    SecurityGroupName VARCHAR(100) NOT NULL
);

CREATE TABLE SiteLocations (
    SiteID INT PRIMARY KEY,
    SiteLocation VARCHAR(100) NOT NULL
);

-- Folders and password lists in one tree; TreePath is the parent folder's path, "\" at the root.
CREATE TABLE PasswordLists (
    PasswordListID INT PRIMARY KEY,
    PasswordList VARCHAR(100) NOT NULL,
    TreePath VARCHAR(1000) NOT NULL,
    Folder TINYINT(1) NOT NULL,
    Description VARCHAR(1000) NOT NULL DEFAULT '',
    ImageFileName VARCHAR(100) NOT NULL DEFAULT ''
);

-- One row.
CREATE TABLE SystemSettings (
    ReportingAPIKey VARCHAR(100) NOT NULL,
    SiteBaseURL VARCHAR(200) NOT NULL,
    CSSStyling TEXT NOT NULL,
    CultureInfo VARCHAR(20) NOT NULL
);

CREATE TABLE Auditing (
    AuditID INT AUTO_INCREMENT PRIMARY KEY,
    UserID INT NOT NULL,
    ActivityType VARCHAR(100) NOT NULL,
    Description TEXT NOT NULL,
    PasswordListID INT NOT NULL,
    PasswordID INT NOT NULL,
    AuditDate DATETIME NOT NULL
);

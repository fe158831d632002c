-- Sample rows for the start command and the tests. The start command sets SiteBaseURL to the
-- address it serves the site on.
INSERT INTO Users (UserID, UserName, FirstName, Surname, UserCultureInfo) VALUES
    (1, 'alice', 'Alice', 'Walker', 'en-GB'),
    (2, 'bob', 'Bob', 'Jones', ''),
    (3, 'carol', 'Carol', 'Smith', 'en-US'),
    (4, 'dave', 'Dave', 'Brown', '');

INSERT INTO SecurityAdminRoles (UserID, Role) VALUES
    (1, 'PS Reporting'),
    (2, 'PS Reporting'),
    (3, 'PS Auditing');

INSERT INTO SecurityGroups (SecurityGroupID, SecurityGroupName) VALUES
    (1, 'Infrastructure Team'),
    (2, 'Web & DB Admins');

INSERT INTO SiteLocations (SiteID, SiteLocation) VALUES
    (1, 'Sydney'),
    (2, 'London');

INSERT INTO PasswordLists (PasswordListID, PasswordList, TreePath, Folder, Description, ImageFileName) VALUES
    (1, 'Infra', '\\', 1, 'Infrastructure', ''),
    (2, 'Network', '\\Infra', 1, 'Network gear', ''),
    (4, 'Domain Accounts', '\\', 0, 'Active Directory accounts', ''),
    (9, 'Web', '\\Infra', 0, 'Web servers', 'web.png'),
    (12, 'Firewalls', '\\Infra\\Network', 0, 'Firewall admin accounts', '');

INSERT INTO SystemSettings (ReportingAPIKey, SiteBaseURL, CSSStyling, CultureInfo) VALUES
    ('3f9c2a7e5b14d086', '', '<style type="text/css">.title { font-size: 16px; font-weight: bold; }</style>', 'en-US');

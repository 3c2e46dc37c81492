-- Schema and first data of the panel database (SQLite dialect, as the SQL Server stand-in runs it).
-- Passwords and Plesk passwords are stored through Utility.Encrypt with the EncryptionKey setting.
CREATE TABLE Companies (CompanyId INT PRIMARY KEY, Name NVARCHAR(100), OwnerCustomerId INT NOT NULL DEFAULT 0);
CREATE TABLE CompanyModules (CompanyId INT NOT NULL, ModuleName NVARCHAR(50) NOT NULL);
CREATE TABLE Roles (RoleId INT PRIMARY KEY, CompanyId INT NOT NULL, Name NVARCHAR(100), IsReadOnly BIT NOT NULL DEFAULT 0);
CREATE TABLE RoleFunctions (RoleId INT NOT NULL, FunctionId INT NOT NULL);
CREATE TABLE Employees (EmployeeId INT PRIMARY KEY, CompanyId INT NOT NULL, RoleId INT NOT NULL, Name NVARCHAR(100));
CREATE TABLE Customers (CustomerId INT PRIMARY KEY, CompanyId INT NOT NULL, OwnerId INT NOT NULL DEFAULT 0, Name NVARCHAR(100), PleskInfo NVARCHAR(1000), PassportLogin NVARCHAR(200));
CREATE TABLE Logins (UserName NVARCHAR(100) PRIMARY KEY, Password NVARCHAR(200), CompanyId INT NOT NULL, EmployeeId INT NOT NULL DEFAULT -1, CustomerId INT NOT NULL DEFAULT 0, Locale NVARCHAR(50) NOT NULL, SingleSignOn BIT NOT NULL DEFAULT 0, IsContact BIT NOT NULL DEFAULT 0);
CREATE TABLE SessionHistory (LoginKey NVARCHAR(50) PRIMARY KEY, EmployeeId INT, SessionId NVARCHAR(100), StartTime DATETIME, LastInteraction DATETIME, LastPage NVARCHAR(2000), EndTime DATETIME, IsKilled BIT NOT NULL DEFAULT 0);
CREATE TABLE ServerRoles (ServerId INT PRIMARY KEY, ServerName NVARCHAR(100), Role NVARCHAR(50));
CREATE TABLE TempData (DataType INT NOT NULL, DataKey NVARCHAR(100) NOT NULL, Data NVARCHAR(4000), CreatedOn DATETIME, PRIMARY KEY (DataType, DataKey));
CREATE TABLE Settings (Name NVARCHAR(100) PRIMARY KEY, Value NVARCHAR(1000));

INSERT INTO Settings VALUES ('SessionTimeOut', '30'), ('SessionHistoryDays', '90');
INSERT INTO ServerRoles VALUES (1, 'web1', 'Web');

-- Company 1 is the provider; company 2 is a reseller owned by customer 2 of company 1.
INSERT INTO Companies VALUES (1, 'Provider', 0), (2, 'Reseller', 2);
INSERT INTO CompanyModules SELECT 1, Name FROM (SELECT 'ActiveDirectory' AS Name UNION SELECT 'Billing' UNION SELECT 'CRM' UNION SELECT 'DedicatedHosting'
    UNION SELECT 'DomainRegistration' UNION SELECT 'Exchange' UNION SELECT 'HostedVoice' UNION SELECT 'Lync' UNION SELECT 'MiscHosting' UNION SELECT 'Office365'
    UNION SELECT 'RDS' UNION SELECT 'SIPHosting' UNION SELECT 'SSL' UNION SELECT 'SharePoint' UNION SELECT 'VPS' UNION SELECT 'WHMCS' UNION SELECT 'WebHosting'
    UNION SELECT 'Wireless' UNION SELECT 'WorkFolder');
INSERT INTO CompanyModules VALUES (2, 'Billing'), (2, 'WebHosting'), (2, 'Exchange');

-- Roles: 1 allows every function (the numbers of ModuleFunctions_Enum), 2 is read-only and lacks Billing (10).
INSERT INTO Roles VALUES (1, 1, 'Administrators', 0), (2, 1, 'Read-only staff', 1), (3, 2, 'Reseller administrators', 0);
WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 128)
INSERT INTO RoleFunctions SELECT RoleId, i FROM n, Roles WHERE RoleId <> 2 OR i <> 10;

INSERT INTO Employees VALUES (1, 1, 1, 'Administrator'), (2, 1, 2, 'Viewer'), (3, 2, 3, 'Reseller staff'), (4, 1, 1, 'Farsi staff'), (5, 1, 1, 'Single sign-on staff');
INSERT INTO Customers VALUES
    (1, 1, 0, 'First customer', 'custplesk|101|OlUSTtVvmNip7FeSWe0fWelh9iTi9WtoH2Rm/66VeyE=|127.0.0.1', 'custplesk'),
    (2, 1, 2, 'Reseller customer', 'resplesk|102|30LO4AIovXnny4AEoafKPm0lcBPb3lOtBlSUhp02xk0=|127.0.0.1', 'resplesk');

-- Sign-in accounts; "sso" is checked by Keycloak instead of a local password, "contact" is a contact of customer 1.
INSERT INTO Logins VALUES
    ('admin', 'zw9Y03zUXOvymLr66AYKyWC/folOgKy/LpwQ6YkGWLI=', 1, 1, 0, 'en|en-US|en-US', 0, 0),
    ('viewer', '5nUfS1XjOh19Rpe/KFdCy7sxYIJW78CN8DgcgPFm5DM=', 1, 2, 0, 'en|en-US|en-US', 0, 0),
    ('reseller', 'a5OxU3XODG2mxSacureML7FG1EA2mCXAN5A7OCoiiNg=', 2, 3, 0, 'en|en-GB|en-GB', 0, 0),
    ('farsi', 'KfWgwKZoIOSSVIwTqi3xz641OfYlm3Dp33me5se+kow=', 1, 4, 0, 'fa|fa-IR|fa-IR', 0, 0),
    ('sso', NULL, 1, 5, 0, 'en|en-US|en-US', 1, 0),
    ('customer', 'tSBuhulovHEqwBNj9llCPGEgakvqMh+hr2B6bdKbc3Y=', 1, -1, 1, 'en|de-DE|en-US', 0, 0),
    ('contact', 'ixhqrlq5OAxfg0iyyI8M9LSZzbu/Dtebhg+cxBwQjq8=', 1, -1, 1, 'en|en-US|en-US', 0, 1);

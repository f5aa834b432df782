-- The store a passive node keeps its audit rows in (Common.AddAuditing when PassiveNode is set):
-- SQLite, made by start.sh as App_Data/HighAvailability.db when there is none.
CREATE TABLE Auditing (
    AuditID INTEGER PRIMARY KEY AUTOINCREMENT,
    AuditDate datetime,
    UserID nvarchar(255),
    FirstName nvarchar(255),
    Surname nvarchar(255),
    Activity nvarchar(50),
    Description text,
    IPAddress nvarchar(255),
    PasswordListID int,
    PasswordID int,
    Platform int,
    HostID int
);

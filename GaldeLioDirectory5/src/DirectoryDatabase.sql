-- The tables of a directory database, created by DirectoryDatabase.OpenDefaultDatabaseAsync when
-- the database is not on the server yet (one batch between GO lines). Times are UTC.

-- The security groups. A contact belongs to one and has its permissions, over which the
-- contact's own permissions lie.
CREATE TABLE [SecurityGroups] (
    [SecurityGroupId] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GroupName] NVARCHAR(100) NOT NULL
)
GO
-- The users. PasswordHash is the PBKDF2 hash of the password with PasswordSalt (both Base64);
-- an empty hash means the contact has no password.
CREATE TABLE [Contacts] (
    [ContactId] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LoginName] NVARCHAR(100) NOT NULL UNIQUE,
    [ContactName] NVARCHAR(200) NOT NULL,
    [SecurityGroupId] INT NOT NULL,
    [IsSystemAccount] BIT NOT NULL DEFAULT 0,
    [LoginCanChangePassword] BIT NOT NULL DEFAULT 1,
    [PasswordHash] NVARCHAR(100) NOT NULL DEFAULT '',
    [PasswordSalt] NVARCHAR(100) NOT NULL DEFAULT ''
)
GO
-- The permission values (PermissionsList) of a security group (ContactId 0) or of a contact
-- (SecurityGroupId 0).
CREATE TABLE [Permissions] (
    [SecurityGroupId] INT NOT NULL,
    [ContactId] INT NOT NULL,
    [PermissionId] INT NOT NULL,
    [PermissionValue] INT NOT NULL,
    PRIMARY KEY ([SecurityGroupId], [ContactId], [PermissionId])
)
GO
-- The event log (EventItem). EventType is an application area (or EventItem.EventTypeEnum),
-- EventSubType one of its events; EventStatus: EventItem.DirectoryEventStatusEnum; ContactId 0
-- when nobody did it.
CREATE TABLE [Events] (
    [EventId] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EventDateTimeUtc] DATETIME NOT NULL,
    [EventType] INT NOT NULL,
    [EventSubType] INT NOT NULL,
    [Details] NVARCHAR(1000) NOT NULL,
    [EventStatus] INT NOT NULL,
    [ContactId] INT NOT NULL,
    [ApplicationName] NVARCHAR(100) NOT NULL
)
GO
-- The application areas registered by the programs that use the directory, with the version of
-- their registration.
CREATE TABLE [ApplicationAreas] (
    [AppAreaId] INT NOT NULL PRIMARY KEY,
    [AreaName] NVARCHAR(100) NOT NULL,
    [AreaVersion] REAL NOT NULL
)
GO
-- The events of each area (Events.EventType and EventSubType), as the history shows them.
CREATE TABLE [ApplicationEvents] (
    [AppAreaId] INT NOT NULL,
    [EventId] INT NOT NULL,
    [EventDescription] NVARCHAR(200) NOT NULL,
    PRIMARY KEY ([AppAreaId], [EventId])
)
GO
-- The permissions the programs registered (ApplicationPermissionInfo).
CREATE TABLE [ApplicationPermissions] (
    [PermissionId] INT NOT NULL PRIMARY KEY,
    [AppAreaId] INT NOT NULL,
    [PermissionDescription] NVARCHAR(200) NOT NULL
)
GO
-- The first login: the Administrators group, with the directory's permissions (the ids of
-- DirectoryPermissions), and its Administrator, who has no password yet.
INSERT INTO [SecurityGroups] ([GroupName]) VALUES ('Administrators');
INSERT INTO [Permissions] ([SecurityGroupId], [ContactId], [PermissionId], [PermissionValue]) VALUES (1, 0, 1001, 1), (1, 0, 1002, 1), (1, 0, 1003, 1);
INSERT INTO [Contacts] ([LoginName], [ContactName], [SecurityGroupId]) VALUES ('Administrator', 'Administrator', 1)
GO

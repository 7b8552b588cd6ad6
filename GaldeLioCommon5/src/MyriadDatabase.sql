-- The tables of a Myriad database, created by Databases.CreateDatabase (one statement between
-- GO lines). Times are UTC. A log item's sequence is its hour (whole hours since 0001-01-01)
-- times 10000 plus its index within the hour.

-- What the database holds: DatabaseDescription.DatabaseTypeEnum.
CREATE TABLE [DatabaseInfo] (
    [DatabaseType] INT NOT NULL
)
GO
-- StationType: StationInfo.StationTypeEnum. The log files that ImportLog reads (main) and
-- MergeAdvertLog reads (adverts), and whether each is imported.
CREATE TABLE [Stations] (
    [StationId] INT NOT NULL PRIMARY KEY,
    [StationName] NVARCHAR(100) NOT NULL,
    [StationType] INT NOT NULL DEFAULT 0,
    [MainLogImportEnabled] BIT NOT NULL DEFAULT 0,
    [MainLogFilePath] NVARCHAR(260) NOT NULL DEFAULT '',
    [AdvertLogImportEnabled] BIT NOT NULL DEFAULT 0,
    [AdvertLogFilePath] NVARCHAR(260) NOT NULL DEFAULT ''
)
GO
-- The station's schedule: the items of each hour of the (local) day, in Position order, that
-- AutoSchedule puts in each new log hour. ItemType: MyriadItemTypes; [Minute] past the hour
-- gives the item's reference time (an advert break's time); MediaId 0 is a slot without media.
CREATE TABLE [ScheduleItems] (
    [StationId] INT NOT NULL,
    [HourOfDay] INT NOT NULL,
    [Position] INT NOT NULL,
    [ItemType] INT NOT NULL,
    [MediaId] INT NOT NULL,
    [ItemTitle] NVARCHAR(200) NOT NULL,
    [Minute] INT NOT NULL,
    PRIMARY KEY ([StationId], [HourOfDay], [Position])
)
GO
-- The hours in a station's log.
CREATE TABLE [LogHours] (
    [StationId] INT NOT NULL,
    [HourStartDateTimeUtc] DATETIME NOT NULL,
    [AdvertsMerged] BIT NOT NULL,
    PRIMARY KEY ([StationId], [HourStartDateTimeUtc])
)
GO
-- The items of the log hours. ItemStatus: LogItemStatusEnum.
CREATE TABLE [LogItems] (
    [StationId] INT NOT NULL,
    [ItemSequence] BIGINT NOT NULL,
    [ItemType] INT NOT NULL,
    [ItemStatus] INT NOT NULL,
    [MediaId] INT NOT NULL,
    [ItemTitle] NVARCHAR(200) NOT NULL,
    [ReferenceDateTimeUtc] DATETIME NOT NULL,
    PRIMARY KEY ([StationId], [ItemSequence])
)
GO
-- The media items. An item's audio is a WAV file in the profile's media folder
-- (FileLocations.Media), named after its id (MyriadMedia.GetItemFilename).
CREATE TABLE [Media] (
    [MediaId] INT NOT NULL PRIMARY KEY,
    [ItemTitle] NVARCHAR(200) NOT NULL,
    [LastModifiedDateUtc] DATETIME NOT NULL
)
GO
-- The database's settings by name (DatabaseSettings.Setting).
CREATE TABLE [Settings] (
    [Name] NVARCHAR(200) NOT NULL PRIMARY KEY,
    [Value] NVARCHAR(MAX) NOT NULL
)
GO
-- The rest of a media item (MyriadMedia.WriteItem): the MediaItem as DataContract XML, with its
-- timings, custom fields and scheduling; '' for an item written with its title alone.
ALTER TABLE [Media] ADD [ItemData] NVARCHAR(MAX) NOT NULL DEFAULT ''
GO
-- Media ids held for items being made (MyriadMedia.ReserveItem) until they are written or
-- released. ItemStatus: MediaItem.ItemStatusFlags.
CREATE TABLE [ReservedMedia] (
    [MediaId] INT NOT NULL PRIMARY KEY,
    [ItemStatus] INT NOT NULL,
    [ItemTitle] NVARCHAR(200) NOT NULL,
    [ItemDescription] NVARCHAR(200) NOT NULL,
    [LocationName] NVARCHAR(100) NOT NULL,
    [ReservedDateUtc] DATETIME NOT NULL
)
GO
-- The media ids kept for one item type (MyriadMedia.FindFirstAvailableIdByItemType).
CREATE TABLE [MediaRanges] (
    [StartMediaId] INT NOT NULL PRIMARY KEY,
    [EndMediaId] INT NOT NULL,
    [ItemType] INT NOT NULL,
    [IsSweeper] BIT NOT NULL
)

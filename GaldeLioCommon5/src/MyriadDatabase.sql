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
-- A station's state beyond its name and logs: whether it can be opened, whether it is a
-- training station (opened without its links to the studio), and the station whose scheduling
-- it shares (a child's parent; NULL for a station of its own family).
ALTER TABLE [Stations] ADD [IsEnabled] BIT NOT NULL DEFAULT 1
GO
ALTER TABLE [Stations] ADD [IsTrainingStation] BIT NOT NULL DEFAULT 0
GO
ALTER TABLE [Stations] ADD [ParentStationId] INT NULL
GO
-- A station's settings by name (StationSettings); those of StationId 0 stand for every station
-- that has no value of its own.
CREATE TABLE [StationSettings] (
    [StationId] INT NOT NULL,
    [Name] NVARCHAR(200) NOT NULL,
    [Value] NVARCHAR(MAX) NOT NULL,
    PRIMARY KEY ([StationId], [Name])
)
GO
-- The attributes of a station family (StationAttribute): numbered values of a type
-- (AttributeTypeInfo.AttributesTypeEnum) for an item type.
CREATE TABLE [StationAttributes] (
    [FamilyStationId] INT NOT NULL,
    [AttributeType] INT NOT NULL,
    [ItemType] INT NOT NULL,
    [AttributeNumber] INT NOT NULL,
    [Description] NVARCHAR(200) NOT NULL,
    PRIMARY KEY ([FamilyStationId], [AttributeType], [ItemType], [AttributeNumber])
)
GO
-- The places (a computer and a profile) that the programs run at.
CREATE TABLE [Locations] (
    [LocationId] INT IDENTITY(1,1) PRIMARY KEY,
    [ComputerName] NVARCHAR(100) NOT NULL,
    [ProfileName] NVARCHAR(100) NOT NULL,
    [LocationName] NVARCHAR(200) NOT NULL
)
GO
-- Which location controls each station on air, which one asks for control (0: none) and the
-- controller's lock level (OnAirControl).
CREATE TABLE [OnAirControl] (
    [StationId] INT NOT NULL PRIMARY KEY,
    [ControllerLocationId] INT NOT NULL,
    [RequestedByLocationId] INT NOT NULL,
    [LockLevel] INT NOT NULL
)
GO
-- What the players played (IPlayLog.AddPlayLogAsync). PlayedDuration in ticks (100 ns);
-- ContentType: MediaItem.ContentTypesEnum; OnAirMode: PlayLogItem.OnAirModeFlags.
CREATE TABLE [PlayLogs] (
    [Reference] INT IDENTITY(1,1) PRIMARY KEY,
    [MediaId] INT NOT NULL,
    [ItemTitle] NVARCHAR(200) NOT NULL,
    [ContentType] INT NOT NULL,
    [PlayerNumber] INT NOT NULL,
    [StartDateTimeUtc] DATETIME NOT NULL,
    [PlayedDuration] BIGINT NOT NULL,
    [PreviewMode] BIT NOT NULL,
    [StationId] INT NOT NULL,
    [PlayedLocationId] INT NOT NULL,
    [MyriadLoginName] NVARCHAR(100) NOT NULL,
    [HardwareState] NVARCHAR(MAX) NOT NULL,
    [OnAirMode] INT NOT NULL
)
GO
-- PlayMode: PlayLogItem.PlayModeEnum; ExtSchedulerReference: the item's reference in the
-- scheduler that made the log.
ALTER TABLE [PlayLogs] ADD [PlayMode] INT NOT NULL DEFAULT 0
GO
ALTER TABLE [PlayLogs] ADD [ExtSchedulerReference] NVARCHAR(100) NOT NULL DEFAULT ''
GO
-- ChainType: LogItemChainTypeEnum (MyriadLog.SetItemChainTypeAsync).
ALTER TABLE [LogItems] ADD [ChainType] INT NOT NULL DEFAULT 0
GO
-- The media items. An item's audio is a WAV file in the profile's media folder
-- (FileLocations.Media), named after its id (MyriadMedia.GetItemFilename).
CREATE TABLE [Media] (
    [MediaId] INT NOT NULL PRIMARY KEY,
    [ItemTitle] NVARCHAR(200) NOT NULL,
    [LastModifiedDateUtc] DATETIME NOT NULL,
    [CreatedDateUtc] DATETIME NOT NULL DEFAULT GETUTCDATE()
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
-- Which item of a media list plays next, 0 based (MyriadMedia.WriteMediaListItemNextToPlay).
ALTER TABLE [Media] ADD [NextToPlayIndex] INT NOT NULL DEFAULT 0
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
GO
-- What an item made in a media range starts with (MyriadMedia.ReadMediaRangeForId): its colours
-- (ARGB, NULL for the defaults) and how the editor normalises its audio (NormaliseMode:
-- MyriadMedia.NormaliseModeEnum, to NormaliseLevel percent).
ALTER TABLE [MediaRanges] ADD [BackColor] INT NULL
GO
ALTER TABLE [MediaRanges] ADD [TextColor] INT NULL
GO
ALTER TABLE [MediaRanges] ADD [NormaliseMode] INT NOT NULL DEFAULT 0
GO
ALTER TABLE [MediaRanges] ADD [NormaliseLevel] INT NOT NULL DEFAULT 0
GO
-- The split groups of a station, as the Myriad Network last told them
-- (MyriadDatabase.WriteSplitGroupsAsync). The lengths in ticks (100 ns).
CREATE TABLE [SplitGroups] (
    [StationId] INT NOT NULL,
    [GroupId] INT NOT NULL,
    [GroupTitle] NVARCHAR(200) NOT NULL,
    [ShortestLength] BIGINT NOT NULL,
    [LongestLength] BIGINT NOT NULL,
    [PriorityLength] BIGINT NOT NULL,
    PRIMARY KEY ([StationId], [GroupId])
)

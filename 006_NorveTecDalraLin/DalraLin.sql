-- The library database, DalraLin.sdf (SQLite, read through stubs/SqlServerCe):
--   sqlite3 DalraLin.sdf < DalraLin.sql
-- Text columns compare without case, as SQL Server Compact does. Column types are the ones
-- Mono.Data.Sqlite maps to the .NET types DalraLinDB reads (BIT Boolean, TINYINT Byte, INT Int32,
-- DATETIME DateTime, IMAGE Byte()).

CREATE TABLE [FileLibrary] (
    [FilePath] NVARCHAR(260) COLLATE NOCASE NOT NULL PRIMARY KEY,
    [Artist] NVARCHAR(100) COLLATE NOCASE NOT NULL DEFAULT '',
    [Title] NVARCHAR(100) COLLATE NOCASE NOT NULL DEFAULT '',
    [Album] NVARCHAR(100) COLLATE NOCASE NOT NULL DEFAULT '',
    [Genre] NVARCHAR(50) COLLATE NOCASE NOT NULL DEFAULT '',
    [Format] NVARCHAR(25) COLLATE NOCASE NOT NULL DEFAULT '',
    [AlbumArtist] NVARCHAR(100) COLLATE NOCASE NOT NULL DEFAULT '',
    [Copyright] NVARCHAR(100) COLLATE NOCASE NOT NULL DEFAULT '',
    [Bitrate] INT NOT NULL DEFAULT 0,
    [FileSize] INT NOT NULL DEFAULT 0,
    [LengthSeconds] INT NOT NULL DEFAULT 0,
    [FileModifyDate] DATETIME NOT NULL,
    [LastPlayPosition] INT NOT NULL DEFAULT 0,
    [Rating] TINYINT NOT NULL DEFAULT 0,
    [SkipForMetaPlaylist] BIT NOT NULL DEFAULT 0,
    [IsPodcast] BIT NOT NULL DEFAULT 0,
    [MD5Hash] IMAGE NULL,
    [LastFoundDate] DATETIME NOT NULL,
    [Comments] NVARCHAR(200) COLLATE NOCASE NOT NULL DEFAULT '',
    [Year] INT NOT NULL DEFAULT 0,
    [NotFound] BIT NOT NULL DEFAULT 0,
    [TrackNumber] INT NOT NULL DEFAULT 0,
    [AlbumArt] IMAGE NULL,
    [AlbumArtThumbnail] IMAGE NULL,
    [HasAlbumArt] BIT NOT NULL DEFAULT 0,
    [AddedDate] DATETIME NOT NULL,
    [LastPlayedDate] DATETIME NOT NULL,
    [IsFavorite] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [PlaylistLibrary] (
    [FilePath] NVARCHAR(260) COLLATE NOCASE NOT NULL PRIMARY KEY,
    [Title] NVARCHAR(260) COLLATE NOCASE NOT NULL DEFAULT '',
    [Format] NVARCHAR(20) COLLATE NOCASE NOT NULL DEFAULT '',
    [FileModifyDate] DATETIME NOT NULL,
    [LastFoundDate] DATETIME NOT NULL,
    [IsFavorite] BIT NOT NULL DEFAULT 0,
    [ContainsStreams] BIT NOT NULL DEFAULT 0,
    [ContainsFiles] BIT NOT NULL DEFAULT 0,
    [MD5Hash] IMAGE NULL,
    [NotFound] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [PodcastSubscriptions] (
    [Key] INTEGER PRIMARY KEY AUTOINCREMENT,
    [FilePath] NVARCHAR(260) COLLATE NOCASE NOT NULL DEFAULT '',
    [DownloadTime] DATETIME NOT NULL,
    [DownloadURL] NVARCHAR(512) COLLATE NOCASE NOT NULL DEFAULT '',
    [PublishTime] DATETIME NOT NULL,
    [Subscription] INT NOT NULL DEFAULT 0
);

CREATE TABLE [ID3V1Genre] (
    [Index] INT NOT NULL PRIMARY KEY,
    [Genre] NVARCHAR(50) COLLATE NOCASE NOT NULL DEFAULT ''
);

CREATE TABLE [Metadata] (
    [Key] NVARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
    [Value] NVARCHAR(100) COLLATE NOCASE NOT NULL DEFAULT ''
);

INSERT INTO [Metadata] ([Key], [Value]) VALUES ('DatabaseVersion', '1');

-- The tables and procedures the service reads and writes, in their plainest working form (T-SQL).
-- CabineTRACK: stations, group times, tag and posting activity, alarms and the purged logs.
-- Orion: the work-day calendar (tbl_Days).
CREATE TABLE ShareInfo (
    StationName nvarchar(50) NOT NULL PRIMARY KEY,
    Description nvarchar(255) NULL,
    StnIPAddress nvarchar(50) NULL,
    StationAlias nvarchar(50) NULL,
    AlarmNotificationsActive bit NOT NULL DEFAULT 0,
    DoNotMonitorAfterHours bit NOT NULL DEFAULT 0,
    GroupName nvarchar(50) NULL,
    TagActivityMin int NOT NULL DEFAULT 0,
    TagActivityMax int NOT NULL DEFAULT 0,
    TagActivityTimePeriod int NOT NULL DEFAULT 0
)
GO
CREATE TABLE GroupTimeMaster (
    UniqueID int IDENTITY(1,1) PRIMARY KEY,
    GroupName nvarchar(50) NOT NULL,
    StartTime time NOT NULL,
    StopTime time NOT NULL
)
GO
CREATE TABLE ObservationTag (
    TagID nvarchar(50) NOT NULL,
    StationName nvarchar(50) NOT NULL,
    dtTimeAtCall datetime NOT NULL
)
GO
CREATE TABLE MoveSpyTrack (
    TagID nvarchar(50) NULL,
    MoveSpyDate datetime NOT NULL
)
GO
CREATE TABLE AlarmObservation (
    iAlarmId int IDENTITY(1,1) PRIMARY KEY,
    AlarmTime datetime NOT NULL,
    Station nvarchar(50) NOT NULL,
    AlarmType int NOT NULL,
    Level1Notified bit NOT NULL DEFAULT 0,
    Level2Notified bit NOT NULL DEFAULT 0,
    Cleared bit NOT NULL DEFAULT 0,
    TimeCleared datetime NULL,
    ClearedBy nvarchar(50) NULL
)
GO
CREATE TABLE EventLog (Timestamp datetime NOT NULL, Message nvarchar(4000) NULL)
GO
CREATE TABLE TagObservationLog (Timestamp datetime NOT NULL, TagID nvarchar(50) NULL, StationName nvarchar(50) NULL)
GO
CREATE TABLE Alarms (Station nvarchar(50) NULL, AlarmTime datetime NULL, TimeCleared datetime NULL)
GO
CREATE TABLE tbl_Days (CalendarDate datetime NOT NULL PRIMARY KEY, DayOfTheWeek int NOT NULL, WorkDay bit NOT NULL)
GO
CREATE PROCEDURE GetTagActivityCountByTimePeriod @sName nvarchar(50), @dtStart datetime, @dtStop datetime AS
SELECT COUNT(*) FROM ObservationTag WHERE StationName = @sName AND dtTimeAtCall BETWEEN @dtStart AND @dtStop
GO
CREATE PROCEDURE AddAlarmObservation @AlarmTime datetime, @Station nvarchar(50), @AlarmType int, @Level1Notified bit,
    @Level2Notified bit, @Cleared bit, @TimeCleared datetime, @ClearedBy nvarchar(50) AS
INSERT INTO AlarmObservation (AlarmTime, Station, AlarmType, Level1Notified, Level2Notified, Cleared, TimeCleared, ClearedBy)
VALUES (@AlarmTime, @Station, @AlarmType, @Level1Notified, @Level2Notified, @Cleared, @TimeCleared, @ClearedBy);
SELECT SCOPE_IDENTITY()
GO
CREATE PROCEDURE ClearAlarm @Station nvarchar(50), @Cleared bit, @TimeCleared datetime, @ClearedBy nvarchar(50) AS
UPDATE AlarmObservation SET Cleared = @Cleared, TimeCleared = @TimeCleared, ClearedBy = @ClearedBy
WHERE Station = @Station AND Cleared = 0
GO
CREATE PROCEDURE UpdateAlarmObservation @iAlarmId int, @AlarmTime datetime, @Station nvarchar(50), @AlarmType int,
    @Level1Notified bit, @Level2Notified bit, @Cleared bit, @TimeCleared datetime, @ClearedBy nvarchar(50) AS
UPDATE AlarmObservation SET AlarmTime = @AlarmTime, Station = @Station, AlarmType = @AlarmType,
    Level1Notified = @Level1Notified, Level2Notified = @Level2Notified, Cleared = @Cleared,
    TimeCleared = @TimeCleared, ClearedBy = @ClearedBy
WHERE iAlarmId = @iAlarmId AND Cleared = 0
GO

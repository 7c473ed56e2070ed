-- The Automation database: every table and column that the business objects use.
CREATE TABLE Auxiliary (
    Id nvarchar(50) NOT NULL PRIMARY KEY,
    Description nvarchar(255) NULL,
    Relation nvarchar(255) NULL,
    ValueString nvarchar(max) NULL,
    ValueNumber float NULL,
    ValueDateTime datetime NULL
);
CREATE TABLE Controllers (
    Id nvarchar(50) NOT NULL PRIMARY KEY,
    Description nvarchar(255) NULL,
    Comments nvarchar(max) NULL,
    Block nvarchar(50) NULL,
    InterValA float NULL,
    InterValD float NULL,
    InterValP float NULL,
    InterValR float NULL,
    Picture varbinary(max) NULL
);
CREATE TABLE FilPin (
    ID nvarchar(50) NOT NULL PRIMARY KEY,
    Name nvarchar(255) NULL,
    Flag0 bit NULL,
    Status nvarchar(10) NULL,
    Picture varbinary(max) NULL
);
CREATE TABLE ProData (
    ID nvarchar(50) NOT NULL PRIMARY KEY,
    Description nvarchar(255) NULL,
    CodeC nvarchar(max) NULL,
    DefStatus nvarchar(10) NULL,
    Serial nvarchar(50) NULL
);
CREATE TABLE Relays (
    Id nvarchar(50) NOT NULL PRIMARY KEY,
    Description nvarchar(255) NULL,
    Comments nvarchar(max) NULL,
    Controller nvarchar(50) NULL,
    SLeft int NULL,
    STop int NULL,
    SWidth int NULL,
    SHeight int NULL,
    Pin nvarchar(50) NULL,
    PictureOn varbinary(max) NULL,
    PictureOff varbinary(max) NULL,
    Clickable nvarchar(50) NULL,
    OnClick nvarchar(max) NULL
);
CREATE TABLE RelaysSnaps (
    Id nvarchar(50) NOT NULL PRIMARY KEY,
    Controller nvarchar(50) NULL,
    RegDateTime datetime NULL,
    Pin nvarchar(50) NULL,
    [Value] float NULL,
    ms float NULL,
    replays float NULL
);
CREATE TABLE SensorType (
    Id nvarchar(50) NOT NULL PRIMARY KEY,
    Description nvarchar(255) NULL,
    Comments nvarchar(max) NULL,
    Calibration nvarchar(max) NULL,
    Gauge nvarchar(10) NULL,
    MaxValue float NULL,
    MinValue float NULL
);
CREATE TABLE Sensors (
    Id nvarchar(50) NOT NULL PRIMARY KEY,
    Description nvarchar(255) NULL,
    Comments nvarchar(max) NULL,
    Alarm nvarchar(max) NULL,
    Controller nvarchar(50) NULL,
    SensorType nvarchar(50) NULL,
    SLeft int NULL,
    STop int NULL,
    SWidth int NULL,
    SHeight int NULL,
    Filter float NULL,
    Pin nvarchar(50) NULL,
    Theme nvarchar(10) NULL
);
CREATE TABLE SensorsSnaps (
    Id nvarchar(50) NOT NULL PRIMARY KEY,
    Controller nvarchar(50) NULL,
    RegDateTime datetime NULL,
    Pin nvarchar(50) NULL,
    Comments nvarchar(max) NULL,
    [Value] float NULL,
    IOTValue float NULL,
    IOTms float NULL,
    Alarm float NULL
);
GO
-- A reading's day, the sensor's description, its pin and value (SensorsSnap_e.ReadDatesDistinct).
CREATE VIEW ViewSensorsSnaps AS
SELECT CONVERT(char(10), SensorsSnaps.RegDateTime, 120) AS YearMonthDay, Sensors.Description, SensorsSnaps.Pin, SensorsSnaps.[Value]
FROM SensorsSnaps
LEFT OUTER JOIN FilPin ON FilPin.Name = SensorsSnaps.Pin
LEFT OUTER JOIN Sensors ON Sensors.Pin = FilPin.ID AND Sensors.Controller = SensorsSnaps.Controller;
GO

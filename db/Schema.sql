-- The tables that the pages read, with the columns they read. The same script serves both
-- databases, WGRData and TALVITRAData.
CREATE TABLE Nodesettings (
    NodeID INT NOT NULL PRIMARY KEY,
    DeviceID INT,
    Description NVARCHAR(100),
    Units NVARCHAR(20),
    [Precision] INT,
    NodeDetail NVARCHAR(50),
    NodeConfigDetail NVARCHAR(200),
    MinValue FLOAT,
    MaxValue FLOAT,
    LCL_Tripped BIT,
    UCL_Tripped BIT,
    Error BIT
);
CREATE TABLE Readings (NodeID INT, TimeStamp DATETIME, Data FLOAT);
CREATE TABLE Readings_EngValue (NodeID INT, TimeStamp DATETIME, Reading FLOAT);
CREATE TABLE WTRReadings (NodeID INT, TimeStamp DATETIME, Reading1 FLOAT, Reading2 FLOAT, Reading3 FLOAT, Reading4 FLOAT, Reading5 FLOAT);
CREATE TABLE WTRReadings_EngValue (NodeID INT, TimeStamp DATETIME, Reading1 FLOAT, Reading2 FLOAT, Reading3 FLOAT, Reading4 FLOAT, Reading5 FLOAT);

-- WGRData: the tables and the view that the pages and CGlobal read and write.
CREATE TABLE Nodesettings (
    NodeID int NOT NULL PRIMARY KEY,
    DeviceDetail varchar(20) NOT NULL,
    description varchar(100) NULL,
    UCL float NULL,
    LCL float NULL,
    SampleRate int NOT NULL DEFAULT 60,
    [Precision] int NOT NULL DEFAULT -1,
    NodeDetail varchar(20) NULL,
    MaxValue float NULL,
    MinValue float NULL,
    NodeConfigDetail varchar(200) NULL
)
GO
CREATE TABLE LastReadings (
    NodeID int NOT NULL PRIMARY KEY,
    Reading float NULL,
    TimeStamp datetime NULL,
    BatteryStatus int NULL,
    Errors varchar(10) NULL,
    Error_val varchar(50) NULL,
    Below_LCL varchar(10) NULL,
    Above_UCL varchar(10) NULL
)
GO
CREATE TABLE Readings_EngValue (
    NodeID int NOT NULL,
    TimeStamp datetime NOT NULL,
    Reading float NULL
)
GO
CREATE TABLE WTRUPSLastReadings (
    NodeID int NOT NULL PRIMARY KEY,
    Reading1 float NULL,
    Reading2 float NULL,
    Reading3 float NULL,
    Timestamp datetime NULL,
    Above_UCL1 varchar(10) NOT NULL DEFAULT 'FALSE',
    Below_LCL1 varchar(10) NOT NULL DEFAULT 'FALSE',
    Above_UCL2 varchar(10) NOT NULL DEFAULT 'FALSE',
    Below_LCL2 varchar(10) NOT NULL DEFAULT 'FALSE',
    Above_UCL3 varchar(10) NOT NULL DEFAULT 'FALSE',
    Below_LCL3 varchar(10) NOT NULL DEFAULT 'FALSE'
)
GO
CREATE TABLE SMSRecipients (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Phonenum varchar(30) NOT NULL,
    Description varchar(100) NULL,
    Email varchar(100) NULL
)
GO
CREATE TABLE SiteSettings (
    SiteName varchar(100) NOT NULL,
    SMTPserver varchar(100) NOT NULL,
    SMTPPort varchar(10) NOT NULL,
    SMTPUserID varchar(100) NOT NULL,
    SMTPUserPwd varchar(100) NOT NULL,
    SMTPDomain varchar(100) NOT NULL,
    Modem_Phonenum varchar(30) NOT NULL
)
GO
INSERT INTO SiteSettings (SiteName, SMTPserver, SMTPPort, SMTPUserID, SMTPUserPwd, SMTPDomain, Modem_Phonenum)
VALUES ('Site', '', '', '', '', '', '')
GO
-- One row: 'TRUE' while a WGR node's last reading stands outside its control limits.
CREATE VIEW ExcursionDetect AS
SELECT CASE WHEN EXISTS (SELECT 1 FROM LastReadings LR JOIN Nodesettings NS ON NS.NodeID = LR.NodeID
                         WHERE NS.DeviceDetail = 'WGR' AND (LR.Reading > NS.UCL OR LR.Reading < NS.LCL))
       THEN 'TRUE' ELSE 'FALSE' END AS Excursion
GO

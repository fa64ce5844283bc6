-- The time attendance database (SQL Server) as the program finds it before its first start:
-- every table and column that it reads or writes. UpdateDatabase adds the rest on the first start
-- (Path_WebBioPhoto, chkCard, chkFinger, CODEDATA, IPAddress2, Remark_, chkUseHolidayType2, the
-- Line flags, the UID columns of ZFM_Cmb1 and ZFP_Person, UseSecound and ZFP_TmpRelog).
CREATE TABLE ZFM_ConfigServer (ID int NOT NULL PRIMARY KEY, SetURL nvarchar(500) NULL, Path_server nvarchar(1000) NULL, Path_Web nvarchar(1000) NULL, SendLang nvarchar(10) NULL, TempOver nvarchar(10) NULL, UseTemp bit NULL, Ck_TigerDB bit NULL);
INSERT INTO ZFM_ConfigServer (ID, SetURL, Path_server, Path_Web, SendLang, TempOver, UseTemp, Ck_TigerDB) VALUES (1, '', '', '', 'TH', '37.5', 0, 0);
CREATE TABLE ZFM_Machine (MachID int IDENTITY(1,1) NOT NULL PRIMARY KEY, MachName nvarchar(100) NULL, SN nvarchar(50) NULL, SN_Code nvarchar(100) NULL, IPAddress nvarchar(50) NULL, DeviceType nvarchar(20) NULL, Remark nvarchar(250) NULL, Last_Time datetime NULL, UserName nvarchar(50) NULL, PWD nvarchar(50) NULL, UID nvarchar(200) NULL);
CREATE TABLE ZFP_ExportFormat (ExportID int NOT NULL PRIMARY KEY, FormatText nvarchar(50) NULL);
CREATE TABLE ZFP_CommanManchine (Cmd_ID int IDENTITY(1,1) NOT NULL PRIMARY KEY, MachID int NULL, CmdName nvarchar(50) NULL, CmdContent nvarchar(500) NULL);
CREATE TABLE ZFM_TimeZone (TimeZoneID int NOT NULL PRIMARY KEY);
CREATE TABLE ZFM_Cmb1 (Cmb1ID int NOT NULL PRIMARY KEY, Cmb1Name nvarchar(100) NULL);
CREATE TABLE ZFM_Cmb2 (Cmb2ID int NOT NULL PRIMARY KEY, Cmb2Name nvarchar(100) NULL);
CREATE TABLE ZFM_Position (PositionID int NOT NULL PRIMARY KEY, PositionName nvarchar(100) NULL);
CREATE TABLE ZFP_Person (PersonID int NOT NULL PRIMARY KEY, PersonCode nvarchar(50) NULL, PersonCardID nvarchar(50) NULL, FnameT nvarchar(100) NULL, LnameT nvarchar(100) NULL, Cmb1ID int NULL, Cmb2ID int NULL, PositionID int NULL, privilege_ int NULL);
CREATE TABLE ZFP_TimeRecord (PersonCode nvarchar(50) NOT NULL, TimeRecord datetime NOT NULL, MachID int NULL, Temperature nvarchar(10) NULL);
CREATE TABLE ZFP_FingerPrint (PersonCode nvarchar(50) NOT NULL, FingerID int NOT NULL, FingerData nvarchar(4000) NULL);

-- Tables of the truck-transport module and the settings rows its jobs need, for the SQLite
-- database that SysServer opens in place of SQL Server. Text compares without case, as SQL
-- Server does; numbers default to 0 and texts to '' where the code reads columns it does not set.

-- Framework settings: system values, constant names, flow-number rules, debug log.
CREATE TABLE SysSystemList (SystemListID INTEGER PRIMARY KEY, SystemValue TEXT COLLATE NOCASE);
CREATE TABLE SysConstant (ConstType INTEGER, ConstValue INTEGER, ConstName TEXT COLLATE NOCASE, PRIMARY KEY (ConstType, ConstValue));
CREATE TABLE SysFlowControl (FlowType INTEGER PRIMARY KEY, FlowPrefix TEXT COLLATE NOCASE DEFAULT '', FlowDateFormat TEXT DEFAULT '', FlowLength INTEGER DEFAULT 4, FlowCurrentNo INTEGER DEFAULT 0);
CREATE TABLE SysDebugLog (DebugLogID INTEGER PRIMARY KEY AUTOINCREMENT, DebugDate DATETIME, DebugTitle TEXT, DebugNote TEXT);

-- Built-in pick-up (ScuShen) and return (ScuShou) sites.
INSERT INTO SysSystemList VALUES (26000, 'ScuShen'), (26001, 'ScuShou');

-- Addresses and routes.
CREATE TABLE TsObjAddressContact (TsObjAddressContactID INTEGER PRIMARY KEY AUTOINCREMENT, TsObjAddressID INTEGER, ContactNo TEXT COLLATE NOCASE, ContactName TEXT COLLATE NOCASE, ContactTel TEXT COLLATE NOCASE, ContactMail TEXT COLLATE NOCASE, ContactMobile TEXT COLLATE NOCASE, ContactType INTEGER, MakingDate DATETIME, MakingPersonNo TEXT COLLATE NOCASE, ValidFlag INTEGER, DeleteFlag INTEGER);
CREATE TABLE TsLinerSite (LinerSiteID INTEGER PRIMARY KEY AUTOINCREMENT, LinerNo TEXT COLLATE NOCASE, LinerSiteNo TEXT COLLATE NOCASE, LinerSiteIdx INTEGER DEFAULT 0, LinerSiteType INTEGER DEFAULT 0);
CREATE TABLE TrkCarLiner (TrkCarLinerID INTEGER PRIMARY KEY AUTOINCREMENT, TrkCarBillID INTEGER, LinerSiteNo TEXT COLLATE NOCASE, LinerSiteIdx INTEGER DEFAULT 0, LinerkSiteType INTEGER DEFAULT 0, MakingDate DATETIME, MakingPersonNo TEXT COLLATE NOCASE);

-- Waybill side records.
CREATE TABLE TrkTrace (TrkTraceID INTEGER PRIMARY KEY AUTOINCREMENT, OrderBillID INTEGER, TrkCarBillID INTEGER, CurrOBLStatus INTEGER, CurrCBLStatus INTEGER, TraceFromType INTEGER, TraceAddress TEXT COLLATE NOCASE, TraceNote TEXT COLLATE NOCASE, TrcLongitude DECIMAL(18,6), TrcLatitude DECIMAL(18,6), ShowDate DATETIME, TraceVisType INTEGER, GPSFromType INTEGER, MakingWX TEXT COLLATE NOCASE, MakingDate DATETIME, MakingPersonNo TEXT COLLATE NOCASE);
CREATE TABLE TrkScore (TrkScoreID INTEGER PRIMARY KEY AUTOINCREMENT, TrkCarBillID INTEGER);
CREATE TABLE TrkCargoBarCode (TrkCargoBarCodeID INTEGER PRIMARY KEY AUTOINCREMENT, TrkCargoItemID INTEGER);
CREATE TABLE TrkCarVerify (TrkCarVerifyID INTEGER PRIMARY KEY AUTOINCREMENT, TrkCarBillID INTEGER);
CREATE TABLE TsMatContainer (TsMatContainerID INTEGER PRIMARY KEY AUTOINCREMENT);

-- DalreTra's totals database (Trip.ini's TotalsDB): the CALC tables that a run rebuilds, the LIVE
-- tables that the calendar reads, the run settings, the event log and the saved queries that
-- DataLayer runs by name. The saved queries take their values through ? markers, in order.
CREATE TABLE DAY_TOTAL_CALC ([Date] DATETIME PRIMARY KEY, TotalTrips INTEGER NOT NULL DEFAULT 0);
CREATE TABLE DAY_TOTAL_LIVE ([Date] DATETIME PRIMARY KEY, TotalTrips INTEGER NOT NULL DEFAULT 0);
CREATE TABLE DAY_VEHICLETYPE_TOTAL_CALC ([Date] DATETIME, VehType TEXT, TotalTrips INTEGER NOT NULL DEFAULT 0);
CREATE TABLE DAY_VEHICLETYPE_TOTAL_LIVE ([Date] DATETIME, VehType TEXT, TotalTrips INTEGER NOT NULL DEFAULT 0);
CREATE TABLE DAY_SCHEDULE_TOTAL_CALC ([Date] DATETIME, Schedule TEXT, TotalTrips INTEGER NOT NULL DEFAULT 0);
CREATE TABLE DAY_SCHEDULE_TOTAL_LIVE ([Date] DATETIME, Schedule TEXT, TotalTrips INTEGER NOT NULL DEFAULT 0);
CREATE TABLE SETTINGS (SettingName TEXT PRIMARY KEY, SettingValue TEXT);
CREATE TABLE EVENTS (EventDateTime DATETIME, Source TEXT, Description TEXT);
CREATE TABLE SAVED_QUERIES (QueryName TEXT PRIMARY KEY, QuerySql TEXT NOT NULL);

-- Interval is in minutes; the run times are empty until the first run.
INSERT INTO SETTINGS VALUES ('Interval', '180');
INSERT INTO SETTINGS VALUES ('LastRunDateTime', NULL);
INSERT INTO SETTINGS VALUES ('NextRunDateTime', NULL);

INSERT INTO SAVED_QUERIES VALUES ('procDeleteFromTotalCalc', 'DELETE FROM DAY_TOTAL_CALC');
INSERT INTO SAVED_QUERIES VALUES ('procDeleteFromVehicleTypeTotalCalc', 'DELETE FROM DAY_VEHICLETYPE_TOTAL_CALC');
INSERT INTO SAVED_QUERIES VALUES ('procDeleteFromScheduleTotalCalc', 'DELETE FROM DAY_SCHEDULE_TOTAL_CALC');
INSERT INTO SAVED_QUERIES VALUES ('procDeleteFromTotalLive', 'DELETE FROM DAY_TOTAL_LIVE');
INSERT INTO SAVED_QUERIES VALUES ('procDeleteFromVehicleTypeTotalLive', 'DELETE FROM DAY_VEHICLETYPE_TOTAL_LIVE');
INSERT INTO SAVED_QUERIES VALUES ('procDeleteFromScheduleTotalLive', 'DELETE FROM DAY_SCHEDULE_TOTAL_LIVE');
-- @day
INSERT INTO SAVED_QUERIES VALUES ('procInsertIntoTotalCalc', 'INSERT INTO DAY_TOTAL_CALC ([Date], TotalTrips) VALUES (CDATE(?), 0)');
-- @value, @date
INSERT INTO SAVED_QUERIES VALUES ('procAddTripToCalc', 'UPDATE DAY_TOTAL_CALC SET TotalTrips = TotalTrips + ? WHERE [Date] = CDATE(?)');
-- @value, @date, @vehType
INSERT INTO SAVED_QUERIES VALUES ('procAddVehicleTypeToCalc', 'UPDATE DAY_VEHICLETYPE_TOTAL_CALC SET TotalTrips = TotalTrips + ? WHERE [Date] = CDATE(?) AND VehType = ?');
-- @value, @date, @schedule
INSERT INTO SAVED_QUERIES VALUES ('procAddScheduleToCalc', 'UPDATE DAY_SCHEDULE_TOTAL_CALC SET TotalTrips = TotalTrips + ? WHERE [Date] = CDATE(?) AND Schedule = ?');
INSERT INTO SAVED_QUERIES VALUES ('procMoveTotalCalcToLive', 'INSERT INTO DAY_TOTAL_LIVE ([Date], TotalTrips) SELECT [Date], TotalTrips FROM DAY_TOTAL_CALC');
INSERT INTO SAVED_QUERIES VALUES ('procMoveVehicleTypeTotalCalcToLive', 'INSERT INTO DAY_VEHICLETYPE_TOTAL_LIVE ([Date], VehType, TotalTrips) SELECT [Date], VehType, TotalTrips FROM DAY_VEHICLETYPE_TOTAL_CALC');
INSERT INTO SAVED_QUERIES VALUES ('procMoveScheduleTotalCalcToLive', 'INSERT INTO DAY_SCHEDULE_TOTAL_LIVE ([Date], Schedule, TotalTrips) SELECT [Date], Schedule, TotalTrips FROM DAY_SCHEDULE_TOTAL_CALC');
-- @settingName
INSERT INTO SAVED_QUERIES VALUES ('procSelectSetting', 'SELECT SettingValue FROM SETTINGS WHERE SettingName = ?');
-- @settingValue, @settingName
INSERT INTO SAVED_QUERIES VALUES ('procUpdateSetting', 'UPDATE SETTINGS SET SettingValue = ? WHERE SettingName = ?');
-- @dateTime, @source, @description
INSERT INTO SAVED_QUERIES VALUES ('procInsertEvent', 'INSERT INTO EVENTS (EventDateTime, Source, Description) VALUES (CDATE(?), ?, ?)');

-- Stand-in for the trip-scheduling program's Trip.mdb: only the tables and columns that DataLayer
-- reads, with a few sample rows dated from the day the database is made.
-- Sample totals that DataLayer.Calculate gives (day +1 to +3; day +4 is TripSchl.sql's request):
--   +1 booked: trip 1 with two assigned vehicles (2), trip 2 with none (1): day 3, BUS 2
--   +2 unassigned: trip 4 BUS High 90 riders (2, rounded up), trip 5 VAN NUMTYPE override (3): day 5
--   +3 unassigned: trip 6 VAN medium 20 riders, all in its one BUS alternate (0 + 1), trip 7 no capacity (0): day 1
CREATE TABLE TRIPS (TRIPNUM INTEGER PRIMARY KEY, ASSIGNED BOOLEAN, CANCELED BOOLEAN, SCHEDULE TEXT, TYPE TEXT,
    CAPACITY TEXT, NUMSTUDENTS INTEGER, NUMADULTS INTEGER, ADDLTYPE TEXT, NUMADDL INTEGER, NUMTYPE INTEGER,
    CALCNUMDRIVERS BOOLEAN);
CREATE TABLE TRIPDATES (TRIPNUM INTEGER, TRIPDATE DATETIME);
CREATE TABLE TRIPEMPLOYEES (TRIPNUM INTEGER, VEHICLE TEXT, STATUS TEXT);
CREATE TABLE VEHICLE (VEHICLE TEXT PRIMARY KEY, VEHTYPE TEXT);
CREATE TABLE VEHTYPE (VEHTYPE TEXT PRIMARY KEY, HIGH INTEGER, MEDIUM INTEGER, LOW INTEGER);
CREATE TABLE CUSTOMER (CUSTOMER TEXT PRIMARY KEY, CUSTNAME TEXT);
CREATE TABLE DESTINATION (DESTINATION INTEGER PRIMARY KEY, DESTDESC TEXT);
CREATE TABLE DISTRICT (DISTNAME TEXT, DISTADDR1 TEXT, DISTCITY TEXT, DISTSTATE TEXT, DISTZIP TEXT, DISTPHONE TEXT);
CREATE TABLE BIG_CALCALNOTES (NoteDate DATETIME, NoteSeverity INTEGER, NoteText TEXT, NoteLongText TEXT,
    Note_SchoolClosed BOOLEAN);

INSERT INTO VEHTYPE VALUES ('BUS', 72, 60, 48), ('VAN', 15, 12, 10);
INSERT INTO VEHICLE VALUES ('101', 'BUS'), ('102', 'BUS'), ('201', 'VAN');
INSERT INTO CUSTOMER VALUES ('LHS', 'Lincoln High School');
INSERT INTO DESTINATION VALUES (7, 'Science Museum');
INSERT INTO DISTRICT VALUES ('Springfield Public Schools', '100 Main Street', 'Springfield', 'IL', '62701', '(217) 555-0100');

INSERT INTO TRIPS VALUES (1, 1, 0, 'Field Trip', 'BUS', NULL, 0, 0, NULL, 0, NULL, 1);
INSERT INTO TRIPS VALUES (2, 1, 0, 'Athletics', 'BUS', NULL, 0, 0, NULL, 0, NULL, 1);
INSERT INTO TRIPS VALUES (3, 1, 1, 'Field Trip', 'BUS', NULL, 0, 0, NULL, 0, NULL, 1);
INSERT INTO TRIPS VALUES (4, 0, 0, 'Field Trip', 'BUS', 'High', 80, 10, NULL, 0, NULL, 1);
INSERT INTO TRIPS VALUES (5, 0, 0, 'Athletics', 'VAN', 'Low', 5, 1, NULL, 0, 3, 0);
INSERT INTO TRIPS VALUES (6, 0, 0, 'Field Trip', 'VAN', 'medium', 18, 2, 'BUS', 1, NULL, 1);
INSERT INTO TRIPS VALUES (7, 0, 0, NULL, 'BUS', NULL, 20, 2, NULL, 0, NULL, 1);
INSERT INTO TRIPEMPLOYEES VALUES (1, '101', 'Assigned'), (1, '102', 'Assigned'), (1, '201', 'Declined'), (3, '101', 'Assigned');
INSERT INTO TRIPDATES SELECT TRIPNUM, datetime('now', 'localtime', 'start of day', CASE WHEN TRIPNUM < 4 THEN '+1 day'
    WHEN TRIPNUM < 6 THEN '+2 days' ELSE '+3 days' END) FROM TRIPS;

INSERT INTO BIG_CALCALNOTES VALUES (datetime('now', 'localtime', 'start of day', '+1 day'), 3, 'Snow closure',
    'All schools closed for snow; trips may be cancelled.', 1);
INSERT INTO BIG_CALCALNOTES VALUES (datetime('now', 'localtime', 'start of day', '+2 days'), 2, 'Early release',
    'Early release at 12:30.', 0);
INSERT INTO BIG_CALCALNOTES VALUES (datetime('now', 'localtime', 'start of day', '+3 days'), 1, 'Band & Choir',
    'Band festival at the stadium.', 0);
INSERT INTO BIG_CALCALNOTES VALUES (datetime('now', 'localtime', 'start of month', '+1 month', '+14 days'), 2,
    'Board meeting', 'School board meeting; no evening trips.', 0);

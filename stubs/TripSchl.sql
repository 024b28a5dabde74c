-- Stand-in for the trip-scheduling program's TripSchl.mdb: the trip requests table with only the
-- columns that DataLayer reads, and sample requests dated from the day the database is made.
-- Only request 1001 is pending: BUS Low 44 riders gives 1 vehicle on day +4.
CREATE TABLE TRIPSREQ (TRIPNUM INTEGER PRIMARY KEY, STATUS TEXT, DEPDATE DATETIME, TYPE TEXT, SCHEDULE TEXT,
    CAPACITY TEXT, NUMSTUDENTS INTEGER, NUMADULTS INTEGER, NUMADDL INTEGER, ADDLTYPE TEXT, ENTEREDBY TEXT,
    ENTERDATE DATETIME, REQUESTOR_EMAIL TEXT, STATUS_DATE DATETIME, STATUS_COMMENT TEXT, REQDATE DATETIME,
    CUSTOMER TEXT, CONTACT TEXT, DESTINATION INTEGER, FUND TEXT, RETDATE DATETIME, DEPTIME DATETIME,
    ARRIVETIME DATETIME, LEAVETIME DATETIME, RETTIME DATETIME, NUMHAND INTEGER, ESTTIME INTEGER, ESTMILE INTEGER,
    PURPOSE TEXT, CUSTSPEC TEXT, DESTSPEC TEXT, TRIPCOM TEXT, PO TEXT, INTTRIPNUM TEXT, TRIPCAT TEXT, GRADE TEXT);

INSERT INTO TRIPSREQ VALUES (1001, 'Pending', datetime('now', 'localtime', 'start of day', '+4 days'), 'BUS',
    'Field Trip', 'Low', 40, 4, 0, NULL, 'jsmith', datetime('now', 'localtime', 'start of day', '-2 days', '+9 hours'),
    'jsmith@example.org', datetime('now', 'localtime', 'start of day', '-1 day', '+10 hours'),
    'Waiting for the principal', datetime('now', 'localtime', 'start of day', '-2 days', '+9 hours'), 'LHS',
    'Jane Smith', 7, 'Activity fund', datetime('now', 'localtime', 'start of day', '+4 days'),
    '1899-12-30 08:00:00', '1899-12-30 09:00:00', '1899-12-30 14:00:00', '1899-12-30 15:00:00', 1, 7, 60,
    'Science class visit', 'Meet at the east door', 'Buses park in the north lot', 'Lunch on site', 'PO-4471',
    'T-1001', 'Educational', '10');
INSERT INTO TRIPSREQ (TRIPNUM, STATUS, DEPDATE, TYPE, CAPACITY, NUMSTUDENTS, NUMADULTS, NUMADDL)
    VALUES (1002, 'Accepted', datetime('now', 'localtime', 'start of day', '+4 days'), 'BUS', 'Low', 40, 4, 0),
    (1003, NULL, datetime('now', 'localtime', 'start of day', '+4 days'), 'BUS', 'Low', 40, 4, 0);

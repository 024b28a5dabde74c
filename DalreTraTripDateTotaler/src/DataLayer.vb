' Rebuilds per-day totals of trips, drivers by vehicle type and trips by schedule in a totals Jet
' database from two trip databases, whose locations come from an INI file. The other public
' methods read trip requests, customer, destination, district and calendar data for display.
' Calculate clears the CALC tables and seeds 731 day rows. It then adds counts from assigned
' trips, unassigned trips and open requests, swaps CALC into the LIVE tables in one transaction,
' and stores the next run time. Every public method that touches a database puts new OleDbHelper
' instances in the shared fields and disposes them before returning, so GetCapacity, GetSetting,
' SaveSetting and LogEvent only work while a caller holds the matching connection open. Calculate
' reports failure by returning False and keeping the exception, while the other methods let
' exceptions reach the caller.
#Region "Namespaces"
Imports System.Data.OleDb
#End Region

Public Class DataLayer : Implements IDisposable

    ''' <summary>
    ''' Minutes between runs, used by GetInterval when the Interval setting is empty; with it,
    ''' Calculate schedules the next run 180 minutes after it finishes.
    ''' </summary>
    Private Const DEFAULT_INTERVAL As Integer = 180
    ''' <summary>
    ''' Every connection string in this class is this prefix followed directly by an .mdb file path.
    ''' </summary>
    Private Const DATABASE_PROVIDER As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data source="

    ''' <summary>
    ''' These helpers are assigned only inside a public method and are disposed and set back to
    ''' Nothing before it returns, so the private helpers that use them depend on the caller having
    ''' opened the right one.
    ''' </summary>
    Private _dbTotals As OleDbHelper
    Private _dbTrip As OleDbHelper
    Private _dbTripSchl As OleDbHelper
    ''' <summary>
    ''' Set only by Calculate's Catch block and never cleared, so after a successful run it can
    ''' still hold the error from an earlier failed run.
    ''' </summary>
    Private _lastException As Exception

    ''' <summary>
    ''' Full file paths built once in the constructor and reused for every connection.
    ''' </summary>
    Private _totalsDatabasePath As String
    Private _tripDatabasePath As String
    Private _tripSchlDatabasePath As String
    '--------------------------------------------------------------------------------------------------------

#Region "Methods (public)"

    Public Function GetLastException() As Exception
        Return _lastException
    End Function
    '--------------------------------------------------------------------------------------------------------

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the stored paths are released here; no helper needs disposing because each method
        ' that creates one disposes it itself.
        _totalsDatabasePath = Nothing
        _tripDatabasePath = Nothing
        _tripSchlDatabasePath = Nothing
        System.GC.SuppressFinalize(Me)
    End Sub
    '--------------------------------------------------------------------------------------------------------

    Public Sub New(ByVal TripIniPath As String)
        Dim ini As IniStorage
        ' Trip.mdb and TripSchl.mdb are appended straight onto the TOMPath value, so that setting
        ' must end with a path separator; TotalsDB is used as a complete file path.
        ini = New IniStorage(TripIniPath)

        _tripDatabasePath = ini.Read("T.O.M. Options", "TOMPath") + "Trip.mdb"
        _tripSchlDatabasePath = ini.Read("T.O.M. Options", "TOMPath") + "TripSchl.mdb"
        _totalsDatabasePath = ini.Read("T.O.M. Options", "TotalsDB")
        ini = Nothing

    End Sub
    '--------------------------------------------------------------------------------------------------------

    Public Function Calculate(ByRef nextRunDateTime As Date) As Boolean
        ' The helpers are created before the Try so the Finally block can always dispose them,
        ' even when Init or Open throws.
        _dbTotals = New OleDbHelper
        _dbTrip = New OleDbHelper
        _dbTripSchl = New OleDbHelper

        ' Wall-clock start, used only to report the elapsed seconds in the log entry at the end.
        Dim start As Date = Date.Now
        Dim day As Integer
        Dim month As Integer
        Dim year As Integer

        year = Date.Today.Year
        month = Date.Today.Month
        day = Date.Today.Day

        ' Today's date with no time part. Every query below compares trip dates against it as a
        ' Jet #date# literal. The loops overwrite it with each row's date, which is why it is
        ' rebuilt before the second and third passes.
        Dim requestDate As New Date(year, month, day)

        Try
            ' initialize database helpers
            _dbTotals.Init(DATABASE_PROVIDER + _totalsDatabasePath)
            _dbTrip.Init(DATABASE_PROVIDER + _tripDatabasePath)
            _dbTripSchl.Init(DATABASE_PROVIDER + _tripSchlDatabasePath)

            ' Parameter slots are positional: 0 holds @value, 1 holds @date and 2 holds either
            ' @vehType or @schedule. OleDb binds parameters by position rather than by name, so
            ' this order must match the stored procedures.
            Dim params(2) As OleDbParameter
            Dim transaction As OleDbTransaction
            Dim loop1 As Integer
            Dim dataReader As OleDbDataReader

            ' first clear tables for next run
            _dbTotals.Open()
            ' The three CALC tables are emptied first so that totals from an earlier run are not
            ' added to.
            _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procDeleteFromTotalCalc")
            _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procDeleteFromScheduleTotalCalc")
            _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procDeleteFromVehicleTypeTotalCalc")

            ' insert dates into TOTAL_CALC for next 2 years
            transaction = _dbTotals.BeginTransaction(IsolationLevel.ReadCommitted)
            ' Only slot 0 is filled for the date insert, so the array carries just @day for
            ' procInsertIntoTotalCalc.
            params(1) = Nothing
            params(2) = Nothing
            ' 0 To 730 is inclusive, so 731 rows are written: today and the 730 days after it. The
            ' day rows exist before any trip is counted, so later total updates call
            ' procAddTripToCalc without the Exists check used for the vehicle-type and schedule
            ' tables. All inserts share one transaction and commit together.
            For loop1 = 0 To 730
                params(0) = New OleDbParameter("@day", requestDate.AddDays(loop1).ToShortDateString)
                _dbTotals.ExecuteNonQuery(transaction, CommandType.StoredProcedure, "procInsertIntoTotalCalc", params)
            Next
            transaction.Commit()
            transaction = Nothing

            ' calculate numbers based on trips
            _dbTrip.Open()
            ' Each result row is one combination of trip, date and assigned employee. A trip with
            ' no assigned employee still appears once per date with a null VEHTYPE. A trip with
            ' two assigned employees appears twice per date and is counted twice. Only trips
            ' marked assigned, not canceled and dated today or later are read.
            dataReader = _dbTrip.ExecuteReader("SELECT TRIPS.TRIPNUM, TRIPDATES.TRIPDATE, VEHICLE.VEHTYPE, " & _
                "TRIPS.SCHEDULE FROM (VEHICLE RIGHT JOIN (TRIPS LEFT JOIN (SELECT * FROM TRIPEMPLOYEES WHERE " & _
                "TRIPEMPLOYEES.STATUS='Assigned') DERIVEDTABLE ON TRIPS.TRIPNUM = DERIVEDTABLE.TRIPNUM) ON " & _
                "VEHICLE.VEHICLE = DERIVEDTABLE.VEHICLE) LEFT JOIN TRIPDATES ON TRIPS.TRIPNUM = TRIPDATES.TRIPNUM " & _
                "WHERE ((TRIPDATES.TRIPDATE)>=#" & requestDate.ToShortDateString & "#) AND (((TRIPS.ASSIGNED)=True) " & _
                "AND ((TRIPS.CANCELED)=False))")
            Do While dataReader.Read
                ' Rows with no trip date add nothing to any table.
                If Not IsDBNull(dataReader("TRIPDATE")) Then
                    requestDate = Convert.ToDateTime(dataReader("TRIPDATE"))
                    params(1) = New OleDbParameter("@date", requestDate.ToShortDateString)
                    ' In this pass each row adds exactly 1 to the day total, to its vehicle type
                    ' and to its schedule.
                    params(0) = New OleDbParameter("@value", 1)

                    ' inc total
                    _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procAddTripToCalc", params)
                    ' inc vehicle type
                    If Not IsDBNull(dataReader("VEHTYPE")) Then
                        Dim vehicleType As String = Convert.ToString(dataReader("VEHTYPE"))
                        params(2) = New OleDbParameter("@vehType", vehicleType)
                        ' Vehicle-type rows are created on first use: the first trip of a type on
                        ' a date inserts a row holding 1, and later ones call the add procedure.
                        ' The type name passes through QuoteSql in both the lookup and the insert
                        ' so a quote in it stays inside the literal.
                        If _dbTotals.Exists("SELECT * FROM DAY_VEHICLETYPE_TOTAL_CALC WHERE " & _
                            "[Date]=#" & requestDate.ToShortDateString & "# AND VehType='" & QuoteSql(vehicleType) & "'") Then
                            _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procAddVehicleTypeToCalc", params)
                        Else
                            _dbTotals.ExecuteNonQuery("INSERT INTO DAY_VEHICLETYPE_TOTAL_CALC([Date], VehType, TotalTrips) " & _
                                "VALUES(#" & requestDate.ToShortDateString & "#, '" & QuoteSql(vehicleType) & "', 1)")
                        End If
                        ' Slot 2 is cleared after each use so the array holds only the value and
                        ' date when procAddTripToCalc is next called.
                        params(2) = Nothing
                    End If
                    ' inc schedule
                    If Not IsDBNull(dataReader("SCHEDULE")) Then
                        Dim schedule As String = Convert.ToString(dataReader("SCHEDULE"))
                        params(2) = New OleDbParameter("@schedule", schedule)
                        If _dbTotals.Exists("SELECT * FROM DAY_SCHEDULE_TOTAL_CALC WHERE " & _
                            "[Date]=#" & requestDate.ToShortDateString & "# AND Schedule='" & QuoteSql(schedule) & "'") Then
                            params(0) = New OleDbParameter("@value", 1)
                            _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procAddScheduleToCalc", params)
                        Else
                            _dbTotals.ExecuteNonQuery("INSERT INTO DAY_SCHEDULE_TOTAL_CALC([Date], Schedule, TotalTrips) " & _
                                "VALUES(#" & requestDate.ToShortDateString & "#, '" & QuoteSql(schedule) & "', 1)")
                        End If
                        params(2) = Nothing
                    End If
                End If
            Loop
            dataReader.Close()
            dataReader = Nothing

            ' reset date for the next loop (unassigned trips)
            requestDate = New Date(year, month, day)
            Dim dataSet As DataSet
            ' Unassigned, non-canceled trips from today on, in date order. TRIPS.TYPE is aliased
            ' to VEHTYPE so the row handling matches the other passes. Here a trip adds its
            ' estimated number of drivers rather than 1.
            dataSet = _dbTrip.ExecuteDataSet(CommandType.Text, "SELECT TRIPDATES.TRIPDATE, TRIPS.TYPE AS VEHTYPE, " & _
                "TRIPS.SCHEDULE, TRIPS.CAPACITY, TRIPS.NUMSTUDENTS, TRIPS.NUMADULTS, TRIPS.ADDLTYPE, " & _
                "TRIPS.NUMADDL, TRIPS.NUMTYPE, TRIPS.CALCNUMDRIVERS FROM TRIPS INNER JOIN TRIPDATES ON " & _
                "TRIPDATES.TRIPNUM=TRIPS.TRIPNUM WHERE (TRIPDATES.TRIPDATE >= #" & requestDate.ToShortDateString & _
                "# AND (TRIPS.ASSIGNED=False) AND (TRIPS.CANCELED=False)) order by TRIPDATES.TRIPDATE", Nothing)

            Dim row As DataRow
            Dim numOfDrivers As Integer
            Dim calculateNumberOfDrivers As Boolean
            Dim altNumOfDrivers As Integer
            For Each row In dataSet.Tables(0).Rows
                If Not IsDBNull(row("TRIPDATE")) Then
                    requestDate = Convert.ToDateTime(row("TRIPDATE"))
                    params(1) = New OleDbParameter("@date", requestDate.ToShortDateString)

                    ' inc vehicle type
                    If Not IsDBNull(row("VEHTYPE")) Then
                        ' A trip without a type adds nothing to the day total in this pass; only
                        ' its schedule below is counted.
                        Dim vehicleType As String = Convert.ToString(row("VEHTYPE"))
                        ' Reset for each row so an override from an earlier trip never carries
                        ' over.
                        altNumOfDrivers = 0
                        ' When CALCNUMDRIVERS is False, the stored NUMTYPE is used as the vehicle
                        ' count instead of computing one from riders and capacity. If NUMTYPE is
                        ' null the override stays 0 and only the alternate vehicles are counted.
                        calculateNumberOfDrivers = Convert.ToBoolean(row("CALCNUMDRIVERS"))
                        If Not calculateNumberOfDrivers AndAlso Not IsDBNull(row("NUMTYPE")) Then
                            altNumOfDrivers = Convert.ToInt32(row("NUMTYPE"))
                        End If
                        ' CAPACITY holds the capacity level name; a null becomes an empty string,
                        ' which GetCapacity maps to 0. A null NUMSTUDENTS, NUMADULTS or NUMADDL
                        ' makes Convert.ToInt32 throw, ending the run through the Catch with
                        ' False. GetCapacity reads through _dbTrip, so this must run while that
                        ' connection is open.
                        numOfDrivers = Me.GetNumberOfDrivers(vehicleType, Convert.ToString(row("CAPACITY")), _
                        Convert.ToInt32(row("NUMSTUDENTS")), Convert.ToInt32(row("NUMADULTS")), Convert.ToString(row("ADDLTYPE")), _
                        Convert.ToInt32(row("NUMADDL")), calculateNumberOfDrivers, altNumOfDrivers)
                        params(0) = New OleDbParameter("@value", numOfDrivers)

                        ' inc total
                        _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procAddTripToCalc", params)
                        params(2) = New OleDbParameter("@vehType", vehicleType)
                        If _dbTotals.Exists("SELECT * FROM DAY_VEHICLETYPE_TOTAL_CALC WHERE " & _
                            "[Date]=#" & requestDate.ToShortDateString & "# AND VehType='" & QuoteSql(vehicleType) & "'") Then
                            ' The vehicle-type total grows by numOfDrivers, the same amount passed
                            ' as @value to the day total. Unassigned trips therefore weigh by
                            ' drivers, while assigned ones weigh 1 per row.
                            _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procAddVehicleTypeToCalc", params)
                        Else
                            ' total for all trips of this type for the current date is 0, so insert a record
                            _dbTotals.ExecuteNonQuery("INSERT INTO DAY_VEHICLETYPE_TOTAL_CALC([Date], VehType, TotalTrips) " & _
                                "VALUES(#" & requestDate.ToShortDateString & "#, '" & QuoteSql(vehicleType) & "', " & numOfDrivers & ")")
                        End If
                        params(2) = Nothing
                    End If

                    ' inc schedule
                    If Not IsDBNull(row("SCHEDULE")) Then
                        Dim schedule As String = Convert.ToString(row("SCHEDULE"))
                        params(2) = New OleDbParameter("@schedule", schedule)
                        If _dbTotals.Exists("SELECT * FROM DAY_SCHEDULE_TOTAL_CALC WHERE " & _
                            "[Date]=#" & requestDate.ToShortDateString & "# AND Schedule='" & QuoteSql(schedule) & "'") Then
                            ' Schedules count trips, not drivers, so @value is forced back to 1
                            ' after holding the driver count; without this the schedule total
                            ' would grow by numOfDrivers.
                            params(0) = New OleDbParameter("@value", 1)
                            _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procAddScheduleToCalc", params)
                        Else
                            _dbTotals.ExecuteNonQuery("INSERT INTO DAY_SCHEDULE_TOTAL_CALC([Date], Schedule, TotalTrips) " & _
                                "VALUES(#" & requestDate.ToShortDateString & "#, '" & QuoteSql(schedule) & "', 1)")
                        End If
                        params(2) = Nothing
                    End If
                End If
            Next
            row = Nothing
            dataSet.Dispose()
            dataSet = Nothing

            ' reset date for the next loop (requests)
            requestDate = New Date(year, month, day)

            ' calculate numbers based on requests
            _dbTripSchl.Open()
            ' Open requests from TripSchl.mdb: departing today or later and neither Accepted nor
            ' Denied. A request with a null STATUS fails both comparisons and is left out. Columns
            ' are aliased to match the names used in the trip passes.
            dataReader = _dbTripSchl.ExecuteReader("SELECT TRIPSREQ.DEPDATE AS TRIPDATE, TRIPSREQ.TYPE AS VEHTYPE, " & _
                "TRIPSREQ.SCHEDULE, TRIPSREQ.CAPACITY, TRIPSREQ.NUMSTUDENTS, TRIPSREQ.NUMADULTS, TRIPSREQ.NUMADDL, " & _
                "TRIPSREQ.ADDLTYPE FROM TRIPSREQ WHERE (TRIPSREQ.DEPDATE >= #" & requestDate.ToShortDateString & _
                "# AND (TRIPSREQ.STATUS<>'Accepted') And (TRIPSREQ.STATUS<>'Denied'))")
            Do While dataReader.Read
                If Not IsDBNull(dataReader("TRIPDATE")) Then
                    requestDate = Convert.ToDateTime(dataReader("TRIPDATE"))
                    params(1) = New OleDbParameter("@date", requestDate.ToShortDateString)

                    ' inc vehicle type
                    If Not IsDBNull(dataReader("VEHTYPE")) Then
                        Dim vehicleType As String = Convert.ToString(dataReader("VEHTYPE"))
                        ' Requests always compute drivers from riders and capacity, passing True
                        ' with no override.
                        numOfDrivers = Me.GetNumberOfDrivers(vehicleType, Convert.ToString(dataReader("CAPACITY")), _
                        Convert.ToInt32(dataReader("NUMSTUDENTS")), Convert.ToInt32(dataReader("NUMADULTS")), Convert.ToString(dataReader("ADDLTYPE")), _
                        Convert.ToInt32(dataReader("NUMADDL")), True, 0)
                        params(0) = New OleDbParameter("@value", numOfDrivers)

                        ' inc total
                        _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procAddTripToCalc", params)
                        params(2) = New OleDbParameter("@vehType", vehicleType)
                        If _dbTotals.Exists("SELECT * FROM DAY_VEHICLETYPE_TOTAL_CALC WHERE " & _
                            "[Date]=#" & requestDate.ToShortDateString & "# AND VehType='" & QuoteSql(vehicleType) & "'") Then
                            If Not IsDBNull(dataReader("NUMSTUDENTS")) AndAlso _
                                Not IsDBNull(dataReader("NUMADULTS")) AndAlso Not IsDBNull(dataReader("NUMADDL")) Then
                                _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procAddVehicleTypeToCalc", params)
                            End If
                        Else
                            ' total for all trips of this type for the current date is 0, so insert a record
                            _dbTotals.ExecuteNonQuery("INSERT INTO DAY_VEHICLETYPE_TOTAL_CALC([Date], VehType, TotalTrips) " & _
                                "VALUES(#" & requestDate.ToShortDateString & "#, '" & QuoteSql(vehicleType) & "', " & numOfDrivers & ")")
                        End If
                        params(2) = Nothing
                    End If

                    ' inc schedule
                    If Not IsDBNull(dataReader("SCHEDULE")) Then
                        Dim schedule As String = Convert.ToString(dataReader("SCHEDULE"))
                        params(2) = New OleDbParameter("@schedule", schedule)
                        If _dbTotals.Exists("SELECT * FROM DAY_SCHEDULE_TOTAL_CALC WHERE " & _
                            "[Date]=#" & requestDate.ToShortDateString & "# AND Schedule='" & QuoteSql(schedule) & "'") Then
                            params(0) = New OleDbParameter("@value", 1)
                            _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procAddScheduleToCalc", params)
                        Else
                            _dbTotals.ExecuteNonQuery("INSERT INTO DAY_SCHEDULE_TOTAL_CALC([Date], Schedule, TotalTrips) " & _
                                "VALUES(#" & requestDate.ToShortDateString & "#, '" & QuoteSql(schedule) & "', 1)")
                        End If
                        params(2) = Nothing
                    End If
                End If
            Loop
            dataReader.Close()
            dataReader = Nothing
            ' The trip databases are closed only here, after the last GetCapacity call in the
            ' request pass, because GetCapacity reads through _dbTrip.
            _dbTripSchl.Close()
            _dbTrip.Close()

            ' start transaction
            transaction = _dbTotals.BeginTransaction(IsolationLevel.ReadCommitted)

            ' delete old data from LIVE tables
            _dbTotals.ExecuteNonQuery(transaction, CommandType.StoredProcedure, "procDeleteFromTotalLive", Nothing)
            ' The three deletes and three moves all run under the one transaction committed below,
            ' so the LIVE tables change together; if any step throws, Commit is never reached.
            _dbTotals.ExecuteNonQuery(transaction, CommandType.StoredProcedure, "procDeleteFromScheduleTotalLive", Nothing)
            _dbTotals.ExecuteNonQuery(transaction, CommandType.StoredProcedure, "procDeleteFromVehicleTypeTotalLive", Nothing)

            ' move data from CALC to LIVE tables
            _dbTotals.ExecuteNonQuery(transaction, CommandType.StoredProcedure, "procMoveTotalCalcToLive", Nothing)
            _dbTotals.ExecuteNonQuery(transaction, CommandType.StoredProcedure, "procMoveScheduleTotalCalcToLive", Nothing)
            _dbTotals.ExecuteNonQuery(transaction, CommandType.StoredProcedure, "procMoveVehicleTypeTotalCalcToLive", Nothing)

            ' end transaction
            transaction.Commit()
            transaction = Nothing

            ' calculate next run date/time
            SaveSetting("LastRunDateTime", Date.Now.ToString)
            ' Interval is read in minutes from the totals settings; with an empty setting this is
            ' now plus 180 minutes. The value goes back to the caller through the ByRef parameter
            ' and is also stored for GetNextRunDateTime.
            nextRunDateTime = Date.Now.AddMinutes(Me.GetInterval)
            SaveSetting("NextRunDateTime", nextRunDateTime.ToString)

            ' Logged only after the LIVE swap and both settings are saved, so a logged completion
            ' means all of those steps succeeded.
            LogEvent("Calculate", "Completed in " & Date.Now.Subtract(start).TotalSeconds & " seconds.")

            _dbTotals.Close()
            row = Nothing
            dataSet = Nothing
            loop1 = Nothing
            params(0) = Nothing
            params(1) = Nothing
            params = Nothing

        Catch ex As Exception
            ' Any failure in the three passes or the swap lands here. The exception is kept for
            ' GetLastException and the caller only sees False; Finally still runs before the
            ' return.
            _lastException = ex
            Return False
        Finally
            start = Nothing
            requestDate = Nothing

            If _dbTotals.ConnectionState <> ConnectionState.Open Then
                _dbTotals.Close()
            End If
            If _dbTrip.ConnectionState <> ConnectionState.Open Then
                _dbTrip.Close()
            End If
            If _dbTripSchl.ConnectionState <> ConnectionState.Open Then
                _dbTripSchl.Close()
            End If

            ' Each helper is disposed and its field set to Nothing on every path, so the lookup
            ' methods and the next Calculate always start with new helpers.
            _dbTotals.Dispose()
            _dbTotals = Nothing
            _dbTrip.Dispose()
            _dbTrip = Nothing
            _dbTripSchl.Dispose()
            _dbTripSchl = Nothing
        End Try

        ' Reached only when the Try block completed without an exception.
        Return True
    End Function
    '--------------------------------------------------------------------------------------------------------

    Public Function GetCustomerName(ByVal CustomerNumber As String) As String
        ' Opens Trip.mdb just for this lookup; a DBNull name comes back as an empty string through
        ' Convert.ToString. It reuses the _dbTrip field, so it must not run while Calculate is
        ' running on the same instance.
        Dim result As String = ""
        _dbTrip = New OleDbHelper
        _dbTrip.Init(DATABASE_PROVIDER + _tripDatabasePath)

        _dbTrip.Open()
        result = Convert.ToString(_dbTrip.ExecuteScalar("SELECT CUSTNAME FROM CUSTOMER WHERE CUSTOMER='" + QuoteSql(CustomerNumber) + "'"))
        _dbTrip.Close()

        _dbTrip.Dispose()
        _dbTrip = Nothing
        Return result
    End Function
    '--------------------------------------------------------------------------------------------------------

    Public Function GetDestinationName(ByVal DestinationNumber As Integer) As String
        Dim result As String = ""
        _dbTrip = New OleDbHelper
        _dbTrip.Init(DATABASE_PROVIDER + _tripDatabasePath)

        _dbTrip.Open()
        ' The destination number is an Integer, so it is concatenated without quotes or QuoteSql.
        result = Convert.ToString(_dbTrip.ExecuteScalar("SELECT DESTDESC FROM DESTINATION WHERE DESTINATION=" & DestinationNumber))
        _dbTrip.Close()

        _dbTrip.Dispose()
        _dbTrip = Nothing
        Return result
    End Function
    '--------------------------------------------------------------------------------------------------------

    Public Function GetDistrictInfo() As String
        Dim result As String = ""
        _dbTrip = New OleDbHelper
        _dbTrip.Init(DATABASE_PROVIDER + _tripDatabasePath)
        Dim dataReader As OleDbDataReader

        _dbTrip.Open()
        ' Only the first DISTRICT row is used; an empty table returns an empty string.
        dataReader = _dbTrip.ExecuteReader("SELECT * FROM DISTRICT")
        If dataReader.Read Then
            If Not IsDBNull(dataReader("DISTNAME")) Then
                result += Convert.ToString(dataReader("DISTNAME"))
            End If

            ' Fields are joined as HTML lines: name, then address, then city, state and zip, then
            ' phone, as in Name<br>Addr<br>City, ST Zip<br>Phone. Separators are written even when
            ' a field is null, so missing parts leave empty lines or a bare comma.
            result += "<br>"

            If Not IsDBNull(dataReader("DISTADDR1")) Then
                result += Convert.ToString(dataReader("DISTADDR1"))
            End If

            result += "<br>"

            If Not IsDBNull(dataReader("DISTCITY")) Then
                result += Convert.ToString(dataReader("DISTCITY"))
            End If

            result += ", "

            If Not IsDBNull(dataReader("DISTSTATE")) Then
                result += Convert.ToString(dataReader("DISTSTATE"))
            End If

            result += " "

            If Not IsDBNull(dataReader("DISTZIP")) Then
                result += Convert.ToString(dataReader("DISTZIP"))
            End If

            result += "<br>"

            If Not IsDBNull(dataReader("DISTPHONE")) Then
                result += Convert.ToString(dataReader("DISTPHONE"))
            End If
        End If
        dataReader.Close()
        dataReader = Nothing

        _dbTrip.Close()

        _dbTrip.Dispose()
        _dbTrip = Nothing
        Return result
    End Function
    '--------------------------------------------------------------------------------------------------------

    Public Function GetTripRequestByRequestNumber(ByVal RequestNumber As Integer) As TripRequest
        Dim result As New TripRequest
        _dbTripSchl = New OleDbHelper
        _dbTripSchl.Init(DATABASE_PROVIDER + _tripSchlDatabasePath)
        Dim dataReader As OleDbDataReader

        _dbTripSchl.Open()

        ' The customer and destination lookups below open Trip.mdb through _dbTrip while this
        ' reader stays open on _dbTripSchl.
        dataReader = _dbTripSchl.ExecuteReader("SELECT * FROM TRIPSREQ WHERE TRIPNUM=" & RequestNumber)
        If dataReader.Read Then
            ' Columns that are null leave the TripRequest property at whatever value it starts
            ' with.
            result.RequestNumber = RequestNumber

            If Not IsDBNull(dataReader("ENTEREDBY")) Then
                result.EnteredBy = Convert.ToString(dataReader("ENTEREDBY"))
            End If
            If Not IsDBNull(dataReader("ENTERDATE")) Then
                result.EnterDate = Convert.ToDateTime(dataReader("ENTERDATE"))
            End If
            If Not IsDBNull(dataReader("REQUESTOR_EMAIL")) Then
                result.RequestorEmail = Convert.ToString(dataReader("REQUESTOR_EMAIL"))
            End If
            If Not IsDBNull(dataReader("STATUS")) Then
                result.Status = Convert.ToString(dataReader("STATUS"))
            End If
            If Not IsDBNull(dataReader("STATUS_DATE")) Then
                result.StatusDate = Convert.ToDateTime(dataReader("STATUS_DATE"))
            End If
            If Not IsDBNull(dataReader("REQDATE")) Then
                result.RequestDate = Convert.ToDateTime(dataReader("REQDATE"))
            End If
            If Not IsDBNull(dataReader("CUSTOMER")) Then
                ' CUSTOMER and DESTINATION hold codes; each is replaced by its name through a
                ' separate query against Trip.mdb.
                result.Customer = Me.GetCustomerName(Convert.ToString(dataReader("CUSTOMER")))
            End If
            If Not IsDBNull(dataReader("CONTACT")) Then
                result.Contact = Convert.ToString(dataReader("CONTACT"))
            End If
            If Not IsDBNull(dataReader("DESTINATION")) Then
                result.Destination = Me.GetDestinationName(Convert.ToInt32(dataReader("DESTINATION")))
            End If
            If Not IsDBNull(dataReader("FUND")) Then
                result.Fund = Convert.ToString(dataReader("FUND"))
            End If
            If Not IsDBNull(dataReader("DEPDATE")) Then
                result.DepartDate = Convert.ToDateTime(dataReader("DEPDATE"))
            End If
            If Not IsDBNull(dataReader("RETDATE")) Then
                result.ReturnDate = Convert.ToDateTime(dataReader("RETDATE"))
            End If
            If Not IsDBNull(dataReader("DEPTIME")) Then
                ' The four time columns keep only their time of day, formatted as short time
                ' strings.
                result.DepartTime = Convert.ToDateTime(dataReader("DEPTIME")).ToShortTimeString
            End If
            If Not IsDBNull(dataReader("ARRIVETIME")) Then
                result.ArriveTime = Convert.ToDateTime(dataReader("ARRIVETIME")).ToShortTimeString
            End If
            If Not IsDBNull(dataReader("LEAVETIME")) Then
                result.LeaveTime = Convert.ToDateTime(dataReader("LEAVETIME")).ToShortTimeString
            End If
            If Not IsDBNull(dataReader("RETTIME")) Then
                result.ReturnTime = Convert.ToDateTime(dataReader("RETTIME")).ToShortTimeString
            End If
            If Not IsDBNull(dataReader("NUMADULTS")) Then
                result.NumAdults = Convert.ToInt32(dataReader("NUMADULTS"))
            End If
            If Not IsDBNull(dataReader("NUMSTUDENTS")) Then
                result.NumStudents = Convert.ToInt32(dataReader("NUMSTUDENTS"))
            End If
            If Not IsDBNull(dataReader("NUMHAND")) Then
                result.NumHand = Convert.ToInt32(dataReader("NUMHAND"))
            End If
            If Not IsDBNull(dataReader("ESTTIME")) Then
                result.EstTime = Convert.ToInt32(dataReader("ESTTIME"))
            End If
            If Not IsDBNull(dataReader("ESTMILE")) Then
                result.EstMiles = Convert.ToInt32(dataReader("ESTMILE"))
            End If
            If Not IsDBNull(dataReader("PURPOSE")) Then
                result.Purpose = Convert.ToString(dataReader("PURPOSE"))
            End If
            If Not IsDBNull(dataReader("CUSTSPEC")) Then
                result.CustomerSpecialInstructions = Convert.ToString(dataReader("CUSTSPEC"))
            End If
            If Not IsDBNull(dataReader("DESTSPEC")) Then
                result.DestinationSpecialInstructions = Convert.ToString(dataReader("DESTSPEC"))
            End If
            If Not IsDBNull(dataReader("TRIPCOM")) Then
                result.TripComments = Convert.ToString(dataReader("TRIPCOM"))
            End If
            If Not IsDBNull(dataReader("PO")) Then
                result.PO = Convert.ToString(dataReader("PO"))
            End If
            If Not IsDBNull(dataReader("INTTRIPNUM")) Then
                result.InternalTripNumber = Convert.ToString(dataReader("INTTRIPNUM"))
            End If
            If Not IsDBNull(dataReader("TRIPCAT")) Then
                result.TripCategory = Convert.ToString(dataReader("TRIPCAT"))
            End If
            If Not IsDBNull(dataReader("GRADE")) Then
                result.Grade = Convert.ToString(dataReader("GRADE"))
            End If
            If Not IsDBNull(dataReader("STATUS_COMMENT")) Then
                result.StatusComment = Convert.ToString(dataReader("STATUS_COMMENT"))
            End If
        Else
            ' A request number with no matching row returns Nothing rather than an empty object.
            result = Nothing
        End If

        dataReader.Close()
        dataReader = Nothing

        _dbTripSchl.Close()

        _dbTripSchl.Dispose()
        _dbTripSchl = Nothing
        Return result
    End Function
    '--------------------------------------------------------------------------------------------------------

    Public Function GetCalendarNotes(ByVal startDate As Date, ByVal endDate As Date) As CalendarNoteCollection
        ' Builds a date-keyed collection in two passes: notes from Trip.mdb first, then day totals
        ' from the LIVE table of the totals database merged in. Both ranges include startDate and
        ' endDate.
        Dim result As New CalendarNoteCollection
        Dim calNote As CalendarNote
        _dbTrip = New OleDbHelper
        _dbTrip.Init(DATABASE_PROVIDER + _tripDatabasePath)
        Dim dataReader As OleDbDataReader

        _dbTrip.Open()
        dataReader = _dbTrip.ExecuteReader("SELECT * FROM BIG_CALCALNOTES WHERE " & _
            "NoteDate>=#" & startDate.ToShortDateString & "# AND " & _
            "NoteDate<=#" & endDate.ToShortDateString & "#")

        Do While dataReader.Read
            calNote = New CalendarNote
            ' A null NoteSeverity or Note_SchoolClosed makes the conversion throw, while null text
            ' columns become empty strings.
            calNote.Severity = Convert.ToInt32(dataReader("NoteSeverity"))
            calNote.ShortText = Convert.ToString(dataReader("NoteText"))
            calNote.LongText = Convert.ToString(dataReader("NoteLongText"))
            calNote.SchoolIsClosed = Convert.ToBoolean(dataReader("Note_SchoolClosed"))
            result.Add(Convert.ToDateTime(dataReader("NoteDate")), calNote)
        Loop

        dataReader.Close()
        dataReader = Nothing

        _dbTrip.Close()
        _dbTrip.Dispose()
        _dbTrip = Nothing

        _dbTotals = New OleDbHelper
        _dbTotals.Init(DATABASE_PROVIDER + _totalsDatabasePath)
        _dbTotals.Open()

        dataReader = _dbTotals.ExecuteReader("SELECT * FROM DAY_TOTAL_LIVE WHERE " & _
            "[Date]>=#" & startDate.ToShortDateString & "# AND " & _
            "[Date]<=#" & endDate.ToShortDateString & "#")

        Do While dataReader.Read
            ' A date that already has a note gets its TotalTrips filled in and is stored back
            ' under the same key. A date with totals but no note gets a new note carrying only
            ' TotalTrips.
            If result.Contains(Convert.ToDateTime(dataReader("Date"))) Then
                calNote = CType(result(Convert.ToDateTime(dataReader("Date"))), CalendarNote)
                calNote.TotalTrips = Convert.ToInt32(dataReader("TotalTrips"))
                result(Convert.ToDateTime(dataReader("Date"))) = calNote
            Else
                calNote = New CalendarNote
                calNote.TotalTrips = Convert.ToInt32(dataReader("TotalTrips"))
                result.Add(Convert.ToDateTime(dataReader("Date")), calNote)
            End If
        Loop

        dataReader.Close()
        dataReader = Nothing

        _dbTotals.Close()
        _dbTotals.Dispose()
        _dbTotals = Nothing

        Return result
    End Function
    '--------------------------------------------------------------------------------------------------------

    Public Function GetNextRunDateTime() As Date
        Dim result As Date
        ' The totals database is opened only because GetSetting reads through _dbTotals. An empty
        ' setting makes Convert.ToDateTime throw a FormatException, which reaches the caller.
        _dbTotals = New OleDbHelper
        _dbTotals.Init(DATABASE_PROVIDER + _totalsDatabasePath)
        _dbTotals.Open()

        result = Convert.ToDateTime(GetSetting("NextRunDateTime"))

        _dbTotals.Close()
        _dbTotals.Dispose()
        _dbTotals = Nothing

        Return result
    End Function
    '--------------------------------------------------------------------------------------------------------

#End Region

#Region "Methods (private)"

    Private Function GetCapacity(ByVal vehicleType As String, ByVal capacity As String) As Integer
        Dim result As Object

        ' The capacity level picks which VEHTYPE column to read, ignoring case. Any other value,
        ' including an empty string, returns 0 without a query. Requires _dbTrip to be open.
        Select Case capacity.ToUpper
            Case "HIGH"
                result = _dbTrip.ExecuteScalar("SELECT HIGH FROM VEHTYPE WHERE VEHTYPE='" + QuoteSql(vehicleType) + "'")
            Case "MEDIUM"
                result = _dbTrip.ExecuteScalar("SELECT MEDIUM FROM VEHTYPE WHERE VEHTYPE='" + QuoteSql(vehicleType) + "'")
            Case "LOW"
                result = _dbTrip.ExecuteScalar("SELECT LOW FROM VEHTYPE WHERE VEHTYPE='" + QuoteSql(vehicleType) + "'")
            Case Else
                Return 0
        End Select

        ' A DBNull column counts as no capacity, which GetNumberOfDrivers treats as zero main
        ' vehicles.
        If IsDBNull(result) Then
            Return 0
        Else
            Return Convert.ToInt32(result)
        End If
    End Function
    '--------------------------------------------------------------------------------------------------------

    Private Function GetInterval() As Integer
        ' Minutes between runs; an empty setting falls back to DEFAULT_INTERVAL, while non-numeric
        ' text makes Convert.ToInt32 throw.
        Dim temp As String = Me.GetSetting("Interval")
        If temp.Length > 0 Then
            Return Convert.ToInt32(temp)
        Else
            Return DEFAULT_INTERVAL
        End If
    End Function
    '--------------------------------------------------------------------------------------------------------

    Private Function GetNumberOfDrivers(ByVal VehicleType As String, ByVal Capacity As Object, _
    ByVal NumberOfStudents As Object, ByVal NumberOfAdults As Object, ByVal AlternateVehicleType As Object, _
    ByVal NumberOfAlternateVehicles As Integer, ByVal CalculateNumberOfDrivers As Boolean, _
    ByVal OverrideNumberOfVehicles As Integer) As Integer

        Dim total As Integer
        Dim capacityAvailable As Integer
        Dim alternateCapacityAvailable As Integer
        Dim numberOfVehicles As Integer

        Try
            If CalculateNumberOfDrivers Then
                ' The Object arguments are added late-bound; both callers pass Integers, so this
                ' is a plain integer sum of riders.
                total = NumberOfStudents + NumberOfAdults
                capacityAvailable = Me.GetCapacity(VehicleType, Capacity)
                ' Alternates reduce the riders left for the main type only when their count is
                ' above 0 and their type is not blank. The alternate type is looked up at the same
                ' capacity level as the main type.
                If Not AlternateVehicleType Is Nothing AndAlso NumberOfAlternateVehicles > 0 Then
                    If Convert.ToString(AlternateVehicleType).Trim.Length > 0 Then
                        alternateCapacityAvailable = Me.GetCapacity(AlternateVehicleType, Capacity)
                    Else
                        alternateCapacityAvailable = 0
                    End If
                Else
                    alternateCapacityAvailable = 0
                End If

                ' With no riders, no capacity known for the main type, or the alternates carrying
                ' every rider, no main vehicles are counted, only the alternates.
                If total = 0 Then
                    numberOfVehicles = 0
                ElseIf capacityAvailable = 0 Then
                    numberOfVehicles = 0
                Else
                    ' The / operator gives a Double that is rounded to the nearest Integer on
                    ' assignment, and the check below adds 1 when it rounded down, giving the
                    ' ceiling. Example: 50 riders, capacity 48, no alternates: 50/48 = 1.04 rounds
                    ' to 1, 1 - 1.04 < 0, so 2 vehicles. With one alternate of capacity 20:
                    ' (50-20)/48 = 0.625 rounds to 1, which stays 1, and the alternate added below
                    ' makes 2.
                    numberOfVehicles = (total - (alternateCapacityAvailable * NumberOfAlternateVehicles)) / capacityAvailable
                    If numberOfVehicles - ((total - (alternateCapacityAvailable * NumberOfAlternateVehicles)) / capacityAvailable) < 0 Then
                        numberOfVehicles += 1
                    End If
                    ' When the alternates hold more than every rider the quotient is negative. For
                    ' example, 10 riders and one alternate of 20 give -0.21, which rounds to 0;
                    ' any result below 0 is clamped here.
                    If numberOfVehicles < 0 Then
                        numberOfVehicles = 0
                    End If
                End If
            Else
                numberOfVehicles = OverrideNumberOfVehicles
            End If
            ' Alternate vehicles are always added on top, in the override case too: NUMTYPE 3 with
            ' NUMADDL 1 returns 4.
            numberOfVehicles += NumberOfAlternateVehicles

        Catch ex As Exception
            ' Rethrows unchanged so that Calculate's Catch records the error.
            Throw
        End Try

        total = Nothing
        capacityAvailable = Nothing
        alternateCapacityAvailable = Nothing
        Return numberOfVehicles
    End Function
    '--------------------------------------------------------------------------------------------------------

    Private Function GetSetting(ByVal settingName As String) As String
        Dim settingValue As String
        Dim params(0) As OleDbParameter
        params(0) = New OleDbParameter("@settingName", settingName)
        ' Requires _dbTotals to be open; DBNull becomes String.Empty, which GetInterval treats as
        ' unset.
        Dim result As Object = _dbTotals.ExecuteScalar(CommandType.StoredProcedure, _
            "procSelectSetting", params)
        params(0) = Nothing
        params = Nothing

        If IsDBNull(result) Then
            settingValue = String.Empty
        Else
            settingValue = Convert.ToString(result)
        End If
        result = Nothing
        Return settingValue
    End Function
    '--------------------------------------------------------------------------------------------------------

    Private Sub LogEvent(ByVal source As String, ByVal description As String)
        Dim params(2) As OleDbParameter
        ' Timestamp, source and description fill the slots in this order and go through the
        ' already open _dbTotals connection.
        params(0) = New OleDbParameter("@dateTime", Date.Now.ToString)
        params(1) = New OleDbParameter("@source", source)
        params(2) = New OleDbParameter("@description", description)
        _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procInsertEvent", params)
        params(0) = Nothing
        params(1) = Nothing
        params = Nothing
    End Sub
    '--------------------------------------------------------------------------------------------------------

    Private Sub SaveSetting(ByVal settingName As String, ByVal settingValue As String)
        Dim params(1) As OleDbParameter
        ' Value comes before name because OleDb binds by position, so this order must follow
        ' procUpdateSetting's parameters. Requires _dbTotals to be open.
        params(0) = New OleDbParameter("@settingValue", settingValue)
        params(1) = New OleDbParameter("@settingName", settingName)
        _dbTotals.ExecuteNonQuery(CommandType.StoredProcedure, "procUpdateSetting", params)
        params(0) = Nothing
        params(1) = Nothing
        params = Nothing
    End Sub
    '--------------------------------------------------------------------------------------------------------

    Private Shared Function QuoteSql(ByVal value As String) As String
        ' Doubles every single quote so the value can sit inside a '...' SQL literal: it's becomes
        ' it''s. Dates and numbers in this class's SQL text do not pass through it.
        Return Replace(value, "'", "''")
    End Function
    '--------------------------------------------------------------------------------------------------------

#End Region

End Class

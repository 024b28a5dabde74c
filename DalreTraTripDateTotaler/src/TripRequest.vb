''' <summary>
''' One trip request from TripSchl.mdb, as DataLayer.GetTripRequestByRequestNumber fills it.
''' </summary>
Public Class TripRequest

    ''' <summary>
    ''' These are plain auto-properties with no checks. Any Date the filler leaves unset stays at
    ''' Date.MinValue, and any Integer stays at 0.
    ''' </summary>
    Public Property RequestNumber As Integer
    Public Property EnteredBy As String
    Public Property EnterDate As Date
    Public Property RequestorEmail As String
    Public Property Status As String
    Public Property StatusDate As Date
    Public Property StatusComment As String
    Public Property RequestDate As Date
    Public Property Customer As String
    Public Property Contact As String
    Public Property Destination As String
    Public Property Fund As String
    Public Property DepartDate As Date
    Public Property ReturnDate As Date
    Public Property DepartTime As String
    Public Property ArriveTime As String
    Public Property LeaveTime As String
    Public Property ReturnTime As String
    Public Property NumAdults As Integer
    Public Property NumStudents As Integer
    Public Property NumHand As Integer
    Public Property EstTime As Integer
    Public Property EstMiles As Integer
    Public Property Purpose As String
    Public Property CustomerSpecialInstructions As String
    Public Property DestinationSpecialInstructions As String
    Public Property TripComments As String
    Public Property PO As String
    Public Property InternalTripNumber As String
    Public Property TripCategory As String
    Public Property Grade As String

    ''' <summary>
    ''' The district's contact block, read through a DataLayer on Trip.ini.
    ''' </summary>
    Public Shared Function GetDistrictInfo() As String
        ' Each shared helper opens its own DataLayer on the Trip.ini three folders above the
        ' library's folder and disposes it after one call, so no connection is held between calls.
        ' The result goes into the function name so that Dispose still runs.
        Dim dl As New DataLayer(Util.AppPath() & "\..\..\..\Trip.ini")
        GetDistrictInfo = dl.GetDistrictInfo()
        dl.Dispose()
    End Function

    ''' <summary>
    ''' The request with this number, or Nothing.
    ''' </summary>
    Public Shared Function GetTripRequestByRequestNumber(ByVal requestNumber As Integer) As TripRequest
        ' A Nothing result for an unknown number passes straight through, as the test with 999
        ' shows.
        Dim dl As New DataLayer(Util.AppPath() & "\..\..\..\Trip.ini")
        GetTripRequestByRequestNumber = dl.GetTripRequestByRequestNumber(requestNumber)
        dl.Dispose()
    End Function

End Class

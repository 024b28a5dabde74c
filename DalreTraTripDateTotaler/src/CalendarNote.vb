#Region "CalendarNote"

''' <summary>
''' A value type, so edits to a copy read from the collection must be stored back.
''' </summary>
Public Structure CalendarNote

	Public Severity As Integer 'this member is a severity for a situation at a specific school
	Public ShortText As String
	Public LongText As String
	Public TotalTrips As Integer 'this number is the actual total trips
	Public SchoolIsClosed As Boolean 'is the school closed or not

End Structure

#End Region

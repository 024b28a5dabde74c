''' <summary>
''' The service's entry to the totals job, over the databases that Trip.ini names.
''' </summary>
Public Class TripDateTotaler : Implements IDisposable

    Private _dataLayer As New DataLayer(Util.AppPath() & "\..\..\..\Trip.ini")

    ''' <summary>
    ''' Runs DataLayer.Calculate, and throws its last exception when the run fails.
    ''' </summary>
    Public Sub Start()
        Dim nextRunDateTime As Date
        If Not _dataLayer.Calculate(nextRunDateTime) Then
            Throw _dataLayer.GetLastException()
        End If
    End Sub

    Public Function GetNextRunDate() As Date
        Return _dataLayer.GetNextRunDateTime()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _dataLayer.Dispose()
    End Sub

End Class

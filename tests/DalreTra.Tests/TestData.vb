Imports DalreTra.TripDateTotaler

' The tests change the working folder, which the whole process shares.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test works in a new folder whose data/ holds fresh sample databases, made by the README's
''' script; Trip.ini's relative paths lead there, for the tests and for the programs they start.
''' </summary>
Public Module TestData

    Public ReadOnly Root As String = Path.GetFullPath(Util.AppPath() & "/../../..")
    Public ReadOnly TripIni As String = Util.AppPath() & "\..\..\..\Trip.ini"

    Public Sub NewFolder()
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Run(Root & "/scripts/databases").WaitForExit()
    End Sub

    Public Function Run(ByVal arguments As String, Optional ByVal port As String = "") As Process
        Dim info As New ProcessStartInfo("bash", arguments)
        info.UseShellExecute = False
        info.EnvironmentVariables("PORT") = port
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' A totals database table's rows, each as its values joined by spaces, with a date as its
    ''' number of days from today; rows whose last value is 0 are left out.
    ''' </summary>
    Public Function Rows(ByVal table As String) As String()
        Dim db As New OleDbHelper
        db.Init("Provider=Microsoft.Jet.OLEDB.4.0;Data source=data/DalreTraTotals.mdb")
        db.Open()
        Rows = (From row As DataRow In db.ExecuteDataSet(CommandType.Text, "SELECT * FROM " & table, Nothing).Tables(0).Rows
                Let r = String.Join(" ", row.ItemArray.Select(Function(v) If(TypeOf v Is Date, (CDate(v) - Date.Today).Days, v)))
                Where Not r.EndsWith(" 0") Order By r Select r).ToArray()
        db.Dispose()
    End Function

    Public Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do Until condition() OrElse Date.Now > until
            Threading.Thread.Sleep(1000)
        Loop
    End Sub

End Module

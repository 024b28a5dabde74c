Imports DalreTra.TripDateTotaler

Public Class DalreTraService
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ' Creating a source that already exists throws, hence the check. Creating one needs
        ' administrative rights.
        If Not System.Diagnostics.EventLog.SourceExists("DalreTra") Then
            System.Diagnostics.EventLog.CreateEventSource("DalreTra", "Application")
        End If
        EventLog.Source = "DalreTra"
        EventLog.Log = "Application"

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Service overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New DalreTraService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    Friend WithEvents Timer1 As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 30000
        '
        'DalreTraService
        '
        Me.ServiceName = "Service1"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region
    Dim _nextRunDateTime As DateTime
    Dim _tot As DalreTra.TripDateTotaler.TripDateTotaler
    ' Held by a tick for its whole run, so a tick that elapses during a run longer than the timer
    ' interval waits for it and then finds the next run time already advanced.
    Dim _runLock As New Object

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        Try
            _tot = New DalreTra.TripDateTotaler.TripDateTotaler
            ' The saved setting must parse as a date in the current culture. If it does not, the
            ' run time stays at DateTime.MinValue and the first tick runs the job.
            _nextRunDateTime = _tot.GetNextRunDate()
        Catch ex As Exception
            EventLog.WriteEntry(ex.ToString, EventLogEntryType.Error)
        Finally
            ' The instance is disposed and cleared in every case, so none is held between runs.
            If _tot IsNot Nothing Then
                _tot.Dispose()
            End If
            _tot = Nothing
        End Try
        ' Elapsed fires every 30000 ms, so a run starts up to about 30 seconds after the scheduled
        ' time.
        Timer1.Enabled = True

    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        Timer1.Enabled = False
    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As Object, _
    ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        ' If the job or the date fetch throws, the run time is not advanced, so the job is tried
        ' again on the next tick.
        SyncLock _runLock
            If DateTime.Now >= _nextRunDateTime Then
                EventLog.WriteEntry("Calculating")
                Try
                    _tot = New DalreTra.TripDateTotaler.TripDateTotaler()
                    _tot.Start()
                    _nextRunDateTime = _tot.GetNextRunDate()
                Catch ex As Exception
                    EventLog.WriteEntry(ex.ToString, EventLogEntryType.Error)
                Finally
                    If _tot IsNot Nothing Then
                        _tot.Dispose()
                    End If

                    _tot = Nothing

                End Try
            End If
        End SyncLock

    End Sub
End Class

Imports System.ServiceProcess
Imports System.Threading

Public Class SIService

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.

        Call JobCheck(strOEM & "Service")

        boolFirstJobCheck = False

        Dim IntervalTimer As New System.Timers.Timer
        AddHandler IntervalTimer.Elapsed, AddressOf JobCheckTimer
        ' 30000 ms is 30 seconds. Elapsed runs on a pool thread, so a check longer than that can
        ' overlap the next one.
        IntervalTimer.Interval = 30000
        IntervalTimer.AutoReset = True
        IntervalTimer.Start()

        ' vv load one-time one time jobs in memory collection vv
        Dim JobsList As New ArrayList
        JobsList = GetJobs(strOEM & "Service")
        Dim intindex As Integer
        For intindex = 0 To (JobsList.Count - 1)
            ' The index is the position among jobs found at start, after missing files were
            ' skipped.
            Dim myfoo As New ServiceJob(JobsList.Item(intindex).ToString, intindex)
            myJobsCollection.Add(myfoo)
        Next
        ' ^^ load all jobs in memory collection ^^

    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.

        Dim foo As ServiceJob
        ' Only jobs loaded at start have their retries reset.
        For Each foo In myJobsCollection
            ' can use foo.MyJobPath
            foo.RetryReset(foo.MyJobName)
        Next
    End Sub

End Class

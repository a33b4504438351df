' Stands in for SimpleIndex.exe, the indexing program that runs a .sic job file, which is not part
' of this suite. It only records the run: SimpleIndex.exe "<job.sic>" [arguments] [/wait:N]
' appends the time, the job path and the arguments to <job>.log beside the job file, stays up
' N seconds (0 if no /wait:N is given), appends an end line and exits.
Imports System.IO

Module SimpleIndexStandIn

    Function Main(ByVal args() As String) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: SimpleIndex.exe ""<job.sic>"" [arguments] [/wait:N]")
            Return 1
        End If

        Dim JobPath As String = args(0)
        Dim Arguments As String = String.Join(" ", args, 1, args.Length - 1)
        Dim WaitSeconds As Integer = 0
        For Each Arg As String In args
            If Arg.StartsWith("/wait:", StringComparison.OrdinalIgnoreCase) Then WaitSeconds = CInt(Val(Arg.Substring(6)))
        Next

        Dim LogPath As String = Path.ChangeExtension(Path.GetFullPath(JobPath), ".log")
        File.AppendAllText(LogPath, Date.Now.ToString("s") & " start job=" & JobPath & " args=" & Arguments & " pid=" & Process.GetCurrentProcess.Id & Environment.NewLine)
        Threading.Thread.Sleep(WaitSeconds * 1000)
        File.AppendAllText(LogPath, Date.Now.ToString("s") & " end job=" & JobPath & Environment.NewLine)
        Return 0
    End Function

End Module

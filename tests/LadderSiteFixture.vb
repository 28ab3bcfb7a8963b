''' <summary>
''' Points My.Settings at a ladder site and a fresh output folder, and runs jobs against the
''' stand-in ladder site on a free loopback port with a data file of the test's own.
''' </summary>
Module LadderSiteFixture

    Function FreePort() As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Sub UseSite(site As String)
        SC2RanksParser.My.Settings.LadderSite = site
        ' OutputDir is joined with no separator, so it ends with one.
        SC2RanksParser.My.Settings.OutputDir = Directory.CreateTempSubdirectory().FullName & Path.DirectorySeparatorChar
    End Sub

    ' Runs a job against the stand-in, started with these data lines, and stops it after.
    Sub RunOnLadderSite(job As Action, ParamArray dataLines() As String)
        Dim dataFile As String = Path.GetTempFileName()
        File.WriteAllLines(dataFile, dataLines)
        Dim site As String = "http://127.0.0.1:" & FreePort()
        Dim server As New LadderSite.LadderServer(site & "/", dataFile)
        server.Start()
        UseSite(site)
        Try
            job()
        Finally
            server.Stop()
        End Try
    End Sub

    ' The program's connections to the stand-in that it has not closed.
    Function OpenConnections() As Integer
        Dim port As Integer = New Uri(SC2RanksParser.My.Settings.LadderSite).Port
        For Each connection As NetworkInformation.TcpConnectionInformation In NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections()
            If connection.RemoteEndPoint.Port = port And connection.State = NetworkInformation.TcpState.Established Then OpenConnections += 1
        Next
    End Function

    ' The lines of an output file, each without its last field, the time of the run.
    Function Rows(fileName As String) As String()
        Dim lines() As String = File.ReadAllLines(SC2RanksParser.My.Settings.OutputDir & fileName)
        For index = 0 To lines.Length - 1
            lines(index) = Left(lines(index), InStrRev(lines(index), ",") - 1)
        Next
        Return lines
    End Function

End Module

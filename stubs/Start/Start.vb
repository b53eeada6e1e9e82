' The start of the site, run from the project root after `dotnet build`: lays out site/ from the built
' projects, starts the SQL Server stand-in on a fresh database with the install script and the sample data,
' fastcgi-mono-server4 and nginx on 127.0.0.1:8080, prints the URL once the site answers, and stops what
' it started, by id, when it is stopped.
Module Start

    Private stopping As PosixSignalRegistration()

    Sub Main()
        Dim site As String = Path.GetFullPath("site")
        Dim moduleFolder As String = Path.Combine(site, "DesktopModules", "VelvaNorIPCountryRedirectionVB")
        If Directory.Exists(site) Then Directory.Delete(site, True)
        Directory.CreateDirectory(moduleFolder)
        Directory.CreateDirectory(Path.Combine(site, "bin"))
        Directory.CreateDirectory(Path.Combine(site, "tmp"))
        For Each name In {"view.ascx", "edit.ascx", "VelvaNorIPCountryRedirectionVB.dnn", "01.00.00.SqlDataProvider"}
            File.Copy(Path.Combine("src", name), Path.Combine(moduleFolder, name))
        Next
        For Each name In {"src/bin/Debug/net48/VelvaNorIPCountryRedirectionVB.dll", "stubs/DotNetNuke/bin/Debug/net48/DotNetNuke.dll", "stubs/DotNetNuke/Default.aspx", "stubs/DotNetNuke/web.config"}
            File.Copy(name, Path.Combine(site, If(name.EndsWith(".dll"), "bin", ""), Path.GetFileName(name)))
        Next

        Dim started As New List(Of Process) From {
            Process.Start("dotnet", "stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 site/site.db src/01.00.00.SqlDataProvider stubs/SampleIPCountry.sql"),
            Process.Start("fastcgi-mono-server4", "/applications=/:" & site & " /socket=tcp:127.0.0.1:9001"),
            Process.Start("nginx", "-p " & Directory.GetCurrentDirectory() & " -c stubs/nginx.conf")}
        Dim [stop] As Action(Of PosixSignalContext) = Sub(context) started.ForEach(Sub(p) p.Kill())
        stopping = {PosixSignalRegistration.Create(PosixSignal.SIGTERM, [stop]), PosixSignalRegistration.Create(PosixSignal.SIGINT, [stop])}

        Do Until Answers()
            Thread.Sleep(500)
        Loop
        Console.WriteLine("http://127.0.0.1:8080/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Function Answers() As Boolean
        Try
            Using New TcpClient("127.0.0.1", 1433)
            End Using
            Return New HttpClient().GetAsync("http://127.0.0.1:8080/").Result.IsSuccessStatusCode
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module

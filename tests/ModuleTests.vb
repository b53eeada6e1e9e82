' Starts the SQL Server stand-in on a fresh database with the install script and the sample data,
' and stops it, by its id, when the tests are done.
Public Class SqlServerFixture
    Implements IDisposable

    Private ReadOnly server As Process

    Public Sub New()
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
        Dim database As String = Path.GetTempFileName()
        File.Delete(database)
        server = Process.Start(New ProcessStartInfo("dotnet", "stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 " & database & " src/01.00.00.SqlDataProvider stubs/SampleIPCountry.sql") With {.WorkingDirectory = root, .UseShellExecute = False})
        Do
            Try
                Using New TcpClient("127.0.0.1", 1433)
                End Using
                Exit Do
            Catch ex As SocketException
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.GetProcessById(server.Id).Kill()
    End Sub

End Class

Public Class ModuleTests
    Implements IClassFixture(Of SqlServerFixture)

    <Fact>
    Public Sub IP2DecimalMapsIPv4AndReadsIPv6()
        Assert.Equal("281470816487432", HexaDB.IP2Decimal("8.8.8.8"))
        Assert.Equal("42540766411282592856903984951653826561", HexaDB.IP2Decimal("2001:db8::1"))
        Assert.Equal("0", HexaDB.IP2Decimal("not an address"))
    End Sub

    <Fact>
    Public Sub GetVelvaNorFindsTheCountryOfAnIPv4AndAnIPv6Address()
        Assert.Equal("US", HexaDB.getVelvaNor("8.8.8.8").Tables(0).Rows(0)("countrySHORT"))
        Assert.Equal("US", HexaDB.getVelvaNor("9.255.255.255").Tables(0).Rows(0)("countrySHORT"))
        Assert.Equal("JAPAN", HexaDB.getVelvaNor("2001:db8::1").Tables(0).Rows(0)("countryLONG"))
    End Sub

    <Fact>
    Public Sub ImportOfTheExportRestoresTheRows()
        Dim controller As New FeatureController
        HexaDB.truncateIPCountryCode()
        HexaDB.addCountry("US", "UNITED STATES", "http://us.example/?a=1&b=<2>")
        HexaDB.addCountry("DE", "GERMANY", "http://de.example/")
        Dim content As String = controller.ExportModule(0)
        HexaDB.deleteCountry(CStr(HexaDB.listCountry().Tables(0).Rows(0)("ID")))
        HexaDB.addCountry("FR", "FRANCE", "http://fr.example/")

        controller.ImportModule(0, content, "01.00.00", 1)

        Assert.Equal({"US United States http://us.example/?a=1&b=<2>", "DE Germany http://de.example/"},
                     From row As DataRow In HexaDB.listCountry().Tables(0).Rows Select row("countryCODE") & " " & row("countryNAME") & " " & row("pageURL"))
    End Sub

End Class

' Starts the site with the README's start program (which starts the SQL Server stand-in on a fresh database)
' and stops it, by its id, when the tests are done; the start program then stops what it started.
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' The start program's process; Dispose signals it by its id, and its redirected output tells
    ''' the constructor when the site answers.
    ''' </summary>
    Private ReadOnly start As Process

    Public Sub New()
        ' Four levels above the test output folder is the project root, which the start program
        ' needs as its working folder for its relative paths to src, stubs and site.
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
        ' UseShellExecute must be False for standard output to be redirected, and the loop below
        ' reads that output.
        start = Process.Start(New ProcessStartInfo("dotnet", "stubs/Start/bin/Debug/net10.0/Start.dll") With {.WorkingDirectory = root, .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim line As String
        Do
            line = start.StandardOutput.ReadLine()
        Loop Until line Is Nothing OrElse line.StartsWith("http://")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill with no signal option sends SIGTERM, which runs the start program's registered
        ' handler that kills the processes it started; Process.Kill would not give that handler a
        ' chance.
        Process.Start("kill", start.Id.ToString()).WaitForExit()
        ' The handler does not cancel the signal, so the start program then ends, and this waits
        ' for that.
        start.WaitForExit()
    End Sub

End Class

''' <summary>
''' All tests share one started site and so one database, which is why the tests that look at the
''' redirect table first empty it with truncateIPCountryCode.
''' </summary>
Public Class ModuleTests
    Implements IClassFixture(Of SiteFixture)

    <Fact>
    Public Sub IP2DecimalMapsIPv4AndReadsIPv6()
        Assert.Equal("281470816487432", HexaDB.IP2Decimal("8.8.8.8"))
        Assert.Equal("42540766411282592856903984951653826561", HexaDB.IP2Decimal("2001:db8::1"))
        ' Input that is no address is expected to give "0" rather than throw.
        Assert.Equal("0", HexaDB.IP2Decimal("not an address"))
    End Sub

    <Fact>
    Public Sub GetVelvaNorFindsTheCountryOfAnIPv4AndAnIPv6Address()
        ' These rows come from the sample data that the start program loads into its fresh
        ' database.
        Assert.Equal("US", HexaDB.getVelvaNor("8.8.8.8").Tables(0).Rows(0)("countrySHORT"))
        Assert.Equal("US", HexaDB.getVelvaNor("9.255.255.255").Tables(0).Rows(0)("countrySHORT"))
        Assert.Equal("JAPAN", HexaDB.getVelvaNor("2001:db8::1").Tables(0).Rows(0)("countryLONG"))
    End Sub

    <Fact>
    Public Sub ImportOfTheExportRestoresTheRows()
        Dim controller As New FeatureController
        HexaDB.truncateIPCountryCode()
        ' The URL holds & and < >, which must survive the round trip through the exported XML.
        HexaDB.addCountry("US", "UNITED STATES", "http://us.example/?a=1&b=<2>")
        HexaDB.addCountry("DE", "GERMANY", "http://de.example/")
        Dim content As String = controller.ExportModule(0)
        HexaDB.deleteCountry(CStr(HexaDB.listCountry().Tables(0).Rows(0)("ID")))
        HexaDB.addCountry("FR", "FRANCE", "http://fr.example/")

        ' The assertion expects FR gone and the deleted row back, in the exported order, so the
        ' import replaces the table's rows rather than adding to them.
        controller.ImportModule(0, content, "01.00.00", 1)

        ' The expected names differ in case from those given to addCountry, so the listed name is
        ' not the argument as passed.
        Assert.Equal({"US United States http://us.example/?a=1&b=<2>", "DE Germany http://de.example/"}, Redirects())
    End Sub

    <Fact>
    Public Sub VisitorIsRedirectedToThePageOfTheirCountry()
        HexaDB.truncateIPCountryCode()
        HexaDB.addCountry("US", "UNITED STATES", "http://us.example/")

        Dim redirected = Fetch("", Nothing, "8.8.8.8")
        Assert.Equal(HttpStatusCode.Found, redirected.Status)
        Assert.Equal("http://us.example/", redirected.Location)
        ' With two addresses in the header the visitor is still sent to the US page, so the module
        ' does not go by the first entry alone.
        Assert.Equal("http://us.example/", Fetch("", Nothing, "130.0.0.1, 8.8.8.8").Location)
        Dim page As String = Fetch("", "user", "130.0.0.1").Body
        Assert.Contains("<h1>Home</h1>", page)
        Assert.DoesNotContain("ContainerPanel", page)
    End Sub

    <Fact>
    Public Sub AdministratorsSeeTheSettingsLinkAndTheirStatus()
        HexaDB.truncateIPCountryCode()
        HexaDB.addCountry("US", "UNITED STATES", "http://us.example/")

        ' An administrator from a listed country is not redirected but is shown the Edit link and
        ' a status line.
        Dim page As String = Fetch("", "admin", "8.8.8.8").Body
        Assert.Contains("href=""/Default.aspx?ctl=Edit""", page)
        Assert.Contains("Visitor from United States is not allowed to view the content on this module.", page)
        Assert.Contains("You are from Germany.", Fetch("", "host", "130.0.0.1").Body)
    End Sub

    <Fact>
    Public Sub EditIsForAdministratorsAndListsCountriesAndRedirects()
        HexaDB.truncateIPCountryCode()
        HexaDB.addCountry("FR", "FRANCE", "http://fr.example/")

        ' Anonymous visitors and users with no role are sent back to the page without its query.
        Assert.Equal("/Default.aspx", Fetch("?ctl=Edit", Nothing, "8.8.8.8").Location)
        Assert.Equal("/Default.aspx", Fetch("?ctl=Edit", "user", "8.8.8.8").Location)
        Dim page As String = Fetch("?ctl=Edit", "admin", "8.8.8.8").Body
        Assert.Contains("<option value=""JP"">JAPAN</option>", page)
        Assert.DoesNotContain("<option value=""-""", page)
        Assert.Contains("<td>http://fr.example/</td>", page)
    End Sub

    <Fact>
    Public Sub AddBlocksACountryOnceWithAFullUrl()
        HexaDB.truncateIPCountryCode()
        Dim page As String = Fetch("?ctl=Edit", "admin", "8.8.8.8").Body

        ' Each post reuses the hidden fields of the one fetched page, so a second add of JP is
        ' rejected with its own message and adds no second row.
        Assert.Contains("You have successfully block this country", PostBack(page, "countries", "JP", "urlLinkTextBox", "http://jp.example/", "btnAdd", "Add").Body)
        Assert.Equal({"JP Japan http://jp.example/"}, Redirects())
        Assert.Contains("You are now blocking web visitors", PostBack(page, "countries", "JP", "urlLinkTextBox", "http://jp.example/", "btnAdd", "Add").Body)
        Assert.Contains("Please select a country.", PostBack(page, "countries", "", "urlLinkTextBox", "http://jp.example/", "btnAdd", "Add").Body)
        Assert.Contains("Please enter the correct full URL address.", PostBack(page, "countries", "DE", "urlLinkTextBox", "de.example", "btnAdd", "Add").Body)
        Assert.Equal({"JP Japan http://jp.example/"}, Redirects())
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheRow()
        HexaDB.truncateIPCountryCode()
        HexaDB.addCountry("FR", "FRANCE", "http://fr.example/")
        HexaDB.addCountry("DE", "GERMANY", "http://de.example/")
        Dim page As String = Fetch("?ctl=Edit", "admin", "8.8.8.8").Body
        Assert.Contains("Are you sure you want to remove this country: France?", WebUtility.HtmlDecode(page))

        ' A control given Nothing becomes the event target, and Regex.Match takes the first
        ' btnDelete on the page, which is the row for France.
        Dim deleted = PostBack(page, "btnDelete", Nothing)
        Assert.Equal(HttpStatusCode.OK, deleted.Status)
        Assert.DoesNotContain("<td>FR</td>", deleted.Body)
        Assert.Equal({"DE Germany http://de.example/"}, Redirects())
    End Sub

    <Fact>
    Public Sub BackGoesToThePage()
        Dim back = PostBack(Fetch("?ctl=Edit", "admin", "8.8.8.8").Body, "mainBtn", Nothing)
        Assert.Equal(HttpStatusCode.Found, back.Status)
        Assert.Equal("/Default.aspx", back.Location)
    End Sub

    Private Function Redirects() As String()
        ' Rows as "code name url" in list order, so Assert.Equal compares both content and order.
        Return (From row As DataRow In HexaDB.listCountry().Tables(0).Rows Select $"{row("countryCODE")} {row("countryNAME")} {row("pageURL")}").ToArray()
    End Function

    ' A request to the started site from the address, with the user's sign-in cookie, and a form to post.
    Private Function Fetch(ByVal query As String, ByVal user As String, ByVal address As String, Optional ByVal form As String = Nothing) As (Status As HttpStatusCode, Location As String, Body As String)
        Dim request As HttpWebRequest = WebRequest.Create("http://127.0.0.1:8080/Default.aspx" & query)
        ' Redirects are not followed, so the 302 and its Location header can be asserted.
        request.AllowAutoRedirect = False
        ' Every request comes from the loopback address, so the visitor's address is carried in
        ' this header instead.
        request.Headers("X-Forwarded-For") = address
        If user IsNot Nothing Then request.Headers("Cookie") = "user=" & user
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(form)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            ' For a response with an error status GetResponse throws, yet its Response is still
            ' read so the status and body can be checked.
            response = request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            response = ex.Response
        End Try
        Using response
            Return (response.StatusCode, response.Headers("Location"), New StreamReader(response.GetResponseStream()).ReadToEnd())
        End Using
    End Function

    ' Posts the Edit page back as an administrator's browser does: its hidden fields, the named controls'
    ' values, and a control with no value as the event target.
    Private Function PostBack(ByVal page As String, ByVal ParamArray controls As String()) As (Status As HttpStatusCode, Location As String, Body As String)
        Dim form As New Dictionary(Of String, String)
        ' The pattern depends on the rendered attribute order type, name, id, value; values are
        ' HTML-decoded because the form posts them raw.
        For Each field As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            form(field.Groups(1).Value) = WebUtility.HtmlDecode(field.Groups(2).Value)
        Next
        For i As Integer = 0 To controls.Length - 1 Step 2
            ' Finds the control's full name ending in $ and the given id, for example a name
            ' ending in $countries, the first such match on the page.
            Dim name As String = Regex.Match(page, "[\w$]+\$" & controls(i)).Value
            If controls(i + 1) Is Nothing Then form("__EVENTTARGET") = name Else form(name) = controls(i + 1)
        Next
        Return Fetch("?ctl=Edit", "admin", "8.8.8.8", String.Join("&", From field In form Select field.Key & "=" & Uri.EscapeDataString(field.Value)))
    End Function

End Class

' Talks HTTP to the site that run.sh started, and reads what it wrote in the working folder RUN_DIR.
Imports System.Globalization
Imports System.Net.Http
Imports Microsoft.Data.Sqlite
Imports Xunit

Public Class SiteTests
    Private ReadOnly RunDir As String = Environment.GetEnvironmentVariable("RUN_DIR")
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own Id. It goes into msgIds
    ''' and into device, user and company names, so tests can share one database and mail folder and
    ''' still pick out only their own rows.
    ''' </summary>
    Private ReadOnly Id As String = Guid.NewGuid.ToString("N").Substring(0, 8)
    Private ReadOnly Web As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    Private Function GetText(url As String) As String
        ' Result blocks until the response arrives. A non-success status throws, wrapped in an
        ' AggregateException, and fails the test.
        Return Web.GetStringAsync(url).Result
    End Function

    Private Function Update(company As String, device As String, user As String, lat As Double, gpsTime As Date, ver As String, payload As String) As String
        ' Company and payload are escaped because they hold spaces and JSON braces. The T in the
        ' date format is literal, so #12/1/2026 9:00# is sent as 2026-12-01T09:00:00, and lng is
        ' always -0.5.
        Return GetText($"Tracker/kmobileUpdate?msgId=m{Id}&company={Uri.EscapeDataString(company)}&device={device}&user={user}&lat={lat}&lng=-0.5&GPSDateTime={gpsTime:yyyy-MM-ddTHH:mm:ss}&ver={ver}&payload={Uri.EscapeDataString(payload)}")
    End Function

    Private Function Alert(company As String, user As String, lat As Double) As String
        ' The GPS time is fixed at 2026-12-01 10:30, which AlertMailsTheCompanysContacts expects
        ' in the mail's Time line.
        Return GetText($"Tracker/kmobileAlert?msgId=a{Id}&company={company}&device=d{Id}&user={user}&lat={lat}&lng=-0.5&GPSDateTime=2026-12-01T10:30:00")
    End Function

    Private Function Rows(sql As String, value As String) As List(Of String)
        Dim result As New List(Of String)
        Using db As New SqliteConnection("Data Source=" & IO.Path.Combine(RunDir, "garrivia.db"))
            db.Open()
            Dim command As New SqliteCommand(sql, db)
            command.Parameters.AddWithValue("@value", value)
            Using reader = command.ExecuteReader()
                While reader.Read
                    result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetValue(i).ToString)))
                End While
            End Using
        End Using
        Return result
    End Function

    Private Function DailyLog(folder As String) As String
        ' Path.Combine appends the Windows-style path because it is not rooted on Unix. The day
        ' folder is today's date in invariant ddMMM form, such as 01Dec.
        Return IO.File.ReadAllText(IO.Path.Combine(RunDir, $"c:\temp\{folder}\{Date.Now.ToString("ddMMM", CultureInfo.InvariantCulture)}\DailyLog.txt"))
    End Function

    Private Function MailTo(user As String) As String
        ' Returns the first file in mail/new whose text holds User: followed by the user, or
        ' Nothing when none does.
        Return IO.Directory.GetFiles(IO.Path.Combine(RunDir, "mail", "new")).Select(Function(f) IO.File.ReadAllText(f)).FirstOrDefault(Function(m) m.Contains("User:" & user))
    End Function

    <Fact>
    Sub PingAnswersOK()
        Assert.Equal("{""status"":""OK"",""msgId"":""999""}", GetText("Tracker/ping"))
    End Sub

    <Fact>
    Sub HorsePositionIsLogged()
        Assert.Equal($"{{""status"":""OK"",""msgId"":""h{Id}""}}", GetText($"Tracker/HorsePosition?user=horse{Id}&msgId=h{Id}&x=1.5&y=2&z=3&v=4&a=5&dtGPSDateTime=2026-12-01T10:30:00"))
        ' The log line must start 1.5,2,3,5,4, so a comes before v, which checks the field order
        ' as well as the values.
        Assert.Contains(DailyLog("gartedorHorseData").Split(vbCrLf), Function(l) l.StartsWith("1.5,2,3,5,4,") AndAlso l.EndsWith(",horse" & Id))
    End Sub

    <Fact>
    Sub HomeIndexNeedsAKeyButForTheDemo()
        Assert.Contains("<h1>Acme Ltd</h1>", GetText("Home/Index?Company=Acme%20Ltd&Key=k1"))
        Assert.Contains("Authentication required", GetText("Home/Index?Company=Acme%20Ltd&Key="))
        ' The demo company's page opens with no Key parameter at all.
        Assert.Contains("<h1>Demo Company</h1>", GetText("Home/Index?Company=Demo%20Company"))
    End Sub

    <Fact>
    Sub ReportsReadTheSessionsCompany()
        ' Reports read the company from the session that Home/Index sets. HttpClient keeps the
        ' session cookie between calls because its default handler uses a cookie container.
        GetText("Home/Index?Company=Demo%20Company")
        Dim totals As String = GetText("Tracker/TotalsByUser")
        Assert.Contains("{""c"":[{""v"":""jane.doe""},{""v"":52}]}", totals)
        Assert.Contains("sam.taylor", totals)
        ' jane.doe appears in the all-time totals but not in today's, so the period filter is
        ' tested on rows no test writes.
        Assert.DoesNotContain("jane.doe", GetText("Tracker/TotalsByUserInPeriod?period=today"))
        ' Writes a row under a company of the test's own, Co plus Id. Once the session switches to
        ' Acme Ltd, no report may show Id, which proves each report keeps to the session's
        ' company.
        Update("Co" & Id, "d" & Id, "oth" & Id, 51.5, Date.Now, "1.0", $"{{""f{Id}"":1}}")
        GetText("Home/Index?Company=Acme%20Ltd&Key=k1")
        Assert.DoesNotContain("jane.doe", GetText("Tracker/TotalsByUser"))
        For Each report In {"TotalsByUser", "TotalsByFeature", "DeviceUtilisation", "LiveLocations?maxage=72"}
            Assert.DoesNotContain(Id, GetText("Tracker/" & report))
        Next
    End Sub

    <Fact>
    Sub UpdateStoresANewDeviceAndItsMetrics()
        Assert.Contains($"""msgId"":""m{Id}""", Update("Acme Ltd", "d" & Id, "ann" & Id, 51.5, #12/1/2026 9:00#, "1.0", "{""photos"":3,""notes"":0}"))
        Assert.Equal({$"ann{Id}|51.5|2026-12-01 09:00:00"}, Rows("SELECT username,lat,gpstime FROM tblLocations WHERE deviceid=@value", "d" & Id))
        ' Only photos is stored; the notes feature with count 0 leaves no row in tblMetrics.
        Assert.Equal({"photos|3"}, Rows("SELECT feature,capcount FROM tblMetrics WHERE deviceid=@value", "d" & Id))
        ' Each daily log line starts with company, device, user and lat, separated by commas.
        Assert.Contains($"Acme Ltd,d{Id},ann{Id},51.5,", DailyLog("k-weblogs"))
    End Sub

    <Fact>
    Sub LocationMovesOnlyToANewerNonZeroFix()
        Update("Acme Ltd", "d" & Id, "ann" & Id, 51.5, #12/1/2026 9:00#, "1.0", "")
        ' This fix at 8:00 is older than the stored 9:00 one. The user and app version still
        ' change to bob and 2.0, but lat stays 51.5.
        Update("Acme Ltd", "d" & Id, "bob" & Id, 52.5, #12/1/2026 8:00#, "2.0", "")
        Assert.Equal({$"bob{Id}|2.0|51.5"}, Rows("SELECT username,mobileappver,lat FROM tblLocations WHERE deviceid=@value", "d" & Id))
        ' A newer fix with lat 0 leaves lat at 51.5.
        Update("Acme Ltd", "d" & Id, "bob" & Id, 0, #12/1/2026 10:00#, "2.0", "")
        Assert.Equal({"51.5"}, Rows("SELECT lat FROM tblLocations WHERE deviceid=@value", "d" & Id))
        ' A non-zero fix at 10:00 moves both lat and gpstime.
        Update("Acme Ltd", "d" & Id, "bob" & Id, 53.5, #12/1/2026 10:00#, "2.0", "")
        Assert.Equal({"53.5|2026-12-01 10:00:00"}, Rows("SELECT lat,gpstime FROM tblLocations WHERE deviceid=@value", "d" & Id))
        ' A negative lat counts as non-zero and is taken.
        Update("Acme Ltd", "d" & Id, "bob" & Id, -33.5, #12/1/2026 11:00#, "2.0", "")
        Assert.Equal({"-33.5"}, Rows("SELECT lat FROM tblLocations WHERE deviceid=@value", "d" & Id))
    End Sub

    <Fact>
    Sub AlertMailsTheCompanysContacts()
        ' Rows runs the INSERT so the company has two contacts, and the mail's To line lists them
        ' separated by a comma and a space.
        Rows("INSERT INTO tblCompany (company,emaillist) VALUES (@value,'boss@example.com,ops@example.com')", "Co" & Id)
        Assert.Contains("""status"":""OK""", Alert("Co" & Id, "ann" & Id, 51.5))
        Dim mail As String = MailTo("ann" & Id)
        Assert.Contains("Subject: K-mobile assistance request", mail)
        Assert.Contains("To: boss@example.com, ops@example.com", mail)
        Assert.Contains("Time:2026-12-01 10:30:00", mail)
        ' The map centre is lat and lng with six decimals, so 51.5 gives 51.500000.
        Assert.Contains("center=51.500000,-0.500000", mail)
        ' With lat 0, mail is still sent, but without a static map.
        Alert("Co" & Id, "bob" & Id, 0)
        Assert.DoesNotContain("staticmap", MailTo("bob" & Id))
        Alert("Co" & Id, "dee" & Id, -33.9)
        Assert.Contains("center=-33.900000,-0.500000", MailTo("dee" & Id))
        ' A company with no tblCompany row gets no mail, so MailTo returns Nothing.
        Alert("None" & Id, "cy" & Id, 51.5)
        Assert.Null(MailTo("cy" & Id))
    End Sub

    <Fact>
    Sub TotalsByUserInPeriodKeepsToThePeriod()
        ' The three users are at 00:01 today, noon yesterday, and noon on the same weekday a week
        ' ago.
        Update("Acme Ltd", "d" & Id, "now" & Id, 51.5, Date.Today.AddMinutes(1), "1.0", "{""photos"":1}")
        Update("Acme Ltd", "d" & Id, "yday" & Id, 51.5, Date.Today.AddHours(-12), "1.0", "{""photos"":1}")
        Update("Acme Ltd", "d" & Id, "week" & Id, 51.5, Date.Today.AddDays(-7).AddHours(12), "1.0", "{""photos"":1}")
        GetText("Home/Index?Company=Acme%20Ltd&Key=k1")
        ' The expectations assume weeks start on Monday. On a Monday, yesterday falls in last
        ' week; on any other day it falls in this week. A week ago at noon is always in last week.
        Dim monday As Boolean = Date.Today.DayOfWeek = DayOfWeek.Monday
        Dim expected As New Dictionary(Of String, String) From {{"today", "now"}, {"yesterday", "yday"},
            {"thisweek", If(monday, "now", "now,yday")}, {"lastweek", If(monday, "yday,week", "week")}, {"all", "now,yday,week"}}
        For Each period In expected.Keys
            Dim totals As String = GetText("Tracker/TotalsByUserInPeriod?period=" & period)
            ' Checks which of the three users appear, in a fixed order, against the expected list.
            ' Users from other tests carry other Ids and are not counted.
            Assert.Equal(expected(period), String.Join(",", {"now", "yday", "week"}.Where(Function(u) totals.Contains(u & Id))))
        Next
    End Sub

    <Fact>
    Sub TotalsByFeatureSumsAllButTheFirstNineAsOther()
        ' Ten features, f0 to f9 plus Id, get counts from 100000 to 100009.
        Update("Acme Ltd", "d" & Id, "ann" & Id, 51.5, #12/1/2026 9:00#, "1.0", "{" & String.Join(",", Enumerable.Range(0, 10).Select(Function(i) $"""f{i}{Id}"":{100000 + i}")) & "}")
        GetText("Home/Index?Company=Acme%20Ltd&Key=k1")
        Dim features As String = GetText("Tracker/TotalsByFeature")
        ' Features are listed by descending total, so f9 at 100009 comes first and f9 to f1 fill
        ' the nine named rows.
        Assert.StartsWith($"{{""cols"": [{{""label"":""Feature"",""type"":""string""}},{{""label"":""Total"",""type"":""number""}}],""rows"": [{{""c"":[{{""v"":""f9{Id}""}},{{""v"":100009}}]}}", features)
        Assert.Contains($"f1{Id}", features)
        Assert.DoesNotContain($"f0{Id}", features)
        ' Other must be between 100000 and 199999, that is, f0's 100000 plus the small counts of
        ' other features.
        Assert.Matches("""Other""},{""v"":1\d{5}}]}]}$", features)
    End Sub

    <Fact>
    Sub DeviceReportsShowWhatTheUpdatesStored()
        Update("Acme Ltd", "d" & Id, "ann" & Id, 51.5, Date.Now, "3.1", "{""photos"":4}")
        Update("Acme Ltd", "d" & Id, "ann" & Id, 51.5, Date.Now, "3.1", "")
        GetText("Home/Index?Company=Acme%20Ltd&Key=k1")
        Assert.Contains($"{{""c"":[{{""v"":""d{Id}""}},{{""v"":""ann{Id}""}},{{""v"":""0mins""}},{{""v"":""4pts/day""}},{{""v"":3.1}}]}}", GetText("Tracker/DeviceUtilisation"))
        Assert.Contains($"{{""c"":[{{""v"":51.5}},{{""v"":-0.5}},{{""v"":""ann{Id}""}}]}}", GetText("Tracker/LiveLocations?maxage=72"))
        ' DayOfWeek counts Sunday as 0, so this gives the coming Sunday, or a week ahead on a
        ' Sunday. On a Wednesday (3), for example, it adds 4 days.
        Dim nextWeek As Date = Date.Today.AddDays(7 - Date.Today.DayOfWeek)
        ' The last OverallProgress row must show that date in ddMMM form, with the sum of all
        ' capcounts captured before it, read straight from the database.
        Dim total As String = Rows("SELECT SUM(capcount) FROM tblMetrics WHERE captureddate < @value", nextWeek.ToString("yyyy-MM-dd"))(0)
        Assert.EndsWith($"{{""c"":[{{""v"":""{nextWeek:ddMMM}""}},{{""v"":{total}}}]}}]}}", GetText("Tracker/OverallProgress"))
    End Sub
End Class

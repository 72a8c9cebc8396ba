''' <summary>
''' Starts the site with start.sh, as a user does, and sets SiteSettings in the stand-in's database.
''' </summary>
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Root is four directories above the test binaries. LogFile is the file CGlobal.Log appends to
    ''' when src is the application root, so the tests can watch the site's logging from outside.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Public Shared ReadOnly LogFile As String = Path.Combine(Root, "src/App_Data/Log.txt")
    ''' <summary>
    ''' The site is launched while the fields initialise, before the constructor body runs, so the
    ''' constructor only has to wait for it to answer.
    ''' </summary>
    Private ReadOnly start As Process = Process.Start(New ProcessStartInfo("bash", "start.sh") With {.WorkingDirectory = Root, .UseShellExecute = False})

    Public Sub New()
        ' Polls the home page up to 90 times, 2 seconds apart, which allows about three minutes.
        ' After 90 failures the constructor returns without throwing, so the first request in a
        ' test then fails instead.
        For attempt As Integer = 1 To 90
            Try
                Page()
                Return
            Catch ex As WebException
                Threading.Thread.Sleep(2000)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' With no language given, no Accept-Language header is sent and the site uses its default
    ''' culture. A non-success status surfaces as a WebException, which is what the constructor's
    ''' retry loop catches.
    ''' </summary>
    Public Function Page(Optional language As String = Nothing) As String
        Using client As New WebClient
            If language IsNot Nothing Then client.Headers("Accept-Language") = language
            Return client.DownloadString("http://127.0.0.1:8090/Default.aspx")
        End Using
    End Function

    Public Sub Sql(text As String, ParamArray values As Object())
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(Root, ".run/site.db")), command As New SqliteCommand(text, connection)
            connection.Open()
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Makes SiteSettings anew with the given (Sitename, DeviceType) pairs as its rows, each with a modem phone number.</summary>
    Public Sub SetRows(ParamArray pairs As String())
        ' The table is dropped and rebuilt from the site's own schema script, so each test sees
        ' exactly its given rows. The VALUES list relies on that script's column order.
        Sql("DROP TABLE IF EXISTS SiteSettings")
        Sql(File.ReadAllText(Path.Combine(Root, "src/App_Data/SiteSettings.sql")))
        ' Pairs are taken two at a time, so SetRows("First", "WFM;", "Second", "WFM;") inserts two
        ' rows.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            Sql("INSERT INTO SiteSettings VALUES (@p0, '555-0100', @p1)", pairs(i), pairs(i + 1))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM to the bash process running start.sh, waits for kill itself, then waits
        ' for the shell to exit.
        Process.Start("kill", "-TERM " & start.Id).WaitForExit()
        start.WaitForExit()
    End Sub
End Class

''' <summary>
''' IClassFixture gives every fact one shared Site, so the server starts once. State carries over
''' between facts, which is why each fact resets SiteSettings itself.
''' </summary>
Public Class SiteTests
    Implements IClassFixture(Of Site)

    Private ReadOnly site As Site
    ''' <summary>
    ''' The seven sections with empty href and title, as the menu stands before the site fills it
    ''' in. The failure cases expect it unchanged.
    ''' </summary>
    Private Shared ReadOnly MarkupMenu As String = "<ul>" & String.Concat(
        {"Readings", "Status", "Graph", "Reports", "Table", "Alarm History", "Configuration"}.Select(Function(text) "<li><a href="""" title="""">" & text & "</a></li>")) & "</ul>"

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    Private Shared Function Label(page As String) As String
        ' The non-greedy group takes the first label span's inner text. Without a match the result
        ' is an empty string.
        Return Regex.Match(page, "<span id=""ctl00_Label1"">(.*?)</span>").Groups(1).Value
    End Function

    Private Shared Function Menu(page As String) As String
        ' The greedy match runs from the first <ul> to the last </ul>, so nested lists are
        ' included. Because '.' does not cross line breaks, the whole menu must render on one
        ' line.
        Return Regex.Match(page, "<ul>.*</ul>").Value
    End Function

    Private Shared Function LogLines() As String()
        ' A missing log counts as zero lines, so the first logged error still shows as one added
        ' line.
        Return If(File.Exists(Site.LogFile), File.ReadAllLines(Site.LogFile), {})
    End Function

    ''' <summary>Asserts that fetching the page adds exactly one line to the log, holding each given text.</summary>
    Private Function PageLoggingOneLine(language As String, ParamArray texts As String()) As String
        ' Only the last line is checked, so this assumes nothing else logs between the two reads.
        Dim before As Integer = LogLines().Length
        Dim page As String = site.Page(language)
        Dim lines As String() = LogLines()
        Assert.Equal(before + 1, lines.Length)
        For Each text As String In texts
            Assert.Contains(text, lines.Last())
        Next
        Return page
    End Function

    <Fact>
    Public Sub FailedReadIsLoggedAndTheFrameKeepsItsMarkup()
        ' With the table gone, the site's read fails. The log line must name the method, the
        ' application, the source file and the table, and the label falls back to Monitoring.
        site.Sql("DROP TABLE IF EXISTS SiteSettings")
        Dim page As String = PageLoggingOneLine(Nothing, "Page_Load() Error", "WGRWebApp", "Masterpage.master.vb", "SiteSettings")
        Assert.Equal("Monitoring", Label(page))
        Assert.Equal(MarkupMenu, Menu(page))
    End Sub

    <Fact>
    Public Sub LabelShowsTheLastRowsSiteName()
        ' With several rows, the last row's name wins. A NULL Sitename gives the Monitoring
        ' default.
        site.SetRows("Plant North", "WFM;")
        Assert.Equal("Plant North", Label(site.Page()))
        site.SetRows("First", "WFM;", "Second", "WFM;")
        Assert.Equal("Second", Label(site.Page()))
        site.SetRows(Nothing, "WFM;")
        Assert.Equal("Monitoring", Label(site.Page()))
    End Sub

    <Fact>
    Public Sub OneTypeLinksEachSectionStraightToItsPage()
        ' With a single type, each section links straight to that type's page with no submenu, and
        ' Reports is absent.
        site.SetRows("S", "WFM;")
        Assert.Equal("<ul><li><a href=""/Default_Freezer.aspx"" title="""">Readings</a></li><li><a href=""/NodeStatus.aspx"" title="""">Status</a></li>" &
                     "<li><a href=""/Graph_Freezer.aspx"" title="""">Graph</a></li><li><a href=""/Table_Freezer.aspx"" title="""">Table</a></li>" &
                     "<li><a href=""/AlarmHistory_Freezer.aspx"" title="""">Alarm History</a></li>" &
                     "<li><a href=""/NodeConfig.aspx?DeviceDetail=WFM"" title="""">Configuration</a></li></ul>", Menu(site.Page()))
    End Sub

    <Fact>
    Public Sub SeveralTypesGetOneEntryEachAndTheSectionLinksToTheFirst()
        ' DeviceType is a semicolon-separated list. Each section gets one submenu entry per type
        ' and links to the first type's page. Only WSTM adds a report, and WBC is shown as WBCM.
        site.SetRows("S", "WGR/WTR;WSTM;WBC;")
        Dim menu As String = SiteTests.Menu(site.Page())
        Assert.Contains("<li><a href=""/Default_WGR.aspx"" title="""">Readings</a><ul><li><a href=""/Default_WGR.aspx"" title="""">WGR/WTR</a></li>" &
                        "<li><a href=""/Default_ST.aspx"" title="""">WSTM</a></li><li><a href=""/Default_UPS_Current.aspx"" title="""">WBCM</a></li></ul></li>", menu)
        Assert.Contains("<li><a href="""" title="""">Reports</a><ul><li><a href=""/ExeSummary_ST.aspx"" title=""Display Steam trap  Executive Summary Report"">WSTM</a></li></ul></li>", menu)
        Assert.Contains("<li><a href=""/NodeConfig.aspx?DeviceDetail=WGR"" title="""">Configuration</a><ul>" &
                        "<li><a href=""/NodeConfig.aspx?DeviceDetail=WGR"" title=""Display WGR/WTR Node Configuration data"">WGR/WTR</a></li>" &
                        "<li><a href=""/NodeConfig.aspx?DeviceDetail=WSTM"" title=""Display Steam Trap Nodes Configuration data"">WSTM</a></li>" &
                        "<li><a href=""/NodeConfig.aspx?DeviceDetail=WBC"" title=""Display Battery Bank current Configuration data"">WBCM</a></li></ul></li>", menu)
    End Sub

    <Fact>
    Public Sub NoRowOrAnEmptyListBuildsTheWgrWtrMenu()
        ' No rows and an empty DeviceType must produce the same menu, with only WGR/WTR under an
        ' unlinked Readings and no Reports.
        site.SetRows()
        Dim menu As String = SiteTests.Menu(site.Page())
        Assert.Contains("<li><a href="""" title="""">Readings</a><ul><li><a href=""/Default_WGR.aspx"" title="""">WGR/WTR</a></li></ul></li>", menu)
        Assert.DoesNotContain(">Reports<", menu)
        site.SetRows("S", "")
        Assert.Equal(menu, SiteTests.Menu(site.Page()))
    End Sub

    <Fact>
    Public Sub PostbackKeepsTheTrimmedMenu()
        site.SetRows("S", "WFM;")
        Dim page As String = site.Page()
        Dim form As New Specialized.NameValueCollection
        ' Collects the hidden fields, view state among them, so the post restores the menu from
        ' view state. The pattern expects the attributes in the order type, name, id, value.
        For Each field As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            form(field.Groups(1).Value) = Web.HttpUtility.HtmlDecode(field.Groups(2).Value)
        Next
        Using client As New WebClient
            Dim postback As String = Text.Encoding.UTF8.GetString(client.UploadValues("http://127.0.0.1:8090/Default.aspx", form))
            Assert.Equal(Menu(page), Menu(postback))
        End Using
    End Sub

    <Fact>
    Public Sub VisitorsLanguageFormatsTheDate()
        site.SetRows("S", "WFM;")
        ' The date must follow the requested culture, and without a header it follows this
        ' process's culture. An unknown tag like xx-ZZ is expected to be logged and to leave the
        ' markup defaults.
        Assert.Contains(Date.Now.ToString("d", New CultureInfo("de-DE")), site.Page("de-DE"))
        Assert.Contains(Date.Now.ToString("d"), site.Page())
        Dim page As String = PageLoggingOneLine("xx-ZZ", "Page_Load() Error", "xx-ZZ")
        Assert.Equal("Monitoring", Label(page))
        Assert.Equal(MarkupMenu, Menu(page))
    End Sub
End Class

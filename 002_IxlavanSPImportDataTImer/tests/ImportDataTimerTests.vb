Imports Microsoft.SharePoint
Imports Xunit
Imports Ixlavan.SP.ImportDataTImer
Imports Ixlavan.SP.ImportDataTImer.Extensions

''' <summary>
''' Checks the import timer job registered straight on the web application, where each run is kept
''' as an item in the ImportDataTimerResults list. RunTimer makes a new job, registers it with
''' Update and executes it on the first content database. The facts then read the destination,
''' results, history and settings lists. A results item's ID is the Title of that run's history
''' entries, and the settings item links to the results filtered by its own title. Logger and
''' Logger2 are also driven by hand.
''' </summary>
Public Class ImportDataTimerTests

    ''' <summary>Registers the job on the site's web application and runs it on the content database, as the farm does.</summary>
    Private Shared Sub RunTimer()
        Dim site As New SPSite("http://localhost")
        Dim job As New ImportDataTimerJob(ImportDataTimerJob.JOB_NAME, site.WebApplication)
        job.Update()
        ' Only the first content database runs here; the fact with two databases calls Execute on
        ' each of them itself.
        job.Execute(site.WebApplication.ContentDatabases(0).Id)
    End Sub

    Private Shared Function Results(ByVal web As SPWeb, ByVal title As String) As List(Of SPListItem)
        Return Items(web, "ImportDataTimerResults").FindAll(Function(r) r("Title") = title)
    End Function

    <Fact>
    Public Sub TimerRunImportsDueItemsAndRecordsEachRunInResults()
        Sql("DROP TABLE IF EXISTS p2_products; CREATE TABLE p2_products (sku VARCHAR(9), name VARCHAR(30), price VARCHAR(9));
             INSERT INTO p2_products VALUES ('A1', 'Widget', '5'), ('B2', 'Gadget', NULL)")
        Dim web As SPWeb = Load(Products, Settings(
            Setting("Products", "SELECT sku AS UniqueField, name AS Title, price AS Price FROM p2_products", logging:="Information"),
            Setting("Later", "SELECT 1", dateFilter:="29991231000000")))

        RunTimer()
        ' B2's NULL price leaves Price empty, hence the trailing space.
        Assert.Equal({"A1 Widget 5", "B2 Gadget "}, Rows(web))
        Dim result As SPListItem = Assert.Single(Items(web, "ImportDataTimerResults"))
        Assert.Equal("Products", result("Title"))
        Assert.True(IsDate(result("Started")) AndAlso IsDate(result("Finished")))
        ' Result is a URL value written as 'url, description': first the history view filtered by
        ' this results item's ID, then the outcome; a success leaves Result Message empty.
        Assert.Equal("/Lists/ImportDataTimerHistory/AllItems.aspx?FilterField1=Title&FilterValue1=" & result.ID & ", Success", result("Result"))
        Assert.Equal("", result("Result Message"))
        Assert.All(Items(web, "ImportDataTimerHistory"), Sub(entry) Assert.Equal(result.ID.ToString(), entry("Title")))
        ' At Information level the values read are not listed; the log says why instead.
        Assert.Contains("Information: Skipping showing values because History Level is not set to 'Verbose'", History(web))
        Assert.DoesNotContain(History(web), Function(h) h.StartsWith("Verbose"))
        Dim settingsItem As SPListItem = Items(web, "ImportDataTimerSettings")(0)
        Dim recurrence As New SPFieldMultiColumnValue(settingsItem("Recurrence"))
        Assert.True(IsDate(recurrence(8)))
        ' Last Occurrence Result links to every result of this setting, with the newest Started
        ' first.
        Assert.Equal("/Lists/ImportDataTimerResults/AllItems.aspx?FilterField1=Title&FilterValue1=Products&&SortField=Started&SortDir=Desc, Success", settingsItem("Last Occurrence Result"))
        Assert.Null(LastResult(web, "Later").Url)
        ' Later is not due, so it gets neither a link nor a results item.
        Assert.Empty(Results(web, "Later"))

        Sql("UPDATE p2_products SET price = '6' WHERE sku = 'A1'")
        RunTimer()
        Assert.Equal({"A1 Widget 6", "B2 Gadget "}, Rows(web))
        ' Each run adds its own results item, and the first one is kept.
        Assert.Equal(2, Results(web, "Products").Count)
    End Sub

    <Fact>
    Public Sub OdbcProviderReadsMariaDb()
        Sql("DROP TABLE IF EXISTS p2_odbc; CREATE TABLE p2_odbc (sku VARCHAR(9), name VARCHAR(30)); INSERT INTO p2_odbc VALUES ('D4', 'Doohickey')")
        Dim web As SPWeb = Load(Products, Settings(Setting("Odbc", "SELECT sku AS UniqueField, name AS Title FROM p2_odbc", provider:="odbc")))
        RunTimer()
        Assert.Equal({"D4 Doohickey "}, Rows(web))
        Assert.Equal("Success", LastResult(web, "Odbc").Description)
    End Sub

    <Fact>
    Public Sub UserColumnsTakeTheFirstMatchAndKeepTheOldValueWithoutOne()
        Sql("DROP TABLE IF EXISTS p2_owners; CREATE TABLE p2_owners (sku VARCHAR(9), owner VARCHAR(30)); INSERT INTO p2_owners VALUES ('U1', 'ann'), ('U2', '3'), ('U3', 'zed'), ('U4', '')")
        ' U3 already holds Ann Smith as owner, so the unknown 'zed' in its source row must keep
        ' that value.
        Dim web As SPWeb = Load(ProductsWith(<Item ID="1"><Value Field="UniqueField">U3</Value><Value Field="Owner">1;#Ann Smith</Value></Item>), Settings(Setting("Owners", "SELECT sku AS UniqueField, owner AS Owner FROM p2_owners")))
        RunTimer()
        Dim owners As Dictionary(Of String, String) = Items(web, "Products").ToDictionary(Function(i) CStr(i("UniqueField")), Function(i) CStr(i("Owner")))
        ' 'ann' takes the first user it matches, Ann Smith (ID 1), and '3' gives user 3.
        Assert.Equal("1;#Ann Smith", owners("U1"))
        Assert.Equal("3;#Bob Stone", owners("U2"))
        Assert.Equal("1;#Ann Smith", owners("U3"))
        ' An empty source value clears Owner, unlike an unknown user.
        Assert.Null(owners("U4"))
    End Sub

    <Fact>
    Public Sub InvalidSettingsFailWithTheirReasonAndListsAreFoundByUrlIdOrTitle()
        Dim references As String() = {"Staff", "http://localhost/hr/Lists/Staff", "/hr/Lists/Staff", "hr/Lists/Staff", StaffId.ToString()}
        Dim invalid As XElement() = {
            Setting("NoList", "SELECT 'X' AS UniqueField", destination:="Nowhere"),
            Setting("NoProvider", "SELECT 'X' AS UniqueField", provider:="sybase"),
            Setting("NoLevel", "SELECT 'X' AS UniqueField", logging:="Debug")}
        ' Each of the five references gets a setting that imports the reference itself as
        ' UniqueField into that destination, so the Staff items show which references resolved, in
        ' settings order.
        Dim web As SPWeb = Load(Products, Settings(invalid.Concat(From r In references Select Setting(r, "SELECT '" & r & "' AS UniqueField", destination:=r)).ToArray()))
        RunTimer()

        Assert.Equal(references, web.Site.AllWebs.Last().Lists.TryGetList("Staff").Items.Select(Function(i) CStr(i("UniqueField"))))
        ' Reasons: a destination that can't be found, the unknown provider 'sybase', and the
        ' logging level Debug, which the message names.
        For Each reason As String() In {({"NoList", "Cannot find list."}), ({"NoProvider", "Provider type was not found."}), ({"NoLevel", "Debug"})}
            Dim result As SPListItem = Assert.Single(Results(web, reason(0)))
            Assert.EndsWith(", Failed", result("Result"))
            ' A failed validation stops before any reading: the results item says so, and its
            ' Critical history entry begins 'Setting failed to validate.' and names the reason.
            Assert.Equal("Failed at start of execution.", result("Result Message"))
            Dim entry As SPListItem = Items(web, "ImportDataTimerHistory").Single(Function(h) h("Title") = result.ID.ToString())
            Assert.Equal("Critical", entry("Log Level"))
            Assert.StartsWith("Setting failed to validate.", entry("Message"))
            Assert.Contains(reason(1), entry("Message"))
            Dim settingsItem As SPListItem = Items(web, "ImportDataTimerSettings").First(Function(i) i("Title") = reason(0))
            Dim recurrence As New SPFieldMultiColumnValue(settingsItem("Recurrence"))
            ' Recurrence still gets its date when validation fails.
            Assert.True(IsDate(recurrence(8)))
            Assert.Equal("Failed", LastResult(web, reason(0)).Description)
        Next
    End Sub

    <Fact>
    Public Sub EachContentDatabaseRunsOnItsOwnListsAfterAFailedRun()
        ' A Recurrence of fewer than nine columns can't be stamped, so the first database's run fails.
        Dim broken As XElement = Setting("Broken", "SELECT 'B1' AS UniqueField")
        broken.Elements().First(Function(v) v.@Field = "Recurrence").Value = ";#Hourly;#1;#"
        ' The second database's site lies below the server's root and names its list by server-relative URL.
        Dim references As String() = {"/sites/x/Lists/Jobs", "sites/x/Lists/Jobs"}
        LoadFarm(FarmWith(<Site Url="http://localhost"><Web Url="/"><%= Products %><%= Settings(broken) %></Web></Site>,
                          OtherSite(Settings((From r In references Select Setting(r, "SELECT '" & r & "' AS UniqueField", destination:=r)).ToArray()))))
        Dim site As New SPSite("http://localhost")
        Dim job As New ImportDataTimerJob(ImportDataTimerJob.JOB_NAME, site.WebApplication)
        ' The failure on the first database escapes Execute instead of being logged; the same job
        ' object then runs the second database.
        Assert.ThrowsAny(Of Exception)(Sub() job.Execute(site.WebApplication.ContentDatabases(0).Id))
        job.Execute(site.WebApplication.ContentDatabases(1).Id)

        Dim other As SPWeb = New SPSite("http://localhost/sites/x").OpenWeb()
        Assert.Equal(references, Items(other, "Jobs").Select(Function(i) CStr(i("UniqueField"))))
        ' The site being run holds its own results list, with one item for each of its two
        ' settings.
        Assert.Equal(2, Items(other, "ImportDataTimerResults").Count)

        ' A content database whose site has no settings list is passed over.
        LoadFarm(FarmWith(<Site Url="http://localhost"><Web Url="/"/></Site>), False)
        ' Finishing without an exception is the whole check here.
        RunTimer()
    End Sub

    <Fact>
    Public Sub MajorVersionFileOfANewDocumentIsItsFirstDraft()
        Dim web As SPWeb = Load(<List Title="Docs" Url="Docs" Type="DocumentLibrary" EnableVersioning="true"><Item ID="1"><Version Label="0.1" Level="Draft"/></Item></List>)
        Dim document As SPListItem = Items(web, "Docs")(0)
        ' With only draft 0.1 and no published major version, the item's current file is what
        ' comes back.
        Assert.Same(document.File, document.GetMajorVersionFile())
    End Sub

    <Fact>
    Public Sub SqlFailingPartWayKeepsTheRowsBeforeIt()
        Dim item As XElement = Setting("Partial", "SELECT id AS UniqueField, IF(id = 3, (SELECT 1 UNION SELECT 2), 'ok') AS Title FROM (SELECT 1 id UNION SELECT 2 UNION SELECT 3) t")
        ' MySql.Data reports the error of row 3 only when the command times out.
        item.Elements().First(Function(v) v.@Field = "Connection String").Value &= ";Default Command Timeout=2"
        Dim web As SPWeb = Load(Products, Settings(item))
        RunTimer()
        ' Rows 1 and 2 stay imported although the run is Failed; the message names record number
        ' 2, while the failing source row is the third.
        Assert.Equal({"1 ok ", "2 ok "}, Rows(web))
        Dim result As SPListItem = Assert.Single(Results(web, "Partial"))
        Assert.EndsWith(", Failed", result("Result"))
        Assert.Equal("Failed at reading record number 2.", result("Result Message"))
        ' The failure is also logged as Critical under the setting's title.
        Assert.Contains("Critical: Failed to process job name 'Partial'.", History(web))
    End Sub

    <Fact>
    Public Sub LoggerKeepsItsLevelCutsLongEntriesAndTracesFailedWrites()
        Dim web As SPWeb = Load()
        Dim resultsList As SPList = web.Lists.TryGetList("ImportDataTimerResults")
        Using logger As New Logger("Manual", LogLevel.Information, resultsList, web.Lists.TryGetList("ImportDataTimerHistory"))
            logger.AddHistory(LogLevel.Verbose, "hidden")
            logger.AddHistory(LogLevel.Information, New String("x"c, 300))
        End Using
        ' Only the Information entry is written, its message cut from 300 to 230 characters; the
        ' Verbose one is below the logger's level.
        Assert.Equal({"Information: " & New String("x"c, 230)}, History(web))

        Dim trace As New IO.StringWriter()
        Dim standardError As IO.TextWriter = Console.Error
        ' The stub's trace service writes to standard error, so capturing it makes the trace line
        ' readable here.
        Console.SetError(trace)
        Try
            ' The settings list has no Log Level field, so writing the entry fails.
            Using logger As New Logger("Broken", LogLevel.Information, resultsList, web.Lists.TryGetList("ImportDataTimerSettings"))
                logger.AddHistory(LogLevel.Critical, "lost")
            End Using
        Finally
            ' It is restored in Finally so that a failing write can't leave later facts writing
            ' into this buffer.
            Console.SetError(standardError)
        End Try
        ' The failed history write doesn't escape the Using block; it becomes a trace line naming
        ' the job.
        Assert.Contains("ImportDataTimerJob: ex, JobName=Broken", trace.ToString())
    End Sub

    <Fact>
    Public Sub Logger2RecordsAResultWithPlainTextOutcome()
        Dim web As SPWeb = Load()
        Using logger As New Logger2(7, "Manual", LogLevel.Information, web.Lists.TryGetList("ImportDataTimerResults"), web.Lists.TryGetList("ImportDataTimerHistory"))
            logger.AddHistory(LogLevel.Information, "step")
            logger.Result = "Done"
            logger.ResultMessage = "All rows read."
        End Using
        Dim result As SPListItem = Assert.Single(Items(web, "ImportDataTimerResults"))
        ' Result and Result Message are stored as given, as plain text.
        Assert.Equal({"Manual", "Done", "All rows read."}, {result("Title"), result("Result"), result("Result Message")})
        Assert.True(IsDate(result("Started")) AndAlso IsDate(result("Finished")))
        ' The single history entry is titled with the results item's ID, as in a timer run.
        Assert.Equal(result.ID.ToString(), Assert.Single(Items(web, "ImportDataTimerHistory"))("Title"))
    End Sub

End Class

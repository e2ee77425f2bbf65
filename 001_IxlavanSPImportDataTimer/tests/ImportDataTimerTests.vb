Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Xunit
Imports Ixlavan.SP.ImportDataTimer
Imports Ixlavan.SP.ImportDataTimer.Extensions

''' <summary>
''' Checks the import timer end to end against lists held in memory and source tables in MariaDB.
''' RunTimer activates the import feature, runs each registered job on the first content database
''' and deactivates the feature again. The facts then read back the destination list, the settings
''' item and the history list, whose entries read as 'Level: Message'.
''' </summary>
Public Class ImportDataTimerTests

    ''' <summary>Activates the import feature on the site, runs its jobs on the content database and deactivates it.</summary>
    Private Shared Sub RunTimer()
        Dim site As New SPSite("http://localhost")
        Dim properties As New SPFeatureReceiverProperties With {.Feature = New SPFeature With {.Parent = site}}
        Dim receiver As New IxlavanImportTimerJobEventReceiver()
        receiver.FeatureActivated(properties)
        ' The collection is enumerated over a copy, so removals during a run don't disturb the
        ' loop; each job runs on the first content database only.
        For Each job As SPJobDefinition In site.WebApplication.JobDefinitions
            job.Execute(site.WebApplication.ContentDatabases(0).Id)
        Next
        ' Deactivation removes every job of the import job's name, so none of them outlives the
        ' call.
        receiver.FeatureDeactivating(properties)
    End Sub

    <Fact>
    Public Sub FeaturesInstallTheHourlyJobAndRemoveEveryJobOfItsName()
        Load()
        Dim site As New SPSite("http://localhost")
        Dim properties As New SPFeatureReceiverProperties With {.Feature = New SPFeature With {.Parent = site}}
        Dim jobs As SPJobDefinitionCollection = site.WebApplication.JobDefinitions
        Dim queryFeature As New IxlavanQueryTimerEventReceiver()
        queryFeature.FeatureActivated(properties)
        ' The query feature registers no job of its own.
        Assert.Equal(0, jobs.Count)

        Dim importFeature As New IxlavanImportTimerJobEventReceiver()
        importFeature.FeatureActivated(properties)
        ' A second activation must not add a second job: exactly one remains.
        importFeature.FeatureActivated(properties)
        Dim job As SPJobDefinition = Assert.Single(jobs)
        Assert.Equal("ImportDataTimerJob", job.Name)
        Dim schedule As SPHourlySchedule = Assert.IsType(Of SPHourlySchedule)(job.Schedule)
        Assert.Equal({0, 5}, {schedule.BeginMinute, schedule.EndMinute})

        ' This name differs from the import job's only in case; with OtherJob the count reaches 3,
        ' and the query feature's deactivation removes none of them.
        Call New ImportDataTimerJob("importdatatimerjob", site.WebApplication).Update()
        Call New ImportDataTimerJob("OtherJob", site.WebApplication).Update()
        queryFeature.FeatureDeactivating(properties)
        Assert.Equal(3, jobs.Count)
        importFeature.FeatureDeactivating(properties)
        ' The import feature's deactivation removes both case variants and leaves OtherJob, so
        ' names are compared without regard to case.
        Assert.Equal("OtherJob", Assert.Single(jobs).Name)
    End Sub

    <Fact>
    Public Sub TimerRunImportsDueItemsThenUpdatesOnlyChangedRows()
        Sql("DROP TABLE IF EXISTS p1_products; CREATE TABLE p1_products (sku VARCHAR(9), name VARCHAR(30), price VARCHAR(9));
             INSERT INTO p1_products VALUES ('A1', 'Widget', '5'), ('B2', 'Gadget', '7')")
        ' Only Products is due: Inactive is switched off by its status, and Later's date filter
        ' lies far in the future.
        Dim web As SPWeb = Load(Products, Settings(
            Setting("Products", "SELECT sku AS UniqueField, name AS Title, price AS Price FROM p1_products", logging:="Information"),
            Setting("Inactive", "SELECT 1", status:="Inactive"),
            Setting("Later", "SELECT 1", dateFilter:="29991231000000")))

        RunTimer()
        ' Each row joins UniqueField, Title and Price with single spaces, and an empty field
        ' leaves an empty slot.
        Assert.Equal({"A1 Widget 5", "B2 Gadget 7"}, Rows(web))
        Dim settingsItem As SPListItem = Items(web, "ImportDataTimerSettings")(0)
        Dim result As SPFieldUrlValue = LastResult(web, "Products")
        Assert.Equal("Success", result.Description)
        Assert.StartsWith("Imported 2 records in ", settingsItem("Last Occurrence Message"))
        Dim recurrence As New SPFieldMultiColumnValue(settingsItem("Recurrence"))
        ' The run writes a date into the ninth column (index 8) of Recurrence.
        Assert.True(IsDate(recurrence(8)))
        ' The result URL ends in '=' and the run's id; each history entry of the run carries that
        ' id and links back to the settings list.
        Dim runId As String = result.Url.Substring(result.Url.LastIndexOf("=") + 1)
        Assert.All(Items(web, "ImportDataTimerHistory"), Sub(entry)
                                                             Assert.Equal(runId, entry("Result Id"))
                                                             Assert.Equal("http://localhost/lists/ImportDataTimerSettings/, Settings List", entry("Parent Result"))
                                                         End Sub)
        Assert.Contains("Information: Opening connection.", History(web))
        Assert.DoesNotContain(History(web), Function(h) h.StartsWith("Verbose"))
        ' Settings that are not due keep an empty result URL.
        Assert.Null(LastResult(web, "Inactive").Url)
        Assert.Null(LastResult(web, "Later").Url)

        Sql("UPDATE p1_products SET price = '6' WHERE sku = 'A1'; INSERT INTO p1_products VALUES ('C3', 'Gizmo', '9')")
        RunTimer()
        Assert.Equal({"A1 Widget 6", "B2 Gadget 7", "C3 Gizmo 9"}, Rows(web))
        ' C3 is the one added item and A1 the one updated item, with one changed field, Price; B2
        ' is unchanged and is not counted.
        Assert.Contains("Information: Added 1 new items, updated 1 existing items, updated 1 total fields.", History(web))
    End Sub

    <Fact>
    Public Sub OdbcProviderReadsMariaDb()
        Sql("DROP TABLE IF EXISTS p1_odbc; CREATE TABLE p1_odbc (sku VARCHAR(9), name VARCHAR(30)); INSERT INTO p1_odbc VALUES ('D4', 'Doohickey')")
        Dim web As SPWeb = Load(Products, Settings(Setting("Odbc", "SELECT sku AS UniqueField, name AS Title FROM p1_odbc", provider:="odbc")))
        RunTimer()
        Assert.Equal({"D4 Doohickey "}, Rows(web))
        Assert.Equal("Success", LastResult(web, "Odbc").Description)
    End Sub

    <Fact>
    Public Sub UserColumnsMatchExactlyFirstThenByPrefixAndUnknownUsersOnlyWarn()
        Sql("DROP TABLE IF EXISTS p1_owners; CREATE TABLE p1_owners (sku VARCHAR(9), owner VARCHAR(30));
             INSERT INTO p1_owners VALUES ('U1', 'ann'), ('U2', 'contoso\\ann'), ('U3', 'bo'), ('U4', '3'), ('U5', 'zed'), ('U6', NULL)")
        Dim web As SPWeb = Load(Products, Settings(Setting("Owners", "SELECT sku AS UniqueField, owner AS Owner FROM p1_owners")))
        RunTimer()
        ' Per row: 'ann' matches user 2 (Ann) exactly, ahead of Ann Smith, whom it matches as a
        ' prefix; 'contoso\ann' gives user 1; 'bo' gives Bob Stone by prefix; '3' gives user 3;
        ' 'zed' and NULL leave Owner empty.
        Assert.Equal({"2;#Ann", "1;#Ann Smith", "3;#Bob Stone", "3;#Bob Stone", Nothing, Nothing}, Items(web, "Products").Select(Function(i) i("Owner")))
        ' An unknown user only logs a warning with its record number, 5 for the fifth row, and the
        ' run still ends in Success.
        Assert.Contains("Warning: Record number: 5Could not find user:zed.", History(web))
        Assert.Equal("Success", LastResult(web, "Owners").Description)
    End Sub

    <Fact>
    Public Sub TestModeAddsOneNewItemWithGuidsAndLogsEverything()
        Sql("DROP TABLE IF EXISTS p1_test; CREATE TABLE p1_test (sku VARCHAR(9), name VARCHAR(30)); INSERT INTO p1_test VALUES ('A1', 'Widget'), ('B2', 'Gadget')")
        ' Test status overrides both the Error logging level and the future date filter: the
        ' setting runs and logs at VerboseDebug.
        Dim web As SPWeb = Load(ProductsWith(<Item ID="1"><Value Field="UniqueField">A1</Value><Value Field="Title">Old</Value></Item>), Settings(Setting("Trial", "SELECT sku AS UniqueField, name AS Title FROM p1_test", status:="Test", logging:="Error", dateFilter:="29991231000000")))
        RunTimer()
        Dim productItems As List(Of SPListItem) = Items(web, "Products")
        Assert.Equal(2, productItems.Count)
        ' A1 keeps its old title because a test run updates nothing; it adds one item whose Title
        ' and UniqueField are fresh GUIDs, hence 1 added and 0 updated.
        Assert.Equal("A1 Old ", Rows(web)(0))
        Assert.True(Guid.TryParse(productItems(1)("Title"), Nothing) AndAlso Guid.TryParse(productItems(1)("UniqueField"), Nothing))
        Assert.Contains(History(web), Function(h) h.StartsWith("VerboseDebug: Timer version number"))
        Assert.Contains("Information: Added 1 new items, updated 0 existing items, updated 0 total fields.", History(web))
        Assert.Equal("Success", LastResult(web, "Trial").Description)
    End Sub

    <Fact>
    Public Sub ClosingTheLoggerDeletesOnlyThisJobsExpiredHistory()
        Dim web As SPWeb = Load(Products, Settings(Setting("Products", "SELECT 'A1' AS UniqueField")),
            <List Title="ImportDataTimerHistory" Url="Lists/ImportDataTimerHistory">
                <Item ID="1"><Value Field="Title">Products</Value><Value Field="Message">expired</Value><Value Field="Created">2000-01-01T00:00:00</Value></Item>
                <Item ID="2"><Value Field="Title">Other</Value><Value Field="Message">other job</Value><Value Field="Created">2000-01-01T00:00:00</Value></Item>
                <Item ID="3"><Value Field="Title">Products</Value><Value Field="Message">recent</Value><Value Field="Created"><%= Date.Today.AddDays(-29).ToString("s") %></Value></Item>
            </List>)
        RunTimer()
        Dim messages As String() = History(web)
        ' Only the first entry goes, since it is this job's and past retention; the other job's
        ' entry and the 29-day-old one stay, so the count logged is 1.
        Assert.DoesNotContain(": expired", messages)
        Assert.Contains(": other job", messages)
        Assert.Contains(": recent", messages)
        Assert.Contains("Information: Removed 1 records from the ImportDataTimerHistory list per retention setting.", messages)
    End Sub

    <Fact>
    Public Sub FailingItemsAreMarkedFailedWithACriticalEntryAndTheNextItemStillRuns()
        Dim web As SPWeb = Load(Products, Settings(
            Setting("Provider", "SELECT 'X1' AS UniqueField", provider:="sybase"),
            Setting("BadSql", "SELEC nothing"),
            Setting("Column", "SELECT 'X1' AS UniqueField, 'red' AS Colour"),
            Setting("Good", "SELECT 'G1' AS UniqueField")))
        ' Failures are caught per setting: the three bad ones end Failed, yet Good still imports.
        RunTimer()
        Dim settingsItems As List(Of SPListItem) = Items(web, "ImportDataTimerSettings")
        For Each title As String In {"Provider", "BadSql", "Column"}
            Dim item As SPListItem = settingsItems.First(Function(i) i("Title") = title)
            Dim result As SPFieldUrlValue = LastResult(web, title)
            Assert.Equal("Failed", result.Description)
            Dim runId As String = result.Url.Substring(result.Url.LastIndexOf("=") + 1)
            ' Each failed run has a Critical history entry under its run id, and that entry's
            ' message equals the settings item's Last Occurrence Message.
            Assert.Contains(Items(web, "ImportDataTimerHistory"), Function(h) h("Result Id") = runId AndAlso h("Log Level") = "Critical" AndAlso h("Message") = item("Last Occurrence Message"))
        Next
        Assert.Equal("Provider type was not found.", settingsItems(0)("Last Occurrence Message"))
        Assert.Contains("SQL syntax", settingsItems(1)("Last Occurrence Message"))
        Assert.Equal("Destination list is missing column names.", settingsItems(2)("Last Occurrence Message"))
        Assert.Equal("Success", LastResult(web, "Good").Description)
        ' Only G1 arrives, with Title and Price empty; the Column setting adds no row before
        ' failing.
        Assert.Equal({"G1  "}, Rows(web))

        ' A content database whose site has no settings list is passed over.
        LoadFarm(FarmWith(<Site Url="http://localhost"><Web Url="/"/></Site>), False)
        ' Finishing without an exception is the whole check here.
        RunTimer()
    End Sub

    <Fact>
    Public Sub TryFindListFindsListsByUrlIdAndTitleInAnyWeb()
        Dim web As SPWeb = Load(Products)
        Dim productsList As SPList = web.Lists.TryGetList("Products")
        Dim staff As SPList = web.Site.AllWebs.Last().Lists.TryGetList("Staff")
        ' A full URL with a page, a server-relative URL with or without its leading slash, and the
        ' list ID as text all give the same list object.
        For Each reference As String In {"http://localhost/Lists/Products/AllItems.aspx", "/Lists/Products", "Lists/Products", productsList.ID.ToString()}
            Assert.Same(productsList, New SPSite("http://localhost").TryFindList(reference))
        Next
        ' A bare title, or a server-relative URL into a child web, finds Staff in the site's last
        ' web and not only in the root.
        Assert.Same(staff, New SPSite("http://localhost").TryFindList("Staff"))
        Assert.Same(staff, New SPSite("http://localhost").TryFindList("/hr/Lists/Staff"))
        Assert.Null(New SPSite("http://localhost").TryFindList("Missing"))

        ' Server-relative URLs, with or without the leading slash, in a site below the server's root
        LoadFarm(FarmWith(OtherSite()))
        Dim jobs As SPList = New SPSite("http://localhost/sites/x").OpenWeb().Lists.TryGetList("Jobs")
        For Each reference As String In {"/sites/x/Lists/Jobs", "sites/x/Lists/Jobs"}
            Assert.Same(jobs, New SPSite("http://localhost/sites/x").TryFindList(reference))
        Next
    End Sub

End Class

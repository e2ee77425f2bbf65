' Runs as a SharePoint timer job that imports rows returned by SQL queries into SharePoint lists.
' Execute uses the target instance id to pick a content database of the parent web application and
' opens the root web of that database's first site collection. It then reads the settings items
' that are due and runs each item's SQL over the connection that SettingItem supplies. Each
' returned row goes through DoItem into the destination list, matched on UniqueField. A Logger per
' settings item records the run in the results and history lists. The settings item is marked
' "Running" before the import and gets the outcome and a recurrence stamp after it. The three list
' properties cache lists in fields that Execute clears in its Finally block.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Linq
Imports System.Xml.Linq
Imports System.Data
Imports MySql.Data
Imports MySql.Data.MySqlClient


Public Class ImportDataTimerJob
    Inherits Microsoft.SharePoint.Administration.SPJobDefinition

    Public Const JOB_NAME As String = "ImportDataTimerJob"
    Public Const JOB_DESCRIPTION As String = "Import data timer job."
    ''' <summary>
    ''' The lists are found by title on the root web; if the settings list is missing, Execute ends
    ''' without doing anything.
    ''' </summary>
    Public Const HISTORY_LIST_TITLE As String = "ImportDataTimerHistory"
    Public Const SETTINGS_LIST_TITLE As String = "ImportDataTimerSettings"
    Public Const RESULTS_LIST_TITLE As String = "ImportDataTimerResults"

    ' specialized constructors
    Public Sub New(ByVal jobName As String, ByVal service As SPService, ByVal server As SPServer, ByVal targetType As SPJobLockType)
        MyBase.New(jobName, service, server, targetType)
    End Sub

    Public Sub New(ByVal jobName As String, ByVal webApplication As SPWebApplication)
        ' Content-database locking is used with this constructor, so Execute gets a content
        ' database id as its target instance; the job's Title is set to its name.
        MyBase.New(jobName, webApplication, Nothing, SPJobLockType.ContentDatabase)
        Me.Title = jobName
    End Sub

    Public Sub New()
        ' SharePoint persisted objects need a parameterless constructor for deserialization; this
        ' one also binds the job to the farm's timer service without a lock.
        MyBase.New(JOB_NAME, SPFarm.Local.TimerService, Nothing, SPJobLockType.None)
    End Sub

    ' overrides
    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Imports the results from SQL statements on recurring schedules."
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return "Import data timer job"
        End Get
    End Property

    Private _resultsList As SPList
    Private ReadOnly Property ResultsList(ByVal web As SPWeb) As SPList
        Get
            ' The cache ignores which web is passed once filled, so it holds the first web's list
            ' until Execute's Finally clears it; TryGetList leaves Nothing when the title is
            ' absent.
            If _resultsList Is Nothing Then _resultsList = web.Lists.TryGetList(RESULTS_LIST_TITLE)
            Return _resultsList
        End Get
    End Property

    Private _historyList As SPList
    Private ReadOnly Property HistoryList(ByVal web As SPWeb) As SPList
        Get
            If _historyList Is Nothing Then _historyList = web.Lists.TryGetList(HISTORY_LIST_TITLE)
            Return _historyList
        End Get
    End Property

    Private _settingsList As SPList
    Private ReadOnly Property SettingsList(ByVal web As SPWeb) As SPList
        Get
            If _settingsList Is Nothing Then _settingsList = web.Lists.TryGetList(SETTINGS_LIST_TITLE)
            Return _settingsList
        End Get
    End Property

    Private Function GetItemsToExecute(ByVal web As SPWeb) As SPListItemCollection
        Dim query As New SPQuery
        ' The time is written as a 14-digit, 24-hour, year-to-second string, so text order matches
        ' time order; items whose calculated DateFilter is at or before now are returned.
        query.Query = String.Format("<Where><Leq><FieldRef Name='DateFilter' /><Value Type='Calculated' >{0}</Value></Leq></Where>", System.DateTime.Now.ToString("yyyyMMddHHmmss"))
        Return SettingsList(web).GetItems(query)
    End Function

    Public Overrides Sub Execute(ByVal targetInstanceId As System.Guid)
        Dim contentDatabase As SPContentDatabase
        Dim webApp As SPWebApplication = CType(Me.Parent, SPWebApplication)
        ' The target instance id is looked up in the parent web application's content databases.
        contentDatabase = webApp.ContentDatabases(targetInstanceId)
        Try
            ' Only the first site collection in the content database is processed.
            Using site As New SPSite(contentDatabase.Sites(0).Url)
                Using web As SPWeb = site.OpenWeb
                    ' A site without the settings list has nothing to run.
                    If SettingsList(web) Is Nothing Then Return
                    For Each item As SPListItem In GetItemsToExecute(web)
                        ' The Logger creates its results item as soon as it is constructed, and at
                        ' disposal it writes the current Result and ResultMessage. The history
                        ' threshold starts at Warning until the settings are read.
                        Using logger As New Logger(item(SPBuiltInFieldId.Title).ToString, LogLevel.Warning, ResultsList(web), HistoryList(web))
                            ' Set these values here so that they are used for the first history item ("started")
                            logger.Result = "Failed"
                            logger.ResultMessage = "Failed at start of execution."

                            ' Read the settings
                            Dim setting As New SettingItem(item)
                            ' When the settings item is invalid, a Critical history entry is
                            ' written, the item is stamped with "Failed" as its last result, and
                            ' the loop goes on to the next item.
                            If Not setting.IsValid Then
                                logger.AddHistory(LogLevel.Critical, setting.InvalidReason)
                                UpdateSettingsItem(logger, web, item)
                                Continue For
                            End If

                            ' Save some time and set the logging level explicitly here.  Doing it this way prevents having to go 
                            ' back to the list at the end only to decide not to add history items.
                            logger.LogLevel = setting.EventLogging

                            UpdateSettingsItemStatus(logger, web, item)
                            ' Each step sets ResultMessage before it runs, so if that step throws,
                            ' the Catch leaves the message naming the step that failed.
                            logger.ResultMessage = "Failed trying to retrieve destination list."
                            Try
                                Dim destinationList As SPList = setting.DestinationList
                                logger.AddHistory(LogLevel.Verbose, destinationList.Title)

                                logger.ResultMessage = "Failed trying to open the database connection."
                                Using con As IDbConnection = setting.Connection
                                    con.Open()
                                    logger.AddHistory(LogLevel.Information, String.Format("Connection successfully opened."))

                                    logger.ResultMessage = "Failed trying to create the command to retreive data."
                                    Using com As IDbCommand = con.CreateCommand
                                        ' The SQL column's text is run unchanged as the command.
                                        com.CommandText = item("SQL").ToString()
                                        logger.AddHistory(LogLevel.Information, String.Format("Command created: '{0}'", com.CommandText))

                                        Dim itemCount As Integer = 0
                                        logger.ResultMessage = "Failed trying to execute the data reader."
                                        Using dr As IDataReader = com.ExecuteReader
                                            While (dr.Read())
                                                itemCount += 1

                                                ' The counter is 1-based, so a failure on the third
                                                ' row reports record number 3.
                                                logger.ResultMessage = String.Format("Failed at reading record number {0}.", itemCount)
                                                logger.AddHistory(LogLevel.Information, String.Format("Reading record."))

                                                ' Log field names and values
                                                ShowValues(dr, logger)

                                                ' DoItem opens its own site and web from the URLs
                                                ' for every row and saves each row before the next
                                                ' one is read.
                                                DoItem(logger, dr, site.Url, setting.DestinationListUrl)
                                            End While
                                        End Using

                                    End Using
                                End Using

                                ' The empty message on success replaces the last step message that
                                ' was set before reaching here.
                                logger.Result = "Success"
                                logger.ResultMessage = String.Empty

                            Catch ex As Exception
                                logger.AddHistory(LogLevel.Critical, String.Format("Failed to process job name '{0}'.", item(SPBuiltInFieldId.Title).ToString()))
                                logger.AddHistory(LogLevel.Critical, ex.Message)
                                ' ResultMessage is left as the last step message, which tells
                                ' which step threw.
                                logger.Result = "Failed"
                            End Try

                            ' This runs after both success and failure and before the logger is
                            ' disposed. The settings item therefore shows the final result before
                            ' the results item gets its Finished time.
                            UpdateSettingsItem(logger, web, item)
                        End Using
                    Next
                End Using
            End Using
        Finally
            ' Set the class level lists to Nothing so that they do not hang around for a prolonged period.  One execution can import quite a bit of 
            ' data and therefore memory, so we should try to release any holds asap. This happens also when the run fails, so a run for
            ' another content database finds its own lists.
            _historyList = Nothing
            _settingsList = Nothing
            _resultsList = Nothing
        End Try
    End Sub

    Private Sub UpdateSettingsItem(ByVal log As Logger, ByVal w As SPWeb, ByVal item As SPListItem)
        log.AddHistory(LogLevel.Information, String.Format("Updating settings item '{0}'.", item(SPBuiltInFieldId.Title).ToString))

        ' Update current recurrence so it does not fire again.
        Dim recurrence As New SPFieldMultiColumnValue(item("Recurrence").ToString())
        ' The ninth sub-value of the multi-column Recurrence field is overwritten with the current
        ' time in a 12-hour month/day/year format with AM or PM.
        recurrence(8) = DateTime.Now.ToString("MM/dd/yyyy hh:mm:ss tt")
        item("Recurrence") = recurrence.ToString()

        ' Now that this was executed, update the last result so the user knows the outcome of this execution.
        Dim lastResult As New SPFieldUrlValue
        ' Links to the results list filtered on this job's title, newest first. The title is
        ' escaped, so "Daily Sales" becomes FilterValue1=Daily%20Sales.
        lastResult.Url = String.Format("{0}/AllItems.aspx?FilterField1=Title&FilterValue1={1}&&SortField=Started&SortDir=Desc", Url(ResultsList(w)), Uri.EscapeDataString(item(SPBuiltInFieldId.Title).ToString))
        ' Either "Failed" or "Success", as left by Execute.
        lastResult.Description = log.Result
        item("Last Occurrence Result") = lastResult

        ' Update the item
        item.ParentList.ParentWeb.AllowUnsafeUpdates = True
        item.Update()
        item.ParentList.ParentWeb.AllowUnsafeUpdates = False
    End Sub

    ''' <summary>
    ''' Marks the settings item "Running" with the same results-list link that UpdateSettingsItem
    ''' later writes with the outcome. It runs after the history level has been taken from the
    ''' settings.
    ''' </summary>
    Private Sub UpdateSettingsItemStatus(ByVal log As Logger, ByVal w As SPWeb, ByVal item As SPListItem)
        ' Set status of setting item to running
        log.AddHistory(LogLevel.Information, "Started execution.")

        ' Now that this was executed, update the last result so the user knows the outcome of this execution.
        Dim lastResult As New SPFieldUrlValue
        lastResult.Url = String.Format("{0}/AllItems.aspx?FilterField1=Title&FilterValue1={1}&&SortField=Started&SortDir=Desc", Url(ResultsList(w)), Uri.EscapeDataString(item(SPBuiltInFieldId.Title).ToString))
        lastResult.Description = "Running"
        item("Last Occurrence Result") = lastResult

        ' Update the item
        item.ParentList.ParentWeb.AllowUnsafeUpdates = True
        item.Update()
        item.ParentList.ParentWeb.AllowUnsafeUpdates = False
    End Sub

    Private Sub ShowValues(ByVal dr As IDataReader, ByVal log As Logger)
        ' no point doing the loop etc if we are not showing the values into the history list ...
        If log.LogLevel >= LogLevel.Verbose Then
            For i As Integer = 0 To dr.FieldCount - 1
                log.AddHistory(LogLevel.Verbose, String.Format("{0}: {1}", dr.GetName(i), dr(i).ToString))
            Next
        Else
            log.AddHistory(LogLevel.Information, String.Format("Skipping showing values because History Level is not set to 'Verbose'"))
        End If
    End Sub

    Private Function GetItem(ByVal log As Logger, ByVal list As SPList, ByVal uniqueFieldValue As String) As SPListItem
        ' SecurityElement.Escape keeps the value valid inside the CAML XML, so "A&B" is sent as
        ' "A&amp;B".
        Dim queryText As String = "<Where><Eq><FieldRef Name='UniqueField'/><Value Type='Text'>" & System.Security.SecurityElement.Escape(uniqueFieldValue) & "</Value></Eq></Where>"
        Dim q As New SPQuery() With {.Query = queryText}
        Dim items As SPListItemCollection = list.GetItems(q)

        ' With duplicate UniqueField values, the first item returned is updated.
        If items.Count > 0 Then
            log.AddHistory(LogLevel.Verbose, String.Format("Item exists: {0}.", uniqueFieldValue))
            Return items(0)
        Else
            log.AddHistory(LogLevel.Verbose, "Item does not exist.")
            ' The new item is not saved here; it is stored when DoItem calls Update after filling
            ' its fields.
            Return list.Items.Add()
        End If
    End Function

    ''' <summary>
    ''' Writes one reader row into the destination list. The row must contain a UniqueField column,
    ''' which also selects the item to update. Every reader column name must resolve to a field
    ''' through the list's field collection; otherwise the lookup throws and Execute's Catch fails
    ''' the whole settings item.
    ''' </summary>
    Private Sub DoItem(ByVal log As Logger, ByVal dr As IDataReader, ByVal siteUrl As String, ByVal destinationlisturl As String)

        Using s As New SPSite(siteUrl)
            Using web As SPWeb = s.OpenWeb(destinationlisturl)
                Dim destList As SPList = web.GetList(destinationlisturl)
                Dim item As SPListItem = GetItem(log, destList, dr("UniqueField").ToString)

                For i As Integer = 0 To dr.FieldCount - 1

                    Dim fieldName As String = dr.GetName(i)
                    Dim listItemField As SPField = item.Fields.GetFieldByInternalName(destList.Fields(fieldName).InternalName)

                    If listItemField.Type = SPFieldType.User Then
                        Dim users As SPUserCollection = web.AllUsers
                        Dim userFieldValue As String = dr(i).ToString
                        ' The first matching user wins. An empty value, a prefix of every name, is
                        ' not matched. When nothing matches, the field keeps its old value.
                        For Each user As SPUser In users
                            ' Name and login are matched as case-insensitive prefixes and the ID
                            ' exactly. So "jo" matches a user named "John Smith" or a login that
                            ' starts with "jo", "smith" does not match "John Smith", and "12"
                            ' matches user ID 12.
                            If userFieldValue <> "" AndAlso (user.Name.ToLower.StartsWith(userFieldValue.ToLower) OrElse user.LoginName.ToLower.StartsWith(userFieldValue.ToLower) OrElse user.ID.ToString = userFieldValue) Then
                                log.AddHistory(LogLevel.Verbose, String.Format("'{0}': {1}.  (User field)", fieldName, user.Name))
                                item(destList.Fields(fieldName).InternalName) = New SPFieldUserValue(web, user.ID, user.Name)
                                Exit For
                            End If
                        Next
                    Else
                        log.AddHistory(LogLevel.Verbose, String.Format("'{0}': {1}.", fieldName, dr(i).ToString))
                        ' Non-user values are stored as text; a database null becomes an empty
                        ' string.
                        item(destList.Fields(fieldName).InternalName) = dr(i).ToString
                    End If
                Next

                web.AllowUnsafeUpdates = True
                item.Update()
                web.AllowUnsafeUpdates = False

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Logs the site URL, the item URL and the destination list title, then saves the item without
    ''' changing any of its fields.
    ''' </summary>
    Private Sub SetValues(ByVal dr As IDataReader, ByVal siteUrl As String, ByRef itemToUpdate As SPListItem, ByVal destinationList As SPList, ByVal log As Logger)
        log.AddHistory(LogLevel.Verbose, String.Format("Setting item values..."))
        log.AddHistory(LogLevel.Verbose, siteUrl)
        log.AddHistory(LogLevel.Verbose, itemToUpdate.Url)
        Using s As New SPSite(siteUrl)
            Using web As SPWeb = s.OpenWeb(itemToUpdate.Url)
                log.AddHistory(LogLevel.Verbose, destinationList.Title)
            End Using
        End Using

        log.AddHistory(LogLevel.Verbose, String.Format("Saving item..."))
        itemToUpdate.Update()
    End Sub

    ''' <summary>
    ''' Gives the folder URL that holds the list's views, and callers append "/AllItems.aspx" to it.
    ''' A library view "/a/Docs/Forms/AllItems.aspx" is cut after "Forms/" and then loses the
    ''' trailing slash, giving "/a/Docs/Forms". A list view "/a/Lists/X/AllItems.aspx" is cut at the
    ''' last slash, giving "/a/Lists/X".
    ''' </summary>
    Public Function Url(ByVal list As SPList) As String
        Dim urlText As String = list.DefaultViewUrl
        If TypeOf (list) Is SPDocumentLibrary Then
            Dim formsIndex As Integer = urlText.IndexOf("Forms") + 6
            urlText = urlText.Remove(formsIndex)
            If urlText.EndsWith("/") Then urlText = urlText.Remove(urlText.LastIndexOf("/"))
        Else
            Dim lastIndex As Integer = urlText.LastIndexOf("/")
            urlText = urlText.Remove(lastIndex)
        End If

        Return urlText
    End Function
End Class

Imports Ixlavan.SP.ImportDataTimer.Extensions

Public Class Job

#Region "Private Members"

  ''' <summary>
  ''' Set when the job object is built, so the reported duration includes everything from
  ''' construction onward, not just DoJob.
  ''' </summary>
  Private _startClock As Date = Date.Now

  ''' <summary>
  ''' Used after job completes to record duration.
  ''' </summary>
  ''' <remarks></remarks>
  Private _finalDuration As String

  Private _destinationSpList As Microsoft.SharePoint.SPList

#End Region 'Private Members

#Region "Properties"

  ''' <summary>
  ''' Name of the job.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>From Title column.</remarks>
  Public ReadOnly Property JobName As String

  ''' <summary>
  ''' The name of the imported data destination list.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>From Destination List column.</remarks>
  Public ReadOnly Property DestinationList As String

  ''' <summary>
  ''' The OleDb, ODBC, or SqlClient provider type.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>From Provider Type column.</remarks>
  Public ReadOnly Property ProviderType As String

  ''' <summary>
  ''' A valid connection string to the database.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>From Connection String column.</remarks>
  Public ReadOnly Property ConnectionString As String

  ''' <summary>
  ''' Query executed against the database.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>From SQL column.</remarks>
  Public ReadOnly Property SQL As String

  ''' <summary>
  ''' A custom recurrence field.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>From Recurrence column.</remarks>
  Public ReadOnly Property Recurrence As String

  ''' <summary>
  ''' The level at which the timer job will write to the event log.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>From Event Logging column.</remarks>
  Public ReadOnly Property EventLogging As LogLevel
    Get
      ' Reading this in test mode overwrites the stored level with Verbose, so later reads stay
      ' Verbose even if the status changes.
      If IsTestMode Then
        _eventLogging = LogLevel.Verbose
      End If

      Return _eventLogging
    End Get
  End Property
  Private _eventLogging As LogLevel

  ''' <summary>
  ''' Used to control the job.  Valid options:  Test, Active, Inactive.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>From Status column.</remarks>
  Public ReadOnly Property Status As String

  ''' <summary>
  ''' The number of days to keep entries in the history and event log lists.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>From Event Retention Period column.</remarks>
  Public ReadOnly Property Retention As Integer

  ''' <summary>
  ''' True is the job status is Test.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property IsTestMode As Boolean
    Get
      Return Status = "Test"
    End Get
  End Property

  ''' <summary>
  ''' The SPListItem that represents the job.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property Item As Microsoft.SharePoint.SPListItem

#Region "Logging"

  Public ReadOnly Property Log As Logger
    Get
      If _log Is Nothing Then
        ' Created on first use with the job's level and retention. Reading it before JobName is
        ' set gives the logger an empty name.
        _log = New Logger(Item.ParentList.ParentWeb, JobName, Me.EventLogging, Me.Retention)
      End If

      Return _log
    End Get
  End Property
  Private _log As Logger

#End Region 'Logging

#End Region 'Properties

#Region "Methods"

#Region "Public"

  ''' <summary>
  ''' whatIAm names the step in progress, so a failure status says which column could not be read.
  ''' </summary>
  Public Sub New(ByRef item As Microsoft.SharePoint.SPListItem)
    Dim whatIAm As String = Nothing

    Try
      _item = item

      whatIAm = "Retrieving job name."
      _jobName = item.TryGetValue(Of String)(Microsoft.SharePoint.SPBuiltInFieldId.Title)

      whatIAm = "Retrieving destination list."
      _destinationList = item.TryGetValue(Of String)("Destination List")
      ' The destination list is resolved once here; all later lookups and writes use this list.
      _destinationSpList = TryFindList(item.Web.Site, DestinationList)

      whatIAm = "Retrieving provider type."
      _providerType = item("Provider Type").ToString

      whatIAm = "Retrieving connection string."
      _connectionString = item("Connection String").ToString

      whatIAm = "Retrieving SQL."
      _sql = item("SQL").ToString

      whatIAm = "Retrieving recurrence."
      _recurrence = item("Recurrence").ToString

      whatIAm = "Retrieving event logging."
      ' Enum.Parse is case-sensitive here, so the text must match a LogLevel member name exactly
      ' or it throws.
      _eventLogging = [Enum].Parse(GetType(Ixlavan.SP.ImportDataTimer.LogLevel), item("Event Logging").ToString)

      whatIAm = "Retrieving status."
      _status = item("Status").ToString

      whatIAm = "Retrieving event retention."
      ' A non-numeric retention value throws here and is reported as the retention step.
      _retention = CInt(item("Event Retention").ToString)
    Catch ex As Exception
      SetStatus("Failed", "Failed to initialize job.  " & whatIAm)
      Throw ex
    End Try
  End Sub

  ''' <summary>
  ''' Goes through the items in the source table and add each column that matches to the item.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub DoJob()
    Dim dt As DataTable = Nothing

    ' Disposing here ends the logger for this run.
    Using Log : Try

        '' See if the job is in test mode.
        If IsTestMode Then
          ' Must run before the first history entries so they are recorded at VerboseDebug.
          SetTestModeMessage()
        End If
        Log.AddHistory(LogLevel.VerboseDebug, "Timer version number (" & My.Application.Info.Version.ToString & ")")
        Log.AddHistory(LogLevel.Verbose, "Starting '" & JobName & "' at " & _startClock.ToString & ".")
        ' Each status change saves the job item at once, so Running is visible while the import
        ' is in progress.
        SetStatus("Running")

        '' Get the data.
        Using site As New Microsoft.SharePoint.SPSite(Item.Web.Site.Url)
          Using web As Microsoft.SharePoint.SPWeb = site.OpenWeb(_destinationSpList.ParentWebUrl)
            Log.AddHistory(LogLevel.Verbose, "Opened web '" & web.Url & "'.")
            dt = GetData()

            ' An empty result skips validation and writing, and the job still reports Success
            ' with 0 records.
            If dt.Rows.Count > 0 Then
              ValidateDestinationColumnsExist(dt)

              '' Process the data.
              DoItems(dt, web)
            End If
          End Using
        End Using

        ' The first call fixes the duration, so the Success message below repeats the same
        ' value.
        Log.AddHistory(LogLevel.Information, String.Format("Finished job '{0}' in {1}", JobName, GetFinalDuration()))
      Catch ex As Exception
        Log.AddHistory(LogLevel.Critical, ex.Message)
        ' The Failed status is saved before rethrowing, so the Success line below is never
        ' reached after an error.
        SetStatus("Failed", ex.Message)
        Throw
      End Try ''catch

      ' dt is set here, because any failure in GetData rethrows above.
      SetStatus("Success", String.Format("Imported {0} records in {1}.", dt.Rows.Count, GetFinalDuration()))
      Log.Close("Logger closed.")
    End Using 'End Logger 
  End Sub

#End Region 'Public

#Region "Private"

  Private Function GetData() As DataTable
    Dim dt As New DataTable
    Dim startClock As Date = Date.Now

    Log.AddHistory(LogLevel.Information, "Opening connection.")
    Using connection As IDbConnection = GetConnection()
      ' Open the connection
      connection.Open()

      ' Create SQL command
      Using command As IDbCommand = connection.CreateCommand
        command.CommandText = Me.SQL
        Log.AddHistory(LogLevel.Verbose, String.Format("Creating command:{0}{1}", vbCrLf, command.CommandText))

        Log.AddHistory(LogLevel.Information, "Reading data.")
        Using reader As IDataReader = command.ExecuteReader()
          ' All rows are loaded into memory before any list item is written.
          dt.Load(reader)
        End Using 'end IDataReader 
      End Using 'end IDbCommand 
    End Using 'end IDbConnection 

    Dim duration As TimeSpan = (Date.Now - startClock)
    ' Minutes include whole days and hours, for example 1h 2m 5s is shown as "62m 5s".
    Log.AddHistory(LogLevel.Information, String.Format("Retrieved {0} records in {1}m {2}s", dt.Rows.Count, (duration.Days * 24 * 60) + (duration.Hours * 60) + duration.Minutes, duration.Seconds))

    Return dt
  End Function

  ''' <summary>
  ''' Throws exception if any column name in the data table does not exist in the destination list.
  ''' </summary>
  ''' <param name="dt"></param>
  ''' <remarks>If no data is returned from the query then the method will exit without validating columns.</remarks>
  Private Sub ValidateDestinationColumnsExist(ByVal dt As DataTable)
    Dim isError As Boolean = False
    Dim fields As Microsoft.SharePoint.SPFieldCollection = _destinationSpList.Fields

    For Each col As DataColumn In dt.Columns
      ' Query column names are matched against destination field display names.
      If Not fields.ContainsField(col.ColumnName) Then
        isError = True
        Log.AddHistory(LogLevel.Critical, "Query expects column with a display name of '" & col.ColumnName & "'.")
      End If
    Next

    If isError Then
      Throw New Exception("Destination list is missing column names.")
    End If

    Log.AddHistory(LogLevel.Information, "Destination list is validated and all columns exist.")
  End Sub

  Private Sub SetTestModeMessage()
    Dim sb As New System.Text.StringBuilder
    sb.Append("***** TEST MODE ******").AppendLine()
    sb.Append("***** Only one item will be added to the list. ******").AppendLine()
    sb.Append("***** The imported item will have a GUID for a title. ******").AppendLine()
    sb.Append("***** Event logging is set to VerboseDebug during TEST MODE *****").AppendLine()
    sb.Append("***** TEST MODE ******")

    ' Raises the logger past the Verbose level that EventLogging reports in test mode.
    Log.LogLevel = LogLevel.VerboseDebug
    Log.AddHistory(LogLevel.Verbose, sb.ToString)
  End Sub

  Private Function GetItem(ByVal dr As DataRow, ByVal containsUniqueField As Boolean, ByRef isNew As Boolean) As Microsoft.SharePoint.SPListItem
    If containsUniqueField Then
      ' Escape keeps the source value from breaking the CAML XML. The destination list must have
      ' a text field named UniqueField.
      Dim q As String = "<Where><Eq><FieldRef Name='UniqueField'/><Value Type='Text'>" & System.Security.SecurityElement.Escape(dr("UniqueField").ToString) & "</Value></Eq></Where>"
      Dim query As New Microsoft.SharePoint.SPQuery
      query.Query = q

      Dim items As Microsoft.SharePoint.SPListItemCollection = _destinationSpList.GetItems(query)
      If items.Count > 0 Then
        ' In test mode an existing match is never overwritten; a new item is returned instead.
        If IsTestMode Then
          Log.AddHistory(LogLevel.Information, "While in TEST MODE the existing item will not be overwritten.  A new item will be created instead.")
          isNew = True
          Return _destinationSpList.Items.Add
        Else
          isNew = False
          ' When several items share the value, the first returned is updated.
          Return items(0)
        End If
      End If
    End If

    ' Reached when there is no UniqueField column or no item matched.
    isNew = True
    Return _destinationSpList.Items.Add
  End Function

  Private Sub DoItems(ByVal dt As DataTable, ByVal web As Microsoft.SharePoint.SPWeb)
    Log.AddHistory(LogLevel.Information, String.Format("Adding/Updating data to '{0}'", _destinationSpList.Title))

    Dim uniqueFields As New List(Of String)
    ' Without a UniqueField column every row is added as a new item and nothing is updated.
    Dim containsUniqueField As Boolean = dt.Columns.Contains("UniqueField")
    Dim updated As Integer = 0
    Dim added As Integer = 0
    Dim totalFields As Integer = 0
    Dim totalItems As Integer = 0

    '' If not test.
    If Not IsTestMode Then
      ' In test mode totalItems stays 0, so only row 0 is processed. DoItems is only called when
      ' at least one row exists.
      totalItems = dt.Rows.Count - 1
    End If ''end if not test.

    '' Loop throughh 
    For countDataTableRows As Integer = 0 To totalItems
      Dim message As New System.Text.StringBuilder
      Try
        Dim isNew As Boolean
        Dim dataTableRow As DataRow = dt.Rows(countDataTableRows)
        Dim spListItem As Microsoft.SharePoint.SPListItem = GetItem(dataTableRow, containsUniqueField, isNew)
        ' Counts are shown 1-based.
        message.Append(String.Format("Reading item: {0} of {1}", countDataTableRows + 1, totalItems + 1)).AppendLine()
        message.Append(String.Format("Item is new: {0}", isNew)).AppendLine()

        ' Collects only the columns that change. Spaces become underscores because XML names
        ' cannot contain them, and any other name XML rejects falls to the placeholder in the
        ' catch.
        Dim xElement As New System.Xml.Linq.XElement(System.Xml.Linq.XName.Get("Item", ""))
        With xElement
          '' Loop through the columns of the data retrieved.
          For Each dtColumn As DataColumn In dt.Columns
            Dim sourceColumnName As String = dtColumn.ColumnName
            message.Append(String.Format("Source Title is: '{0}'", sourceColumnName))

            '' Get the field from the destination list.
            Dim spField As Microsoft.SharePoint.SPField = spListItem.Fields.GetFieldByInternalName(_destinationSpList.Fields(sourceColumnName).InternalName)
            message.Append(String.Format(", Destination Title is: '{0}'.", spField.Title)).AppendLine()

            If spField.Type = Microsoft.SharePoint.SPFieldType.User Then
              message.Append("Field is user field...")
              ' Users are searched among all users known to the destination web.
              Dim users As Microsoft.SharePoint.SPUserCollection = web.AllUsers
              Dim sourceColumnValue As String = dataTableRow(dtColumn).ToString()
              Dim foundUser As Microsoft.SharePoint.SPUser = Nothing

              '' Find the user by DisplayName.
              For Each u As Microsoft.SharePoint.SPUser In users
                ' The exact pass is case-insensitive on display name or login, or matches the
                ' numeric user ID.
                If u.Name.ToLower.Equals(sourceColumnValue.ToLower) OrElse u.LoginName.ToLower.Equals(sourceColumnValue.ToLower) OrElse u.ID.ToString = sourceColumnValue Then
                  foundUser = u
                  message.Append(String.Format("Found user: '{0}'", u.ToString)).AppendLine()
                  Exit For
                End If
              Next

              '' If the user is not found by excact match
              '' then try a loose search by displayname.
              ' An empty source value is not searched, since every name starts with it.
              If foundUser Is Nothing AndAlso sourceColumnValue <> "" Then
                For Each u As Microsoft.SharePoint.SPUser In users
                  ' The first user whose name or login begins with the value wins, in collection
                  ' order.
                  If u.Name.ToLower.StartsWith(sourceColumnValue.ToLower) OrElse u.LoginName.ToLower.StartsWith(sourceColumnValue.ToLower) OrElse u.ID.ToString = sourceColumnValue Then
                    foundUser = u
                    message.Append(String.Format("Found user: '{0}'", u.ToString)).AppendLine()
                    Exit For
                  End If
                Next
              End If

              '' If foundUser is not set then the
              '' user is not found with a loose query.
              If Not foundUser Is Nothing Then
                message.Append(String.Format("Source value is '{0}'", spListItem.TryGetValue(Of String)(_destinationSpList.Fields(sourceColumnName).InternalName)))
                message.Append(String.Format(", Existing value is: '{0}'", New Microsoft.SharePoint.SPFieldUserValue(web, foundUser.ID, foundUser.Name).ToString)).AppendLine()
                ' The stored text is compared with the "ID;#Name" form of the found user, so an
                ' unchanged user on an existing item is skipped.
                If Not isNew AndAlso spListItem.TryGetValue(Of String)(_destinationSpList.Fields(sourceColumnName).InternalName) = New Microsoft.SharePoint.SPFieldUserValue(web, foundUser.ID, foundUser.Name).ToString Then
                  '' No value change nothing to do.
                Else
                  Try
                    xElement.Add(New System.Xml.Linq.XElement(sourceColumnName.Replace(" ", "_"), foundUser.Name))
                  Catch ex As Exception
                    xElement.Add(New System.Xml.Linq.XElement("FailedUserColumnTitle", "FailedValue"))
                  End Try
                  message.Append("Setting value.").AppendLine()
                  spListItem(_destinationSpList.Fields(sourceColumnName).InternalName) = New Microsoft.SharePoint.SPFieldUserValue(web, foundUser.ID, foundUser.Name)

                  ' totalFields counts only fields changed on existing items, not fields on new
                  ' items.
                  If Not isNew Then
                    totalFields += 1
                  End If
                End If
              Else
                ' An unmatched user leaves the field unchanged and the row still continues.
                Log.AddHistory(LogLevel.Warning, "Record number: " & (countDataTableRows + 1) & "Could not find user:" & sourceColumnValue & ".")
              End If
            Else
              ' A database null becomes an empty string for the comparison.
              Dim sourceColumnValue As String = If(dataTableRow.IsNull(dtColumn), "", dataTableRow(dtColumn).ToString)
              Dim existingValue As String = spListItem.TryGetValue(Of String)(sourceColumnName)

              ' Both sides are compared as dates when both parse, so a different text format for
              ' the same moment is not counted as a change.
              If existingValue IsNot Nothing AndAlso IsDate(existingValue) AndAlso IsDate(sourceColumnValue) Then
                Dim d2 As Date = CDate(sourceColumnValue)
                Dim d1 As Date = CDate(existingValue)

                message.Append(String.Format("Source value is '{0}', ", d2.ToString))
                message.Append(String.Format("Existing value is: '{0}'.", d1.ToString)).AppendLine()
                ' The date comparison is exact to the tick.
                If Not isNew AndAlso Date.Compare(d2, d1) = 0 Then
                  '' No value change nothing to do.
                Else
                  Try
                    xElement.Add(New System.Xml.Linq.XElement(sourceColumnName.Replace(" ", "_"), dataTableRow(dtColumn).ToString))
                  Catch ex As Exception
                    xElement.Add(New System.Xml.Linq.XElement("FailedColumnTitle", "FailedValue"))
                  End Try
                  message.Append("Setting value.").AppendLine()
                  spListItem(_destinationSpList.Fields(sourceColumnName).InternalName) = dataTableRow(dtColumn).ToString

                  If Not isNew Then
                    totalFields += 1
                  End If
                End If
              Else
                message.Append(String.Format("Source value is '{0}', ", sourceColumnValue))
                message.Append(String.Format("Existing value is: '{0}'.", spListItem.TryGetValue(Of String)(sourceColumnName))).AppendLine()
                ' This text comparison is exact and case-sensitive.
                If Not isNew AndAlso spListItem.TryGetValue(Of String)(_destinationSpList.Fields(sourceColumnName).InternalName) = dataTableRow(dtColumn).ToString Then
                  '' No value change nothing to do.
                Else
                  Try
                    xElement.Add(New System.Xml.Linq.XElement(sourceColumnName.Replace(" ", "_"), dataTableRow(dtColumn).ToString))
                  Catch ex As Exception
                    xElement.Add(New System.Xml.Linq.XElement("FailedColumnTitle", "FailedValue"))
                  End Try
                  message.Append("Setting value.").AppendLine()
                  spListItem(_destinationSpList.Fields(sourceColumnName).InternalName) = dataTableRow(dtColumn).ToString

                  If Not isNew Then
                    totalFields += 1
                  End If
                End If
              End If
            End If ''end If spField.Type = Microsoft.SharePoint.SPFieldType.User Then
          Next ''end For Each cloumn In row 

          If containsUniqueField Then
            ' A repeated UniqueField value only warns and does not skip the row.
            If uniqueFields.Contains(spListItem.TryGetValue(Of String)("UniqueField")) Then
              Log.AddHistory(LogLevel.Warning, String.Format("Multiple results returned for UniqueField '{0}'.", spListItem.TryGetValue(Of String)("UniqueField")))
            End If
            uniqueFields.Add(spListItem.TryGetValue(Of String)("UniqueField"))
          End If

          If IsTestMode Then
            message.Append("Setting title to GUID because in TEST MODE.").AppendLine()
            ' Fresh GUIDs for Title and UniqueField keep the test item from ever matching a real
            ' row's UniqueField on later runs. They are not added to the change element, so they
            ' alone do not cause a save.
            spListItem(Microsoft.SharePoint.SPBuiltInFieldId.Title) = Guid.NewGuid.ToString()
            If containsUniqueField Then
              message.Append("Setting 'UniqueField' to GUID because in TEST MODE.").AppendLine()
              spListItem("UniqueField") = Guid.NewGuid.ToString()
            End If
          End If

          ' The item is saved only when at least one column was recorded as changed. Unchanged
          ' existing items are never written.
          If .Elements.Count > 0 Then
            message.Append("Updating (saving) item.")
            ' Unsafe updates are allowed only around the save and switched off right after.
            web.AllowUnsafeUpdates = True
            spListItem.Update()
            web.AllowUnsafeUpdates = False

            If isNew Then
              added += 1
              Log.AddHistory(LogLevel.Verbose, String.Format("Added:{0}{1}", vbCrLf, xElement.ToString))
            Else
              updated += 1
              Log.AddHistory(LogLevel.Verbose, String.Format("Updated:{0}{1}", vbCrLf, xElement.ToString))
            End If
          Else
            Log.AddHistory(LogLevel.Verbose, String.Format("No changes to item '{0}'.", spListItem.TryGetValue(Of String)(_destinationSpList.Fields.GetField("UniqueField").StaticName)))
          End If
        End With 'End System.Xml.Linq.XElement

        Log.AddHistory(LogLevel.VerboseDebug, message.ToString)
      Catch ex As Exception
        ' The partial trace is logged before the run stops. Rows saved earlier stay saved, and
        ' only the message is carried forward.
        Log.AddHistory(LogLevel.Critical, message.ToString)
        Throw New Exception(ex.Message)
      End Try
    Next 'end for each row in data table

    Log.AddHistory(LogLevel.Information, String.Format("Added {0} new items, updated {1} existing items, updated {2} total fields.", added, updated, totalFields))
  End Sub


  ''' <summary>
  ''' Creates a connection for the job's provider type.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function GetConnection() As System.Data.IDbConnection
    ' Reads the job item directly rather than the values cached at construction.
    Dim connString As String = Item("Connection String").ToString()

    Dim connection As IDbConnection = Nothing

    ' Keys are case-insensitive: oledb, mysql, odbc or mssql.
    Select Case Item("Provider Type").ToString().ToLower()
      Case "oledb"
        connection = New System.Data.OleDb.OleDbConnection(connString)
      Case "mysql"
        connection = New MySql.Data.MySqlClient.MySqlConnection(connString)
      Case "odbc"
        connection = New System.Data.Odbc.OdbcConnection(connString)
      Case "mssql"
        connection = New System.Data.SqlClient.SqlConnection(connString)
    End Select

    ' An unknown provider fails before any connection is opened.
    If connection Is Nothing Then
      Throw New Exception("Provider type was not found.")
    End If

    Return connection
  End Function

#End Region 'Private

#Region "Status"

  ''' <summary>
  ''' Updates the status of the job.
  ''' </summary>
  ''' <param name="value">The new status.</param>
  ''' <remarks>The status is saved to the Last Occurrence Result field.</remarks>
  Public Sub SetStatus(ByVal value As String)
    SetStatus(value, String.Empty)
  End Sub

  ''' <summary>
  ''' Updates the status of the job.
  ''' </summary>
  ''' <param name="value">The new status.</param>
  ''' <remarks>The status is saved to the Last Occurrence Result field.</remarks>
  Public Sub SetStatus(ByVal Value As String, ByVal message As String)

    ' Recurrence holds a multi-column value, and every status change stamps column 8 with the
    ' current time. An empty Recurrence is left empty, so the status is still saved.
    If Not String.IsNullOrEmpty(Item("Recurrence")) Then
      Dim frequency As New Microsoft.SharePoint.SPFieldMultiColumnValue(Item("Recurrence").ToString())

      '' Date run last time is column 8.
      frequency(8) = Date.Now.ToString("MM/dd/yyyy hh:mm:ss tt")

      Item("Recurrence") = frequency.ToString
    End If

    '' Create link to event for users to click for easier viewing.
    Dim historyUrl As New Microsoft.SharePoint.SPFieldUrlValue
    ' The link filters the history list by this run's logger Id. %5F is an encoded underscore in
    ' the field's internal name.
    historyUrl.Url = String.Format("/lists/{0}/AllItems.aspx?FilterField1=Result%5Fx0020%5FId&FilterValue1={1}", ImportDataTimerJob.HISTORY_LIST_TITLE, Log.Id)
    historyUrl.Description = Value
    Item("Last Occurrence Result") = historyUrl
    Item("Last Occurrence Message") = message
    Item.ParentList.ParentWeb.AllowUnsafeUpdates = True
    Item.Update()
    Item.ParentList.ParentWeb.AllowUnsafeUpdates = False
    Log.AddHistory(LogLevel.Verbose, String.Format("Job status changed to '{0}' with message '{1}'.", Value, message))
  End Sub

#End Region 'Status

  ''' <summary>
  ''' Used after job completes to record duration.
  ''' </summary>
  ''' <remarks></remarks>
  Public Function GetFinalDuration() As String
    ' Computed once and cached; later calls return the first result.
    If _finalDuration Is Nothing Then
      Dim duration As TimeSpan = (Date.Now - _startClock)
      ' For example, 2h 3m 4s becomes "123m 4s".
      _finalDuration = String.Format("{0}m {1}s", (duration.Days * 24 * 60) + (duration.Hours * 60) + duration.Minutes, duration.Seconds)
    End If

    Return _finalDuration
  End Function

#End Region 'Methods

End Class

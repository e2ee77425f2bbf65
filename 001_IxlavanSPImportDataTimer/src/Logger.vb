Imports System.Text
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

''' <summary>
''' Implment the Import Data Timer Job specific logging functionality.
''' </summary>
''' <remarks></remarks>
Public Class Logger
    Implements IDisposable

    ''' <summary>
    ''' Starts True and is cleared only by Close. Dispose uses it to detect a logger that was never
    ''' closed.
    ''' </summary>
    Private _open As Boolean = True
    Private _level As LogLevel
    Private _web As SPWeb
    Private _HistoryList As SPList = Nothing
    Private _id As String
    Private _retention As Integer
    Private _startClock As Date

    Private _JobName As String


    #Region "Properties"

    Public ReadOnly Property Open() As Boolean
        Get
            Return _open
        End Get
    End Property

    ''' <summary>
    ''' The level messages recorded will be generated.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Messages not meeting the log level criteria will NOT be written to the ImportDataTimerHistory list.</remarks>
    Public Property LogLevel() As LogLevel
        Get
            Return _level
        End Get
        Set(ByVal value As LogLevel)
            _level = value
        End Set
    End Property

    ''' <summary>
    ''' Provides access to the Log's SPWeb instance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Web() As SPWeb
        Get
            Return _web
        End Get
    End Property

    ''' <summary>
    ''' Looks up the list by title on first use and caches it. A Nothing result is not cached, so
    ''' the next access looks it up again.
    ''' </summary>
    Private ReadOnly Property HistoryList() As SPList
        Get
            If _HistoryList Is Nothing Then
                _HistoryList = Web.Lists.TryGetList(ImportDataTimerJob.HISTORY_LIST_TITLE)
            End If

            Return _HistoryList
        End Get
    End Property

    ''' <summary>
    ''' Unique identifier for each job instance.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Id As String
        Get
            Return _id
        End Get
    End Property
    #End Region


    Public Sub New(ByVal web As SPWeb, ByVal jobName As String, ByVal historyLevel As LogLevel, ByVal retention As Integer)
        _web = web
        _JobName = jobName
        _level = historyLevel
        _retention = retention

        ' A new value is made for each instance and stored as "Result Id" on every entry, which
        ' groups the entries of one run.
        _id = System.Guid.NewGuid().ToString()
    End Sub

    Public Sub Close(ByVal message As String)
        ' Purging runs before the closing entry is added, so the purge messages come before it.
        ' The closing entry is written only if Information is within LogLevel and the message is
        ' not empty.
        PurgeLogs()
        AddHistory(LogLevel.Information, message)

        _open = False
    End Sub

    Public Sub AddHistory(ByVal level As LogLevel, ByVal message As String)
        ' Lower enum values are more severe. With LogLevel = Warning (3), Critical, Error and
        ' Warning are written and Information (4) is dropped. With LogLevel = None (0), only None
        ' messages pass.
        If level <= _level Then
            ' Empty messages are dropped. Because of this, Close("") from Dispose writes no
            ' closing entry.
            If String.IsNullOrEmpty(message) Then
                Return
            End If

            ' Any failure while writing the entry goes only to the diagnostics trace and is
            ' swallowed, so a logging error never reaches the caller.
            Try
                Dim item As SPListItem = HistoryList.AddItem()
                item(SPBuiltInFieldId.Title) = _JobName
                item("Log Level") = level.ToString()
                item("Message") = message
                item("Result Id") = _id

                Dim pr As SPFieldUrlValue = New SPFieldUrlValue()
                ' WSS can't use Url(), SPSite::MakeFullUrl() because it must point to the SharePoint Site 
                ' and not where the SharePoint Timer Service is install.
                pr.Url = String.Format("{0}/lists/{1}/", HistoryList.ParentWeb.Url, ImportDataTimerJob.SETTINGS_LIST_TITLE)
                pr.Description = "Settings List"

                item("Parent Result") = pr

                HistoryList.ParentWeb.AllowUnsafeUpdates = True
                item.Update()
                HistoryList.ParentWeb.AllowUnsafeUpdates = False

            Catch ex As Exception
                Logger.logTraceInfo(String.Format("ex, JobName={0}", _JobName))
                Logger.logTraceInfo(String.Format("ex.Message={0}", ex.Message))
                Logger.logTraceInfo(String.Format("ex.StackTrace={0}", ex.StackTrace))

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Null or empty text is skipped. The text is passed as a format argument, so braces inside it
    ''' are not read as placeholders.
    ''' </summary>
    Public Shared Sub logTraceInfo(ByVal strMessage As String)
        If String.IsNullOrEmpty(strMessage) Then Return
        SPDiagnosticsService.Local.WriteTrace(0, _
    New SPDiagnosticsCategory( _
        ImportDataTimerJob.JOB_NAME _
            , TraceSeverity.Monitorable  _
            , EventSeverity.Error), _
        TraceSeverity.Monitorable, _
        "{0}", New Object() {strMessage})

    End Sub

    #Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' A logger disposed while still open records an Error and then closes. That close
            ' still purges, but it adds no closing message.
            If disposing And _open Then
                AddHistory(LogLevel.Error, "Logger failed to close properly.")
                Me.Close("")
            End If

            ' set large fields to null.
            _JobName = Nothing
            _HistoryList = Nothing
        End If
        ' Set even on repeat calls, so a second Dispose does nothing.
        Me.disposedValue = True
    End Sub

#Region "IDisposable Support"
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    #End Region


    #Region "Logger Maintenance Methods"
    ''' <summary>
    ''' Clear log history as defined by the Retention setting of the current Import Data Timer Settings item.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PurgeLogs()
        Dim query As SPQuery = New SPQuery()
        ' Selects only this job's entries (Title = job name) created before today minus the
        ' retention days. For example, retention 30 gives OffsetDays='-30', and retention 0
        ' selects everything before today. The job name is XML-escaped so it cannot break the
        ' CAML.
        query.Query = String.Format("<Where><And><Lt><FieldRef Name='Created' /><Value Type='DateTime'><Today OffsetDays='{0}'/></Value></Lt><Eq><FieldRef Name='Title' /><Value Type='Text'>{1}</Value></Eq></And></Where>", _retention * -1, System.Security.SecurityElement.Escape(_JobName))

        Dim itemsToRemove As SPListItemCollection = HistoryList.GetItems(query)

        ' These Verbose entries are added after the query has run, so they are not in
        ' itemsToRemove.
        AddHistory(LogLevel.Verbose, String.Format("Executed query: {0}", query.Query.ToString))

        AddHistory(LogLevel.Verbose, "Removing " & itemsToRemove.Count.ToString & " records from the " & HistoryList.Title & " list per retention setting.")

        Dim batchDelete As String

        Try

            ' _HistoryList is already filled because HistoryList was read above.
            batchDelete = BuildBatchDeleteCommand(_HistoryList, itemsToRemove)
            _HistoryList.ParentWeb.AllowUnsafeUpdates = True
            ' All deletions go in one batch request. If it fails, only a Warning entry is recorded
            ' and Close continues.
            _HistoryList.ParentWeb.ProcessBatchData(batchDelete)
            _HistoryList.ParentWeb.AllowUnsafeUpdates = False

            AddHistory(LogLevel.Information, "Removed " & itemsToRemove.Count.ToString & " records from the " & HistoryList.Title & " list per retention setting.")
        Catch ex As Exception
            AddHistory(LogLevel.Warning, "Failed to remove history records.")
        End Try

    End Sub

    ''' <summary>
    ''' Emits one Delete Method per item, keyed by list ID and item ID. An empty collection gives a
    ''' Batch with no Methods.
    ''' </summary>
    Private Function BuildBatchDeleteCommand(ByVal list As SPList, ByVal coll As SPListItemCollection) As String
        Dim buffer As New StringBuilder
        buffer.Append("<?xml version=""1.0"" encoding=""UTF-8""?><Batch>")

        ' Only the header is included here because no Methods have been appended yet.
        AddHistory(LogLevel.Verbose, "Creating batch delete command.  " & buffer.ToString)

        For Each item As SPListItem In coll
            Dim command As String = String.Format("<Method><SetList Scope=""Request"">{0}</SetList><SetVar Name=""ID"">{1}</SetVar><SetVar Name=""Cmd"">Delete</SetVar></Method>", list.ID, item.ID.ToString)
            buffer.Append(command)
        Next

        buffer.Append("</Batch>")

        AddHistory(LogLevel.Information, "Created batch delete command.")
        ' Logs the whole batch XML, one Method per deleted item.
        AddHistory(LogLevel.VerboseDebug, buffer.ToString)

        Return buffer.ToString()
    End Function
    #End Region
End Class

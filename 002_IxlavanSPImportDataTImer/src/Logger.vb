' Records one run of one settings item in two SharePoint lists. The constructor adds a results
' item with the job name and start time and keeps its ID. AddHistory then adds history items whose
' Title is that ID, filtered by a level threshold. Close, which Dispose calls, writes the finish
' time, the outcome as a link to the history view filtered on the ID, and the result message. List
' write failures go to the SharePoint diagnostics trace. CreateResult and Close rethrow, but
' AddHistory does not. Logger2 follows the same flow, except that it stores the outcome as plain
' text and does not keep the result ID.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Xml.Linq


Public Class Logger

    Implements System.IDisposable

#Region "Fields"
    ''' <summary>
    ''' Threshold: an entry is written only when its level is at or below this value.
    ''' </summary>
    Private _level As LogLevel
    Private _result As String
    Private _resultMessage As String
    ''' <summary>
    ''' Set in CreateResult after the results item is saved, and used as the history filter value in
    ''' Close.
    ''' </summary>
    Private _resultId As Integer
    Private _JobName As String
    Private _resultList As SPList
    Private _historyList As SPList
    Private _resultItem As SPListItem
#End Region

#Region "Properties"
    Public Property LogLevel() As LogLevel
        Get
            Return _level
        End Get
        Set(ByVal value As LogLevel)
            _level = value
        End Set
    End Property
    Public Property Result() As String
        Get
            Return _result
        End Get
        Set(ByVal value As String)
            _result = value
        End Set
    End Property
    Public Property ResultMessage() As String
        Get
            Return _resultMessage
        End Get
        Set(ByVal value As String)
            _resultMessage = value
        End Set
    End Property
    Public ReadOnly Property ResultId() As Integer
        Get
            Return _resultId
        End Get
    End Property
#End Region

#Region "Construct destruct"
    ''' <summary>
    ''' The results item is created here, so a Nothing results list makes the constructor throw
    ''' "Failed to create new result.".
    ''' </summary>
    Public Sub New(ByVal jobName As String, ByVal historyLevel As LogLevel, ByVal resultsList As SPList, ByVal historyList As SPList)
        _JobName = jobName
        _level = historyLevel
        _historyList = historyList
        _resultList = resultsList
        _resultItem = CreateResult()
    End Sub

    ''' <summary>
    ''' Closing writes Finished, Result and Result Message in a single save. Callers set Result and
    ''' ResultMessage through Dispose rather than calling this directly.
    ''' </summary>
    Public Sub Close(ByVal result As String, ByVal message As String)
        Try
            _resultItem("Finished") = DateTime.Now()
            Dim r As New SPFieldUrlValue
            ' For result ID 42 this gives the history view URL plus
            ' "?FilterField1=Title&FilterValue1=42", which lists this run's entries.
            r.Url = String.Format("{0}/AllItems.aspx?FilterField1=Title&FilterValue1={1}", Url(_historyList), _resultId)
            r.Description = result
            _resultItem("Result") = r
            _resultItem("Result Message") = message
            _resultItem.ParentList.ParentWeb.AllowUnsafeUpdates = True
            _resultItem.Update()
            _resultItem.ParentList.ParentWeb.AllowUnsafeUpdates = False
        Catch ex As Exception
            logTraceInfo(String.Format("ex, jobName={0}", _JobName))
            logTraceInfo(String.Format("ex.Message={0}", ex.Message))
            logTraceInfo(String.Format("ex.StackTrace={0}", ex.StackTrace))
            ' Only the message is carried into the new exception; the stack trace reaches only the
            ' diagnostics trace.
            Throw New Exception("Failed to close result. " & ex.Message)
        End Try
    End Sub

    Private Function CreateResult() As SPListItem
        Dim result As SPListItem = Nothing
        Try
            result = _resultList.AddItem()
            result(SPBuiltInFieldId.Title) = _JobName
            result("Started") = DateTime.Now()
            ' The item must be saved before its ID is read, because the ID is assigned on save.
            result.Update()
            _resultId = result.ID
        Catch ex As Exception
            logTraceInfo(String.Format("ex, jobName={0}", _JobName))
            logTraceInfo(String.Format("ex.Message={0}", ex.Message))
            logTraceInfo(String.Format("ex.StackTrace={0}", ex.StackTrace))
            Throw New Exception("Failed to create new result. " & ex.Message)
        End Try
        Return result
    End Function
#End Region

#Region "Methods"
    Public Sub AddHistory(ByVal level As LogLevel, ByVal message As String)

        ' With the threshold at Verbose, a Verbose entry passes because Verbose <= Verbose;
        ' entries above the threshold are dropped silently.
        If level <= _level Then
            If String.IsNullOrEmpty(message) Then Return
            ' Messages are cut to their first 230 characters, so a 300-character SQL text is
            ' logged only in part.
            If message.Length > 230 Then message = message.Substring(0, 230)

            ' This check sits outside the Try, so a missing history list propagates to the caller,
            ' where the per-item Catch in the job handles it.
            If _historyList Is Nothing Then Throw New Exception("History list not found.")
            Try
                Dim historyItem As SPListItem = _historyList.AddItem()
                ' Storing the results item's ID in Title ties each history entry to its run, and
                ' Close's filtered link relies on this.
                historyItem(SPBuiltInFieldId.Title) = _resultItem.ID
                historyItem("Log Level") = level.ToString()
                historyItem("Message") = message
                _historyList.ParentWeb.AllowUnsafeUpdates = True
                historyItem.Update()
                _historyList.ParentWeb.AllowUnsafeUpdates = False
            Catch ex As Exception
                logTraceInfo(String.Format("ex, JobName={0}", _JobName))
                logTraceInfo(String.Format("ex.Message={0}", ex.Message))
                logTraceInfo(String.Format("ex.StackTrace={0}", ex.StackTrace))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The message is passed as a format argument to "{0}", so braces inside it are not read as
    ''' format items.
    ''' </summary>
    Public Shared Sub logTraceInfo(ByVal strMessage As String)
        If String.IsNullOrEmpty(strMessage) Then Return

        Dim diagSvc As SPDiagnosticsService = SPDiagnosticsService.Local
        diagSvc.WriteTrace(0, _
            New SPDiagnosticsCategory(ImportDataTimerJob.JOB_NAME, TraceSeverity.Monitorable, EventSeverity.Error), _
            TraceSeverity.Monitorable, _
            "{0}", _
            New Object() {strMessage})
    End Sub
#End Region

#Region "Dispose pattern for later adds..."
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Dispose(True) closes the results item with the current Result and ResultMessage. If
        ' Close throws, the fields are not cleared and the flag is not set, so the exception
        ' leaves the Using block.
        If Not Me.disposedValue Then
            If disposing Then
                Me.Close(Me.Result, Me.ResultMessage)
            End If

            _JobName = Nothing
            _resultList = Nothing
            _historyList = Nothing
            _resultItem = Nothing
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Same folder-URL logic as the job's Url: "/a/Docs/Forms/AllItems.aspx" gives "/a/Docs/Forms".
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

#Region "Classes Not used ... yet?"
''' <summary>
''' Same lifecycle as Logger, but it takes a job id that is only stored, and it writes the outcome
''' as plain text instead of a history link.
''' </summary>
Public Class Logger2

    Implements System.IDisposable

#Region "Fields"
    Private _level As LogLevel
    Private _result As String
    Private _resultMessage As String
    ''' <summary>
    ''' Stored by the constructor and reset on disposal; nothing else reads it.
    ''' </summary>
    Private _jobId As Integer
    Private _JobName As String
    Private _resultList As SPList
    Private _historyList As SPList
    Private _resultItem As SPListItem
#End Region

#Region "Properties"
    Public Property LogLevel() As LogLevel
        Get
            Return _level
        End Get
        Set(ByVal value As LogLevel)
            _level = value
        End Set
    End Property
    Public Property Result() As String
        Get
            Return _result
        End Get
        Set(ByVal value As String)
            _result = value
        End Set
    End Property
    Public Property ResultMessage() As String
        Get
            Return _resultMessage
        End Get
        Set(ByVal value As String)
            _resultMessage = value
        End Set
    End Property
#End Region


#Region "Construct destruct"
    Public Sub New(ByVal jobId As Integer, ByVal jobName As String, ByVal historyLevel As LogLevel, ByVal resultsList As SPList, ByVal historyList As SPList)
        _jobId = jobId
        _JobName = jobName
        _level = historyLevel
        _historyList = historyList
        _resultList = resultsList
        _resultItem = CreateResult()
    End Sub

    Public Sub Close(ByVal result As String, ByVal message As String)
        Try
            _resultItem("Finished") = DateTime.Now()
            ' The Result column gets the bare outcome text, with no link to the history entries.
            _resultItem("Result") = result
            _resultItem("Result Message") = message
            _resultItem.ParentList.ParentWeb.AllowUnsafeUpdates = True
            _resultItem.Update()
            _resultItem.ParentList.ParentWeb.AllowUnsafeUpdates = False
        Catch ex As Exception
            logTraceInfo(String.Format("ex, jobName={0}", _JobName))
            logTraceInfo(String.Format("ex.Message={0}", ex.Message))
            logTraceInfo(String.Format("ex.StackTrace={0}", ex.StackTrace))
            Throw New Exception("Failed to close result. " & ex.Message)
        End Try
    End Sub

    Private Function CreateResult() As SPListItem
        Dim result As SPListItem = Nothing
        Try
            result = _resultList.AddItem()
            result(SPBuiltInFieldId.Title) = _JobName
            result("Started") = DateTime.Now()
            ' No ID is kept after the save, so history entries are tied to the run only through
            ' _resultItem.ID.
            result.Update()
        Catch ex As Exception
            logTraceInfo(String.Format("ex, jobName={0}", _JobName))
            logTraceInfo(String.Format("ex.Message={0}", ex.Message))
            logTraceInfo(String.Format("ex.StackTrace={0}", ex.StackTrace))
            Throw New Exception("Failed to create new result. " & ex.Message)
        End Try
        Return result
    End Function
#End Region

#Region "Methods"
    Public Sub AddHistory(ByVal level As LogLevel, ByVal message As String)

        If level <= _level Then
            If String.IsNullOrEmpty(message) Then Return
            If message.Length > 230 Then message = message.Substring(0, 230)

            If _historyList Is Nothing Then Throw New Exception("History list not found.")
            Try
                Dim historyItem As SPListItem = _historyList.AddItem()
                historyItem(SPBuiltInFieldId.Title) = _resultItem.ID
                historyItem("Log Level") = level.ToString()
                historyItem("Message") = message
                _historyList.ParentWeb.AllowUnsafeUpdates = True
                historyItem.Update()
                _historyList.ParentWeb.AllowUnsafeUpdates = False
            Catch ex As Exception
                logTraceInfo(String.Format("ex, JobName={0}", _JobName))
                logTraceInfo(String.Format("ex.Message={0}", ex.Message))
                logTraceInfo(String.Format("ex.StackTrace={0}", ex.StackTrace))
            End Try
        End If
    End Sub

    Public Shared Sub logTraceInfo(ByVal strMessage As String)
        If String.IsNullOrEmpty(strMessage) Then Return

        Dim diagSvc As SPDiagnosticsService = SPDiagnosticsService.Local
        diagSvc.WriteTrace(0, _
            New SPDiagnosticsCategory(ImportDataTimerJob.JOB_NAME, TraceSeverity.Monitorable, EventSeverity.Error), _
            TraceSeverity.Monitorable, _
            "{0}", _
            New Object() {strMessage})
    End Sub
#End Region

#Region "Dispose pattern for later adds..."
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.Close(Me.Result, Me.ResultMessage)
            End If

            ' Assigning Nothing to an Integer sets it to 0.
            _jobId = Nothing
            _JobName = Nothing
            _resultList = Nothing
            _historyList = Nothing
            _resultItem = Nothing
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
#End Region

Imports Microsoft.SharePoint
Imports System.Data.SqlClient
''' <summary>
''' Used for instantiating the connection string.
''' </summary>
Public Class SettingItem
    ''' <summary>
    ''' Set to True only after every step of the constructor succeeds.
    ''' </summary>
    Private _isValid As Boolean = False
    Private _invalidReason As String
    Public ReadOnly Property IsValid As Boolean
        Get
            Return _isValid
        End Get
    End Property

    Public ReadOnly Property InvalidReason As String
        Get
            Return _invalidReason
        End Get
    End Property

    ''' <summary>
    ''' The constructor never throws. Failures are recorded in IsValid and InvalidReason, with
    ''' _invalidReason set before each phase so the message names it.
    ''' </summary>
    Public Sub New(ByVal item As SPListItem)
        Try
            'check the jobName
            _invalidReason = ""
            ' Required fields use ToString directly, so an empty field throws and marks the
            ' setting invalid.
            _jobName = item(SPBuiltInFieldId.Title).ToString

            'Look for the destination list
            _invalidReason = "Cannot find list."
            ' If GetList returns Nothing, Url(Nothing) throws on the next line and the reason
            ' still reads "Cannot find list."
            _destinationList = GetList(item)
            _destinationListUrl = Me.Url(_destinationList)

            'Everything else can be done with setting properties
            _invalidReason = ""
            ' Reset so later failures report only the exception message.
            _providerType = item("Provider Type").ToString
            _connectionString = item("Connection String").ToString
            _sql = item("SQL").ToString
            _recurrence = item("Recurrence").ToString()
            ' Read through TryGetValue, so an empty value passes Nothing instead of throwing.
            _lastOccurrenceResult = New SPFieldUrlValue(item.TryGetValue(Of String)("Last Occurrence Result"))
            ' An unknown name such as "Debug" throws and makes the setting invalid.
            _eventLogging = CType([Enum].Parse(GetType(LogLevel), item("Event Logging").ToString()), LogLevel)

            'Ensure we can connect to Database
            _connection = GetConnection(item)

            'If everything worked properly, the item is considered valid.
            _isValid = True
        Catch ex As Exception
            _isValid = False
            ' Example: "Setting failed to validate.  Cannot find list.  " followed by the
            ' exception text.
            _invalidReason = "Setting failed to validate.  " & _invalidReason & "  " & ex.Message
        End Try
    End Sub

    Private _jobName As String
    Public ReadOnly Property JobName() As String
        Get
            Return _jobName
        End Get
    End Property

    Private _destinationList As SPList
    Public ReadOnly Property DestinationList() As SPList
        Get
            Return _destinationList
        End Get
    End Property
    Private _destinationListUrl As String
    Public ReadOnly Property DestinationListUrl() As String
        Get
            Return _destinationListUrl
        End Get
    End Property

    Private _providerType As String
    Public ReadOnly Property ProviderType() As String
        Get
            Return _providerType
        End Get
    End Property

    Private _connectionString As String
    Public ReadOnly Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
    End Property

    Private _sql As String
    Public ReadOnly Property SQL() As String
        Get
            Return _sql
        End Get
    End Property

    Private _recurrence As String
    Public ReadOnly Property Recurrence() As String
        Get
            Return _recurrence
        End Get
    End Property

    Private _lastOccurrenceResult As SPFieldUrlValue
    Public ReadOnly Property LastOccurrenceResult() As SPFieldUrlValue
        Get
            Return _lastOccurrenceResult
        End Get
    End Property

    Private _eventLogging As LogLevel
    Public ReadOnly Property EventLogging() As LogLevel
        Get
            Return _eventLogging
        End Get
    End Property


    ''' <summary>
    ''' Handles looking for the list in all the web sites.
    ''' </summary>
    Private Function GetList(ByVal item As SPListItem) As SPList
        ' Accepts an absolute URL, a server-relative URL, a relative URL without the leading
        ' slash, a list GUID, or a list title, tested in that order.
        Dim valueFromSP As String = item("Destination List").ToString
        ' The search is limited to the site collection that holds this setting item. The list found
        ' stays tied to that site, which the job disposes when its run ends.
        Dim currentSite As SPSite = item.Web.Site
        'See what the list reference looks like.
        If valueFromSP.StartsWith("http") Then
            Dim currentWeb As SPWeb = currentSite.OpenWeb()
            Return currentWeb.GetList(valueFromSP)
        ElseIf valueFromSP.StartsWith("/") Then
            ' The web URL is everything up to the slash before "/Lists/":
            ' "/sites/hr/Lists/Jobs" gives "/sites/hr/". Without "/Lists/" the web that holds
            ' the URL is opened.
            Dim relativeWebUrl As String = If(valueFromSP.Contains("/Lists/"), valueFromSP.Substring(0, valueFromSP.IndexOf("/Lists/") + 1), valueFromSP)
            Dim currentWeb As SPWeb = currentSite.OpenWeb(relativeWebUrl)
            Return currentWeb.GetList(valueFromSP)
        ElseIf valueFromSP.Contains("/") Then
            'Relative url was specified without front slash.
            valueFromSP = "/" & valueFromSP
            ' Same split as the server-relative case, once the leading slash is added.
            Dim relativeWebUrl As String = If(valueFromSP.Contains("/Lists/"), valueFromSP.Substring(0, valueFromSP.IndexOf("/Lists/") + 1), valueFromSP)
            Dim currentWeb As SPWeb = currentSite.OpenWeb(relativeWebUrl)
            Return currentWeb.GetList(valueFromSP)
        ElseIf IsGUID(valueFromSP) Then
            ' Every web in the site collection is tried, and the first match wins. GetList
            ' throws when the list is absent, hence the empty Catch; a web without it is disposed.
            For Each currentWeb As SPWeb In currentSite.AllWebs
                Try
                    Return currentWeb.Lists.GetList(New Guid(valueFromSP), False)
                Catch
                    'Purposely mask the error that normally gets thrown when a list is not found.
                End Try
                currentWeb.Dispose()
            Next
        Else
            'Assume that the value is the list title.
            For Each currentWeb As SPWeb In currentSite.AllWebs
                Try
                    ' TryGetList returns Nothing when no list has that title. With
                    ' duplicate titles, the first web in AllWebs order wins.
                    Dim foundList As SPList = currentWeb.Lists.TryGetList(valueFromSP)
                    If foundList IsNot Nothing Then
                        Return foundList
                    End If
                Catch
                    'Purposely mask the error that normally gets thrown when a list is not found.
                End Try
                currentWeb.Dispose()
            Next
        End If
        ' Reached when no web holds the list; the constructor then fails with "Cannot find
        ' list."
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the value is a valid guid.
    ''' </summary>
    Private Function IsGUID(ByVal value As String) As Boolean
        ' Any format the Guid constructor accepts counts, with or without hyphens or braces.
        Dim validGuid As Boolean = False
        Try
            Dim newGuid As New Guid(value)
            validGuid = True
        Catch ex As Exception

        End Try
        Return validGuid
    End Function


    Private _connection As IDbConnection
    Public ReadOnly Property Connection As IDbConnection
        Get
            Return _connection
        End Get
    End Property

    ''' <summary>
    ''' Builds a connection based on <paramref name="item"/>
    ''' </summary>
    ''' <param name="item">A list item containing the connection information</param>
    ''' <returns>A connection for the configured provider.</returns>
    Private Function GetConnection(ByVal item As SPListItem) As IDbConnection
        ' The connection is only created, not opened; here only an unknown provider or a
        ' malformed connection string fails.
        Dim connString = item("Connection String").ToString()
        Dim connection As IDbConnection = Nothing
        ' Matched case-insensitively against oledb, mysql, odbc and mssql; anything else
        ' throws below.
        Select Case item("Provider Type").ToString.ToLower()
            Case "oledb"
                connection = New System.Data.OleDb.OleDbConnection(connString)
            Case "mysql"
                connection = New MySql.Data.MySqlClient.MySqlConnection(connString)
            Case "odbc"
                connection = New Odbc.OdbcConnection(connString)
            Case "mssql"
                connection = New SqlConnection(connString)
        End Select
        If connection Is Nothing Then
            Throw New Exception("Provider type was not found.")
        End If
        Return connection
    End Function

    Public Function Url(list As SPList) As String
        Dim currenturl As String = list.DefaultViewUrl
        If TypeOf list Is SPDocumentLibrary Then
            ' For a library, "/sites/hr/Docs/Forms/AllItems.aspx" is cut after "Forms/", then
            ' the trailing slash is dropped, giving "/sites/hr/Docs/Forms".
            Dim formsIndex As Integer = currenturl.IndexOf("Forms") + 6
            currenturl = currenturl.Remove(formsIndex)
            If currenturl.EndsWith("/") Then
                currenturl = currenturl.Remove(currenturl.LastIndexOf("/"))
            End If
        Else
            ' For a list, the view page is dropped: "/sites/hr/Lists/Jobs/AllItems.aspx" gives
            ' "/sites/hr/Lists/Jobs".
            Dim lastIndex = currenturl.LastIndexOf("/")
            currenturl = currenturl.Remove(lastIndex)
        End If
        Return currenturl
    End Function

End Class

' Stand-in for SharePoint's object model: site collections, webs and lists, found by URL as
' SharePoint finds them. SharePoint can't run here; this holds only the members that the parts call,
' working in memory.
Imports Microsoft.SharePoint.Administration

Namespace Microsoft.SharePoint

    Friend Module Urls
        ''' <summary>True when the path equals the folder or lies under it.</summary>
        Function IsUnder(ByVal path As String, ByVal folder As String) As Boolean
            folder = folder.TrimEnd("/"c)
            Return path.StartsWith(folder, StringComparison.OrdinalIgnoreCase) AndAlso (path.Length = folder.Length OrElse "/?".Contains(path(folder.Length)))
        End Function

        ''' <summary>The server-relative path of an absolute or server-relative URL.</summary>
        Function PathOf(ByVal url As String) As String
            Return If(url.StartsWith("http"), Uri.UnescapeDataString(New Uri(url).AbsolutePath), url)
        End Function
    End Module

    Public Class SPSite
        Implements IDisposable

        Friend RootWeb As SPWeb

        Friend Sub New(ByVal webApplication As SPWebApplication, ByVal url As String)
            _Url = url.TrimEnd("/"c)
            _WebApplication = webApplication
        End Sub

        ''' <summary>Opens the site collection whose URL is the longest prefix of the given URL.</summary>
        Public Sub New(ByVal requestUrl As String)
            Dim found As SPSite = Nothing
            For Each application As SPWebApplication In SPFarm.Local.WebApplications
                For Each database As SPContentDatabase In application.ContentDatabases
                    For Each site As SPSite In database.Sites
                        If IsUnder(requestUrl, site.Url) AndAlso (found Is Nothing OrElse site.Url.Length > found.Url.Length) Then found = site
                    Next
                Next
            Next
            If found Is Nothing Then Throw New IO.FileNotFoundException("No site collection at " & requestUrl)
            _Url = found.Url
            _WebApplication = found.WebApplication
            _AllUsers = found.AllUsers
            RootWeb = found.RootWeb
        End Sub

        Public ReadOnly Property Url As String
        Public ReadOnly Property WebApplication As SPWebApplication
        Friend ReadOnly Property AllUsers As New SPUserCollection()

        ''' <summary>The scheme and host part of the URL.</summary>
        Friend ReadOnly Property HostUrl As String
            Get
                Return New Uri(Url).GetLeftPart(UriPartial.Authority)
            End Get
        End Property

        ''' <summary>Every web of the site collection, the root web first.</summary>
        Public ReadOnly Property AllWebs As SPWebCollection
            Get
                Dim webs As New SPWebCollection()
                Dim pending As New Stack(Of SPWeb)({RootWeb})
                While pending.Count > 0
                    Dim web As SPWeb = pending.Pop()
                    webs.Entries.Add(web)
                    For i As Integer = web.Webs.Count - 1 To 0 Step -1
                        pending.Push(web.Webs(i))
                    Next
                End While
                Return webs
            End Get
        End Property

        ''' <summary>
        ''' Always the root web here, while SharePoint opens the web at the URL the site was opened
        ''' with, which may be a subweb.
        ''' </summary>
        Public Function OpenWeb() As SPWeb
            Return RootWeb
        End Function

        ''' <summary>Opens the web whose URL is the longest prefix of a server-relative, site-relative or absolute URL.</summary>
        Public Function OpenWeb(ByVal url As String) As SPWeb
            Dim path As String = PathOf(url)
            If Not path.StartsWith("/") Then path = RootWeb.ServerRelativeUrl.TrimEnd("/"c) & "/" & path
            Return AllWebs.Where(Function(w) IsUnder(path, w.ServerRelativeUrl)).OrderBy(Function(w) w.ServerRelativeUrl.Length).Last()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SPWebCollection
        Inherits SPBaseCollection(Of SPWeb)
    End Class

    Public Class SPWeb
        Implements IDisposable

        Friend ReadOnly Webs As New List(Of SPWeb)

        Friend Sub New(ByVal site As SPSite, ByVal serverRelativeUrl As String)
            _Site = site
            _ServerRelativeUrl = serverRelativeUrl
        End Sub

        Public ReadOnly Property Site As SPSite
        Friend ReadOnly Property ServerRelativeUrl As String
        Public ReadOnly Property Lists As New SPListCollection()
        ''' <summary>
        ''' Only stored, and nothing here checks it, while SharePoint refuses updates on a GET
        ''' request unless it is True.
        ''' </summary>
        Public Property AllowUnsafeUpdates As Boolean

        Public ReadOnly Property Url As String
            Get
                Return Site.HostUrl & ServerRelativeUrl.TrimEnd("/"c)
            End Get
        End Property

        ''' <summary>The users of the site collection.</summary>
        Public ReadOnly Property AllUsers As SPUserCollection
            Get
                Return Site.AllUsers
            End Get
        End Property

        ''' <summary>The web-relative form of a server-relative URL under this web.</summary>
        Friend Function RelativeUrlOf(ByVal serverRelativeUrl As String) As String
            Return serverRelativeUrl.Substring(Me.ServerRelativeUrl.TrimEnd("/"c).Length + 1)
        End Function

        ''' <summary>The list whose folder holds the absolute or server-relative URL.</summary>
        Public Function GetList(ByVal url As String) As SPList
            Dim path As String = PathOf(url)
            Dim found As SPList = Site.AllWebs.SelectMany(Function(w) w.Lists).Where(Function(l) IsUnder(path, l.RootFolderUrl)).OrderBy(Function(l) l.RootFolderUrl.Length).LastOrDefault()
            If found Is Nothing Then Throw New IO.FileNotFoundException("No list at " & url)
            Return found
        End Function

        ''' <summary>Runs each Method of the batch; Delete removes the item with that ID from that list.</summary>
        Public Sub ProcessBatchData(ByVal batchData As String)
            ' Handles only Delete, skips every other Cmd without error and returns nothing, unlike
            ' SharePoint, which runs all batch commands and returns a result string for each
            ' method.
            For Each method As XElement In XElement.Parse(batchData).Elements("Method")
                Dim listId As New Guid(method.Element("SetList").Value)
                Dim list As SPList = Site.AllWebs.SelectMany(Function(w) w.Lists).First(Function(l) l.ID = listId)
                Dim vars As Dictionary(Of String, String) = method.Elements("SetVar").ToDictionary(Function(v) v.@Name, Function(v) v.Value)
                If vars("Cmd") = "Delete" Then list.Items.Entries.RemoveAll(Function(i) i.ID = CInt(vars("ID")))
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SPListCollection
        Inherits SPBaseCollection(Of SPList)

        Public Function TryGetList(ByVal listTitle As String) As SPList
            Return Entries.Find(Function(l) String.Equals(l.Title, listTitle, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetList(ByVal uniqueID As Guid, ByVal fetchMetadata As Boolean) As SPList
            Dim found As SPList = Entries.Find(Function(l) l.ID = uniqueID)
            If found Is Nothing Then Throw New IO.FileNotFoundException("No list with id " & uniqueID.ToString())
            Return found
        End Function
    End Class

    Public Class SPList
        Friend Sub New(ByVal web As SPWeb, ByVal url As String)
            _ParentWeb = web
            _RootFolderUrl = web.ServerRelativeUrl.TrimEnd("/"c) & "/" & url
            _Items = New SPListItemCollection(Me)
            ' Only Title and Created are built in here, so fields such as ID, Modified or Author,
            ' present on every SharePoint list, throw when looked up.
            Fields.Entries.Add(New SPField(SPBuiltInFieldId.Title, "Title", "Title", SPFieldType.Text))
            Fields.Entries.Add(New SPField(SPBuiltInFieldId.Created, "Created", "Created", SPFieldType.DateTime))
        End Sub

        Public Property ID As Guid
        Public Property Title As String
        Public Property EnableVersioning As Boolean
        Public ReadOnly Property ParentWeb As SPWeb
        Public ReadOnly Property Fields As New SPFieldCollection()
        ''' <summary>The saved items.</summary>
        Public ReadOnly Property Items As SPListItemCollection
        ''' <summary>The server-relative URL of the list's folder.</summary>
        Friend ReadOnly Property RootFolderUrl As String

        Public ReadOnly Property ParentWebUrl As String
            Get
                Return ParentWeb.ServerRelativeUrl
            End Get
        End Property

        Public Overridable ReadOnly Property DefaultViewUrl As String
            Get
                Return RootFolderUrl & "/AllItems.aspx"
            End Get
        End Property

        Public Function AddItem() As SPListItem
            Return Items.Add()
        End Function

        ''' <summary>The saved items that meet the query's CAML Where clause.</summary>
        Public Function GetItems(ByVal query As SPQuery) As SPListItemCollection
            Dim where As XElement = XElement.Parse("<Query>" & query.Query & "</Query>").Element("Where")
            Dim found As New SPListItemCollection(Me)
            found.Entries = Items.Entries.FindAll(Function(i) where Is Nothing OrElse Matches(where.Elements().First(), i))
            Return found
        End Function

        Private Shared Function Matches(ByVal condition As XElement, ByVal item As SPListItem) As Boolean
            Select Case condition.Name.LocalName
                Case "And" : Return condition.Elements().All(Function(c) Matches(c, item))
                Case "Or" : Return condition.Elements().Any(Function(c) Matches(c, item))
            End Select

            Dim stored As String = item(condition.Element("FieldRef").@Name)
            If stored Is Nothing Then Return False
            Dim value As XElement = condition.Element("Value")
            Dim order As Integer
            If value.@Type = "DateTime" Then
                Dim today As XElement = value.Element("Today")
                Dim wanted As Date = If(today Is Nothing, CDate(value.Value), Date.Today.AddDays(CInt(If(today.@OffsetDays, "0"))))
                order = CDate(stored).CompareTo(wanted)
            Else
                ' Values other than DateTime compare as text, so a Number field holding "10" sorts
                ' before "9", unlike SharePoint's numeric comparison. OrderBy is ignored, and
                ' operators other than Eq, Lt and Leq throw.
                order = String.Compare(stored, value.Value, StringComparison.OrdinalIgnoreCase)
            End If

            Select Case condition.Name.LocalName
                Case "Eq" : Return order = 0
                Case "Lt" : Return order < 0
                Case "Leq" : Return order <= 0
            End Select
            Throw New NotSupportedException("CAML " & condition.Name.LocalName)
        End Function
    End Class

    Public Class SPDocumentLibrary
        Inherits SPList

        Friend Sub New(ByVal web As SPWeb, ByVal url As String)
            MyBase.New(web, url)
        End Sub

        Public Overrides ReadOnly Property DefaultViewUrl As String
            Get
                Return RootFolderUrl & "/Forms/AllItems.aspx"
            End Get
        End Property
    End Class

    Public Class SPQuery
        Public Property Query As String
    End Class

End Namespace

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports MySql.Data.MySqlClient
Imports Xunit

' The tests share SPFarm.Local and the MariaDB tables.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: a small content database loaded with the part's lists, the source tables on
''' MariaDB; compiled into each part's tests.
''' </summary>
Public Module Farm
    ''' <summary>The MariaDB connection, from IMPORT_TEST_MARIADB; the default fits .ci/run.</summary>
    Public ReadOnly MariaDb As String = If(Environment.GetEnvironmentVariable("IMPORT_TEST_MARIADB"), "Server=localhost;Database=importtest;Uid=importer;Pwd=importer")

    Public ReadOnly Products As XElement =
        <List Title="Products" Url="Lists/Products">
            <Field DisplayName="UniqueField"/><Field DisplayName="Owner" Type="User"/><Field DisplayName="Price"/>
        </List>

    ''' <summary>The Products list holding the given items.</summary>
    Public Function ProductsWith(ByVal ParamArray items As XElement()) As XElement
        Dim list As New XElement(Products)
        list.Add(items)
        Return list
    End Function

    Public ReadOnly StaffId As New Guid("5f0c9a3e-2d47-4c1b-9a8e-0b6f1d2c3e4a")

    Public Sub Sql(ByVal statements As String)
        Using connection As New MySqlConnection(MariaDb)
            connection.Open()
            Call New MySqlCommand(statements, connection).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Loads a site at http://localhost with the given lists on its root web and a Staff list in the web /hr.</summary>
    Public Function Load(ByVal ParamArray lists As XElement()) As SPWeb
        LoadFarm(FarmWith(
            <Site Url="http://localhost">
                <User ID="1" Name="Ann Smith" LoginName="contoso\ann"/>
                <User ID="2" Name="Ann" LoginName="contoso\annie"/>
                <User ID="3" Name="Bob Stone" LoginName="contoso\bob"/>
                <Web Url="/"><%= lists %>
                    <Web Url="/hr"><List Title="Staff" Url="Lists/Staff" Id=<%= StaffId %>><Field DisplayName="UniqueField"/></List></Web>
                </Web>
            </Site>))
        Return New SPSite("http://localhost").OpenWeb()
    End Function

    ''' <summary>A farm whose web application at http://localhost has a content database for each site.</summary>
    Public Function FarmWith(ByVal ParamArray sites As XElement()) As XElement
        Return <Farm><WebApplication Url="http://localhost"><%= From s In sites Select <ContentDatabase><%= s %></ContentDatabase> %></WebApplication></Farm>
    End Function

    ''' <summary>Makes SPFarm.Local from the farm, with the part's lists on each site's root web unless withPartLists is False.</summary>
    Public Sub LoadFarm(ByVal farm As XElement, Optional ByVal withPartLists As Boolean = True)
        Dim path As String = IO.Path.GetTempFileName()
        farm.Save(path)
        SPFarm.Load(path, If(withPartLists, {IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Elements.xml")}, {}))
    End Sub

    ''' <summary>A site collection below the server's root, at http://localhost/sites/x, with a Jobs list and the given lists.</summary>
    Public Function OtherSite(ByVal ParamArray lists As XElement()) As XElement
        Return <Site Url="http://localhost/sites/x"><Web Url="/sites/x"><List Title="Jobs" Url="Lists/Jobs"><Field DisplayName="UniqueField"/></List><%= lists %></Web></Site>
    End Function

    Public Function Settings(ByVal ParamArray items As XElement()) As XElement
        ' Status and Event Retention are part 001's; part 002 ignores them.
        Return <List Title="ImportDataTimerSettings" Url="Lists/ImportDataTimerSettings">
                   <Field DisplayName="Status"/><Field DisplayName="Event Retention"/><%= items %>
               </List>
    End Function

    ''' <summary>A settings item that imports the SQL's rows into the destination list.</summary>
    Public Function Setting(ByVal title As String, ByVal sql As String, Optional ByVal status As String = "Active", Optional ByVal provider As String = "mysql", Optional ByVal logging As String = "Verbose", Optional ByVal dateFilter As String = "20000101000000", Optional ByVal destination As String = "Products") As XElement
        Return <Item>
                   <Value Field="Title"><%= title %></Value>
                   <Value Field="Destination List"><%= destination %></Value>
                   <Value Field="Provider Type"><%= provider %></Value>
                   <Value Field="Connection String"><%= If(provider = "odbc", "Driver={MariaDB Unicode};", "") & MariaDb %></Value>
                   <Value Field="SQL"><%= sql %></Value>
                   <Value Field="Recurrence">;#Hourly;#1;#;#;#;#;#;#;#;#</Value>
                   <Value Field="Event Logging"><%= logging %></Value>
                   <Value Field="Status"><%= status %></Value>
                   <Value Field="Event Retention">30</Value>
                   <Value Field="DateFilter"><%= dateFilter %></Value>
               </Item>
    End Function

    Public Function Items(ByVal web As SPWeb, ByVal title As String) As List(Of SPListItem)
        Return web.Lists.TryGetList(title).Items.ToList()
    End Function

    ''' <summary>The Products items as "UniqueField Title Price".</summary>
    Public Function Rows(ByVal web As SPWeb) As String()
        Return Items(web, "Products").Select(Function(i) String.Join(" ", i("UniqueField"), i("Title"), i("Price"))).ToArray()
    End Function

    ''' <summary>The history entries as "Level: Message".</summary>
    Public Function History(ByVal web As SPWeb) As String()
        Return Items(web, "ImportDataTimerHistory").Select(Function(i) String.Concat(i("Log Level"), ": ", i("Message"))).ToArray()
    End Function

    ''' <summary>The Last Occurrence Result of the settings item with that title.</summary>
    Public Function LastResult(ByVal web As SPWeb, ByVal title As String) As SPFieldUrlValue
        Return New SPFieldUrlValue(Items(web, "ImportDataTimerSettings").First(Function(i) i("Title") = title)("Last Occurrence Result"))
    End Function
End Module

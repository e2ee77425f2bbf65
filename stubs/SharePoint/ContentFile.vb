' Stand-in for SharePoint's content database: the farm is read from one XML file and written back in
' the same form. Element files (<Elements> with <List> elements) provision a part's lists, as
' activating its feature would in SharePoint.
Imports Microsoft.SharePoint

Namespace Microsoft.SharePoint.Administration

    Partial Public Class SPFarm

        ''' <summary>
        ''' Makes SPFarm.Local from the content database file. Each list of the element files is added to
        ''' every site's root web that has no list with its title, and each of its fields to that list
        ''' where missing.
        ''' </summary>
        Public Shared Sub Load(ByVal path As String, ByVal ParamArray elementFiles As String())
            ' Builds a farm from the content database file: web applications, content databases,
            ' sites with their users and root webs, and each web with its child webs, lists,
            ' fields, items and versions. Element-file lists are added only to a root web, and
            ' only where it has no list of that title. SPFarm.Local is replaced at the very end,
            ' so a file that fails to load leaves the earlier farm in place. Save writes the same
            ' elements back, so a saved file can be loaded again.
            Dim farm As New SPFarm()
            Dim elementLists As List(Of XElement) = elementFiles.SelectMany(Function(f) XDocument.Load(f).Root.Elements("List")).ToList()
            For Each applicationNode As XElement In XDocument.Load(path).Root.Elements("WebApplication")
                Dim application As New SPWebApplication With {.Url = applicationNode.@Url}
                farm.WebApplications.Add(application)
                For Each databaseNode As XElement In applicationNode.Elements("ContentDatabase")
                    Dim database As New SPContentDatabase With {.Id = If(databaseNode.@Id Is Nothing, Guid.NewGuid(), New Guid(databaseNode.@Id))}
                    application.ContentDatabases.Entries.Add(database)
                    For Each siteNode As XElement In databaseNode.Elements("Site")
                        Dim site As New SPSite(application, siteNode.@Url)
                        database.Sites.Entries.Add(site)
                        site.AllUsers.Entries.AddRange(From u In siteNode.Elements("User") Select New SPUser(CInt(u.@ID), u.@Name, u.@LoginName))
                        site.RootWeb = LoadWeb(site, siteNode.Element("Web"), elementLists)
                        For Each listNode As XElement In elementLists
                            If site.RootWeb.Lists.TryGetList(listNode.@Title) Is Nothing Then LoadList(site.RootWeb, listNode, elementLists)
                        Next
                    Next
                Next
            Next
            _local = farm
        End Sub

        ''' <param name="elementLists">The element lists for a root web; none for the webs under it.</param>
        Private Shared Function LoadWeb(ByVal site As SPSite, ByVal node As XElement, ByVal elementLists As List(Of XElement)) As SPWeb
            Dim web As New SPWeb(site, node.@Url)
            For Each listNode As XElement In node.Elements("List")
                LoadList(web, listNode, elementLists)
            Next
            web.Webs.AddRange(From w In node.Elements("Web") Select LoadWeb(site, w, New List(Of XElement)))
            Return web
        End Function

        ''' <summary>Adds the list with its own fields, those of the element lists with its title, and its items.</summary>
        Private Shared Sub LoadList(ByVal web As SPWeb, ByVal node As XElement, ByVal elementLists As List(Of XElement))
            Dim list As SPList = If(node.@Type = "DocumentLibrary", New SPDocumentLibrary(web, node.@Url), New SPList(web, node.@Url))
            list.ID = If(node.@Id Is Nothing, Guid.NewGuid(), New Guid(node.@Id))
            list.Title = node.@Title
            list.EnableVersioning = node.@EnableVersioning = "true"
            web.Lists.Entries.Add(list)
            For Each fieldsNode As XElement In elementLists.Where(Function(e) String.Equals(e.@Title, list.Title, StringComparison.OrdinalIgnoreCase)).Prepend(node)
                AddFields(list, fieldsNode)
            Next
            For Each itemNode As XElement In node.Elements("Item")
                Dim item As SPListItem = list.AddItem()
                For Each valueNode As XElement In itemNode.Elements("Value")
                    item(valueNode.@Field) = valueNode.Value
                Next
                For Each versionNode As XElement In itemNode.Elements("Version")
                    item.Versions.Entries.Add(New SPListItemVersion(versionNode.@Label, [Enum].Parse(GetType(SPFileLevel), versionNode.@Level), item.Versions.Count = 0))
                    item.File.Versions.Entries.Add(New SPFileVersion(versionNode.@Label))
                Next
                If itemNode.@ID Is Nothing Then
                    item.Update()
                Else
                    item.ID = CInt(itemNode.@ID)
                    list.Items.Entries.Add(item)
                End If
            Next
        End Sub

        Private Shared Sub AddFields(ByVal list As SPList, ByVal node As XElement)
            For Each fieldNode As XElement In node.Elements("Field")
                Dim internalName As String = If(fieldNode.@Name, fieldNode.@DisplayName.Replace(" ", "_x0020_"))
                If list.Fields.FindByInternalName(internalName) Is Nothing Then
                    list.Fields.Entries.Add(New SPField(Guid.NewGuid(), fieldNode.@DisplayName, internalName, [Enum].Parse(GetType(SPFieldType), If(fieldNode.@Type, "Text"))))
                End If
            Next
        End Sub

        ''' <summary>Writes the farm back in the form Load reads, with every generated id, item ID and Created value.</summary>
        Public Sub Save(ByVal path As String)
            Dim farm As XElement =
                <Farm><%= From a In WebApplications Select
                    <WebApplication Url=<%= a.Url %>><%= From d In a.ContentDatabases Select
                        <ContentDatabase Id=<%= d.Id %>><%= From s In d.Sites Select
                            <Site Url=<%= s.Url %>>
                                <%= From u In s.AllUsers Select <User ID=<%= u.ID %> Name=<%= u.Name %> LoginName=<%= u.LoginName %>/> %>
                                <%= SaveWeb(s.RootWeb) %>
                            </Site> %>
                        </ContentDatabase> %>
                    </WebApplication> %>
                </Farm>
            farm.Save(path)
        End Sub

        Private Shared Function SaveWeb(ByVal web As SPWeb) As XElement
            Return <Web Url=<%= web.ServerRelativeUrl %>>
                       <%= From l In web.Lists Select
                           <List Title=<%= l.Title %> Url=<%= web.RelativeUrlOf(l.RootFolderUrl) %> Id=<%= l.ID %>
                               Type=<%= If(TypeOf l Is SPDocumentLibrary, "DocumentLibrary", Nothing) %> EnableVersioning=<%= If(l.EnableVersioning, "true", Nothing) %>>
                               <%= From f In l.Fields Skip 2 Select <Field DisplayName=<%= f.Title %> Name=<%= f.InternalName %> Type=<%= f.Type %>/> %>
                               <%= From i In l.Items Select
                                   <Item ID=<%= i.ID %>>
                                       <%= From v In i.Values Where v.Value IsNot Nothing Select <Value Field=<%= v.Key %>><%= v.Value %></Value> %>
                                       <%= From r In i.Versions Select <Version Label=<%= r.VersionLabel %> Level=<%= r.Level %>/> %>
                                   </Item> %>
                           </List> %>
                       <%= From w In web.Webs Select SaveWeb(w) %>
                   </Web>
        End Function

    End Class

End Namespace

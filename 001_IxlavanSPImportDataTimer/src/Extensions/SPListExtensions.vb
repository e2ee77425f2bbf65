Imports Microsoft.SharePoint

Namespace Extensions
Module SPListExtensions
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Url(ByVal list As SPList) As String
        ' SPList.DefaultViewUrl modifications necessary to return just the folder path
        '   regardless of library or list
        Dim temp As String = list.DefaultViewUrl
        Dim index As Integer

        If TypeOf list Is SPDocumentLibrary Then
            ' remove 'Forms/AllItems.aspx' from the library default view Url
            index = temp.IndexOf("Forms")
            temp = temp.Remove(index)

            ' remove trailing slash
            If temp.EndsWith("/") Then
                temp = temp.Remove(temp.LastIndexOf("/"))
            End If
        Else
            ' trim list name, e.g. '.../Announcements/AllItems.aspx'
            index = temp.LastIndexOf("/")
            temp = temp.Remove(index)
        End If

        Return temp
    End Function
End Module
End Namespace

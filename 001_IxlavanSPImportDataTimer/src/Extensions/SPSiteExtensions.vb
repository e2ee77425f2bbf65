Imports Microsoft.SharePoint

Namespace Extensions
Public Module SPSiteExtensions
    ''' <summary>
    ''' Returns the specified list from any web within the current <see cref="SPSite"/>.
    ''' </summary>
    ''' <param name="site">The extended <see cref="SPSite"/>.</param>
    ''' <param name="value">Must be a fully qualified URL to the list view, a relative URL from the host webs root folder, a web relative path, or a list ID (GUID).</param>
    ''' <returns><see cref="SPList"/></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function TryFindList(ByVal site As SPSite, ByVal value As String) As SPList
        ' The list found stays tied to the site passed in, which the caller disposes once it no
        ' longer uses the list.
        If value.StartsWith("http") Then
            ' try to find by url
            Dim web As SPWeb = site.OpenWeb()
            Return web.GetList(value)
        ElseIf value.StartsWith("/") Then
            ' use top level web; without "/Lists/" the web that holds the URL is opened
            Dim path As String = If(value.Contains("/Lists/"), value.Substring(0, value.IndexOf("/Lists/") + 1), value)

            Dim web As SPWeb = site.OpenWeb(path)
            Return web.GetList(value)
        ElseIf value.Contains("/") Then
            ' A path without a leading slash gets one added, then is resolved the same way as
            ' a server-relative path.
            value = "/" + value
            Dim path As String = If(value.Contains("/Lists/"), value.Substring(0, value.IndexOf("/Lists/") + 1), value)

            Dim web As SPWeb = site.OpenWeb(path)
            Return web.GetList(value)
        ElseIf value.IsGuid Then
            ' Webs are tried in AllWebs order. GetList throws when the ID is not in a web, and
            ' that exception is ignored so the next web is tried; a web without it is disposed.
            For Each web As SPWeb In site.AllWebs
                Try
                    Return web.Lists.GetList(New Guid(value), False)
                Catch
                End Try
                web.Dispose()
            Next
        Else
            For Each web As SPWeb In site.AllWebs
                Try
                    Dim found As SPList = web.Lists.TryGetList(value)
                    If found IsNot Nothing Then Return found
                Catch
                End Try
                web.Dispose()
            Next
        End If

        ' Reached when no web holds the list with that ID or title, or when the site has no webs.
        Return Nothing
    End Function
End Module
End Namespace

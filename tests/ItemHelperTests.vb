Imports Microsoft.SharePoint
Imports Xunit
Imports Ixlavan.SP.ImportDataTimer.Extensions

''' <summary>The item helpers that both parts have; compiled into each part's tests (Visual Basic names ignore case).</summary>
Public Class ItemHelperTests

    <Fact>
    Public Sub ItemHelpersReadValuesUrlsAndMajorVersions()
        ' Docs enables versioning and adds a Price field, while Plain sets neither, so Plain
        ' supplies the unversioned case checked last.
        Dim web As SPWeb = Load(
            <List Title="Docs" Url="Docs" Type="DocumentLibrary" EnableVersioning="true"><Field DisplayName="Price"/>
                <Item ID="1"><Value Field="Title">Draft</Value><Value Field="Price">5</Value><Version Label="2.1" Level="Draft"/><Version Label="2.0" Level="Published"/></Item>
                <Item ID="2"><Value Field="Title">Current</Value><Version Label="3.0" Level="Draft"/><Version Label="2.0" Level="Published"/></Item>
            </List>,
            <List Title="Plain" Url="Plain" Type="DocumentLibrary"><Item ID="1"/></List>)
        ' The first Docs item has a draft 2.1 on top of a published 2.0.
        Dim draft As SPListItem = Items(web, "Docs")(0)
        Assert.Equal("Draft", draft.TryGetValue(Of String)("Title"))
        ' Price is stored as the text 5, so this checks that TryGetValue converts it to the
        ' requested Integer.
        Assert.Equal(5, draft.TryGetValue(Of Integer)("Price"))
        ' A field the item lacks gives Nothing rather than an exception.
        Assert.Null(draft.TryGetValue(Of String)("Missing"))
        ' The same title is also reached by built-in field Guid and by index.
        Assert.Equal("Draft", draft.TryGetValue(Of String)(SPBuiltInFieldId.Title))
        Assert.Equal("Draft", draft.TryGetValue(Of String)(0))
        Assert.Equal("http://localhost/Docs/1_.000", draft.FullUrl())

        ' Version labels read the same where the decimal separator is a comma.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' The draft item must yield the file of its last published major version, 2.0, not the
            ' current 2.1.
            Assert.Same(draft.File.Versions.GetVersionFromLabel("2.0").File, draft.GetMajorVersionFile())
            Dim current As SPListItem = Items(web, "Docs")(1)
            ' The current label 3.0 is a whole number, and the item's own current file is expected
            ' even though its level is Draft.
            Assert.Same(current.File, current.GetMajorVersionFile())
        Finally
            ' Restoring the culture in Finally keeps later code on this thread unaffected if an
            ' assertion fails.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Dim plain As SPListItem = Items(web, "Plain")(0)
        ' Without versioning, the helper returns the current file.
        Assert.Same(plain.File, plain.GetMajorVersionFile())
    End Sub

End Class

' Does SharePoint's part, which can't run here, for part 002: loads the content database file with
' the part's lists, registers the timer job on the first site's web application as an administrator
' would, runs it once for each content database as the timer service does and saves the file.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Ixlavan.SP.ImportDataTImer

Module Program
    Sub Main(ByVal args As String())
        SPFarm.Load(args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Elements.xml"))
        Dim site As SPSite = SPFarm.Local.WebApplications(0).ContentDatabases(0).Sites(0)
        Dim job As New ImportDataTimerJob(ImportDataTimerJob.JOB_NAME, site.WebApplication)
        job.Update()
        For Each database As SPContentDatabase In site.WebApplication.ContentDatabases
            job.Execute(database.Id)
        Next
        SPFarm.Local.Save(args(0))
    End Sub
End Module

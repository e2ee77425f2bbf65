' Does SharePoint's part, which can't run here, for part 001: loads the content database file with
' the part's lists, activates the features on the first site, runs each timer job once for each
' content database as the timer service does, deactivates the import feature and saves the file.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Ixlavan.SP.ImportDataTimer

Module Program
    Sub Main(ByVal args As String())
        SPFarm.Load(args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Elements.xml"))
        Dim application As SPWebApplication = SPFarm.Local.WebApplications(0)
        Dim properties As New SPFeatureReceiverProperties With {.Feature = New SPFeature With {.Parent = application.ContentDatabases(0).Sites(0)}}
        Dim importFeature As New IxlavanImportTimerJobEventReceiver()
        For Each receiver As SPFeatureReceiver In New SPFeatureReceiver() {New IxlavanQueryTimerEventReceiver(), importFeature}
            receiver.FeatureActivated(properties)
        Next

        For Each job As SPJobDefinition In application.JobDefinitions
            Console.WriteLine("Job {0}, {1}", job.Name, job.Schedule)
            For Each database As SPContentDatabase In application.ContentDatabases
                job.Execute(database.Id)
            Next
        Next

        importFeature.FeatureDeactivating(properties)
        Console.WriteLine("Jobs left after deactivation: {0}", application.JobDefinitions.Count)
        SPFarm.Local.Save(args(0))
    End Sub
End Module

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

<System.Runtime.InteropServices.Guid("9931ee8b-24ae-4521-9236-994a45c5549f")> _
Public Class IxlavanImportTimerJobEventReceiver
    Inherits SPFeatureReceiver

    Public Overrides Sub FeatureActivated(ByVal properties As SPFeatureReceiverProperties)
        ' The parent is used as an SPSite, so the feature must be site-scoped.
        Dim site As SPSite = properties.Feature.Parent

        ' Remove the job of an earlier activation, so the web application holds only one
        FeatureDeactivating(properties)

        ' Install a new job
        Dim job As New ImportDataTimerJob(ImportDataTimerJob.JOB_NAME, site.WebApplication)

        ' Make it an hourly schedule that runs at the top
        ' of every hour.
        Dim schedule As New SPHourlySchedule()
        ' The timer service starts each run at some point within minutes 0 to 5 of the hour.
        schedule.BeginMinute = 0
        schedule.EndMinute = 5
        job.Schedule = schedule

        ' Save the job
        job.Update()

    End Sub

    Public Overrides Sub FeatureDeactivating(ByVal properties As SPFeatureReceiverProperties)
        Dim site As SPSite = properties.Feature.Parent
        For Each job As SPJobDefinition In site.WebApplication.JobDefinitions
            ' Names match ignoring case, and every matching job is deleted.
            If job.Name.Equals(ImportDataTimerJob.JOB_NAME, System.StringComparison.OrdinalIgnoreCase) Then
                job.Delete()
            End If
        Next
    End Sub

End Class

' Runs a SharePoint timer job for each content database. It opens the root web of the database's
' first site collection, selects the due or test rows of the settings list, and hands each row to
' a new Job and calls DoJob. Execute depends on the web-application constructor, because it casts
' the parent to a web application and looks up targetInstanceId among that application's content
' databases. An exception from one row is caught, so the remaining rows still run.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Class ImportDataTimerJob
    Inherits SPJobDefinition

    Public Sub New(ByVal jobName As String, ByVal service As SPService, ByVal server As SPServer, ByVal targetType As SPJobLockType)
        MyBase.New(jobName, service, server, targetType)
    End Sub

    Public Sub New(ByVal jobName As String, ByVal webApplication As SPWebApplication)
        ' The ContentDatabase lock makes the timer service run Execute once per content database,
        ' passing that database's id as targetInstanceId.
        MyBase.New(jobName, webApplication, Nothing, SPJobLockType.ContentDatabase)
        Me.Title = jobName
    End Sub

    Public Sub New()
        MyBase.New(JOB_NAME, SPFarm.Local.TimerService, Nothing, SPJobLockType.None)
    End Sub


    Public Const JOB_NAME As String = "ImportDataTimerJob"
    Public Const JOB_DESCRIPTION As String = "Import data timer job."
    Public Const HISTORY_LIST_TITLE As String = "ImportDataTimerHistory"
    Public Const SETTINGS_LIST_TITLE As String = "ImportDataTimerSettings"

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Imports the results from SQL statements on recurring schedules."
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return "Import data timer job"
        End Get
    End Property

    Public Overrides Sub Execute(ByVal targetInstanceId As System.Guid)

        Dim contentWebApplication As SPWebApplication = TryCast(Me.Parent, SPWebApplication)
        Dim contentDb As SPContentDatabase = contentWebApplication.ContentDatabases(targetInstanceId)

        ' Only the first site collection in the database is processed.
        Using adminSite As New SPSite(contentDb.Sites(0).Url)
            Using web As SPWeb = adminSite.OpenWeb()

                Dim settingsList As SPList = web.Lists.TryGetList(SETTINGS_LIST_TITLE)
                ' A site without the settings list has nothing to run.
                If settingsList Is Nothing Then Return

                Dim dataToExecute As SPListItemCollection = GetItemsToExecute(web, settingsList)

                For Each item As SPListItem In dataToExecute
                    Try
                        Dim importJob As New Job(item)
                        importJob.DoJob()
                    Catch ex As Exception

                    End Try

                Next

            End Using
        End Using

    End Sub

    Private Function GetItemsToExecute(ByVal web As SPWeb, ByVal list As SPList) As SPListItemCollection
        Dim query As New SPQuery()

        ' DateFilter is compared as a 14-digit yyyyMMddHHmmss string, so string order matches time
        ' order. The query returns Active items due at or before now, and every Test item whatever
        ' its date.
        query.Query = String.Format("<Where><Or><And><Leq><FieldRef Name='DateFilter' /><Value Type='Calculated'>{0}</Value></Leq><Eq><FieldRef Name='Status' /><Value Type='Choice'>Active</Value></Eq></And><Eq><FieldRef Name='Status' /><Value Type='Choice'>Test</Value></Eq></Or></Where>", System.DateTime.Now.ToString("yyyyMMddHHmmss"))

        Return list.GetItems(query)
    End Function

End Class

' Stand-in for SharePoint's object model: the farm, its web applications, content databases, timer
' jobs and trace log. SharePoint can't run here; this holds only the members that the parts call,
' working in memory. The farm comes from a content database file (ContentFile.vb).

Namespace Microsoft.SharePoint.Administration

    Partial Public Class SPFarm
        ''' <summary>
        ''' Keeps the farm in memory: SPFarm.Local is whatever SPFarm.Load last built, and a job
        ''' joins its web application's JobDefinitions only through Update and leaves through
        ''' Delete.
        ''' </summary>
        Private Shared _local As New SPFarm()

        ''' <summary>The farm of this process, as SPFarm.Load made it.</summary>
        Public Shared ReadOnly Property Local As SPFarm
            Get
                Return _local
            End Get
        End Property

        Public ReadOnly Property TimerService As New SPTimerService()

        ''' <summary>Stand-in addition: the web applications of the content database file.</summary>
        Public ReadOnly Property WebApplications As New List(Of SPWebApplication)
    End Class

    Public Class SPService
    End Class

    Public Class SPTimerService
        Inherits SPService
    End Class

    Public Class SPServer
    End Class

    ''' <summary>
    ''' A collection enumerated over a copy of its entries, so that an entry may be removed while
    ''' it is being enumerated.
    ''' </summary>
    Public Class SPBaseCollection(Of T)
        Implements IEnumerable(Of T)

        Friend Entries As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return Entries.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return Entries(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Entries.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class SPWebApplication
        Friend Url As String
        Public ReadOnly Property ContentDatabases As New SPContentDatabaseCollection()
        Public ReadOnly Property JobDefinitions As New SPJobDefinitionCollection()
    End Class

    Public Class SPContentDatabaseCollection
        Inherits SPBaseCollection(Of SPContentDatabase)

        Default Public Overloads ReadOnly Property Item(ByVal id As Guid) As SPContentDatabase
            Get
                Return Entries.Find(Function(d) d.Id = id)
            End Get
        End Property
    End Class

    Public Class SPContentDatabase
        Public Property Id As Guid
        Public ReadOnly Property Sites As New SPSiteCollection()
    End Class

    Public Class SPSiteCollection
        Inherits SPBaseCollection(Of SPSite)
    End Class

    Public Class SPJobDefinitionCollection
        Inherits SPBaseCollection(Of SPJobDefinition)
    End Class

    Public Enum SPJobLockType
        None
        ContentDatabase
    End Enum

    Public Class SPJobDefinition
        ''' <summary>
        ''' The server and lock type are ignored here, whereas SharePoint keeps the lock type on the
        ''' job.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal service As SPService, ByVal server As SPServer, ByVal lockType As SPJobLockType)
            _Name = name
            _Parent = service
        End Sub

        Public Sub New(ByVal name As String, ByVal webApplication As SPWebApplication, ByVal server As SPServer, ByVal lockType As SPJobLockType)
            _Name = name
            _Parent = webApplication
        End Sub

        Public ReadOnly Property Name As String
        Public Property Title As String
        Public ReadOnly Property Parent As Object
        Public Property Schedule As SPSchedule

        Public Overridable ReadOnly Property Description As String
            Get
                Return String.Empty
            End Get
        End Property

        Public Overridable ReadOnly Property DisplayName As String
            Get
                Return Title
            End Get
        End Property

        ''' <summary>Registers the job with its web application, once.</summary>
        Public Sub Update()
            Dim application As SPWebApplication = TryCast(Parent, SPWebApplication)
            ' Duplicates are checked by instance only, so a second job of the same name is added
            ' beside the first, where SharePoint throws a duplicate-object exception; a job whose
            ' parent is a service is not registered here.
            If application IsNot Nothing AndAlso Not application.JobDefinitions.Entries.Contains(Me) Then
                application.JobDefinitions.Entries.Add(Me)
            End If
        End Sub

        Public Sub Delete()
            Dim application As SPWebApplication = TryCast(Parent, SPWebApplication)
            If application IsNot Nothing Then application.JobDefinitions.Entries.Remove(Me)
        End Sub

        Public Overridable Sub Execute(ByVal targetInstanceId As Guid)
        End Sub
    End Class

    Public Enum TraceSeverity
        Monitorable = 15
    End Enum

    Public Enum EventSeverity
        [Error] = 40
    End Enum

    Public Class SPDiagnosticsCategory
        Public Sub New(ByVal name As String, ByVal traceDefault As TraceSeverity, ByVal eventDefault As EventSeverity)
            _Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    ''' <summary>The farm's trace log: one line a trace on standard error.</summary>
    Public Class SPDiagnosticsService
        Public Shared ReadOnly Property Local As New SPDiagnosticsService()

        Public Sub WriteTrace(ByVal id As UInteger, ByVal category As SPDiagnosticsCategory, ByVal severity As TraceSeverity, ByVal output As String, ByVal ParamArray data As Object())
            ' Traces go to standard error here, not to SharePoint's ULS trace log.
            Console.Error.WriteLine("{0} {1}: {2}", severity, category.Name, String.Format(output, data))
        End Sub
    End Class

End Namespace

Namespace Microsoft.SharePoint

    Public MustInherit Class SPSchedule
    End Class

    Public Class SPHourlySchedule
        Inherits SPSchedule

        Public Property BeginMinute As Integer
        Public Property EndMinute As Integer

        Public Overrides Function ToString() As String
            Return String.Format("hourly between {0} and {1}", BeginMinute, EndMinute)
        End Function
    End Class

    Public MustInherit Class SPFeatureReceiver
        Public Overridable Sub FeatureActivated(ByVal properties As SPFeatureReceiverProperties)
        End Sub

        Public Overridable Sub FeatureDeactivating(ByVal properties As SPFeatureReceiverProperties)
        End Sub
    End Class

    Public Class SPFeatureReceiverProperties
        Public Property Feature As SPFeature
    End Class

    Public Class SPFeature
        ''' <summary>The object the feature is activated on: an SPSite for a site-scoped feature.</summary>
        Public Property Parent As Object
    End Class

End Namespace

Imports System.Collections.Concurrent
Imports System.IO
Imports SolbeLia.AutomateWorks
Imports SolbeLia.Interfaces.Application
Imports Xunit

Public Class WorkerApplicationTests

    ' Each test gets a job folder of its own under Mono's LocalApplicationData.
    Public Sub New()
        ' The constructor runs before each test, because xUnit creates a new instance for each
        ' one. It must also run before any WorkerApplication is created, because Jobs computes its
        ' folder when the application is constructed.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N")))
    End Sub

    <Fact>
    Public Sub SubscriberGetsPublishedFeedsUntilDisposed()
        ' A Nothing host is enough, because construction, Subscribe and Publish never use Host.
        Dim application As New WorkerApplication(Nothing)
        Dim observer As New FeedObserver
        Dim subscription = application.Subscribe(observer)

        application.Publish(New JobFeed("Job completed", "first"))
        subscription.Dispose()
        application.Publish(New JobFeed("Job completed", "second"))

        ' Only "first" arrives, because Dispose removed the observer before the second Publish.
        Assert.Equal({"first"}, observer.Feeds.Select(Function(feed) DirectCast(feed, JobFeed).Message))
    End Sub

    <Fact>
    Public Sub WorkerRunsSubmittedJobsAndPublishesHowTheyEnded()
        Dim application As New WorkerApplication(Nothing)
        Dim observer As New FeedObserver
        application.Subscribe(observer)
        Dim submitJob As New WorkerApplication.SubmitJobMode(application)
        ' The shell exits with code 3, which the completed feed must report; this test needs a
        ' Unix shell.
        Assert.Equal("The job is queued.", submitJob.Submit("/bin/sh", "-c ""exit 3"""))
        submitJob.Submit("/no/such/program", "")

        Dim worker As New WorkerApplication.WorkerMode(application)
        ' Activate returns at the loop's first Await. With no synchronization context, the loop
        ' goes on in pool threads, so the test waits up to 30 seconds for each feed. Jobs are
        ' taken oldest first, so the shell job's feed comes first.
        worker.Activate()
        Dim completed As IFeed = Nothing, failed As IFeed = Nothing
        Assert.True(observer.Feeds.TryTake(completed, 30000))
        Assert.True(observer.Feeds.TryTake(failed, 30000))
        ' Deactivate takes effect at the loop's next check.
        worker.Deactivate()

        Assert.Equal("Job completed", DirectCast(completed, JobFeed).Title)
        Assert.Equal("/bin/sh exited with code 3.", DirectCast(completed, JobFeed).Message)
        Assert.Equal("Job failed", DirectCast(failed, JobFeed).Title)
        ' Only the prefix is checked, because the exception's message text depends on the
        ' platform.
        Assert.StartsWith("/no/such/program: ", DirectCast(failed, JobFeed).Message)
    End Sub

    <Fact>
    Public Sub EmptyProgramIsRefusedAndNothingIsQueued()
        Dim application As New WorkerApplication(Nothing)

        Assert.Equal("Enter the program to run.", New WorkerApplication.SubmitJobMode(application).Submit(" ", "-c true"))
        ' Nothing is queued: Submit returned before calling Jobs.Submit, so the folder was never
        ' created.
        Assert.Null(application.Jobs.Take())
    End Sub

    <Fact>
    Public Sub ActivationRefusesEmptyAndRefusedKeysAndKeepsTheMode()
        Dim application As New WorkerApplication(Nothing)
        Dim activation As New WorkerApplication.ActivationMode(application)

        Assert.Equal("Enter the licence key.", activation.ActivateLicense(""))
        Assert.Equal("The licence key was refused.", activation.ActivateLicense("KEY-1234"))
        ' Both failures return before ActivateHomeMode, which would need a host. LicenseServer
        ' refuses every key, so "KEY-1234" is refused.
        Assert.Null(application.ActiveMode)
    End Sub

    ''' <summary>
    ''' A BlockingCollection lets the test thread wait for feeds published from the worker's pool
    ''' threads. OnError and OnCompleted stay empty, because Publish calls only OnNext.
    ''' </summary>
    Private Class FeedObserver
        Implements IObserver(Of IFeed)

        Public ReadOnly Property Feeds As New BlockingCollection(Of IFeed)

        Public Sub OnNext(value As IFeed) Implements IObserver(Of IFeed).OnNext
            Feeds.Add(value)
        End Sub

        Public Sub OnError([error] As Exception) Implements IObserver(Of IFeed).OnError
        End Sub

        Public Sub OnCompleted() Implements IObserver(Of IFeed).OnCompleted
        End Sub

    End Class

End Class

Imports System.Collections.Concurrent
Imports SolbeLia.AutomateWorks
Imports SolbeLia.Interfaces.Application
Imports Xunit

Public Class WorkerApplicationTests

    <Fact>
    Public Sub SubscriberGetsPublishedFeedsUntilDisposed()
        Dim application As New WorkerApplication(Nothing)
        Dim observer As New FeedObserver
        Dim subscription = application.Subscribe(observer)

        application.Publish(New JobFeed("Job completed", "first"))
        subscription.Dispose()
        application.Publish(New JobFeed("Job completed", "second"))

        Assert.Equal({"first"}, observer.Feeds.Select(Function(feed) DirectCast(feed, JobFeed).Message))
    End Sub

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

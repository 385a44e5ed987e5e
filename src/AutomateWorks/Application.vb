Imports System.Configuration
Imports System.Runtime.InteropServices
Imports System.Windows
Imports SolbeLia.AutomateWorks.Api
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library
Imports SolbeLia.Wpf

Namespace Global.SolbeLia.AutomateWorks

    ''' <summary>
    ''' An AutomateWorks program run by a host: its settings, its modes, its main user interface
    ''' and the feeds it publishes. Other copies reach it through COM.
    ''' </summary>
    <ComVisible(True)>
    Public MustInherit Class Application
        Implements IObservable(Of IFeed)

        ''' <summary>
        ''' Observers that Publish notifies, in the order they subscribed. Each Subscription shares
        ''' this same list and removes its own observer when disposed. An observer subscribed twice
        ''' has two entries, so it gets each feed twice, and one Dispose removes only the first
        ''' entry.
        ''' </summary>
        Private ReadOnly _observers As New List(Of IObserver(Of IFeed))
        ''' <summary>
        ''' Cookie that AutomateWorksApi.Register returns in InitializeApplication and that
        ''' TerminateApplication passes back to Revoke. It stays 0 until InitializeApplication has
        ''' run.
        ''' </summary>
        Private _registration As Integer

        Public Sub New(host As IApplicationHost)
            Me.Host = host
        End Sub

        Public ReadOnly Property Host As IApplicationHost

        Public MustOverride ReadOnly Property Settings As ApplicationSettingsBase

        Public Property ActiveMode As ApplicationMode

        Public Property MainUserInterface As IUserInterface

        Public ReadOnly Property ApplicationTypeName As String
            Get
                ' GetType gives the runtime subclass, so a WorkerApplication reports
                ' "WorkerApplication", not "Application".
                Return Me.GetType.Name
            End Get
        End Property

        ''' <summary>
        ''' Shows the main user interface; another copy calls this before it exits.
        ''' </summary>
        Public Sub Activate()
            MainUserInterface.Show()
            MainUserInterface.State = WindowState.Normal
        End Sub

        Public Sub InitializeServices()
            ' TerminateServices removes this handler. AddressOf on the same method of the same
            ' instance gives an equal delegate, so RemoveHandler finds it.
            AddHandler Host.Closing, AddressOf Host_Closing
        End Sub

        Public Sub InitializeApplication()
            ' CObj makes this call late-bound, resolved on the host's actual type at run time,
            ' since IApplicationHost declares no GetService.
            MainUserInterface = CObj(Host).GetService(Of UserInterfaceFactory)().CreateUserInterface("AutomateWorks Worker")
            MainUserInterface.Show()
            ' Registration comes after MainUserInterface is set because a copy that finds this
            ' object in the running object table may call Activate, which uses MainUserInterface.
            _registration = AutomateWorksApi.Register(Me)
        End Sub

        Public Sub TerminateApplication()
            ' The mode is deactivated before the registration is revoked; for WorkerMode this
            ' clears the flag that keeps its job loop running.
            If ActiveMode IsNot Nothing Then ActiveMode.Deactivate()
            AutomateWorksApi.Revoke(_registration)
        End Sub

        Public Sub TerminateServices()
            RemoveHandler Host.Closing, AddressOf Host_Closing
        End Sub

        Private Sub Host_Closing(sender As Object, e As EventArgs)
            ' Persists user-scoped settings, such as the StartWorkerAutomatically flag bound in
            ' HomeView, when the host closes.
            Settings.Save()
        End Sub

        Public Sub ActivateHomeMode()
            ActivateMode("Home")
        End Sub

        Public Sub ActivateWorkerMode()
            ActivateMode("Worker")
        End Sub

        Public Sub ActivateSubmitJobMode()
            ActivateMode("SubmitJob")
        End Sub

        ''' <summary>
        ''' Replaces the active mode with the named one when the host allows it, and shows its view.
        ''' </summary>
        Protected Sub ActivateMode(name As String)
            ' The mode is built before the host is asked. If the host refuses, the new mode is
            ' dropped, and the current mode and view stay as they are.
            Dim mode = CObj(Host).GetService(Of ModeFactory)().CreateMode(name)
            If Not Host.CanActivateMode(mode) Then Return
            ' The old mode is deactivated before the new one is activated. The view is then built
            ' for the new mode, so it binds to an already active presenter.
            If ActiveMode IsNot Nothing Then ActiveMode.Deactivate()
            ActiveMode = mode
            ActiveMode.Activate()
            MainUserInterface.View = CObj(Host).GetService(Of ViewFactory)().CreateView(ActiveMode)
        End Sub

        Public Function Subscribe(observer As IObserver(Of IFeed)) As IDisposable Implements IObservable(Of IFeed).Subscribe
            _observers.Add(observer)
            Return New Subscription(_observers, observer)
        End Function

        Public Sub Publish(feed As IFeed)
            ' ToArray enumerates a copy. An observer that disposes its subscription inside OnNext
            ' then changes the list without breaking this loop, which would throw if it enumerated
            ' the live list.
            For Each observer In _observers.ToArray
                observer.OnNext(feed)
            Next
        End Sub

        ''' <summary>
        ''' Holds the application's own list, not a copy. A second Dispose does nothing, because
        ''' Remove finds no entry.
        ''' </summary>
        Private Class Subscription
            Implements IDisposable

            Private ReadOnly _observers As List(Of IObserver(Of IFeed))
            Private ReadOnly _observer As IObserver(Of IFeed)

            Public Sub New(observers As List(Of IObserver(Of IFeed)), observer As IObserver(Of IFeed))
                _observers = observers
                _observer = observer
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                _observers.Remove(_observer)
            End Sub

        End Class

    End Class

End Namespace

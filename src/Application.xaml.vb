' Hosts the worker as a WPF application. On startup it hands activation to any running instance
' and exits. Otherwise it parses the command line, builds the WorkerApplication, initializes host
' services and then the application's own, and picks a starting mode. Minimizing the main
' interface hides it behind a tray icon and subscribes to the application's feed, so job feeds
' appear as balloon tips; restoring it from the tray menu or by a double-click disposes that
' subscription. On exit the Closing event is raised before host and application services are
' terminated.
Imports System.Text

Imports System.Collections.Generic


Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Interop

Imports SolbeLia.AutomateWorks
Imports SolbeLia.AutomateWorks.Api
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library
Imports SolbeLia.Wpf


''' <summary>
''' Implements the <see cref="Application"/> class for <b>AutomateWorks Worker</b>.
''' </summary>

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IApplicationHost
    Implements IObserver(Of IFeed)

#Region "Fields"

    ''' <summary>
    ''' Set in Application_Startup, and stays Nothing when startup ends early, so Application_Exit
    ''' and HWnd check it before use.
    ''' </summary>
    Private _automateWorks As Global.SolbeLia.AutomateWorks.Application

    ''' <summary>
    ''' Declared WithEvents, so assigning it after a mode is activated hooks PropertyChanged and
    ''' Terminated; its State changes drive the tray behavior.
    ''' </summary>
    Private WithEvents _mainUserInterface As IUserInterface
    ''' <summary>
    ''' Created hidden at the end of startup and made visible only while the main interface is
    ''' minimized.
    ''' </summary>
    Private WithEvents _systemTrayIcon As NotifyIcon
    ''' <summary>
    ''' Non-Nothing only while the interface is minimized to the tray; it is disposed on every
    ''' restore path so balloon tips stop once the window is visible.
    ''' </summary>
    Private _feedSubscription As IDisposable

    Private _userInterfaceFactory As UserInterfaceFactory
    Private _viewFactory As ViewFactory
    Private _modeFactory As ModeFactory
    Private _services As Services
    Private _imageResource As ImageResource

#End Region

#Region "Constructor"

    Public Sub New()

        MyBase.New()

    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property AutomateWorks As Global.SolbeLia.AutomateWorks.Application
        Get
            Return _automateWorks
        End Get
    End Property

    ''' <summary>
    ''' Gets the main user interface.
    ''' </summary>
    Public ReadOnly Property MainUserInterface As IUserInterface
        Get
            Return _mainUserInterface
        End Get
    End Property

#End Region

#Region "Methods"

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles MyClass.Startup

        Try

            ' The name passed is the last dot-separated segment of the assembly name, so an
            ' assembly named A.B.Worker yields "Worker".
            WorkerApplication.InitializeUsageProxy(Me.GetType.Assembly.GetName.Name.Split("."c).Last, My.Application.Info.Version, Nothing, Nothing)

            Dim instances As IEnumerable(Of Object) = Nothing

            Try

                ' Running instances are reached late-bound through COM. Each one whose
                ' ApplicationTypeName equals the WorkerApplication type name is activated, and
                ' this process shuts down whenever any instance exists, even if none matched.
                instances = AutomateWorksApi.GetInstances

                If instances IsNot Nothing AndAlso instances.Count > 0 Then
                    For Each instance In instances
                        If instance.GetType.InvokeMember("ApplicationTypeName", Reflection.BindingFlags.GetProperty, Nothing, instance, Nothing).ToString = GetType(WorkerApplication).Name Then
                            instance.GetType.InvokeMember("Activate", Reflection.BindingFlags.InvokeMethod, Nothing, instance, Nothing)
                        End If
                    Next
                    My.Application.Shutdown()
                    Return
                End If

            Finally

                ' The Finally releases every COM reference, including on the early-return path
                ' taken when another instance exists.
                If instances IsNot Nothing Then
                    For Each instance In instances
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(instance)
                    Next
                End If

            End Try

            ApplicationTheme.DefineApplicationTheme()

            ' Only "-mode" is recognized, case-insensitively, and other arguments are skipped. A
            ' trailing "-mode" with no value leaves mode empty; "-Mode SubmitJob" yields
            ' "submitjob".
            Dim args As New Queue(Of String)(e.Args)

            Dim mode As String = String.Empty

            While args.Count <> 0

                Dim arg As String = args.Dequeue.ToLower

                Select Case arg
                    Case "-mode"
                        If args.Count > 0 Then
                            mode = args.Dequeue.ToLower
                        End If

                End Select

            End While

            ' Must be assigned before the host services are initialized, because the mode factory
            ' and service container receive it in their constructors.
            _automateWorks = New WorkerApplication(Me)

            ' Host factories and the service container are built before the application
            ' initializes its own services and then itself.
            DirectCast(Me, IApplicationHost).InitializeServices()

            _automateWorks.InitializeServices()
            _automateWorks.InitializeApplication()

            Dim settings = DirectCast(_automateWorks.Settings, WorkerSettings)

            If mode = "submitjob" Then

                _automateWorks.ActivateSubmitJobMode()

            Else

                ' The security check runs only outside submit-job mode. If the Activation mode is
                ' active afterwards, it is kept instead of starting the worker or home mode.
                DirectCast(_automateWorks, WorkerApplication).DoSecurityCheck(True)

                If _automateWorks.ActiveMode Is Nothing OrElse Not _automateWorks.ActiveMode.Name.Equals("Activation") Then
                    If settings.StartWorkerAutomatically Then
                        _automateWorks.ActivateWorkerMode()
                    Else
                        _automateWorks.ActivateHomeMode()
                    End If
                End If

            End If

            ' Read only after a mode has been activated.
            _mainUserInterface = _automateWorks.MainUserInterface

            _systemTrayIcon = New NotifyIcon
            _systemTrayIcon.Icon = My.Resources.AutomateWorksIcon
            _systemTrayIcon.ContextMenu = CreateContextMenu()
            ' The icon starts hidden; the PropertyChanged handler shows it on minimize.
            _systemTrayIcon.Visible = False

        Catch exception As Exception

            ' Any startup failure is reported in a critical message box, and the process ends with
            ' exit code -1.
            Dim err As New StringBuilder
            err.AppendLine("Unhandled exception occured while trying to start AutomateWorks:")
            err.AppendLine(exception.ToString)
            err.AppendLine("Stack trace:")
            err.AppendLine(exception.StackTrace)
            err.AppendLine("The application will now exit.")

            MsgBox(err.ToString, MsgBoxStyle.Critical, "Error")

            Shutdown(-1)

        End Try

    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles MyClass.Exit

        ' Closing is raised before any service is terminated, so handlers can still use them.
        OnClosing(EventArgs.Empty)

        DirectCast(Me, IApplicationHost).TerminateServices()

        If _automateWorks IsNot Nothing Then
            _automateWorks.TerminateApplication()
            _automateWorks.TerminateServices()
        End If

        ' Hiding the icon on exit removes it from the notification area instead of leaving it
        ' behind the closed process.
        If _systemTrayIcon IsNot Nothing Then _systemTrayIcon.Visible = False

        WorkerApplication.TerminateUsageProxy()

    End Sub

    Private Sub Application_InitializeServices() Implements IApplicationHost.InitializeServices

        ' User interface factory

        _userInterfaceFactory = New UserInterfaceFactory

        ' View factory

        _viewFactory = New SolbeLia.Wpf.ViewFactory(Me.GetType.Assembly, "WorkerApplication")

        ' Mode factory

        _modeFactory = New CallingAssemblyModeFactory(_automateWorks)
        ' Uses the same "WorkerApplication" key as the view factory.
        _modeFactory.Initialize("WorkerApplication")

        ' Image resource

        _imageResource = New ImageResource(Me, ".png")

        ' Service container

        _services = New Services(_automateWorks)

    End Sub

    ''' <summary>
    ''' Only the interface factory and the service container are disposed. The view and mode
    ''' factories are just dropped, and the image resource is left as is.
    ''' </summary>
    Private Sub Application_TerminateServices() Implements IApplicationHost.TerminateServices

        If _userInterfaceFactory IsNot Nothing Then
            _userInterfaceFactory.Dispose()
            _userInterfaceFactory = Nothing
        End If

        _viewFactory = Nothing
        _modeFactory = Nothing

        If _services IsNot Nothing Then
            _services.Dispose()
            _services = Nothing
        End If

    End Sub

    Public ReadOnly Property HostType As ApplicationHostType Implements IApplicationHost.HostType
        Get
            Return ApplicationHostType.Executable
        End Get
    End Property

    Private Sub Close() Implements IApplicationHost.Close

        MyBase.Shutdown()

    End Sub

    Private Sub _mainUserInterface_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _mainUserInterface.PropertyChanged

        ' Only changes to State are handled; any other property name is ignored.
        If e.PropertyName = "State" Then

            Select Case _mainUserInterface.State

                Case WindowState.Minimized

                    ' Feeds are subscribed only while the window is hidden, so job messages reach
                    ' the user through the balloon tips shown by OnNext.
                    _feedSubscription = _automateWorks.Subscribe(Me)
                    _mainUserInterface.Hide()
                    _systemTrayIcon.Visible = True

                    ' The balloon timeout is given in milliseconds, here five seconds.
                    _systemTrayIcon.ShowBalloonTip(5000, "AutomateWorks Worker is minimized.", "Double-click icon to show user interface again.", ToolTipIcon.Info)

                ' A return to Normal hides the icon and ends the feed subscription, matching the
                ' tray menu and double-click paths.
                Case WindowState.Normal

                    _systemTrayIcon.Visible = False

                    If _feedSubscription IsNot Nothing Then
                        _feedSubscription.Dispose()
                        _feedSubscription = Nothing
                    End If

            End Select

        End If

    End Sub

    Private Sub _mainUserInterface_Terminated(sender As Object, e As System.EventArgs) Handles _mainUserInterface.Terminated
        ' Terminating the main interface shuts down the whole application, which raises Exit and
        ' runs its cleanup.
        MyBase.Shutdown()
    End Sub


    ''' <summary>
    ''' Raises cleanup just after closing is requested.
    ''' </summary>
    Public Event Closing As EventHandler Implements IApplicationHost.Closing

    ''' <summary>
    ''' Raises the <see cref="Closing"/> event.
    ''' </summary>
    Protected Sub OnClosing(e As EventArgs)
        RaiseEvent Closing(Me, e)
    End Sub

    ''' <summary>
    ''' Gets service of given type.
    ''' </summary>
    Public Function GetService(Of T As Class)() As T

        ' The host itself is checked first, then the factories in this order. The first whose
        ' runtime type is assignable to T is returned, so GetService(Of IApplicationHost) returns
        ' Me.
        For Each service In New Object() {Me, _modeFactory, _viewFactory, _userInterfaceFactory, _imageResource}
            If GetType(T).IsAssignableFrom(service.GetType) Then Return service
        Next

        ' The service container is the fallback when no host object matches.
        Return _services.GetService(Of T)

    End Function

    Public Sub OnCompleted() Implements IObserver(Of IFeed).OnCompleted

    End Sub

    Public Sub OnError([error] As Exception) Implements IObserver(Of IFeed).OnError

    End Sub

    ''' <summary>
    ''' Only JobFeed values produce a balloon tip; other feeds, and feeds arriving before the tray
    ''' icon exists, are ignored.
    ''' </summary>
    Public Sub OnNext(value As IFeed) Implements IObserver(Of IFeed).OnNext

        Dim feed = TryCast(value, JobFeed)

        If feed IsNot Nothing AndAlso _systemTrayIcon IsNot Nothing Then

            _systemTrayIcon.ShowBalloonTip(5000, feed.Title, feed.Message, ToolTipIcon.Info)

        End If

    End Sub

    ''' <summary>
    ''' Returns 0 when there is no application, main interface or hosting window; otherwise it
    ''' returns the window handle converted with ToInt32.
    ''' </summary>
    Public ReadOnly Property HWnd As Integer Implements IApplicationHost.HWnd
        Get

            If _automateWorks Is Nothing Then Return 0
            If _automateWorks.MainUserInterface Is Nothing Then Return 0

            Dim w = Window.GetWindow(_automateWorks.MainUserInterface)

            If w Is Nothing Then Return 0

            Dim i = New WindowInteropHelper(w)

            Return i.Handle.ToInt32

        End Get
    End Property

    ''' <summary>
    ''' The single "Show" item restores the interface the same way as double-clicking the icon.
    ''' </summary>
    Private Function CreateContextMenu() As ContextMenu

        Dim cm = New ContextMenu

        With cm.MenuItems
            With .Add("Show")
                AddHandler .Click,
                    Sub()
                        _mainUserInterface.Show()
                        _mainUserInterface.State = WindowState.Normal

                        _systemTrayIcon.Visible = False

                        If _feedSubscription IsNot Nothing Then
                            _feedSubscription.Dispose()
                            _feedSubscription = Nothing
                        End If
                    End Sub
            End With
        End With

        Return cm

    End Function

    Private Sub _systemTrayIcon_DoubleClick(sender As Object, e As System.EventArgs) Handles _systemTrayIcon.DoubleClick

        _mainUserInterface.Show()
        _mainUserInterface.State = WindowState.Normal

        _systemTrayIcon.Visible = False

        If _feedSubscription IsNot Nothing Then
            _feedSubscription.Dispose()
            _feedSubscription = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Every mode descriptor is accepted.
    ''' </summary>
    Public Function CanActivateMode(descriptor As IApplicationModeDescriptor) As Boolean Implements IApplicationHost.CanActivateMode
        Return True
    End Function

#End Region

End Class

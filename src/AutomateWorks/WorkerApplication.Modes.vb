Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports SolbeLia.Library

Namespace Global.SolbeLia.AutomateWorks

    Partial Public Class WorkerApplication

        ''' <summary>
        ''' The name passed to the base must equal the string that Application.ActivateMode is given
        ''' for this mode.
        ''' </summary>
        Public Class HomeMode
            Inherits ApplicationMode

            Public Sub New(application As WorkerApplication)
                MyBase.New(application, "Home")
            End Sub

        End Class

        Public Class HomeView
            Inherits StackPanel

            Public Sub New()
                Dim start As New Button With {.Content = "Start worker"}
                ' DataContext is read when the button is clicked, not in the constructor, because
                ' the presenter is set only after the view exists.
                AddHandler start.Click, Sub() DirectCast(DataContext, HomeMode).Application.ActivateWorkerMode()
                Dim automatic As New CheckBox With {.Content = "Start worker automatically"}
                ' The path runs from the mode through Application.Settings. Settings is typed
                ' ApplicationSettingsBase, but binding resolves the property on the runtime
                ' WorkerSettings. IsChecked binds two-way, so a click writes the setting that
                ' Host_Closing saves.
                automatic.SetBinding(CheckBox.IsCheckedProperty, "Application.Settings.StartWorkerAutomatically")
                Children.Add(start)
                Children.Add(automatic)
            End Sub

        End Class

        Public Class WorkerMode
            Inherits ApplicationMode

            ''' <summary>
            ''' True between Activate and Deactivate. RunJobs checks it once per pass, so Deactivate
            ''' stops the loop only after the current wait or job ends.
            ''' </summary>
            Private _active As Boolean

            Public Sub New(application As WorkerApplication)
                MyBase.New(application, "Worker")
            End Sub

            ''' <summary>
            ''' Source for WorkerView's list. ObservableCollection raises change notifications, so
            ''' each added feed appears in the list.
            ''' </summary>
            Public ReadOnly Property Feeds As New ObservableCollection(Of JobFeed)

            Public Overrides Sub Activate()
                _active = True
                ' RunJobs is an Async Sub, so Activate returns at its first Await while the loop
                ' goes on. An exception escaping the loop goes to the synchronization context, not
                ' to Activate's caller.
                RunJobs()
            End Sub

            Public Overrides Sub Deactivate()
                _active = False
            End Sub

            ''' <summary>
            ''' Until deactivated, runs the oldest job off the UI thread and publishes how it ended.
            ''' </summary>
            Private Async Sub RunJobs()
                While _active
                    ' Take deletes the job file before the job runs, so a job is run at most once,
                    ' even if it fails.
                    Dim job = DirectCast(Application, WorkerApplication).Jobs.Take()
                    If job Is Nothing Then
                        ' When the queue is empty, the folder is polled again after one second.
                        Await Task.Delay(1000)
                    Else
                        ' Run blocks in WaitForExit, so it runs on the thread pool. Under a UI
                        ' synchronization context the code after Await resumes on the UI thread,
                        ' where the bound Feeds is updated. Without one, as in the tests, it
                        ' resumes on a pool thread.
                        Dim feed = Await Task.Run(Function() Run(job))
                        Feeds.Add(feed)
                        Application.Publish(feed)
                    End If
                End While
            End Sub

            ''' <summary>
            ''' Start failures never escape. For example, a missing program makes Process.Start
            ''' throw, and the exception becomes a "Job failed" feed. A non-zero exit still counts
            ''' as completed: "/bin/sh" with -c "exit 3" gives "/bin/sh exited with code 3.".
            ''' </summary>
            Private Shared Function Run(job As ProcessStartInfo) As JobFeed
                Try
                    Using running = Process.Start(job)
                        running.WaitForExit()
                        Return New JobFeed("Job completed", job.FileName & " exited with code " & running.ExitCode & ".")
                    End Using
                Catch exception As Exception
                    Return New JobFeed("Job failed", job.FileName & ": " & exception.Message)
                End Try
            End Function

        End Class

        Public Class WorkerView
            Inherits StackPanel

            Public Sub New()
                Dim feeds As New ListBox With {.DisplayMemberPath = "Message"}
                ' Binds to the Feeds of the DataContext, the WorkerMode, so each JobFeed added
                ' appears as its Message.
                feeds.SetBinding(ItemsControl.ItemsSourceProperty, "Feeds")
                Children.Add(New TextBlock With {.Text = "The worker runs the queued jobs:"})
                Children.Add(feeds)
            End Sub

        End Class

        Public Class SubmitJobMode
            Inherits ApplicationMode

            Public Sub New(application As WorkerApplication)
                MyBase.New(application, "SubmitJob")
            End Sub

            ''' <summary>
            ''' Queues the job; gives the message that the view shows.
            ''' </summary>
            Public Function Submit(program As String, arguments As String) As String
                ' A program that is empty or only whitespace is refused before the queue is
                ' touched, so no folder or file is created.
                If String.IsNullOrWhiteSpace(program) Then Return "Enter the program to run."
                ' WorkerMode takes jobs from this same JobQueue of the application, so a queued
                ' job waits until the worker loop runs it.
                DirectCast(Application, WorkerApplication).Jobs.Submit(program, arguments)
                Return "The job is queued."
            End Function

        End Class

        Public Class SubmitJobView
            Inherits StackPanel

            Public Sub New()
                Dim program As New TextBox, arguments As New TextBox, message As New TextBlock
                Dim submit As New Button With {.Content = "Submit"}
                AddHandler submit.Click, Sub() message.Text = DirectCast(DataContext, SubmitJobMode).Submit(program.Text, arguments.Text)
                ' A StackPanel stacks its children top to bottom in the order they are added,
                ' which here is the order of this array.
                For Each element In New UIElement() {New TextBlock With {.Text = "Program"}, program, New TextBlock With {.Text = "Arguments"}, arguments, submit, message}
                    Children.Add(element)
                Next
            End Sub

        End Class

        Public Class ActivationMode
            Inherits ApplicationMode

            Public Sub New(application As WorkerApplication)
                MyBase.New(application, "Activation")
            End Sub

            ''' <summary>
            ''' Activates this program with the key; gives the message that the view shows.
            ''' </summary>
            Public Function ActivateLicense(key As String) As String
                ' A blank key is refused before LicenseServer is called.
                If String.IsNullOrWhiteSpace(key) Then Return "Enter the licence key."
                ' ApplicationId is the Shared property of WorkerApplication, reachable because
                ' this class is nested in it; it reads the assembly's ApplicationIdAttribute.
                If Not LicenseServer.Activate(ApplicationId, key) Then Return "The licence key was refused."
                ' On success, ActivateMode replaces this mode with Home, deactivating this one and
                ' swapping the view.
                Application.ActivateHomeMode()
                Return "AutomateWorks Worker is activated."
            End Function

        End Class

        Public Class ActivationView
            Inherits StackPanel

            Public Sub New()
                Dim key As New TextBox, message As New TextBlock
                Dim activate As New Button With {.Content = "Activate"}
                AddHandler activate.Click, Sub() message.Text = DirectCast(DataContext, ActivationMode).ActivateLicense(key.Text)
                For Each element In New UIElement() {New TextBlock With {.Text = "Licence key"}, key, activate, message}
                    Children.Add(element)
                Next
            End Sub

        End Class

    End Class

End Namespace

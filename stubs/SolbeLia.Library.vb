' Stand-in for the maker's SolbeLia.Library, which no registry serves: the application id
' attribute, the mode, service and user interface factories the Worker's host builds, and a
' licence server that refuses every application and key.

Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports SolbeLia.Interfaces.Application

Namespace SolbeLia.Library

    <AttributeUsage(AttributeTargets.Assembly)>
    Public NotInheritable Class ApplicationIdAttribute
        Inherits Attribute

        Public Sub New(id As String)
            Me.Id = New Guid(id)
        End Sub

        Public ReadOnly Property Id As Guid

    End Class

    ''' <summary>
    ''' Creates the mode named name &amp; "Mode" nested in the application's class.
    ''' </summary>
    Public MustInherit Class ModeFactory

        Private ReadOnly _application As Object
        Private ReadOnly _assembly As Assembly
        Private _applicationType As Type

        Protected Sub New(application As Object, assembly As Assembly)
            _application = application
            _assembly = assembly
        End Sub

        Public Sub Initialize(applicationName As String)
            _applicationType = _assembly.GetTypes.First(Function(type) type.Name = applicationName)
        End Sub

        Public Function CreateMode(name As String) As IApplicationModeDescriptor
            Return DirectCast(Activator.CreateInstance(_applicationType.GetNestedType(name & "Mode"), _application), IApplicationModeDescriptor)
        End Function

    End Class

    Public Class CallingAssemblyModeFactory
        Inherits ModeFactory

        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Sub New(application As Object)
            MyBase.New(application, Assembly.GetCallingAssembly)
        End Sub

    End Class

    Public Class Services
        Implements IDisposable

        Private _application As Object

        Public Sub New(application As Object)
            _application = application
        End Sub

        ''' <summary>
        ''' Gives the application, or the value of its first public property of type T.
        ''' </summary>
        Public Function GetService(Of T As Class)() As T
            If TypeOf _application Is T Then Return DirectCast(_application, T)
            Dim found = _application.GetType.GetProperties.FirstOrDefault(Function(p) p.PropertyType Is GetType(T))
            Return If(found Is Nothing, Nothing, DirectCast(found.GetValue(_application), T))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _application = Nothing
        End Sub

    End Class

    Public Class UserInterfaceFactory
        Implements IDisposable

        Private ReadOnly _windows As New List(Of Window)

        Public Function CreateUserInterface(title As String) As IUserInterface
            Dim window As New UserInterfaceWindow With {.Title = title}
            _windows.Add(window)
            AddHandler window.Closed, Sub() _windows.Remove(window)
            Return window
        End Function

        ''' <summary>
        ''' Closes the user interfaces still open.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each window In _windows.ToArray
                window.Close()
            Next
        End Sub

        Private Class UserInterfaceWindow
            Inherits Window
            Implements IUserInterface

            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
            Public Event Terminated As EventHandler Implements IUserInterface.Terminated

            Public Property State As WindowState Implements IUserInterface.State
                Get
                    Return WindowState
                End Get
                Set(value As WindowState)
                    WindowState = value
                End Set
            End Property

            Public Property View As Object Implements IUserInterface.View
                Get
                    Return Content
                End Get
                Set(value As Object)
                    Content = value
                End Set
            End Property

            Private Sub ShowUserInterface() Implements IUserInterface.Show
                Show()
            End Sub

            Private Sub HideUserInterface() Implements IUserInterface.Hide
                Hide()
            End Sub

            Protected Overrides Sub OnStateChanged(e As EventArgs)
                MyBase.OnStateChanged(e)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("State"))
            End Sub

            Protected Overrides Sub OnClosed(e As EventArgs)
                MyBase.OnClosed(e)
                RaiseEvent Terminated(Me, e)
            End Sub

        End Class

    End Class

    Public Class ImageResource

        Public Sub New(application As Object, extension As String)
        End Sub

    End Class

    ''' <summary>
    ''' A licence server that activates nothing.
    ''' </summary>
    Public Module LicenseServer

        Public Function IsActivated(applicationId As Guid) As Boolean
            Return False
        End Function

        Public Function Activate(applicationId As Guid, key As String) As Boolean
            Return False
        End Function

    End Module

End Namespace

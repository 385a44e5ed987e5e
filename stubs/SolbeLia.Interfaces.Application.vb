' Stand-in for the maker's SolbeLia.Interfaces.Application library, which no registry serves:
' the host and user interface contracts that the Worker calls, and nothing more.

Imports System.ComponentModel

Namespace SolbeLia.Interfaces.Application

    Public Enum ApplicationHostType
        Executable
    End Enum

    Public Interface IApplicationModeDescriptor
        ReadOnly Property Name As String
    End Interface

    Public Interface IPresenter
    End Interface

    Public Interface IFeed
    End Interface

    Public Interface IApplicationHost
        Event Closing As EventHandler
        ReadOnly Property HostType As ApplicationHostType
        ReadOnly Property HWnd As Integer
        Sub InitializeServices()
        Sub TerminateServices()
        Sub Close()
        Function CanActivateMode(descriptor As IApplicationModeDescriptor) As Boolean
    End Interface

    Public Interface IUserInterface
        Inherits INotifyPropertyChanged
        Event Terminated As EventHandler
        Property State As System.Windows.WindowState
        Property View As Object
        Sub Show()
        Sub Hide()
    End Interface

End Namespace

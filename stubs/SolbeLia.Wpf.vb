' Stand-in for the maker's SolbeLia.Wpf library, which no registry serves: finds the view of a
' presenter among the types nested in the application's class.

Imports System.Reflection
Imports System.Windows
Imports SolbeLia.Interfaces.Application

Namespace SolbeLia.Wpf

    Public Class ViewFactory

        Private ReadOnly _application As Type

        Public Sub New(assembly As Assembly, applicationName As String)
            _application = assembly.GetTypes.First(Function(type) type.Name = applicationName)
        End Sub

        ''' <summary>
        ''' Makes the view named as the presenter with View for Mode, bound to the presenter.
        ''' </summary>
        Public Function CreateView(presenter As IPresenter) As FrameworkElement
            Dim view = DirectCast(Activator.CreateInstance(_application.GetNestedType(presenter.GetType.Name.Replace("Mode", "View"))), FrameworkElement)
            view.DataContext = presenter
            Return view
        End Function

    End Class

End Namespace

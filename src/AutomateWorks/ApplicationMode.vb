Imports SolbeLia.Interfaces.Application

Namespace Global.SolbeLia.AutomateWorks

    ''' <summary>
    ''' A mode of an application, and the presenter of its view.
    ''' </summary>
    Public MustInherit Class ApplicationMode
        Implements IApplicationModeDescriptor, IPresenter

        Public Sub New(application As Application, name As String)
            Me.Application = application
            Me.Name = name
        End Sub

        Public ReadOnly Property Application As Application

        Public ReadOnly Property Name As String Implements IApplicationModeDescriptor.Name

        ''' <summary>
        ''' Empty by default. ActivateMode calls Deactivate on the old mode before Activate on the
        ''' new one, so subclasses override only the steps they need.
        ''' </summary>
        Public Overridable Sub Activate()
        End Sub

        Public Overridable Sub Deactivate()
        End Sub

    End Class

End Namespace

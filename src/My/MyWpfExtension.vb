Namespace My

    ''' <summary>
    ''' My.Application and My.Resources for this WPF program.
    ''' </summary>
    <HideModuleName>
    Friend Module MyWpfExtension

        Friend ReadOnly Property Application As Global.SolbeLia.AutomateWorks.Worker.Application
            Get
                ' CType of Nothing gives Nothing when no WPF application runs. If the current
                ' application is of another type, the cast throws.
                Return CType(Global.System.Windows.Application.Current, Global.SolbeLia.AutomateWorks.Worker.Application)
            End Get
        End Property

    End Module

    Namespace Resources

        <HideModuleName>
        Friend Module MyResources

            Friend ReadOnly Property AutomateWorksIcon As Drawing.Icon
                Get
                    ' Builds a new Icon on every access from the embedded resource. If no resource
                    ' has that name, the stream is Nothing and the Icon constructor throws.
                    Return New Drawing.Icon(GetType(MyResources).Assembly.GetManifestResourceStream("AutomateWorksIcon.ico"))
                End Get
            End Property

        End Module

    End Namespace

End Namespace

Partial Class Application

    Public ReadOnly Property Info As New ApplicationServices.AssemblyInfo(GetType(Application).Assembly)

End Class

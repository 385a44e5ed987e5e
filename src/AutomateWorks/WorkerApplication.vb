Imports System.Configuration
Imports System.IO
Imports System.Runtime.InteropServices
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library

Namespace Global.SolbeLia.AutomateWorks

    ''' <summary>
    ''' The AutomateWorks Worker: runs the jobs queued for this user.
    ''' </summary>
    <ComVisible(True)>
    Partial Public Class WorkerApplication
        Inherits Application

        Private Shared _usage As String

        Public Sub New(host As IApplicationHost)
            MyBase.New(host)
        End Sub

        Public Overrides ReadOnly Property Settings As ApplicationSettingsBase = New WorkerSettings

        Public ReadOnly Property Jobs As New JobQueue(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "AutomateWorks", "Jobs"))

        Private Shared ReadOnly Property ApplicationId As Guid
            Get
                Return DirectCast(Attribute.GetCustomAttribute(GetType(WorkerApplication).Assembly, GetType(ApplicationIdAttribute)), ApplicationIdAttribute).Id
            End Get
        End Property

        ''' <summary>
        ''' The Worker has no usage server: its usage goes to the trace listeners.
        ''' </summary>
        Public Shared Sub InitializeUsageProxy(applicationName As String, version As Version, server As Uri, credentials As Net.ICredentials)
            _usage = applicationName & " " & version.ToString
            Trace.TraceInformation("{0} started.", _usage)
        End Sub

        Public Shared Sub TerminateUsageProxy()
            Trace.TraceInformation("{0} ended.", _usage)
        End Sub

        ''' <summary>
        ''' Unless this program is activated, shows the activation mode or closes the host.
        ''' </summary>
        Public Sub DoSecurityCheck(showActivation As Boolean)
            If LicenseServer.IsActivated(ApplicationId) Then Return
            If showActivation Then
                ActivateMode("Activation")
            Else
                Host.Close()
            End If
        End Sub

    End Class

End Namespace

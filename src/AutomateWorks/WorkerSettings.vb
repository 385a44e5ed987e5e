Imports System.Configuration

Namespace Global.SolbeLia.AutomateWorks

    Public NotInheritable Class WorkerSettings
        Inherits ApplicationSettingsBase

        ''' <summary>
        ''' UserScopedSetting makes Save store the value per user. DefaultSettingValue gives False
        ''' until it is changed. The indexer holds an Object, so the getter converts it back with
        ''' CBool.
        ''' </summary>
        <UserScopedSetting, DefaultSettingValue("False")>
        Public Property StartWorkerAutomatically As Boolean
            Get
                Return CBool(Me("StartWorkerAutomatically"))
            End Get
            Set(value As Boolean)
                Me("StartWorkerAutomatically") = value
            End Set
        End Property

    End Class

End Namespace

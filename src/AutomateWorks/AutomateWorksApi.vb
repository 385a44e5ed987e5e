Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace Global.SolbeLia.AutomateWorks.Api

    ''' <summary>
    ''' Finds the running AutomateWorks copies in the running object table (Windows only).
    ''' </summary>
    Public Module AutomateWorksApi

        Private Const ItemPrefix As String = "AutomateWorks."
        ''' <summary>
        ''' Passed as the flags to IRunningObjectTable.Register; in COM, 1 is
        ''' ROTFLAGS_REGISTRATIONKEEPSALIVE, so the table keeps a strong reference to the object.
        ''' </summary>
        Private Const RegistrationKeepsAlive As Integer = 1

        <DllImport("ole32.dll")>
        Private Function GetRunningObjectTable(reserved As Integer, ByRef table As IRunningObjectTable) As Integer
        End Function

        <DllImport("ole32.dll")>
        Private Function CreateBindCtx(reserved As Integer, ByRef context As IBindCtx) As Integer
        End Function

        <DllImport("ole32.dll", CharSet:=CharSet.Unicode)>
        Private Function CreateItemMoniker(delimiter As String, item As String, ByRef moniker As IMoniker) As Integer
        End Function

        ''' <summary>
        ''' Gives the objects that Register added, one for each running copy.
        ''' </summary>
        Public Function GetInstances() As IEnumerable(Of Object)
            Dim table As IRunningObjectTable = Nothing
            Dim context As IBindCtx = Nothing
            Dim monikers As IEnumMoniker = Nothing
            Marshal.ThrowExceptionForHR(GetRunningObjectTable(0, table))
            Marshal.ThrowExceptionForHR(CreateBindCtx(0, context))
            table.EnumRunning(monikers)
            Dim instances As New List(Of Object)
            Dim moniker(0) As IMoniker
            ' Next returns 0 (S_OK) only when it fetched the one moniker asked for. S_FALSE at the
            ' end of the table ends the loop.
            While monikers.Next(1, moniker, IntPtr.Zero) = 0
                Dim name As String = Nothing
                moniker(0).GetDisplayName(context, Nothing, name)
                ' An item moniker's display name starts with its delimiter. Register uses "!" and
                ' the prefix, so a process with id 4312 appears as "!AutomateWorks.4312", and
                ' entries of other programs are skipped.
                If name.StartsWith("!" & ItemPrefix) Then
                    Dim instance As Object = Nothing
                    ' Gives the object registered under that moniker; for another process it is
                    ' reached through COM.
                    table.GetObject(moniker(0), instance)
                    instances.Add(instance)
                End If
            End While
            Return instances
        End Function

        ''' <summary>
        ''' Adds the application under an item moniker named after this process; gives the cookie.
        ''' </summary>
        Public Function Register(application As Application) As Integer
            Dim table As IRunningObjectTable = Nothing
            Dim moniker As IMoniker = Nothing
            Marshal.ThrowExceptionForHR(GetRunningObjectTable(0, table))
            ' The process id makes the item name distinct for each running copy.
            Marshal.ThrowExceptionForHR(CreateItemMoniker("!", ItemPrefix & Process.GetCurrentProcess.Id, moniker))
            ' The cookie identifies this entry and must be kept for Revoke.
            Return table.Register(RegistrationKeepsAlive, application, moniker)
        End Function

        Public Sub Revoke(cookie As Integer)
            Dim table As IRunningObjectTable = Nothing
            Marshal.ThrowExceptionForHR(GetRunningObjectTable(0, table))
            table.Revoke(cookie)
        End Sub

    End Module

End Namespace

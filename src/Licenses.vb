' Registers the component license at most once per process, using a module-level flag to skip
' later calls.
Imports System.Diagnostics
Imports ActiproSoftware.Products

Friend Module Licenses

    Private _licensesRegistered As Boolean = False

    Public Sub RegisterLicenses()
        If _licensesRegistered Then Exit Sub

        Try
            ActiproLicenseManager.RegisterLicense("Example Company", "YOUR-LICENSE-KEY")
        Catch ex As System.Exception
            Trace.TraceInformation("ActiPro licenses are already activated.")
        End Try
        _licensesRegistered = True
    End Sub

End Module

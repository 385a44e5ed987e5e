Imports System.IO

Namespace Global.SolbeLia.AutomateWorks

    ''' <summary>
    ''' Jobs waiting in a folder, one file a job, named so that the oldest sorts first.
    ''' </summary>
    Public Class JobQueue

        Private ReadOnly _folder As String

        Public Sub New(folder As String)
            _folder = folder
        End Sub

        Public Sub Submit(program As String, arguments As String)
            Directory.CreateDirectory(_folder)
            File.WriteAllLines(Path.Combine(_folder, DateTime.UtcNow.Ticks.ToString("D19") & "-" & Guid.NewGuid.ToString("N") & ".job"), {program, arguments})
        End Sub

        ''' <summary>
        ''' Removes the oldest job and gives it, or Nothing when none waits.
        ''' </summary>
        Public Function Take() As ProcessStartInfo
            If Not Directory.Exists(_folder) Then Return Nothing
            Dim oldest = Directory.GetFiles(_folder, "*.job").OrderBy(Function(name) name, StringComparer.Ordinal).FirstOrDefault
            If oldest Is Nothing Then Return Nothing
            Dim lines = File.ReadAllLines(oldest)
            File.Delete(oldest)
            Return New ProcessStartInfo(lines(0), lines(1)) With {.UseShellExecute = False}
        End Function

    End Class

End Namespace

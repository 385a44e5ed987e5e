Imports SolbeLia.Interfaces.Application

Namespace Global.SolbeLia.AutomateWorks

    ''' <summary>
    ''' Tells how a job ended.
    ''' </summary>
    Public Class JobFeed
        Implements IFeed

        ''' <summary>
        ''' Title is "Job completed" when the process ran, or "Job failed" when it could not start;
        ''' Message holds the exit code or the error.
        ''' </summary>
        Public Sub New(title As String, message As String)
            Me.Title = title
            Me.Message = message
        End Sub

        Public ReadOnly Property Title As String

        Public ReadOnly Property Message As String

    End Class

End Namespace

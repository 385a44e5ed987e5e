Imports System.IO
Imports SolbeLia.AutomateWorks
Imports Xunit

Public Class JobQueueTests

    <Fact>
    Public Sub TakeGivesTheOldestJobFirstAndNothingWhenEmpty()
        ' A new folder name under the temp path that does not exist yet, so the first Take returns
        ' Nothing because the folder is missing.
        Dim jobs As New JobQueue(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N")))
        Assert.Null(jobs.Take())

        jobs.Submit("first", "-a")
        jobs.Submit("second", "")

        Dim job = jobs.Take()
        Assert.Equal("first", job.FileName)
        Assert.Equal("-a", job.Arguments)
        Assert.False(job.UseShellExecute)
        Assert.Equal("second", jobs.Take().FileName)
        Assert.Null(jobs.Take())
    End Sub

End Class

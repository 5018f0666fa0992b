Imports System.IO
Imports Xunit

Public Class ProblemLoggerTests

    <Fact>
    Public Sub OutputLogAppendsLineToShippedCsv()
        Dim logPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dependencies", "ProblemLog.csv")
        Assert.True(File.Exists(logPath))
        Dim before = File.ReadAllLines(logPath).Length
        Dim saved = Directory.GetCurrentDirectory()
        ' The current directory is moved to the output folder only for the call and restored in
        ' Finally, so a throwing OutputLog cannot leave later tests running in another directory.
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        Try
            Call New ProblemLogger().OutputLog("SN42", "PairA", "Skew")
        Finally
            Directory.SetCurrentDirectory(saved)
        End Try
        Dim lines = File.ReadAllLines(logPath)
        Assert.Equal(before + 1, lines.Length)
        ' The appended line must begin with the three fields in call order, followed by the
        ' current month's full name as written by ToString("MMMM").
        Assert.StartsWith("SN42,PairA,Skew," & Date.Now.ToString("MMMM"), lines.Last())
    End Sub

End Class

Imports System.Text.RegularExpressions

Public Class TraceWriterTests
    <Fact>
    Public Sub ForcedTraceLandsInDailyLogUntilSwitchedOff()
        ' The GUID makes the text unique, so a match cannot come from an earlier run in the same
        ' daily log.
        Dim text_str As String = "forced " & Guid.NewGuid.ToString
        TraceWriter.ForceTraceWrite = True
        ' The False switch alone would skip this line, so only the forced flag writes it.
        TraceWriter.Write(False, text_str)
        ' Each log line is a time stamp, a tab, then the text.
        Assert.Matches("(?m)^\d{4}-\d\d-\d\dT\d\d:\d\d:\d\d\t" & Regex.Escape(text_str) & "\r?$", File.ReadAllText(CAppLog.Path))

        TraceWriter.ForceTraceWrite = False
        Assert.False(TraceWriter.ForceTraceWrite)
        Dim quiet_str As String = "quiet " & Guid.NewGuid.ToString
        TraceWriter.Write(False, quiet_str)
        Assert.DoesNotContain(quiet_str, File.ReadAllText(CAppLog.Path))
    End Sub
End Class

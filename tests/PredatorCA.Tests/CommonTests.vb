''' <summary>
''' Exec must return False for a program that cannot start or that overruns its timeout.
''' </summary>
Public Class CommonTests
    <Fact>
    Public Sub ExecGivesFalseWhenProgramFailsToStartOrOverruns()
        Assert.False(Common.Exec("/nonexistent/PredatorAdmin.exe", "/START", 5, ProcessWindowStyle.Normal))
        Assert.False(Common.Exec("sleep", "5", 1, ProcessWindowStyle.Normal))
    End Sub
End Class

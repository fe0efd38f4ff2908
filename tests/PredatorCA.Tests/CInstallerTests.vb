Imports System.Configuration.Install

' CInstaller runs here with a Context filled as the InstallUtil stand-in fills it. No test takes a
' MsgBox path, as each waits for a click.
Public Class CInstallerTests
    Implements IDisposable

    Private ReadOnly mSource_str As String = Path.Combine(Path.GetTempPath(), "PredatorCA.Tests.src")
    ''' <summary>
    ''' The program that Commit launches is expected to append one line per command to this log,
    ''' which the Commit test counts.
    ''' </summary>
    Private ReadOnly mAdminLog_str As String = Path.Combine(Path.GetTempPath(), "PredatorAdmin.log")

    Public Sub New()
        Directory.CreateDirectory(mSource_str)
        ' File.Delete does not throw on a missing file, so this also works on the first run, and
        ' the log holds only this test's lines.
        File.Delete(mAdminLog_str)
        ' Install must make the data folder itself.
        Dim data_str As String = Path.GetDirectoryName(Common.PredatorInstalledPath)
        ' Removes the data folder together with its Temp folders and the installed-date file, so
        ' every test starts from nothing.
        If Directory.Exists(data_str) Then Directory.Delete(data_str, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mSource_str, True)
        ' Resets the forced trace flag so it cannot carry into later tests.
        TraceWriter.ForceTraceWrite = False
    End Sub

    ''' <summary>
    ''' Arguments alternate as name and value, so ("A", "1", "B", "2") fills indexes 0 and 2. With
    ''' no arguments UBound is -1 and the loop is skipped. An odd count throws when it reads index +
    ''' 1.
    ''' </summary>
    Private Function NewInstaller(ByVal ParamArray pairs_str() As String) As CInstaller
        Dim installer_obj As New CInstaller()
        installer_obj.Context = New InstallContext()
        For index_int As Integer = 0 To UBound(pairs_str) Step 2
            installer_obj.Context.Parameters(pairs_str(index_int)) = pairs_str(index_int + 1)
        Next
        Return installer_obj
    End Function

    Private Function SourceFile(ByVal name_str As String) As String
        Dim path_str As String = Path.Combine(mSource_str, name_str)
        ' Putting the file name in the content shows which source was copied where, and the
        ' assertions expect the trailing LF to survive unchanged.
        File.WriteAllText(path_str, name_str & " content" & vbLf)
        Return path_str
    End Function

    <Fact>
    Public Sub InstallCopiesTheNamedFilesOnly()
        NewInstaller("SETTINGS", SourceFile("settings.txt")).Install(New Hashtable())
        Assert.Equal("settings.txt content" & vbLf, File.ReadAllText(Common.ProtectedTempPath("Predator_Settings_setup.tmp")))
        ' Only SETTINGS was given, so neither of the other targets may exist. Schedule goes under
        ' Protected, while License goes in plain Temp.
        Assert.False(File.Exists(Common.ProtectedTempPath("Predator_Schedule_setup.tmp")))
        Assert.False(File.Exists(Common.TempPath("Predator_License_setup.tmp")))

        ' The settings file from the first Install is still present and is not checked again here.
        NewInstaller("LICENSE", SourceFile("license.txt"), "SCHEDULE", SourceFile("schedule.txt")).Install(New Hashtable())
        Assert.Equal("schedule.txt content" & vbLf, File.ReadAllText(Common.ProtectedTempPath("Predator_Schedule_setup.tmp")))
        Assert.Equal("license.txt content" & vbLf, File.ReadAllText(Common.TempPath("Predator_License_setup.tmp")))
    End Sub

    <Fact>
    Public Sub CommitRecordsDateAndStartsAdminWithResetFirst()
        ' Five levels up from the test output folder is the repository root, and TARGETDIR is
        ' passed with a trailing separator.
        Dim stubs_str As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs")) & Path.DirectorySeparatorChar
        Dim state_obj As New Hashtable()
        Dim installer_obj As CInstaller = NewInstaller("TARGETDIR", stubs_str, "RESET", "1")
        installer_obj.Install(state_obj)
        installer_obj.Commit(state_obj)
        Assert.Matches("^\d{4}-\d\d-\d\dT\d\d:\d\d:\d\d\r?\n$", File.ReadAllText(Common.PredatorInstalledPath))
        Dim lines_str() As String = File.ReadAllLines(mAdminLog_str)
        ' Exactly two launches are expected, with the reset ordered before the start.
        Assert.Equal(2, lines_str.Length)
        Assert.EndsWith(" /RESET", lines_str(0))
        Assert.EndsWith(" /START", lines_str(1))

        File.Delete(mAdminLog_str)
        state_obj = New Hashtable()
        installer_obj = NewInstaller("TARGETDIR", stubs_str)
        installer_obj.Install(state_obj)
        installer_obj.Commit(state_obj)
        ' Without RESET, Commit launches only the start command.
        Assert.EndsWith(" /START", Assert.Single(File.ReadAllLines(mAdminLog_str)))
    End Sub

    <Fact>
    Public Sub UninstallReturnsAndLeavesGuiLockFree()
        ' The Context is empty, and Uninstall must return without waiting on a click.
        NewInstaller().Uninstall(New Hashtable())
        ' A zero wait makes Lock answer at once, so True proves Uninstall left the GUI lock free.
        ' The Unlock then releases it again.
        Dim gui_lock_obj As New CSemaphore("PredatorGUI", 0)
        Assert.True(gui_lock_obj.Lock())
        gui_lock_obj.Unlock()
    End Sub
End Class

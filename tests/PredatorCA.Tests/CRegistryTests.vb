Imports Microsoft.Win32

' Tests that share the registry, the log or a lock name must not run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CRegistryTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing False lets this succeed even when a test created no key. Each test's keys go
        ' from both hives.
        Registry.LocalMachine.DeleteSubKeyTree(CRegistry.REG_SECTION, False)
        Registry.CurrentUser.DeleteSubKeyTree(CRegistry.REG_SECTION, False)
    End Sub

    <Fact>
    Public Sub AppKeyHoldsInstallationCodeAndPath()
        CRegistry.CreateLocalMachineAppKey()
        Assert.True(CRegistry.LocalMachineAppKeyExists())

        CRegistry.NewInstallationCode()
        Dim code_str As String = CRegistry.InstallationCode
        ' 36 characters is the hyphenated GUID form: 32 hex digits and 4 hyphens, in lower case.
        Assert.Equal(36, Len(code_str))
        Assert.Equal(LCase(code_str), code_str)

        ' The path is stored and read back exactly as given, trailing slash included.
        CRegistry.InstallPath = "/opt/predator/"
        Assert.Equal("/opt/predator/", CRegistry.InstallPath)
    End Sub

    <Fact>
    Public Sub RunDaysCreatesItsCurrentUserKey()
        CRegistry.RunDays = "7"
        Assert.Equal("7", CRegistry.RunDays)
    End Sub

    <Fact>
    Public Sub FirstDriveFallsBackToCAndUpperCases()
        CRegistry.CreateLocalMachineAppKey()
        ' With no FirstDrive value written, the drive falls back to C.
        Assert.Equal("C", CRegistry.FirstDrive)
        Dim key_str As String = "HKEY_LOCAL_MACHINE\" & CRegistry.REG_SECTION & "\Predator"
        Registry.SetValue(key_str, "FirstDrive", "d")
        Assert.Equal("D", CRegistry.FirstDrive)
        ' A digit is not accepted as a drive letter, so the fallback C returns.
        Registry.SetValue(key_str, "FirstDrive", "1")
        Assert.Equal("C", CRegistry.FirstDrive)
    End Sub
End Class

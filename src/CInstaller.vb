' Custom setup actions, picked up by the installer through RunInstaller(True). Install creates
' directories and copies up to three optional user-supplied files (settings, license, schedule)
' into temp locations. Commit rejects an x86 package on 64-bit Windows with a message; otherwise
' it writes an install-time marker file and runs the admin executable to reset (if asked) and then
' start the engine. Uninstall waits until the GUI's named lock can be taken. All parameters are
' read from the installer Context through CustomActionData, and tracing is forced on in the
' constructor.
Imports System.ComponentModel
Imports System.Configuration.Install

<RunInstaller(True)> _
Public Class CInstaller
    Inherits Installer

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ' Set in the constructor so that it already applies to every TraceWriter.Write call in
        ' Install, Commit and Uninstall.
        TraceWriter.ForceTraceWrite = True
    End Sub

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)  'Overriden methods must call base class methods

        TraceWriter.Write("CInstaller.Install()")

        ' Runs before the copies below, which target paths built by Common.
        Common.CreateDirectories(Common.FileOwner.System, Nothing)

        Dim path_str As String
        ' A missing parameter comes back as Nothing, and Len(Nothing) is 0, so the copy is
        ' skipped; each of the three files is optional and handled independently.
        path_str = Me.CustomActionData("SETTINGS")
        If (Len(path_str) > 0) Then
            copy_user_specified_file(path_str, Common.ProtectedTempPath("Predator_Settings_setup.tmp"))
        End If
        path_str = Me.CustomActionData("LICENSE")
        If (Len(path_str) > 0) Then
            ' The license goes to TempPath, while settings and schedule go to ProtectedTempPath.
            copy_user_specified_file(path_str, Common.TempPath("Predator_License_setup.tmp"))
        End If
        path_str = Me.CustomActionData("SCHEDULE")
        If (Len(path_str) > 0) Then
            copy_user_specified_file(path_str, Common.ProtectedTempPath("Predator_Schedule_setup.tmp"))
        End If

        TraceWriter.Write("CInstaller.Install() done")
    End Sub

    ''' <summary>
    ''' Returns True only when the source exists and File.Copy succeeds, overwriting any existing
    ''' target. Errors are shown in a system-modal box instead of being thrown, so Install carries
    ''' on; Install ignores the result.
    ''' </summary>
    Private Function copy_user_specified_file(ByVal srcpath_str As String, _
                                              ByVal trg_path_str As String) As Boolean
        TraceWriter.Write("CInstaller.copy_user_specified_file(" & srcpath_str & ", " & trg_path_str & ")")
        copy_user_specified_file = False
        If (System.IO.File.Exists(srcpath_str) = True) Then
            Try
                System.IO.File.Copy(srcpath_str, trg_path_str, True)
                copy_user_specified_file = True
            Catch e As Exception
                MsgBox("File copy failed " & srcpath_str & " to " & trg_path_str & vbCrLf & e.Message, _
                       MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, _
                       "Predator Installer")
            End Try
        Else
            MsgBox("File not found " & srcpath_str, _
                   MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, _
                   "Predator Installer")
        End If
        TraceWriter.Write("CInstaller.copy_user_specified_file() returns " & copy_user_specified_file)
    End Function

    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        MyBase.Commit(savedState)   'Overriden methods must call base class methods

        TraceWriter.Write("CInstaller.Commit()")

        '
        ' Drop files
        '
        If ((Me.TargetPlatform = "x86") And (Me.RunningPlatform = "x64")) Then
            ' Reached only for an x86 package when VersionNT64 is positive. Return skips the
            ' marker file and the engine start, but Commit itself still ends normally.
            MsgBox("You are running a 64-bit edition of Windows," & vbCrLf & _
                   "but this installer is for 32-bit platforms only." & vbCrLf & _
                   "Uninstall Predator, and reinstall it using the 64-bit installer" & vbCrLf & _
                   "available at http://www.product-download.example", MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, _
                   "PREDATOR ERROR")
            Return
        End If

        Dim writer_obj As System.IO.StreamWriter
        ' CreateText overwrites any existing marker, so after a reinstall it holds the latest
        ' commit time in ISO 8601 form.
        writer_obj = System.IO.File.CreateText(Common.PredatorInstalledPath)
        writer_obj.WriteLine(Common.DateToIso8601(Now))
        writer_obj.Close()

        '
        ' Start Predator Engine
        '
        Dim app_str As String
        ' TARGETDIR is concatenated without a separator, so the value must already end with one.
        app_str = Me.CustomActionData("TARGETDIR") & "PredatorAdmin.exe"

        ' Only the exact string "1" triggers the reset, and it runs before /START.
        If (Me.CustomActionData("RESET") = "1") Then
            Common.Exec(app_str, "/RESET", 30, ProcessWindowStyle.Normal)
        End If
        Common.Exec(app_str, "/START", 60, ProcessWindowStyle.Normal)

        TraceWriter.Write("CInstaller.Commit() done")
    End Sub

    Public Overrides Sub Uninstall(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Uninstall(stateSaver)    'Overriden methods must call base class methods

        TraceWriter.Write("CInstaller.UnInstall()")

        ' A successful Lock means no GUI instance holds it. The lock is released at once because
        ' only its availability is tested.
        Dim mutex_obj As New CSemaphore("PredatorGUI", 5000)
        Dim gui_running_bool As Boolean = False
        ' Repeats until the lock is obtained. Each failed attempt shows a modal prompt, and the
        ' user has no way to cancel.
        Do
            If (mutex_obj.Lock() = True) Then
                TraceWriter.Write("CInstaller.UnInstall() GUI is not running")
                mutex_obj.Unlock()
                gui_running_bool = False
            Else
                TraceWriter.Write("CInstaller.UnInstall() GUI is running: ask user to close it")
                MsgBox("Predator is still running." & vbCrLf & _
                       "Exit Predator now and click OK.", MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, _
                       "Predator Removal Warning")
                gui_running_bool = True
            End If
        Loop Until (gui_running_bool = False)
    End Sub

#Region " Custom Action Data "
    ''' <summary>
    ''' Context.Parameters returns Nothing for a key that was not passed.
    ''' </summary>
    Private ReadOnly Property CustomActionData(ByVal name_str As String) As String
        Get
            CustomActionData = Me.Context.Parameters(name_str)
        End Get
    End Property
    Private ReadOnly Property TargetPlatform() As String
        Get
            TargetPlatform = Me.CustomActionData("TargetPlatform")
        End Get
    End Property
    Private ReadOnly Property RunningPlatform() As String
        Get
            ' Val of a missing or non-numeric value is 0, giving "x86"; any positive number, such
            ' as "600", gives "x64".
            RunningPlatform = CStr(IIf(Val(Me.CustomActionData("VersionNT64")) > 0, "x64", "x86"))
        End Get
    End Property
#End Region

End Class

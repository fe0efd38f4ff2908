' Stamps trace text with the current time and sends it to the Trace listeners and to CAppLog.
' Every overload funnels into Write(Boolean, String). The plain overloads always pass True, while
' text guarded by a switch level is written only when that level is on or when a flag file named
' after the assembly exists in the temp folder. ForceTraceWrite creates or deletes that file, so
' the setting persists across runs.
Imports System.Diagnostics
Imports System.IO

Class TraceWriter
    Friend Shared Property ForceTraceWrite() As Boolean
        Get
            ' The file is checked on every guarded write, so creating or deleting it takes effect
            ' without a restart.
            Return File.Exists(ForceTraceWrite_path)
        End Get
        Set(value As Boolean)
            Dim flag_str As String = ForceTraceWrite_path
            If value Then
                ' An existing flag file is left untouched, so it keeps the time it was first
                ' created.
                If Not File.Exists(flag_str) Then
                    Dim flag_writer As StreamWriter = File.CreateText(flag_str)
                    flag_writer.WriteLine(Common.DateToIso8601(Now))
                    flag_writer.Close()
                End If
            Else
                Common.DeleteFile(flag_str)
            End If

        End Set
    End Property
    '
    Private Shared ReadOnly Property ForceTraceWrite_path() As String
        Get
            Return Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, My.Application.Info.AssemblyName & ".ForceTraceWrite.tmp")
        End Get
    End Property
    '
    '----------------------------------
    ' Text traces for development
    '----------------------------------
    '
    Friend Shared Sub Write(ByVal text_str As String)
        TraceWriter.Write(True, text_str)
    End Sub
    '
    Friend Shared Sub Write(ByVal source_str As String, ByVal ex_obj As System.Exception)
        ' The exception is flattened to its full type name, message and stack trace.
        Dim text_str As String = ex_obj.GetType.FullName & ": " & ex_obj.Message & vbCrLf & ex_obj.StackTrace
        TraceWriter.Write(source_str, text_str)
    End Sub
    '
    Friend Shared Sub Write(ByVal source_str As String, ByVal text_str As String)
        TraceWriter.Write(True, source_str & vbTab & text_str)
    End Sub
    '
    Friend Shared Sub Write(ByVal switch_bool As Boolean, ByVal text_str As String)
        ' The flag file overrides a switch that is off, forcing every call to be written.
        If ForceTraceWrite Then switch_bool = True
        If switch_bool Then
            text_str = Common.DateToIso8601(Now) & vbTab & text_str
            Trace.WriteLine(text_str)
            CAppLog.LogMessage(text_str)
        End If
    End Sub
End Class

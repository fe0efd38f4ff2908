''' <summary>
''' Builds paths under the machine-wide application data folder and wraps file deletion and program
''' launching so that failures come back as False instead of exceptions. Every call except
''' DateToIso8601 is written to the trace through TraceWriter, gated by this module's switch.
''' TempPath and ProtectedTempPath only compute names. CreateDirectories must run first with
''' FileOwner.System before anything writes to those paths, because it is the only member that makes
''' the Temp and Temp\Protected folders.
''' </summary>
Module Common
    '
    Private Trace_obj As New TraceSwitch("Common", "Common")
    '
    Friend Enum FileOwner
        ''' <summary>
        ''' CreateDirectories creates folders only when it is passed this value.
        ''' </summary>
        System
    End Enum
    '
    ' The program's data folder, <CommonApplicationData>\Predator.
    '
    Private ReadOnly Property DataPath() As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Predator")
        End Get
    End Property
    '
    Friend ReadOnly Property PredatorInstalledPath() As String
        Get
            TraceWriter.Write(Trace_obj.TraceInfo, "Common.PredatorInstalledPath()")
            ' The installer tests read this file after Commit and expect it to hold a single
            ' DateToIso8601 time stamp followed by a line end.
            Return Path.Combine(DataPath, "Predator_Installed.txt")
        End Get
    End Property
    '
    Friend Function TempPath(ByVal file_name_str As String) As String
        TraceWriter.Write(Trace_obj.TraceInfo, "Common.TempPath(" & file_name_str & ")")
        ' Neither path function creates its folder; the folder comes from CreateDirectories.
        Return Path.Combine(DataPath, "Temp", file_name_str)
    End Function
    '
    Friend Function ProtectedTempPath(ByVal file_name_str As String) As String
        TraceWriter.Write(Trace_obj.TraceInfo, "Common.ProtectedTempPath(" & file_name_str & ")")
        ' Protected sits inside Temp, so both temp paths share the same parent folder.
        Return Path.Combine(DataPath, "Temp", "Protected", file_name_str)
    End Function
    '
    Friend Function DateToIso8601(ByVal date_dt As Date) As String
        ' Not traced: TraceWriter.Write calls this for every line's time stamp.
        Return date_dt.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function
    '
    Friend Function DeleteFile(ByVal path_str As String) As Boolean
        TraceWriter.Write(Trace_obj.TraceInfo, "Common.DeleteFile(" & path_str & ")")
        Dim success_bool As Boolean = True
        Try
            ' A missing file is not an error: nothing is deleted and True comes back.
            If File.Exists(path_str) Then File.Delete(path_str)
        Catch ex As Exception
            ' Any exception, such as a file in use or access denied, becomes False instead of
            ' reaching the caller.
            success_bool = False
            TraceWriter.Write(Trace_obj.TraceError, "Common.DeleteFile() failed: " & ex.Message)
        End Try
        TraceWriter.Write(Trace_obj.TraceVerbose, "Common.DeleteFile() returns " & success_bool)
        Return success_bool
    End Function
    '
    Friend Sub CreateDirectories(ByVal owner_int As FileOwner, ByVal user_name_str As String)
        TraceWriter.Write(Trace_obj.TraceInfo, "Common.CreateDirectories(" & owner_int.ToString & ", " & user_name_str & ")")
        ' For any other owner nothing is created, and user_name_str is only written to the trace.
        If owner_int = FileOwner.System Then
            ' CreateDirectory makes the data folder and Temp on the way to Temp\Protected.
            Directory.CreateDirectory(Path.Combine(DataPath, "Temp", "Protected"))
        End If
    End Sub
    '
    Friend Function Exec(ByVal app_path_str As String, ByVal arguments_str As String, _
                         ByVal timeout_seconds_int As Integer, ByVal window_style As ProcessWindowStyle) As Boolean
        TraceWriter.Write(Trace_obj.TraceInfo, "Common.Exec(" & app_path_str & ", " & arguments_str & ", " & timeout_seconds_int & ")")
        ' Starts False, so a launch that throws leaves the result False.
        Dim success_bool As Boolean = False
        Try
            Dim info_obj As New ProcessStartInfo(app_path_str, arguments_str)
            info_obj.WindowStyle = window_style
            Using process_obj As Process = Process.Start(info_obj)
                ' WaitForExit takes milliseconds, so 5 seconds becomes 5000. It returns False when
                ' the timeout passes, and the process is left running. The exit code is never
                ' read, so True only means the program exited in time.
                success_bool = process_obj.WaitForExit(timeout_seconds_int * 1000)
            End Using
        Catch ex As Exception
            TraceWriter.Write(Trace_obj.TraceError, "Common.Exec() failed: " & ex.Message)
        End Try
        TraceWriter.Write(Trace_obj.TraceVerbose, "Common.Exec() returns " & success_bool)
        Return success_bool
    End Function
    '
End Module

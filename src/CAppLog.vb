''' <summary>
''' Appends text lines to a log file in the user's temp directory, named from the assembly name plus
''' the current date as yyyyMMdd, so each calendar day gets its own file. Path is recomputed on
''' every write, so writes after midnight go to the next day's file. Both LogMessage overloads and
''' LogException pass through write_line, which creates the file if absent and otherwise appends,
''' opening and closing it for each line. Any exception while opening or writing is caught and
''' ignored, so logging never raises to callers.
''' </summary>
Friend Class CAppLog
    Friend Shared ReadOnly Property Path() As String
        Get
            Path = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, _
                                          My.Application.Info.AssemblyName & "_" & Format(Now, "yyyyMMdd") & ".log")
        End Get
    End Property

    Friend Shared Sub LogMessage(ByVal line_str As String)
        write_line(line_str)
    End Sub
    Friend Shared Sub LogMessage(ByVal source_str As String, _
                                 ByVal text_str As String)
        write_line(source_str & vbTab & text_str)
    End Sub

    Friend Shared Sub LogException(ByVal ex_obj As Exception)
        Dim line_str As String = ex_obj.GetType().FullName & ": " & ex_obj.Message & vbCrLf & ex_obj.StackTrace
        write_line(line_str)
    End Sub

    Private Shared Sub write_line(ByVal line_str As String)
        Dim writer_obj As System.IO.StreamWriter
        Try
            Dim path_str As String = Path()
            If (System.IO.File.Exists(path_str) = False) Then
                writer_obj = System.IO.File.CreateText(path_str)
            Else
                writer_obj = System.IO.File.AppendText(path_str)
            End If
            writer_obj.WriteLine(line_str)
            writer_obj.Close()
        Catch ex As Exception

        End Try
    End Sub


End Class

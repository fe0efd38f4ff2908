''' <summary>
''' Checks that a CDriveListLine for the first ready drive reads as its letter, its drive type, its
''' size in whole gibibytes with a G, and its quoted label when it has one.
''' </summary>
Public Class CDriveListLineTests
    <Fact>
    Public Sub LineShowsLetterTypeSizeAndLabel()
        Dim info_obj As DriveInfo = DriveInfo.GetDrives().First(Function(d) d.IsReady)
        Dim line_obj As New CDriveListLine(info_obj)
        ' For example, 500,107,862,016 bytes / 2^30 gives 465.76, which rounds to 466G.
        Dim expected_str As String = Left(info_obj.Name, 1) & ": " & info_obj.DriveType.ToString & " " & _
                                     CInt(Math.Round(info_obj.TotalSize / (2 ^ 30))) & "G"
        If Len(info_obj.VolumeLabel) > 0 Then expected_str &= " """ & info_obj.VolumeLabel & """"
        Assert.Equal(expected_str, line_obj.ToString)
    End Sub
End Class

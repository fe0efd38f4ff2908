' Captures one drive's letter, type, volume label and size in whole gigabytes when constructed,
' and ToString joins them into a single display line; the stored values never change afterwards.
Imports System.Diagnostics
Imports System.IO

Class CDriveListLine
    Private Shared Trace_obj As New TraceSwitch("CDriveListLine", "CDriveListLine")
    '
    Private mLetter_str As String
    Private mDriveType_int As DriveType
    Private mLabel_str As String
    Private mTotalSize_int As Integer
    '
    Public Sub New(ByVal info_obj As DriveInfo)
        With info_obj
            ' The drive name is a root such as "C:\", so its first character alone is kept.
            mLetter_str = Left(.Name, 1)
            mDriveType_int = .DriveType
            mLabel_str = .VolumeLabel
            ' TotalSize is in bytes and 2^30 bytes is one gigabyte, so a 500,107,862,016-byte
            ' drive gives 465.76, which rounds to 466.
            mTotalSize_int = CInt(Math.Round(.TotalSize / (2 ^ 30)))
        End With
    End Sub
    '
    Friend ReadOnly Property Letter() As String
        Get
            Return mLetter_str
        End Get
    End Property
    '
    Friend ReadOnly Property DriveType() As DriveType
        Get
            Return mDriveType_int
        End Get
    End Property
    '
    Friend ReadOnly Property Label() As String
        Get
            Return mLabel_str
        End Get
    End Property
    '
    Friend ReadOnly Property TotalSize() As Integer
        Get
            Return mTotalSize_int
        End Get
    End Property
    '
    Overrides Function ToString() As String
        Dim text_str As String
        '
        text_str = mLetter_str & ":"
        text_str = text_str & " " & DriveType.ToString
        text_str = text_str & " " & (mTotalSize_int & "G")
        ' An empty or missing label is left out; otherwise the line reads like C: Fixed 466G
        ' "System".
        If (mLabel_str IsNot Nothing) AndAlso (Len(mLabel_str) > 0) Then text_str = text_str & " """ & mLabel_str & """"
        Return text_str
    End Function
    '
End Class

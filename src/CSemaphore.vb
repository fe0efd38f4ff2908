' Serializes work across processes through a named system semaphore with a count of one. Lock
' opens or creates the semaphore, waits up to the timeout and keeps the handle until Unlock
' releases and disposes it. The held handle is the only state: while it is set, Lock returns True
' without waiting, so locks are not counted and one Unlock frees them all.
Imports System.Diagnostics
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading

Class CSemaphore
    ' 
    Private Shared Trace_obj As New TraceSwitch("CSemaphore", "CSemaphore")
    '
    Private mSemaphore_obj As Semaphore = Nothing
    Private mName_str As String = Nothing
    Private mTimeout_int As Integer = 0
    '
    Public Sub New(ByVal name_str As String, Optional ByVal timeout_int As Integer = -1)
        mName_str = name_str
        mTimeout_int = timeout_int
    End Sub
    '
    Friend Function Lock() As Boolean
        Dim success_bool As Boolean = False
        If mSemaphore_obj Is Nothing Then
            '
            Dim created_bool As Boolean = False
            ' All authenticated users get full control, so processes running under different
            ' accounts can open the same named semaphore.
            Dim security_obj As New SemaphoreSecurity
            Dim account_obj As New SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, Nothing)
            Dim rule_obj As New SemaphoreAccessRule(account_obj, SemaphoreRights.FullControl, AccessControlType.Allow)
            security_obj.AddAccessRule(rule_obj)
            ' Initial and maximum counts are both 1, so only one holder can be inside at a time.
            mSemaphore_obj = New Semaphore(1, 1, mName_str, created_bool, security_obj)
            '
            TraceWriter.Write(Trace_obj.TraceInfo, "CSemaphore.Lock(" & mName_str & ", " & mTimeout_int & ") " & My.Application.Info.AssemblyName & " waiting")
            Try
                success_bool = mSemaphore_obj.WaitOne(mTimeout_int)
            Catch ex As Exception
                TraceWriter.Write(Trace_obj.TraceError, "CSemaphore.Lock(" & mName_str & ", " & mTimeout_int & ") " & My.Application.Info.AssemblyName & " failed: " & vbCrLf & ex.Message)
            End Try
            '
            If success_bool Then
                TraceWriter.Write(Trace_obj.TraceInfo, "CSemaphore.Lock(" & mName_str & ", " & mTimeout_int & ") " & My.Application.Info.AssemblyName & " entered")
            Else
                ' On a timeout or an exception the handle is dropped, so the next Lock creates a
                ' new one and waits again.
                mSemaphore_obj.Dispose()
                mSemaphore_obj = Nothing
            End If
        Else
            success_bool = True
        End If
        '
        Return success_bool
    End Function
    '
    Friend Sub Unlock()
        TraceWriter.Write(Trace_obj.TraceInfo, "CSemaphore.Unlock(" & mName_str & ", " & mTimeout_int & ") " & My.Application.Info.AssemblyName & " released")
        If mSemaphore_obj IsNot Nothing Then
            ' Returning the single count lets another waiting process enter; disposing then closes
            ' this process's handle.
            mSemaphore_obj.Release()
            mSemaphore_obj.Dispose()
            mSemaphore_obj = Nothing
        End If
    End Sub
End Class

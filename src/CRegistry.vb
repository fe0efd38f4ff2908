Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Security.Principal

''' <summary>
''' Every member is Shared and the trace switch is the only shared state, so nothing is cached
''' between calls. Each read or write opens its key, uses it and closes it. Predator values under
''' LOCAL_MACHINE need CreateLocalMachineAppKey before any write. RunDays under CURRENT_USER creates
''' its own key. The Friend USERS helpers take paths that begin with a SID from GetUsersSubkey.
''' </summary>
Class CRegistry
    '
    ' Constants - registry
    '
    Friend Const REG_SECTION As String = "Software\Predator-Usb"
    ''' <summary>
    ''' Value names inside REG_SECTION\Predator. InstallPath, FirstDrive and the R-named values are
    ''' read from LOCAL_MACHINE. S10 is kept under CURRENT_USER by RunDays, so each user has a
    ''' separate copy.
    ''' </summary>
    Private Const REG_INSTALLCODE As String = "R10"
    Private Const REG_INSTALLINFO As String = "R11"
    Private Const REG_INSTALLPATH As String = "InstallPath"
    Private Const REG_FIRSTDRIVE As String = "FirstDrive"
    Private Const REG_RUNDAYS As String = "S10"
    '
    Friend Const DEFAULT_FIRST_DRIVE As String = "C"
    '
    ' API declarations
    ' 
    Private Declare Auto Function LookupAccountName Lib "advapi32.dll" (ByVal lpSystemName As String, ByVal lpAccountName As String, ByVal Sid As IntPtr, ByRef cbSid As Integer, ByVal lpReferenceDomainName As String, ByRef cchReferencedDomainName As Integer, ByRef peUse As Integer) As Boolean
    ''' <summary>
    ''' Returns through StringSid a pointer to text allocated by the API. GetUserSID copies that
    ''' text into a managed string and then frees it.
    ''' </summary>
    Private Declare Auto Function ConvertSidToStringSid Lib "advapi32.dll" (ByVal Sid As IntPtr, ByRef StringSid As IntPtr) As Boolean
    '
    Friend Enum RegistryTree
        ''' <summary>
        ''' Chooses the root that open_reg_subkey opens. Every value, key and delete helper passes
        ''' its member straight through, so a new member also needs a Case there, or every call with
        ''' it finds no key.
        ''' </summary>
        LOCAL_MACHINE
        CURRENT_USER
        USERS
    End Enum
    '
    Private Shared Trace_obj As New TraceSwitch("CRegistry", "CRegistry")
    '
    Friend Shared Function LocalMachineAppKeyExists() As Boolean
        ' Checks the full Predator path, not just REG_SECTION, so a section key without its subkey
        ' returns False.
        Return Exists(RegistryTree.LOCAL_MACHINE, REG_SECTION & "\Predator")
    End Function
    '
    Friend Shared Sub CreateLocalMachineAppKey()
        ' The section key is built segment by segment first, because create_reg_subkey needs an
        ' existing parent. Either step failing throws.
        Dim success_bool As Boolean = False
        ' REG_SECTION has two segments, so this creates Predator-Usb under Software if needed. On
        ' a repeat call both keys already exist and each step returns True without writing.
        If CreateLocalMachineKey(REG_SECTION) Then
            success_bool = CreateLocalMachineSubkey(REG_SECTION, "Predator")
        End If
        If Not success_bool Then
            Dim error_str As String = "CRegistry.CreateLocalMachineAppKey() failed"
            ' The failure is traced at error level before the throw, so it appears in the trace
            ' even if the caller catches the exception.
            TraceWriter.Write(Trace_obj.TraceError, error_str)
            Throw New Exception(error_str)
        End If
    End Sub
    '
    Friend Shared ReadOnly Property InstallationCode() As String
        Get
            ' Nothing when the Predator key is absent.
            Return GetLocalMachineValue(REG_SECTION & "\Predator", REG_INSTALLCODE)
        End Get
    End Property
    '
    Friend Shared Property InstallPath() As String
        Get
            Return GetLocalMachineValue(REG_SECTION & "\Predator", REG_INSTALLPATH)
        End Get
        Set(value As String)
            ' Setting the path requires the key from CreateLocalMachineAppKey. set_reg_value does
            ' not create keys and returns False here, which turns into an exception.
            Dim success_bool As Boolean = SetLocalMachineValue(REG_SECTION & "\Predator", REG_INSTALLPATH, value)
            If Not success_bool Then
                Dim error_str As String = "CRegistry.InstallPath(" & value & ") set failed"
                TraceWriter.Write(Trace_obj.TraceError, error_str)
                Throw New Exception(error_str)
            End If
        End Set
    End Property
    '
    Friend Shared ReadOnly Property FirstDrive() As String
        Get
            ' Any read failure reaches here as Nothing and ends in the C default: a missing key, a
            ' missing value, or a type that cannot be converted.
            Dim drive_str As String = GetLocalMachineValue(REG_SECTION & "\Predator", REG_FIRSTDRIVE)
            If drive_str IsNot Nothing Then
                ' Lowercase input is accepted, so "d" becomes "D". Longer text is kept whole when
                ' it sorts between "A" and "Z", so "d:" is returned as "D:", while "1" or "ZA"
                ' becomes "C".
                drive_str = UCase(drive_str)
                ' This compares the whole string, not one character. An empty value sorts before
                ' "A" and falls back to the default.
                If Not (drive_str >= "A" And drive_str <= "Z") Then
                    drive_str = DEFAULT_FIRST_DRIVE
                End If
            Else
                drive_str = DEFAULT_FIRST_DRIVE
            End If
            ' The result is never Nothing or empty. It is either the stored text in upper case or
            ' DEFAULT_FIRST_DRIVE.
            Return drive_str
        End Get
    End Property
    '
    Friend Shared Sub NewInstallationCode()
        ' The code is a fresh lowercase GUID of 36 characters with hyphens, and it replaces any
        ' earlier code. A missing key makes it throw.
        Dim code_str As String = LCase(Guid.NewGuid.ToString)
        ' Written through the string overload, so the code is stored as REG_SZ and
        ' InstallationCode returns the same text.
        Dim success_bool As Boolean = SetLocalMachineValue(REG_SECTION & "\Predator", REG_INSTALLCODE, code_str)
        If Not success_bool Then
            Dim error_str As String = "CRegistry.NewInstallationCode() failed"
            TraceWriter.Write(Trace_obj.TraceError, error_str)
            Throw New Exception(error_str)
        End If
    End Sub
    '
    Friend Shared Property InstallationInfo() As String
        Get
            Return GetLocalMachineValue(REG_SECTION & "\Predator", REG_INSTALLINFO)
        End Get
        Set(ByVal value As String)
            ' A failed write is not reported. The getter then returns the old value, or Nothing.
            SetLocalMachineValue(REG_SECTION & "\Predator", REG_INSTALLINFO, value)
        End Set
    End Property
    '
    Friend Shared Property RunDays() As String
        Get
            ' Reads only the current user's copy. A user whose key was never created gets Nothing.
            Return GetCurrentUserValue(REG_SECTION & "\Predator", REG_RUNDAYS)
        End Get
        Set(value As String)
            ' The current-user key is created on demand, unlike the LOCAL_MACHINE values, which
            ' need CreateLocalMachineAppKey first. If creation fails, the value is silently not
            ' stored.
            If CreateCurrentUserKey(REG_SECTION & "\Predator") Then
                ' The Boolean from the write is discarded, so a failed write goes unreported too.
                SetCurrentUserValue(REG_SECTION & "\Predator", REG_RUNDAYS, value)
            End If
        End Set
    End Property
    '
    Private Shared Function Exists(ByVal root_int As RegistryTree, ByVal key_str As String) As Boolean
        Dim key_exists_bool As Boolean = False
        ' Only presence is tested, and the handle is closed at once. Because the open is
        ' read-only, a key that exists but denies reading is reported as absent.
        Dim key_obj As RegistryKey = open_reg_subkey(root_int, key_str, False)
        If key_obj IsNot Nothing Then
            key_exists_bool = True
            key_obj.Close()
        End If
        Return key_exists_bool

    End Function
    '
    Private Shared Function GetLocalMachineValue(ByVal key_str As String, ByVal name_str As String) As String
        Return get_reg_value(RegistryTree.LOCAL_MACHINE, key_str, name_str)
    End Function
    '
    Private Shared Function SetLocalMachineValue(ByVal key_str As String, ByVal name_str As String, ByVal value_str As String) As Boolean
        ' Overload resolution picks the REG_SZ or REG_DWORD writer from the argument type. Passing
        ' a numeric string such as "5" therefore stores text, not a number.
        Return set_reg_value(RegistryTree.LOCAL_MACHINE, key_str, name_str, value_str)
    End Function
    '
    Private Shared Function SetLocalMachineValue(ByVal key_str As String, ByVal name_str As String, ByVal value_int As Int32) As Boolean
        Return set_reg_value(RegistryTree.LOCAL_MACHINE, key_str, name_str, value_int)
    End Function
    '
    Private Shared Function DeleteLocalMachineValue(ByVal key_str As String, ByVal name_str As String) As Boolean
        Return del_reg_value(RegistryTree.LOCAL_MACHINE, key_str, name_str)
    End Function
    '
    Private Shared Function CreateLocalMachineKey(ByVal key_str As String) As Boolean
        ' Builds each missing level below the first segment. The path needs at least two segments,
        ' so "Software" alone fails.
        Return create_reg_key(RegistryTree.LOCAL_MACHINE, key_str)
    End Function
    '
    Private Shared Function CreateLocalMachineSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        ' Creates only one level, so the parent path must already exist. This is why
        ' CreateLocalMachineAppKey creates REG_SECTION first.
        Return create_reg_subkey(RegistryTree.LOCAL_MACHINE, parent_key_str, subkey_str)
    End Function
    '
    Private Shared Function DeleteLocalMachineSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        ' Removes only a subkey without children of its own. It reports True when there is nothing
        ' to delete.
        Return del_reg_subkey(RegistryTree.LOCAL_MACHINE, parent_key_str, subkey_str)
    End Function
    '
    Private Shared Function GetCurrentUserValue(ByVal key_str As String, ByVal name_str As String) As String
        Return get_reg_value(RegistryTree.CURRENT_USER, key_str, name_str)
    End Function
    '
    Private Shared Function SetCurrentUserValue(ByVal key_str As String, ByVal name_str As String, ByVal value_str As String) As Boolean
        Return set_reg_value(RegistryTree.CURRENT_USER, key_str, name_str, value_str)
    End Function
    '
    Private Shared Function SetCurrentUserValue(ByVal key_str As String, ByVal name_str As String, ByVal value_int As Int32) As Boolean
        Return set_reg_value(RegistryTree.CURRENT_USER, key_str, name_str, value_int)
    End Function
    '
    Private Shared Function DeleteCurrentUserValue(ByVal key_str As String, ByVal name_str As String) As Boolean
        Return del_reg_value(RegistryTree.CURRENT_USER, key_str, name_str)
    End Function
    '
    Private Shared Function CreateCurrentUserKey(ByVal key_str As String) As Boolean
        ' RunDays passes the full three-level path, so any missing levels under Software are
        ' created before the write.
        Return create_reg_key(RegistryTree.CURRENT_USER, key_str)
    End Function
    '
    Private Shared Function CreateCurrentUserSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        Return create_reg_subkey(RegistryTree.CURRENT_USER, parent_key_str, subkey_str)
    End Function
    '
    Private Shared Function DeleteCurrentUserSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        Return del_reg_subkey(RegistryTree.CURRENT_USER, parent_key_str, subkey_str)
    End Function
    '
    Friend Shared Function GetUsersValue(ByVal key_str As String, ByVal name_str As String) As String
        ' key_str is relative to the USERS root, so it must begin with a SID segment, as built by
        ' GetUsersSubkey.
        Return get_reg_value(RegistryTree.USERS, key_str, name_str)
    End Function
    '
    Friend Shared Function SetUsersValue(ByVal key_str As String, ByVal name_str As String, ByVal value_str As String) As Boolean
        ' Unlike the LOCAL_MACHINE and CURRENT_USER setters this is Friend, so other classes can
        ' write under USERS. It returns False when the path cannot be opened for writing.
        Return set_reg_value(RegistryTree.USERS, key_str, name_str, value_str)
    End Function
    '
    Friend Shared Function SetUsersValue(ByVal key_str As String, ByVal name_str As String, ByVal value_int As Int32) As Boolean
        Return set_reg_value(RegistryTree.USERS, key_str, name_str, value_int)
    End Function
    '
    Friend Shared Function DeleteUsersValue(ByVal key_str As String, ByVal name_str As String) As Boolean
        Return del_reg_value(RegistryTree.USERS, key_str, name_str)
    End Function
    '
    ' Generate a key path from the CurrentUser subkey of the Users tree
    ' Note that in some situations CurrentUser returns "Default".
    '
    Friend Shared Function GetUsersSubkey(ByVal user_name_str As String, ByVal CurrentUser_subkey_str As String) As String
        ' Example: for a name whose SID text is S-1-5-21-...-1001 and the subkey
        ' Software\Predator-Usb\Predator, the result is that SID, a backslash, then the subkey.
        ' The path is relative to the USERS root.
        Dim users_key_str As String = Nothing
        Dim user_sid_str As String = GetUserSID(user_name_str)
        If user_sid_str IsNot Nothing Then
            users_key_str = user_sid_str & "\" & CurrentUser_subkey_str
        Else
            ' The Nothing result is only traced here, so the caller must check it before using the
            ' path.
            TraceWriter.Write(Trace_obj.TraceError, "CRegistry.get_Users_subkey(" & user_name_str & ", " & CurrentUser_subkey_str & ") failed")
        End If
        Return users_key_str
    End Function
    '
    Private Shared Function CreateUsersKey(ByVal key_str As String) As Boolean
        ' For a path from GetUsersSubkey, the SID is segment 0, which create_reg_key never
        ' creates. This therefore only succeeds while that SID key is present under USERS.
        Return create_reg_key(RegistryTree.USERS, key_str)
    End Function
    '
    Friend Shared Function CreateUsersSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        Return create_reg_subkey(RegistryTree.USERS, parent_key_str, subkey_str)
    End Function
    '
    Private Shared Function DeleteUsersSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        Return del_reg_subkey(RegistryTree.USERS, parent_key_str, subkey_str)
    End Function
    '
    Private Shared Function get_reg_value(ByVal root_int As RegistryTree, ByVal key_str As String, ByVal name_str As String) As String
        TraceWriter.Write(Trace_obj.TraceInfo, "CRegistry.get_reg_value(" & root_int.ToString & ", " & key_str & ", " & name_str & ")")
        ' Stays Nothing when open_reg_subkey cannot open the key, whether it is missing or
        ' unreadable.
        Dim value_str As String = Nothing
        Dim key_obj As RegistryKey = open_reg_subkey(root_int, key_str, False)
        If key_obj IsNot Nothing Then
            Try
                ' A DWORD value comes back as its decimal text. A type CStr cannot convert, such
                ' as binary data, throws and is caught, leaving Nothing.
                value_str = CStr(key_obj.GetValue(name_str))
            Catch ex As Exception
                TraceWriter.Write(Trace_obj.TraceError, "CRegistry.get_reg_value() failed: " & ex.Message)
            End Try
            ' The exception is never rethrown, so the key is always closed on this path.
            key_obj.Close()
        End If
        ' Nothing concatenates as empty text, so a missing value traces as "returns " with nothing
        ' after it.
        TraceWriter.Write(Trace_obj.TraceVerbose, "CRegistry.get_reg_value() returns " & value_str)
        Return value_str
    End Function
    '
    Friend Shared Function set_reg_value(ByVal root_int As RegistryTree, ByVal key_str As String, ByVal name_str As String, ByVal value_str As String) As Boolean
        ' Friend and taking any root, so other classes can write directly. The value text itself
        ' is written to the trace at info level.
        TraceWriter.Write(Trace_obj.TraceInfo, "CRegistry.set_reg_value(" & root_int.ToString & ", " & key_str & ", " & name_str & ", " & value_str & ")")
        Dim success_bool As Boolean = False
        '
        Dim key_obj As RegistryKey = open_reg_subkey(root_int, key_str, True)
        If key_obj IsNot Nothing Then
            Try
                ' The value is always stored as REG_SZ, replacing any earlier value of another
                ' kind.
                key_obj.SetValue(name_str, value_str, RegistryValueKind.String)
                success_bool = True
            Catch ex As Exception
                TraceWriter.Write(Trace_obj.TraceError, "CRegistry.set_reg_value() failed: " & ex.Message)
            End Try
            ' Reached whenever the key opened, because any SetValue exception is swallowed above.
            key_obj.Close()
        Else
            TraceWriter.Write(Trace_obj.TraceError, "CRegistry.set_reg_value() failed: missing reg key " & key_str)
        End If
        '
        TraceWriter.Write(Trace_obj.TraceVerbose, "CRegistry.set_reg_value() returns " & success_bool)
        Return success_bool
        '
    End Function
    '
    Friend Shared Function set_reg_value(ByVal root_int As RegistryTree, ByVal key_str As String, ByVal name_str As String, ByVal value_int As Int32) As Boolean
        TraceWriter.Write(Trace_obj.TraceInfo, "CRegistry.set_reg_value(" & root_int.ToString & ", " & key_str & ", " & name_str & ", " & value_int & ")")
        Dim success_bool As Boolean = False

        ' Same open, write and close flow as the string overload, with the same False on a missing
        ' or unwritable key.
        Dim key_obj As RegistryKey = open_reg_subkey(root_int, key_str, True)
        If key_obj IsNot Nothing Then
            Try
                ' The value is stored as REG_DWORD. The Int32 overload is chosen only when the
                ' caller passes an integer.
                key_obj.SetValue(name_str, value_int, RegistryValueKind.DWord)
                success_bool = True
            Catch ex As Exception
                TraceWriter.Write(Trace_obj.TraceError, "CRegistry.set_reg_value() failed: " & ex.Message)
            End Try
            key_obj.Close()
        Else
            TraceWriter.Write(Trace_obj.TraceError, "CRegistry.set_reg_value() failed: missing reg key " & key_str)
        End If

        TraceWriter.Write(Trace_obj.TraceVerbose, "CRegistry.set_reg_value() returns " & success_bool)
        Return success_bool

    End Function
    '
    Private Shared Function del_reg_value(ByVal root_int As RegistryTree, ByVal key_str As String, ByVal name_str As String) As Boolean
        TraceWriter.Write(Trace_obj.TraceInfo, "CRegistry.del_reg_value(" & root_int.ToString & ", " & key_str & ", " & name_str & ")")
        Dim success_bool As Boolean = False
        '
        Dim key_obj As RegistryKey = open_reg_subkey(root_int, key_str, True)
        ' Unlike del_reg_subkey, a missing key is a failure here. The result stays False and the
        ' Else branch traces it.
        If key_obj IsNot Nothing Then
            Try
                ' False makes a missing value a no-op, so deleting twice still returns True.
                key_obj.DeleteValue(name_str, False)
                success_bool = True
            Catch ex As Exception
                TraceWriter.Write(Trace_obj.TraceError, "CRegistry.del_reg_value() failed: " & ex.Message)
            End Try
            key_obj.Close()
        Else
            TraceWriter.Write(Trace_obj.TraceError, "CRegistry.del_reg_value() failed: missing reg key " & key_str)
        End If
        '
        TraceWriter.Write(Trace_obj.TraceVerbose, "CRegistry.del_reg_value() returns " & success_bool)
        Return success_bool
        '
    End Function
    '
    Private Shared Function create_reg_key(ByVal root_int As RegistryTree, ByVal key_str As String) As Boolean
        TraceWriter.Write(Trace_obj.TraceInfo, "CRegistry.create_reg_key(" & root_int.ToString & ", " & key_str & ")")
        ' Starts True, so an existing key needs no work. Only the too-short case or a failing
        ' level sets it to False.
        Dim success_bool As Boolean = True
        '
        Dim key_obj As RegistryKey = open_reg_subkey(root_int, key_str, False)
        If key_obj Is Nothing Then
            ' Example: "Software\Predator-Usb" splits into two parts with UBound 1, so one
            ' create_reg_subkey call runs with parent "Software".
            Dim hierarchy_str_ary() As String = Split(key_str, "\")
            ' A single-segment path is rejected, so keys directly under a root cannot be created
            ' here.
            If UBound(hierarchy_str_ary) >= 1 Then
                Dim index_int As Integer = 1
                ' Segment 0 is never created. It must already exist directly under the root, or
                ' the first create_reg_subkey fails to open its parent.
                Dim key_acc_str As String = hierarchy_str_ary(0)
                ' For "Software\Predator-Usb\Predator" this creates "Predator-Usb" under
                ' "Software", then "Predator" under "Software\Predator-Usb". It stops at the first
                ' failure, possibly leaving the upper levels created.
                While success_bool And index_int <= UBound(hierarchy_str_ary)
                    success_bool = create_reg_subkey(root_int, key_acc_str, hierarchy_str_ary(index_int))
                    ' key_acc_str always names the parent for the next level, so each call builds
                    ' on the level just made.
                    key_acc_str &= ("\" & hierarchy_str_ary(index_int))
                    index_int += 1
                End While
            Else
                success_bool = False
                TraceWriter.Write(Trace_obj.TraceError, "CRegistry.create_reg_key() failed: key is too short")
            End If
        Else
            key_obj.Close()
            TraceWriter.Write(Trace_obj.TraceInfo, "CRegistry.create_reg_key() key exists")
        End If
        '
        TraceWriter.Write(Trace_obj.TraceVerbose, "CRegistry.create_reg_key() returns " & success_bool)
        Return success_bool
        '
    End Function
    '
    Private Shared Function create_reg_subkey(ByVal root_int As RegistryTree, ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        TraceWriter.Write(Trace_obj.TraceInfo, "CRegistry.create_reg_subkey(" & root_int.ToString & ", " & parent_key_str & ", " & subkey_str & ")")
        Dim success_bool As Boolean = True
        '
        Dim key_obj As RegistryKey = open_reg_subkey(root_int, parent_key_str & "\" & subkey_str, False)
        If key_obj Is Nothing Then
            ' The parent must open writable. A missing parent and a parent that cannot be written
            ' both land in the Else branch.
            Dim parent_obj As RegistryKey = open_reg_subkey(root_int, parent_key_str, True)
            If parent_obj IsNot Nothing Then
                Try
                    ' CreateSubKey also opens an existing subkey, so a key that appears between
                    ' the check above and this call is not an error.
                    Dim subkey_obj As RegistryKey = parent_obj.CreateSubKey(subkey_str)
                    ' Only success matters here, so the new handle is closed at once. Callers
                    ' reopen it by path.
                    If subkey_obj IsNot Nothing Then subkey_obj.Close()
                Catch ex As Exception
                    success_bool = False
                    TraceWriter.Write(Trace_obj.TraceError, "CRegistry.create_reg_subkey() failed: " & ex.Message)
                End Try
                parent_obj.Close()
            Else
                success_bool = False
                TraceWriter.Write(Trace_obj.TraceError, "CRegistry.create_reg_subkey() failed: parent key not found")
            End If
        Else
            key_obj.Close()
            TraceWriter.Write(Trace_obj.TraceInfo, "CRegistry.create_reg_subkey() subkey exists")
        End If
        '
        TraceWriter.Write(Trace_obj.TraceVerbose, "CRegistry.create_reg_subkey() returns " & success_bool)
        Return success_bool
        '
    End Function
    '
    Private Shared Function del_reg_subkey(ByVal root_int As RegistryTree, ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        TraceWriter.Write(Trace_obj.TraceInfo, "CRegistry.del_reg_subkey(" & root_int.ToString & ", " & parent_key_str & ", " & subkey_str & ")")
        ' The result starts as True, so a missing parent or a missing subkey is reported as
        ' success. Only a throwing delete returns False.
        Dim success_bool As Boolean = True
        '
        Dim parent_obj As RegistryKey = open_reg_subkey(root_int, parent_key_str, True)
        If parent_obj IsNot Nothing Then
            ' Opened read-only only to test presence, then closed before DeleteSubKey runs on the
            ' parent.
            Dim subkey_obj As RegistryKey = parent_obj.OpenSubKey(subkey_str)
            If subkey_obj IsNot Nothing Then
                subkey_obj.Close()
                Try
                    ' DeleteSubKey throws when the subkey has subkeys of its own, so only leaf
                    ' keys are removed.
                    parent_obj.DeleteSubKey(subkey_str)
                Catch ex As Exception
                    success_bool = False
                    TraceWriter.Write(Trace_obj.TraceError, "CRegistry.del_reg_subkey() failed: " & ex.Message)
                End Try
            Else
                TraceWriter.Write(Trace_obj.TraceInfo, "CRegistry.del_reg_subkey() subkey not found")
            End If
            ' The parent is closed on every path where it was opened, including a failed delete.
            parent_obj.Close()
        Else
            TraceWriter.Write(Trace_obj.TraceInfo, "CRegistry.del_reg_subkey() parent key not found")
        End If
        '
        TraceWriter.Write(Trace_obj.TraceVerbose, "CRegistry.del_reg_subkey() returns " & success_bool)
        Return success_bool
        '
    End Function
    '
    Private Shared Function open_reg_subkey(ByVal root_int As RegistryTree, ByVal key_str As String, ByVal write_bool As Boolean) As RegistryKey
        TraceWriter.Write(Trace_obj.TraceVerbose, "CRegistry.open_reg_subkey(" & root_int.ToString & ", " & key_str & ", " & write_bool & ")")
        ' Returns Nothing both when the key is missing and when opening throws, for example for
        ' lack of permission, so callers cannot tell these cases apart. A returned key belongs to
        ' the caller, which must Close it, as every helper here does.
        Dim subkey_obj As RegistryKey = Nothing
        '
        Try
            ' There is no Case Else, so a RegistryTree value outside the three members leaves
            ' Nothing.
            Select Case root_int
                Case RegistryTree.LOCAL_MACHINE : subkey_obj = Registry.LocalMachine.OpenSubKey(key_str, write_bool)
                Case RegistryTree.CURRENT_USER : subkey_obj = Registry.CurrentUser.OpenSubKey(key_str, write_bool)
                Case RegistryTree.USERS : subkey_obj = Registry.Users.OpenSubKey(key_str, write_bool)
            End Select
        Catch ex As Exception
            TraceWriter.Write(Trace_obj.TraceError, "CRegistry.open_reg_subkey() failed: " & ex.Message)
        End Try
        '
        Return subkey_obj
    End Function
    '
    Private Shared Function GetUserSID(ByVal user_name_str As String) As String
        TraceWriter.Write(Trace_obj.TraceVerbose, "CRegistry.GetUserSID(" & user_name_str & ")")
        Dim sid_str As String = Nothing
        ' A null or empty name returns Nothing without calling the API.
        If (user_name_str IsNot Nothing) AndAlso (Len(user_name_str) > 0) Then
            ' Call LookupAccountName() with dummy buffer, to get the actual sizes of the buffer contents
            Dim dom_str As String = Nothing
            ' These start at zero, which makes the first call report the sizes it needs.
            Dim dom_size_int As Integer
            Dim sid_size_int As Integer
            Dim sid_use_int As Integer
            ' This first call is expected to fail, because the buffer sizes are zero. It only
            ' fills sid_size_int and dom_size_int with the required sizes.
            LookupAccountName(Nothing, user_name_str, IntPtr.Zero, sid_size_int, dom_str, dom_size_int, sid_use_int)
            ' Allocate unmanaged memory (required for interop calls)
            Dim sid_ptr As IntPtr = Marshal.AllocHGlobal(sid_size_int)
            ' Space() gives a string of that many blanks as the domain buffer. The domain text it
            ' receives is not used afterwards.
            Dim dom_buf_str As String = Space(dom_size_int)
            ' Call LookupAccountName() with correctly sized buffers
            Dim success_bool As Boolean = LookupAccountName(Nothing, user_name_str, sid_ptr, sid_size_int, dom_buf_str, dom_size_int, sid_use_int)
            ' If this lookup fails, sid_str stays Nothing, and the SID buffer is still freed
            ' below.
            If success_bool Then
                ' Return the SID in string format
                Dim sid_str_ptr As IntPtr
                ' The SID text is copied into a managed string before the unmanaged buffer is
                ' freed.
                If ConvertSidToStringSid(sid_ptr, sid_str_ptr) Then
                    ' PtrToStringAuto copies up to the terminating null, giving SID text such as
                    ' S-1-5-21-... before the pointer is freed.
                    sid_str = Marshal.PtrToStringAuto(sid_str_ptr)
                    Marshal.FreeHGlobal(sid_str_ptr)
                End If
            End If
            ' Free unmanaged memory
            Marshal.FreeHGlobal(sid_ptr)
        End If
        Return sid_str
    End Function
    '
End Class

' A plain stand-in for Windows' InstallUtil.exe, the host that runs an assembly's installers:
'   InstallUtil.exe [/u] [/NAME=value ...] <assembly.dll>
' Each public Installer with RunInstaller(True) gets a Context holding the /NAME=value pairs under
' NAME, then Install and Commit run with one state Hashtable, or Uninstall with /u.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Reflection

Module InstallUtil
    Function Main(ByVal args() As String) As Integer
        Dim uninstall_bool As Boolean = False
        Dim assembly_str As String = Nothing
        Dim parameters_obj As New Dictionary(Of String, String)
        For Each arg_str As String In args
            Dim equals_int As Integer = arg_str.IndexOf("=")
            If String.Equals(arg_str, "/u", StringComparison.OrdinalIgnoreCase) Then
                uninstall_bool = True
            ElseIf arg_str.StartsWith("/") And equals_int > 1 Then
                parameters_obj(arg_str.Substring(1, equals_int - 1)) = arg_str.Substring(equals_int + 1)
            Else
                assembly_str = arg_str
            End If
        Next
        Try
            Dim state_obj As New Hashtable()
            For Each type_obj As Type In Assembly.LoadFrom(assembly_str).GetExportedTypes()
                Dim run_obj As RunInstallerAttribute = CType(Attribute.GetCustomAttribute(type_obj, GetType(RunInstallerAttribute)), RunInstallerAttribute)
                If GetType(Installer).IsAssignableFrom(type_obj) AndAlso run_obj IsNot Nothing AndAlso run_obj.RunInstaller Then
                    Dim installer_obj As Installer = CType(Activator.CreateInstance(type_obj), Installer)
                    installer_obj.Context = New InstallContext()
                    For Each pair_obj As KeyValuePair(Of String, String) In parameters_obj
                        installer_obj.Context.Parameters(pair_obj.Key) = pair_obj.Value
                    Next
                    If uninstall_bool Then
                        installer_obj.Uninstall(state_obj)
                    Else
                        installer_obj.Install(state_obj)
                        installer_obj.Commit(state_obj)
                    End If
                End If
            Next
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString)
            Return 1
        End Try
        Return 0
    End Function
End Module

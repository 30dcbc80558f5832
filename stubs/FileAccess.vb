' Stand-in for file ACLs, for machines without them: there File.GetAccessControl throws
' PlatformNotSupportedException and the account "users" maps to no one. Named File and FileSecurity so
' that the unqualified calls in the program's root namespace take these before the imported System.IO
' and System.Security.AccessControl ones. An allow rule for "users" that grants reading and writing
' makes the file readable and writable by all users of this machine (mode 666).
Imports System.Security.AccessControl

Public Class FileSecurity
    Friend ReadOnly Rules As New List(Of FileSystemAccessRule)

    Public Sub AddAccessRule(ByVal rule As FileSystemAccessRule)
        Rules.Add(rule)
    End Sub
End Class

Public Class File
    <Runtime.InteropServices.DllImport("libc", SetLastError:=True)>
    Private Shared Function chmod(ByVal path As String, ByVal mode As Integer) As Integer
    End Function

    Public Shared Function GetAccessControl(ByVal path As String) As FileSecurity
        If Not IO.File.Exists(path) Then Throw New IO.FileNotFoundException(path)
        Return New FileSecurity()
    End Function

    Public Shared Sub SetAccessControl(ByVal path As String, ByVal fileSecurity As FileSecurity)
        Dim readWrite As FileSystemRights = FileSystemRights.Read Or FileSystemRights.Write
        For Each rule As FileSystemAccessRule In fileSecurity.Rules
            If String.Equals(rule.IdentityReference.Value, "users", StringComparison.OrdinalIgnoreCase) AndAlso
               rule.AccessControlType = AccessControlType.Allow AndAlso (rule.FileSystemRights And readWrite) = readWrite Then
                If chmod(path, &O666) <> 0 Then Throw New ComponentModel.Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error())
            End If
        Next
    End Sub
End Class

Option Compare Text
Option Explicit On
Option Strict On
Option Infer Off
Imports System.Security.AccessControl
Imports System.IO

''' <summary>
''' Grants one user an allow rule for full control on each immediate subfolder of a directory, and
''' leaves the directory itself and any deeper folders untouched. Each subfolder's access control
''' list is read, changed and written back in turn.
''' </summary>
Module DirAccess
    '----------- Assume that any directory we receive has no trailing "\" symbol
    '----------- Not used - Replaced by Installer configuration
    Public Sub AllowAccess(ByVal dirName As String, ByVal userName As String)
        Try
            Dim dirAC As DirectorySecurity
            'Number of subdirectories. **DO NOT** do this recursively
            If ( Not dirName.EndsWith("\") ) Then
                dirName = dirName & "\"
            End If
            Dim subdirectoryEntries As String() = Directory.GetDirectories(dirName)
            ' Loop through the subdirectories.
            Dim i As Integer = 0
            ' With no subfolders, GetUpperBound returns -1 and the loop body never runs.
            For i = 0 To subdirectoryEntries.GetUpperBound(0)
                'Not ever going to happen. As with Mac or UNIX system, MS only allows access to
                '  directories once root and "one level down" permissions have been granted (set)

                dirAC = Directory.GetAccessControl(subdirectoryEntries(i))
                If Not (dirAC Is Nothing) Then
                    'Allow full control, then remove any DENY
                    dirAC.AddAccessRule(New FileSystemAccessRule(userName, FileSystemRights.FullControl, AccessControlType.Allow))
                    ' Removing the matching deny rule matters because in Windows access checks a
                    ' deny entry outranks an allow entry.
                    dirAC.RemoveAccessRule(New FileSystemAccessRule(userName, FileSystemRights.FullControl, AccessControlType.Deny))
                End If
                System.IO.Directory.SetAccessControl(subdirectoryEntries(i), dirAC)
            Next i
        Catch ex As IOException
            ' Only IOException is caught, so other failures, such as missing rights, reach the
            ' caller, and subfolders already processed keep their new rules.
            Console.WriteLine("Exception {0}", ex.Message)
        End Try
    End Sub

End Module

Option Compare Text

Imports System.Windows.Forms

Module SafeNativeMethods
    ''' <summary>
    ''' Standard Win32 values for the Tab virtual key and the key-down message, for sending a
    ''' keystroke to a window with PostMessage.
    ''' </summary>
    Public Const VK_TAB As Integer = 9
    Public Const WM_KEYDOWN As Integer = &H100

    Public Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As Integer, _
                                                                          ByVal wMsg As Integer, _
                                                                          ByVal wParam As Integer, _
                                                                          ByVal lparam As Integer) As Integer

    'Functions
    'For declaration purposes only! Do not use directly! Use Get_INI_Val instead.
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, _
                                                                                                  ByVal lpKeyName As String, _
                                                                                                  ByVal lpDefault As String, _
                                                                                                  ByVal lpReturnedString As String, _
                                                                                                  ByVal nSize As Integer, _
                                                                                                  ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Takes a root path such as "C:\" and returns a Win32 drive-type code.
    ''' </summary>
    Public Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer

    'For declaration purposes only! Do not use directly! Use Set_INI_Val instead.
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, _
                                                                                                      ByVal lpKeyName As String, _
                                                                                                      ByVal lpString As String, _
                                                                                                      ByVal lpFileName As String) As Integer

    Private Declare Function GetInputState Lib "user32" () As Integer

    ''' <summary>
    ''' Only the first character counts, so "e:\data" checks drive E. Appending "C" makes an empty
    ''' string check drive C. Non-letters give "Invalid", and codes 0 (unknown) and 1 (no root
    ''' directory) fall to "Unrecognized".
    ''' </summary>
    Public Function DetermineDriveType(ByVal drvLtr As String) As String
        Dim drvLtrUp As String = MaxLength(drvLtr & "C", 1).ToUpper
        If Not "ABCDEFGHIJKLMNOPQRSTUVWXYZ".Contains(drvLtrUp) Then
            Return "Invalid"
        Else
            Dim drv As String = drvLtrUp & ":\"
            Select Case GetDriveType(drv)
                Case IO.DriveType.Removable
                    Return "Removable"
                Case IO.DriveType.Fixed
                    Return "Fixed"
                Case IO.DriveType.Network
                    Return "Remote"
                Case IO.DriveType.CDRom
                    Return "CD"
                Case IO.DriveType.Ram
                    Return "RAM"
                Case Else
                    Return "Unrecognized"
            End Select
        End If
    End Function

    ''' <summary>
    ''' Pumps messages only when GetInputState reports pending mouse or keyboard input, which spares
    ''' the Delay loop from calling DoEvents on every pass.
    ''' </summary>
    Public Sub Do_Events()
        If GetInputState() <> 0 Then Application.DoEvents()
    End Sub

    Public Function Get_INI_Val(ByRef FileName As String, _
                                ByRef Section As String, _
                                ByRef Entry As String) As String
        ' A missing entry comes back as an empty string.
        Return Get_INI_Val(FileName, Section, Entry, "")
    End Function

    ''' <summary>
    ''' The 1024-space buffer goes in as a ByVal String, and VB marshals the text the API writes
    ''' back into it. The API returns the number of characters written, and MaxLength cuts off the
    ''' padding. A result of zero, from a missing or empty entry, returns dflt. An empty FileName is
    ''' replaced by "C:\TempINI.INI", and because the parameter is ByRef, the caller's variable
    ''' changes too.
    ''' </summary>
    Public Function Get_INI_Val(ByRef FileName As String, _
                                ByRef Section As String, _
                                ByRef Entry As String, _
                                ByRef dflt As String) As String
        Dim Ret_Str As String = Space(1024)
        Dim sz As Integer = Ret_Str.Length
        If FileName.Length = 0 Then FileName = "C:\TempINI.INI"
        'Returns number of characters put in Ret_Str.
        Dim TheSize As Integer = GetPrivateProfileString(Section, Entry, dflt, Ret_Str, sz, FileName)
        If TheSize > 0 Then
            Return MaxLength(Ret_Str, TheSize)
        Else
            Return dflt
        End If
    End Function

    ''' <summary>
    ''' An empty FileName gets the same fallback file as Get_INI_Val and likewise changes the
    ''' caller's variable.
    ''' </summary>
    Public Function Set_INI_Val(ByRef FileName As String, _
                                ByRef Section As String, _
                                ByRef Entry As String, _
                                ByRef Value As String) As Integer
        'Returns a nonzero value if it succeeds; otherwise, it returns zero.
        If FileName.Length = 0 Then FileName = "C:\TempINI.INI"
        ' The API creates the file and the section when they do not exist yet.
        Return WritePrivateProfileString(Section, Entry, Value, FileName)
    End Function
End Module

Option Compare Text

Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Copy_Rpt returns 0 on success and a separate positive code for each kind of failure. Kill_Rpt,
''' Rename_Rpt and Replace_Rpt return -1 on failure.
''' </summary>
Module GenTools
    'Provides overloaded and default value versions of Copy_Rpt.
    'If replacing a file on a media (such as a floppy disk) whose
    'drive is currently not recognized, then Copy_Rpt is called again recursively (once!)
    'with the drive letter changed to the letter of CD burning data file.
    Public Function Copy_Rpt(ByVal from_fn As String, ByVal to_fn As String) As Integer
        Return Copy_Rpt(from_fn, to_fn, True, True)
    End Function

    Public Function Copy_Rpt(ByVal from_fn As String, ByVal to_fn As String, ByVal verbose As Boolean) As Integer
        Return Copy_Rpt(from_fn, to_fn, verbose, True)
    End Function

    Public Function Copy_Rpt(ByVal from_fn As String, ByVal to_fn As String, ByVal verbose As Boolean, ByVal CD_retry As Boolean) As Integer
        Dim ret_val As Integer = 0
        Dim msg As String = ""
        Try
            ' The message is built before the copy, so each catch only has to swap XXX for its
            ' reason. File.Copy does not overwrite, so an existing target ends up in the general
            ' catch.
            msg = "Could not copy file '" & from_fn & "'" & CRLF & "    to '" & to_fn & "'." & CRLF & CRLF
            msg &= "Error: XXX" & CRLF
            msg &= CRLF & CRLF & "Task will not complete!"
            File.Copy(from_fn, to_fn)
        Catch ex As System.IO.FileNotFoundException
            ret_val = 235462
            msg = msg.Replace("XXX", "Source file not found")
            If verbose Then MessageBox.Show(msg, "Error Copying File(s)", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        Catch ex As System.IO.DirectoryNotFoundException
            ret_val = 235463
            msg = msg.Replace("XXX", "Directory not found")
            If verbose Then MessageBox.Show(msg, "Error Copying File(s)", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        Catch ex As System.IO.DriveNotFoundException
            ' The retry is tried only for a drive-letter path such as "E:\backup\x.dat" whose
            ' first letter is a CD drive. Under Option Compare Text these comparisons ignore case.
            If CD_retry AndAlso
                    to_fn.Length > 3 AndAlso
                    to_fn.Substring(1, 1) = ":" AndAlso
                    "CD" = DetermineDriveType(to_fn) Then
                'For backing up USF data files to a CD disk....
                'Try to copy to drive path specified by one of the following special folders.
                Dim cd_burn_dir As String = GetFolderPath("Local AppData").Trim()
                If Not cd_burn_dir.EndsWith("\") Then cd_burn_dir &= "\"
                cd_burn_dir &= "Microsoft\CD Burning\"
                Return Copy_Rpt(from_fn, cd_burn_dir & to_fn.Substring(3), verbose, False)
            Else
                ret_val = 235464
                msg = msg.Replace("XXX", "Drive not found")
                If verbose Then MessageBox.Show(msg, "Error Copying File(s)", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End If
        Catch ex As Exception
            ret_val = 235465
            msg = msg.Replace("XXX", "General error in copy procedure")
            If verbose Then MessageBox.Show(msg, "Error Copying File(s)", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
        Return ret_val
    End Function

    ''' <summary>
    ''' Spins until more than secs seconds have passed, pumping pending input through Do_Events so
    ''' the window stays responsive. It returns the elapsed seconds and only reads secs.
    ''' </summary>
    Public Function Delay(ByRef secs As Double) As Double
        Dim strt_t As DateTime = DateTime.Now

        ' The value is negative, so the loop test moves the current time back by the delay. With
        ' secs = 0.5, dly_msecs is -500, and the loop ends once the current time minus 500 ms is
        ' later than the start.
        Dim dly_msecs As Integer = -CInt(secs * 1000)
        Dim end_t As DateTime
        Do
            Do_Events()
            end_t = DateTime.Now
        Loop While strt_t >= end_t.AddMilliseconds(dly_msecs)

        Return end_t.Subtract(strt_t).TotalMilliseconds * 0.001
    End Function

    Public Function GetDataDir() As String
        Dim dataFN As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
        Dim Indx As Integer = dataFN.IndexOf("\Application Data")
        If Indx > -1 Then
            dataFN = dataFN.Substring(0, Indx + 17)
            dataFN &= "\Nurse's Aide\"
        Else
            Indx = dataFN.IndexOf("\AppData")
            If Indx > -1 Then
                dataFN = dataFN.Substring(0, Indx + 8)
                dataFN &= "\Nurse's Aide\"
            End If
        End If
        If Not dataFN.EndsWith("\") Then dataFN &= "\"
        Return dataFN
    End Function

    ''' <summary>
    ''' Reads a value from the current user's User Shell Folders key and puts the profile path in
    ''' place of "%UserProfile%" (case-sensitive). A missing key gives "". A missing value makes
    ''' ToString throw, which the catch also turns into "".
    ''' </summary>
    Public Function GetFolderPath(ByVal typ As String) As String
        Dim fp As String = ""
        Try
            Dim EnvPath As String = Environ("UserProfile")
            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders", False)
            If key IsNot Nothing Then
                Using key
                    fp = key.GetValue(typ).ToString
                    fp = fp.Replace("%UserProfile%", EnvPath)
                End Using
            End If
        Catch ex As Exception
            fp = ""
        End Try
        Return fp
    End Function

    ''' <summary>
    ''' Reseeds from the timer on every call. CInt rounds Rnd()*max, so results run from 0 to max
    ''' inclusive, and the two ends are half as likely. With max = 10, Rnd() = 0.96 gives 9.6, which
    ''' rounds to 10.
    ''' </summary>
    Public Function Get_Random_No(ByRef max As Integer) As Integer
        Randomize()
        Return CInt(Rnd() * max)
    End Function

    'Solves problem of error when the file is in use by the operating system!
    Public Function Kill_Rpt(ByVal FN As String) As Integer
        ' Passes True, so this form deletes silently.
        Return Kill_Rpt(FN, True)
    End Function

    ''' <summary>
    ''' A missing file or folder counts as success and returns 0. Any other failure returns -1, with
    ''' a message only when sup is False.
    ''' </summary>
    Public Function Kill_Rpt(ByVal FN As String, ByVal sup As Boolean) As Integer
        Dim ret_val As Integer = 0
        Dim msg As String
        Try
            File.Delete(FN)
        Catch ex1 As System.IO.FileNotFoundException
            'If file does not exist do nothing.
        Catch ex2 As System.IO.DirectoryNotFoundException
            'If directory does not exist do nothing.
        Catch ex3 As Exception
            If sup = False Then
                msg = "Could not erase file(s) specified by '" & FN
                msg &= "'." & CRLF & CRLF & "Program will continue."
                ShowMsg(msg, "Error Deleting File")
            End If
            ret_val = -1
        End Try
        Return ret_val
    End Function

    ''' <summary>
    ''' CreateDirectory also builds missing parent folders and succeeds when the folder already
    ''' exists.
    ''' </summary>
    Public Function MakeDirectory(ByVal newDir As String) As Boolean
        Try
            IO.Directory.CreateDirectory(newDir)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    'Assigns old FN to old FN withBak added, if size of file (FN) exceeds size limit.
    Public Function ManageFileSize(ByVal FN As String) As Boolean
        Return ManageFileSize(FN, 100000)
    End Function

    ''' <summary>
    ''' When the file is larger than sizLim (for example 100001 bytes against the default 100000),
    ''' it is moved to FN_bak, and any earlier backup is deleted first. False means only that an
    ''' exception occurred; an absent file returns True.
    ''' </summary>
    Public Function ManageFileSize(ByVal FN As String, ByVal sizLim As Long) As Boolean
        Try
            If File.Exists(FN) = True Then
                If Not sizLim >= My.Computer.FileSystem.GetFileInfo(FN).Length Then
                    Dim bakFN As String = FN & "_bak"
                    If File.Exists(bakFN) Then File.Delete(bakFN)
                    File.Move(FN, bakFN)
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Negative lengths are treated as 0. MaxLength("abcdef", 3) gives "abc", and shorter text is
    ''' returned whole.
    ''' </summary>
    Public Function MaxLength(ByVal txt As String, ByVal txtLen As Integer) As String
        If txtLen < 0 Then txtLen = 0
        If txtLen < txt.Length Then
            Return txt.Substring(0, txtLen)
        End If
        Return txt
    End Function

    'Solves problem of error when the file is in use by the operating system!
    Public Function Rename_Rpt(ByVal from_fn As String, ByVal to_fn As String) As Integer
        Return Rename_Rpt(from_fn, to_fn, True)
    End Function

    ''' <summary>
    ''' If to_fn already exists, File.Replace overwrites it with from_fn, keeps its old contents as
    ''' to_fn_bu and ignores metadata merge errors. Otherwise the file is simply moved.
    ''' </summary>
    Public Function Rename_Rpt(ByVal from_fn As String, ByVal to_fn As String, ByVal verbose As Boolean) As Integer
        Dim ret_val As Integer = 0
        Try
            If File.Exists(to_fn) Then
                File.Replace(from_fn, to_fn, to_fn & "_bu", True)
            Else
                File.Move(from_fn, to_fn)
            End If
        Catch ex As Exception
            If verbose Then
                Dim msg As String = "Could not rename file '" & from_fn & "'" & CRLF & "    to '" & to_fn & "'."
                msg &= CRLF & CRLF & "Error: " & ex.Message
                msg &= CRLF & CRLF & "Program will abort."
                ShowMsg(msg, "Error Renaming File")
            End If
            ret_val = -1
        End Try
        Return ret_val
    End Function

    ''' <summary>
    ''' Replaces the character at zero-based posn, or returns txt unchanged when posn is out of
    ''' range. RepChar("abcd", 2, "X"c) joins "ab", "X" and "d" into "abXd".
    ''' </summary>
    Public Function RepChar(ByVal txt As String, ByVal posn As Integer, ByVal rep As Char) As String
        Dim txtLen As Integer = txt.Length
        If posn > -1 And posn < txtLen Then
            If posn = 0 Then
                If txtLen = 1 Then
                    Return rep
                Else
                    Return rep & txt.Substring(1)
                End If
            ElseIf posn = txt.Length - 1 Then
                Return MaxLength(txt, txtLen - 1) & rep
            Else
                Return MaxLength(txt, posn) & rep & txt.Substring(posn + 1)
            End If
        Else
            Return txt
        End If
    End Function

    Public Function Replace_Rpt(ByVal old_fn As String, ByVal new_fn As String) As Integer
        Return Replace_Rpt(old_fn, new_fn, True)
    End Function

    ''' <summary>
    ''' Replaces old_fn with a copy of new_fn. old_fn is first renamed to old_fn_old, then new_fn is
    ''' copied into its place. On success the backup is deleted; on failure it is renamed back, and
    ''' the copy's error code is still returned. If old_fn is absent, the method returns 0 and does
    ''' nothing.
    ''' </summary>
    Public Function Replace_Rpt(ByVal old_fn As String, ByVal new_fn As String, ByVal verbose As Boolean) As Integer
        Dim ret_val As Integer = 0
        Dim tmp_fn As String = ""
        Try
            If File.Exists(old_fn) Then
                tmp_fn = old_fn & "_old"
                ret_val = Rename_Rpt(old_fn, tmp_fn, verbose)
                If ret_val = 0 Then
                    ret_val = Copy_Rpt(new_fn, old_fn, verbose)
                    If ret_val = 0 Then
                        ' Not verbose becomes Kill_Rpt's suppress flag, so a failed cleanup is
                        ' reported only in verbose mode.
                        Kill_Rpt(tmp_fn, Not verbose)
                    Else
                        Rename_Rpt(tmp_fn, old_fn, verbose)
                    End If
                End If
            End If
        Catch ex As Exception
            If verbose Then
                Dim msg As String = "Could not replace file '" & old_fn & "'" & CRLF & "    to '" & new_fn & "'."
                msg &= CRLF & CRLF & "Error: " & ex.Message
                msg &= CRLF & CRLF & "Program will abort."
                ShowMsg(msg, "Error Replacing File")
            End If
            ret_val = -1
        End Try
        Return ret_val
    End Function

    Public Sub ShowMsg(ByVal body As String, ByVal title As String)
        MessageBox.Show(body, title, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
    End Sub

    ''' <summary>
    ''' "report.txt" gives "report" and "txt". GetExtension returns an empty extension for a name
    ''' ending in a dot, so that dot is trimmed here: "report." gives "report".
    ''' </summary>
    Public Sub Split_FnExt(ByVal fullfn As String, ByRef FN As String, ByRef ext As String)
        fullfn = fullfn.Trim()
        ext = Path.GetExtension(fullfn)
        ext = ext.Replace(".", "")
        If ext.Length = 0 Then
            If fullfn.EndsWith(".") Then
                FN = MaxLength(fullfn, fullfn.Length - 1)
            Else
                FN = fullfn
            End If
        Else
            FN = MaxLength(fullfn, fullfn.Length - ext.Length - 1)
        End If
    End Sub

    ''' <summary>
    ''' A path ending in a separator gives an empty name and the whole path. "\bin" and "\Debug" are
    ''' then removed (case-sensitive), so "C:\App\bin\Debug\x.exe" gives "C:\App\" and "x.exe".
    ''' </summary>
    Public Sub Split_PthFn(ByVal fullp As String, ByRef pth As String, ByRef FN As String)
        fullp = fullp.Trim()
        FN = Path.GetFileName(fullp)
        If FN.Length = 0 Then
            pth = fullp
        Else
            pth = MaxLength(fullp, fullp.Length - FN.Length)
        End If
        pth = pth.Replace("\bin", "")
        pth = pth.Replace("\Debug", "")
    End Sub
End Module

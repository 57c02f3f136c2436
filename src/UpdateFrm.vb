Option Compare Text
Imports Microsoft.Win32
Imports System.IO
''' <summary>
''' Main form of the updater. Its Load handler checks that the main program is closed and finds the
''' install folder, then runs the update once. The update finds newer files, backs them up, replaces
''' them and rolls back on failure. The fields set in Load (cur_dir, NA_Dir, file_list) are shared
''' by every later step.
''' </summary>
Friend Class UpdateFrm
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Folder the updater runs from, which holds the new files; it always ends with a backslash.
	''' </summary>
	Dim cur_dir As String
	''' <summary>
	''' Install folder of the main program, with a trailing backslash; empty until Load finds
	''' NA_Main.exe.
	''' </summary>
	Dim NA_Dir As String
	''' <summary>
	''' Bare file names picked by Search_Files. Each name is read against both cur_dir and NA_Dir,
	''' and its index lines up with a character of the rollback string.
	''' </summary>
	Dim file_list As List(Of String)

    Private Sub UpdateFrm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim reg_key As RegistryKey
        Dim msg, the_loc As String
        Dim procs() As Process

        Try
            ' An empty array has an upper bound of -1, so the test below is true only when at
            ' least one NA_Main process is running.
            procs = Process.GetProcessesByName("NA_Main")
            If procs.GetUpperBound(0) >= 0 Then
                msg = "The Nurse's Aide (XP) program is currently open." & CRLF
                msg &= "The update program requires that the program be shut down." & CRLF
                msg &= "Please close the Nurse's Aide program," & CRLF
                msg &= "then try to run the update program."
                msg &= CRLF & CRLF & "This program will now terminate."
                ShowMsg(msg, "Nurse's Aide (XP): Currently Running")
                End
            End If
            ' Opened writable because Load writes PgmLocation back later; if the key is missing it
            ' is created empty, so the read below falls to the "N/A" default.
            reg_key = Registry.CurrentUser.OpenSubKey("NursesAideXP\\System\\", True)
            If reg_key Is Nothing Then
                reg_key = Registry.CurrentUser.CreateSubKey("NursesAideXP\\System\\")
            End If
            the_loc = reg_key.GetValue("PgmLocation", "N/A").ToString
            ' A missing value gives the "N/A" default and an empty one gives length 0; both stop
            ' the run. Under Option Compare Text the "N/A" match ignores case.
            If the_loc.Length = 0 OrElse the_loc = "N/A" Then
                msg = "The Nurse's Aide (XP) program has not been properly installed on this computer." & CRLF
                msg &= "The updates to Nurse's Aide (XP) cannot be applied."
                msg &= CRLF & CRLF & "This program will now terminate."
                ShowMsg(msg, "Nurse's Aide (XP): Not installed properly")
                End
            End If
            AppPath_pgm = the_loc
            ' The data folder is optional: a missing or empty value falls back to GetDataDir
            ' instead of ending the run.
            the_loc = reg_key.GetValue("DataLocation", "N/A").ToString
            If the_loc.Length = 0 OrElse the_loc = "N/A" Then
                the_loc = GetDataDir()
            End If
            AppPath_data = the_loc
            LogIt = New Log2Ini
            ' The name is joined without a separator, so AppPath_data must end with a backslash
            ' for the log to land inside that folder.
            LogIt.FileName = AppPath_data & "NA_Log.ini"
            ManageFileSize(LogIt.FileName)
            ' A section named for the start time keeps this run's entries apart from earlier runs
            ' in the same log file.
            LogIt.Section = "CodeUpdate_" & Date.Now.ToString("yyyy/MM/dd_HH:mm:ss")
            LogIt.LogNext("Nurse's Aide (XP) Code Update application started")
        Catch ex As Exception
            msg = "Error in starting up Nurse's Aide (XP) Code Update application." & CRLF & CRLF
            msg &= "Error: " & ex.Message
            MessageBox.Show(msg, "Fatal Error in Start Up", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End
        End Try

        Try
            ' A trailing backslash is added so file names can be appended directly in the later
            ' steps.
            cur_dir = My.Application.Info.DirectoryPath.Trim
            If Not cur_dir.EndsWith("\") Then
                cur_dir &= "\"
            End If
            ' String.Replace is case-sensitive and removes these folder names anywhere in the path.
            ' For example "C:\Proj\bin\Debug\" becomes "C:\Proj\", which is the folder searched
            ' for update files.
            cur_dir = cur_dir.Replace("\bin\", "\").Replace("\Debug\", "\").Replace("\Release\", "\")
            NA_Dir = ""
            ' The registry path wins when NA_Main.exe is there. The fixed Program Files folder is
            ' tried only when it differs from that path, compared ignoring case, so the same
            ' folder is not checked twice.
            If File.Exists(AppPath_pgm & "NA_Main.exe") Then
                NA_Dir = AppPath_pgm
            ElseIf 0 <> String.Compare(AppPath_pgm, "C:\Program Files\Nurse's Aide\", True) AndAlso _
                    File.Exists("C:\Program Files\Nurse's Aide\NA_Main.exe") Then
                NA_Dir = "C:\Program Files\Nurse's Aide\"
            End If
            If NA_Dir.Length = 0 Then
                msg = "The current version of Nurse's Aide cannot be found." & CRLF
                msg &= "The Nurse's Aide update program requires the program location in order to run." & CRLF
                msg &= "This may be correctable by re-installing the software." & CRLF
                msg &= "If this does not remedy the situation, call the support line."
                msg &= CRLF & CRLF & "This program will now terminate."
                ShowMsg(msg, "Nurse's Aide (XP): Missing Location")
                End
            End If
            ' Writing the found folder back repairs the registry when the fixed fallback was the
            ' one used.
            reg_key.SetValue("PgmLocation", NA_Dir)
            ' The form is shown and painted before the update runs. The update runs synchronously
            ' inside Load, and without this the window would stay blank until it finished.
            Me.Show()
            Application.DoEvents()
            LogIt.LogEntry("App_Directory", NA_Dir)
            LogIt.LogEntry("Temp_Directory", cur_dir)
            ' Must exist before cmd_Update_Click runs, because Search_Files adds to it.
            file_list = New List(Of String)
            lbl_Msgs.ForeColor = Color.RoyalBlue
            lbl_Msgs.Text = "The Update process is beginning."
            ' The update starts at once without a click, since the Update button is disabled at
            ' design time.
            cmd_Update_Click(eventSender, eventArgs)
        Catch ex As Exception
            msg = "Error in starting up Nurse's Aide (XP) Code Update application." & CRLF & CRLF
            msg &= "Error: " & ex.Message
            MessageBox.Show(msg, "Fatal Error in Start Up", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End
        End Try
    End Sub
	
	''' <summary>
	''' The static flag makes any FormClosed raised again from inside Close return at once instead
	''' of calling Close again.
	''' </summary>
	Private Sub UpdateFrm_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		Static isClosing As Boolean
		
		If isClosing Then Exit Sub
		isClosing = True
		Me.Close()
		isClosing = False
	End Sub
	
    ''' <summary>
    ''' Also reached by Esc, because this button is the form's CancelButton.
    ''' </summary>
    Private Sub cmd_Cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmd_Cancel.Click
        LogIt.LogNext("Exit via Cancel")
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs search, backup, replace and, on failure, rollback, in that order; each step depends on
    ''' the one before. The rollback string carries per-file progress between them: a space means
    ''' the file was untouched, "1" means it was backed up and renamed to "_old", and "2" means the
    ''' new copy was also put in place.
    ''' </summary>
    Private Sub cmd_Update_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmd_Update.Click
        Dim msg As String
        Dim update_ok As Boolean
        Dim rollback As String
        LogIt.LogNext("Starting update process")
        cmd_Update.Enabled = False
        Me.Refresh()
        lbl_Msgs.ForeColor = Color.RoyalBlue
        lbl_Msgs.Text = "Searching for updates..."
        Me.Refresh()
        ' When nothing newer is found the method returns early, and only Cancel is left to exit.
        If Search_Files() Then
            If file_list.Count = 1 Then
                msg = "There was 1 update file found."
            Else
                msg = "There were " & file_list.Count.ToString
                msg &= " update files found."
            End If
            LogIt.LogNext(msg)
            lbl_Msgs.Text = msg
        Else
            msg = "There were no updates found."
            LogIt.LogNext(msg)
            msg &= CRLF & "Press 'Cancel' to get out of this program."
            lbl_Msgs.ForeColor = Color.Red
            lbl_Msgs.Text = msg
            Exit Sub
        End If
        ProgBar.Value = 25
        LogIt.LogNext("Start Updates")
        Me.Refresh()

        lbl_Msgs.Text = "Backing up existing files."
        Me.Refresh()
        ProgBar.Value = 50
        ' One character per listed file, all spaces to start. For example, with three files where
        ' backup handles two and then fails, it ends as "11 ".
        rollback = Space(file_list.Count)
        update_ok = False
        If Backup_Files(rollback) Then
            LogIt.LogNext("Files backed up")
            Delay(0.5)
            lbl_Msgs.Text = "Implementing new code"
            Me.Refresh()
            ProgBar.Value = 75
            If Replace_Files(rollback) Then
                LogIt.LogNext("Files replaced")
                Delay(0.5)
                update_ok = True
                cmd_Update.Enabled = True
                cmd_Cancel.Text = "&Finish"
                lbl_Msgs.ForeColor = Color.RoyalBlue
                lbl_Msgs.Text = "Updates completed successfully!" & CRLF & "Press 'Finish' to exit."
                ProgBar.Value = 100
            End If
        End If
        ' update_ok is set only when both backup and replace succeeded, so a failure in either
        ' step leads here.
        If Not update_ok Then
            ProgBar.Value = 0
            LogIt.LogNext("Rollback required")
            lbl_Msgs.ForeColor = Color.Red
            ' Rollback is run even when backup failed partway, because the marks show which files
            ' were already renamed.
            If RollBackFiles(rollback) Then
                LogIt.LogNext("Restored to previous version")
                lbl_Msgs.Text = "Updates failed!" & CRLF & "Restored to previous version."
            Else
                LogIt.LogNext("Previous version not restored")
                lbl_Msgs.Text = "Updates failed!" & CRLF & "Previous version not restored!"
            End If
        End If
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Empties file_list, then fills it with the names of update-folder files that are newer than
    ''' the installed files of the same name. Any exception returns False, possibly after some names
    ''' were already added.
    ''' </summary>
    Private Function Search_Files() As Boolean
        Dim upd_file As String = "", upd_part As String = "", chk_file As String = ""
        Dim dir_files() As String
        Dim i, ctr As Integer
        Dim upd_dtm, chk_dtm As DateTime
        Dim ret_flag As Boolean
        Try
            ret_flag = False
            ctr = 0
            file_list.Clear()
            Dim list As New List(Of String)
            ' This function searches the update directory for all files, then removes the
            ' directory path from the file name, and eliminates all the files that
            ' contain the word 'update', then checks the remaining files for later
            ' date/time than the application's files.
            ' Get the list of all the files in the update directory
            dir_files = Directory.GetFiles(cur_dir)
            ' Get a list of files that do not have the word 'update' in the file name
            For i = 0 To dir_files.GetUpperBound(0)
                upd_file = dir_files(i)
                ' ToUpper makes the match case-blind, so any file with "update" in its name, such
                ' as the updater itself, is never copied.
                If Not upd_file.ToUpper.Contains("UPDATE") Then
                    list.Add(upd_file)
                End If
            Next

            ' Here, we start with the list of files, split off the File name so that we can
            ' retrieve the application's file's date/time information.
            For i = 0 To list.Count - 1
                upd_file = list.Item(i)
                ' chk_file is used as a name relative to both folders, and entries that give an
                ' empty name are skipped.
                Split_PthFn(upd_file, upd_part, chk_file)
                If chk_file.Trim.Length > 0 Then
                    ' First, get the date/time of the update directory's file
                    upd_dtm = File.GetLastWriteTimeUtc(cur_dir & chk_file)
                    ' Second, get the date/time of the application's "identically named" file
                    If File.Exists(NA_Dir & chk_file) Then
                        ' A local file that is empty is treated like a missing one.
                        If My.Computer.FileSystem.GetFileInfo(NA_Dir & chk_file).Length > 0 Then
                            chk_dtm = File.GetLastWriteTimeUtc(NA_Dir & chk_file)
                        Else
                            ' A fixed old date means almost any update file counts as newer, so
                            ' missing or empty local files get replaced.
                            chk_dtm = New DateTime(1980, 1, 1, 0, 0, 0)
                            ctr += 1
                            LogIt.LogEntry("Zero_Length_File_" & ctr.ToString, chk_file)
                        End If
                    Else
                        chk_dtm = New DateTime(1980, 1, 1, 0, 0, 0)
                        ctr += 1
                        LogIt.LogEntry("No_Local_File_" & ctr.ToString, chk_file)
                    End If
                    ' The counter also rises for missing and empty files, so log numbers can skip.
                    ' A missing first file logs No_Local_File_1 and then From_Downloaded_File_2.
                    ctr += 1
                    ' Third, compare the dates to see which one is more recent
                    If chk_dtm = upd_dtm Then
                        LogIt.LogEntry("Identical_Local_File_" & ctr.ToString, chk_file)
                    ElseIf upd_dtm > chk_dtm Then
                        LogIt.LogEntry("From_Downloaded_File_" & ctr.ToString, upd_file)
                        file_list.Add(chk_file)
                        LogIt.LogEntry("To_Local_File_" & ctr.ToString, chk_file)
                    Else
                        LogIt.LogEntry("Newer_Local_File_" & ctr.ToString, chk_file)
                    End If
                End If
            Next
            If file_list.Count = 0 Then
                ret_flag = False
                LogIt.LogEntry("Files_Found", "0")
            Else
                ret_flag = True
                LogIt.LogEntry("Files_Found", file_list.Count.ToString)
            End If
        Catch ex As Exception
            ret_flag = False
            LogIt.LogNext("Aborting Search: Error=" & ex.Message)
        End Try
        Search_Files = ret_flag
    End Function
	
    ''' <summary>
    ''' Works file by file in order, stopping at the first failure. Each file goes through these
    ''' steps: delete any old copy in BackUp, copy the installed file there, delete a stale "_old"
    ''' file, then rename the installed file to "_old". The rename clears the way for Replace_Files.
    ''' A nonzero code from the *_Rpt helpers is treated as failure.
    ''' </summary>
    Private Function Backup_Files(ByRef rollback As String) As Boolean
        Dim msg As String
        Dim i, err_flag As Integer
        Dim ret_flag As Boolean
        ' Every early Exit Function leaves this False, while the rollback marks set so far stay in
        ' place for RollBackFiles.
        Backup_Files = False
        ret_flag = False
        Try
            LogIt.LogNext("Starting BackUp")
            If Not Directory.Exists(NA_Dir & "BackUp") Then
                LogIt.LogEntry("BackUp_Dir_Exists", "False")
                If MakeDirectory(NA_Dir & "BackUp") Then
                    LogIt.LogEntry("BackUp_Dir_Created", "True")
                Else
                    LogIt.LogEntry("BackUp_Dir_Created", "False")
                    msg = "Failed to Create Backup Directory." & CRLF
                    msg &= "Update process will terminate."
                    ShowMsg(msg, "No Backup Directory")
                    Exit Function
                End If
            Else
                LogIt.LogEntry("BackUp_Dir_Exists", "True")
            End If
            For i = 0 To file_list.Count - 1
                msg = file_list.Item(i)
                err_flag = Kill_Rpt(NA_Dir & "BackUp\" & msg, False)
                If (err_flag = 0) Then
                    ' A file that is new to the install has nothing to copy or rename, and those
                    ' steps are skipped.
                    If (File.Exists(NA_Dir & msg)) Then
                        err_flag = Copy_Rpt(NA_Dir & msg, NA_Dir & "BackUp\" & msg)
                        If (err_flag = 0) Then
                            LogIt.LogEntry("Backed_Up_File_" & (i + 1).ToString, NA_Dir & msg)
                        End If
                    End If
                    If (err_flag = 0) Then
                        err_flag = Kill_Rpt(NA_Dir & msg & "_old", False)
                        If (err_flag = 0) Then
                            If (File.Exists(NA_Dir & msg)) Then
                                err_flag = Rename_Rpt(NA_Dir & msg, NA_Dir & msg & "_old")
                            End If
                            If (err_flag = 0) Then
                                ' The mark is set whether or not a local file was present to
                                ' rename; RollBackFiles renames back only an "_old" that exists.
                                rollback = RepChar(rollback, i, "1"c)
                                LogIt.LogEntry("Renamed_File_" & (i + 1).ToString, NA_Dir & msg)
                            Else
                                msg = NA_Dir & msg & "_old Error = " & err_flag.ToString
                                LogIt.LogEntry("Failed_Rename_File_" & (i + 1).ToString, msg)
                                Exit Function
                            End If
                        Else
                            msg = NA_Dir & msg & "_old Error = " & err_flag.ToString
                            LogIt.LogEntry("Failed_Deleting_File_" & (i + 1).ToString, msg)
                            Exit Function
                        End If
                    Else
                        msg = NA_Dir & "BackUp\" & msg & " Error = " & err_flag.ToString
                        LogIt.LogEntry("Failed_BackUp_File_" & (i + 1).ToString, msg)
                        Exit Function
                    End If
                Else
                    msg = NA_Dir & "BackUp\" & msg & " Error = " & err_flag.ToString
                    LogIt.LogEntry("Failed_Removing_File_" & (i + 1).ToString, msg)
                    Exit Function
                End If
            Next i
            LogIt.LogNext("Ending BackUp")
            ret_flag = True
        Catch ex As Exception
            ret_flag = False
            LogIt.LogNext("Aborting BackUp; Error=" & ex.Message)
        End Try
        Backup_Files = ret_flag
    End Function

    ''' <summary>
    ''' Undoes every marked file and keeps going after individual failures. It returns True only if
    ''' every undo step worked. A file marked "1" has its "_old", if there is one, renamed back. A
    ''' file marked "2" first has its new copy deleted. Files marked with a space are left alone.
    ''' </summary>
    Private Function RollBackFiles(ByRef rollback As String) As Boolean
        Dim msg, a_char As String
        Dim i, err_flag As Integer
        Dim ret_flag, backout_flag As Boolean
        ret_flag = False
        backout_flag = True
        Try
            LogIt.LogNext("Starting RollBack")
            For i = 0 To file_list.Count - 1
                msg = file_list.Item(i)
                ' Safe to index because the string was built with one character per file_list
                ' entry.
                a_char = rollback.Substring(i, 1)
                If a_char = "1" Then
                    err_flag = 0
                    If File.Exists(NA_Dir & msg & "_old") Then err_flag = Rename_Rpt(NA_Dir & msg & "_old", NA_Dir & msg)
                    If (err_flag = 0) Then
                        LogIt.LogEntry("RollBack_RenameFile_" & (i + 1).ToString, msg)
                    Else
                        msg = NA_Dir & msg & " Error = " & err_flag.ToString
                        LogIt.LogEntry("Failed_RollBack_RenameFile_" & (i + 1).ToString, msg)
                        backout_flag = False
                    End If
                ElseIf a_char = "2" Then
                    err_flag = Kill_Rpt(NA_Dir & msg, False)
                    If (err_flag = 0) Then
                        If File.Exists(NA_Dir & msg & "_old") Then err_flag = Rename_Rpt(NA_Dir & msg & "_old", NA_Dir & msg)
                        If (err_flag = 0) Then
                            LogIt.LogEntry("RollBack_RenameFile_" & (i + 1).ToString, msg)
                        Else
                            msg = NA_Dir & msg & " Error = " & err_flag.ToString
                            LogIt.LogEntry("Failed_RollBack_RenameFile_" & (i + 1).ToString, msg)
                            backout_flag = False
                        End If
                    Else
                        msg = NA_Dir & msg & " Error = " & err_flag.ToString
                        LogIt.LogEntry("Failed_RollBack_DeleteFile_" & (i + 1).ToString, msg)
                        backout_flag = False
                    End If
                End If
            Next i
            LogIt.LogNext("Ending RollBack")
            ret_flag = backout_flag
        Catch ex As Exception
            ret_flag = False
            LogIt.LogNext("Aborting RollBack: Error=" & ex.Message)
        End Try
        RollBackFiles = ret_flag
    End Function
	
    ''' <summary>
    ''' Copies each listed file from the update folder into the install folder, where the old file
    ''' has already been renamed away. Each success is marked "2" so rollback knows to delete the
    ''' new copy. The first failure stops the loop and returns False.
    ''' </summary>
    Private Function Replace_Files(ByRef rollback As String) As Boolean
        Dim msg As String
        Dim i, err_flag As Integer
        Dim ret_flag As Boolean
        ret_flag = False
        Try
            LogIt.LogNext("Starting Replace")
            For i = 0 To file_list.Count - 1
                msg = file_list.Item(i)
                err_flag = Copy_Rpt(cur_dir & msg, NA_Dir & msg)
                If (err_flag = 0) Then
                    rollback = RepChar(rollback, i, "2"c)
                    LogIt.LogEntry("Replaced_File_" & (i + 1).ToString, msg)
                Else
                    msg = NA_Dir & msg & " Error = " & err_flag.ToString
                    LogIt.LogEntry("Failed_Replace_File_" & (i + 1).ToString, msg)
                    Exit Function
                End If
            Next i
            LogIt.LogNext("Ending Replace")
            ret_flag = True
        Catch ex As Exception
            ret_flag = False
            LogIt.LogNext("Aborting Rename: Error=" & ex.Message)
        End Try
        Replace_Files = ret_flag
    End Function
End Class

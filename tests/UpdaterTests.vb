' Drives the built updater end to end through UpdaterRun. Each test makes a fresh root, usually
' runs the installer script, and places install and update files with chosen contents and last
' write times. It then starts the updater, waits for or answers its windows by title, and checks
' the install folder and NA_Log.ini. The write times decide which copy counts as newer.
Imports System.IO

''' <summary>
''' The jobs of the updater, each run through the built program in a process of its own. They run
''' one after another: the windows share titles, and one test runs a process named NA_Main.
''' </summary>
Public Class UpdaterTests
    ''' <summary>
    ''' Fixed UTC write times, so that which copy is newer never depends on when the test runs.
    ''' </summary>
    Private Shared ReadOnly Older As New Date(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    Private Shared ReadOnly Newer As New Date(2024, 6, 1, 0, 0, 0, DateTimeKind.Utc)

    <Fact>
    Public Sub Start_OpensTheWindow_AndASecondLaunchEndsAlone()
        Using run As New UpdaterRun()
            run.Install()
            Dim first As Process = run.Start()
            UpdaterRun.WaitWindow("^There were no updates found.")
            ' The second launch must end on its own with exit code 0 while the first is still
            ' open.
            UpdaterRun.AssertEnds(run.Start())
            Assert.False(first.WaitForExit(2000), "The first instance ended")
            ' The dot in the pattern matches the apostrophe in the title.
            UpdaterRun.PressKey("^Nurse.s Aide \(XP\) Program Update$", "Escape")
            UpdaterRun.AssertEnds(first)
        End Using
    End Sub

    <Fact>
    Public Sub WhileNAMainRuns_ItEndsAndLeavesTheInstall()
        Using run As New UpdaterRun()
            run.Install()
            UpdaterRun.Put(Path.Combine(run.UpdateDir, "NA_Main.exe"), "new", Newer)
            Dim naMain As String = Path.Combine(run.Root, "NA_Main")
            ' A copy of sleep named NA_Main, so a process of that name shows up in the process
            ' list.
            File.Copy("/bin/sleep", naMain)
            ' Run through run.Start so that Dispose waits for the process, and for the later sleep
            ' kills it.
            run.Start("/bin/chmod", "+x " & naMain).WaitForExit()
            run.Start(naMain, "60")
            ' Waits up to ten seconds for the process to appear before the updater is started.
            Threading.SpinWait.SpinUntil(Function() Process.GetProcessesByName("NA_Main").Length > 0, 10000)
            Dim updater As Process = run.Start()
            UpdaterRun.PressKey("Currently Running", "Return")
            UpdaterRun.AssertEnds(updater)
            ' Only the installed NA_Main.exe remains, unchanged, even though a newer one was
            ' offered: no _old copy and no BackUp folder.
            Assert.Equal({Path.Combine(run.InstallDir, "NA_Main.exe")}, Directory.GetFileSystemEntries(run.InstallDir))
            Assert.Equal("placeholder for the main program", File.ReadAllText(Path.Combine(run.InstallDir, "NA_Main.exe")).Trim())
        End Using
    End Sub

    <Fact>
    Public Sub NotInstalled_ItEnds()
        Using run As New UpdaterRun()
            Dim updater As Process = run.Start()
            UpdaterRun.PressKey("Not installed properly", "Return")
            UpdaterRun.AssertEnds(updater)
        End Using
    End Sub

    <Fact>
    Public Sub NAMainMissingFromTheInstall_ItEnds()
        Using run As New UpdaterRun()
            run.Install()
            File.Delete(Path.Combine(run.InstallDir, "NA_Main.exe"))
            Dim updater As Process = run.Start()
            ' The title shown when the install folder lacks NA_Main.exe.
            UpdaterRun.PressKey("Missing Location", "Return")
            UpdaterRun.AssertEnds(updater)
        End Using
    End Sub

    <Fact>
    Public Sub Update_ReplacesNewerAddsMissingAndBacksUp()
        Using run As New UpdaterRun()
            run.Install()
            UpdaterRun.Put(Path.Combine(run.InstallDir, "NA_Main.exe"), "old main", Older)
            ' The installed Empty.txt is empty and newer, yet the older offered copy replaces it
            ' and a Zero_Length_File_ entry is logged.
            UpdaterRun.Put(Path.Combine(run.InstallDir, "Empty.txt"), "", Newer)
            UpdaterRun.Put(Path.Combine(run.UpdateDir, "NA_Main.exe"), "new main", Newer)
            UpdaterRun.Put(Path.Combine(run.UpdateDir, "Extra.dat"), "added", Newer)
            UpdaterRun.Put(Path.Combine(run.UpdateDir, "Empty.txt"), "filled", Older)
            run.Start()
            UpdaterRun.WaitWindow("^Updates completed successfully!")
            UpdaterRun.WaitWindow("^&Finish$")
            Dim inst As String = run.InstallDir & "/"
            Assert.Equal("new main", File.ReadAllText(inst & "NA_Main.exe"))
            Assert.Equal("added", File.ReadAllText(inst & "Extra.dat"))
            Assert.Equal("filled", File.ReadAllText(inst & "Empty.txt"))
            ' The replaced file is kept in two places: under BackUp and renamed with an _old
            ' suffix.
            Assert.Equal("old main", File.ReadAllText(inst & "BackUp/NA_Main.exe"))
            Assert.Equal("old main", File.ReadAllText(inst & "NA_Main.exe_old"))
            Dim log As String = run.LogText()
            Assert.Matches("\[CodeUpdate_[0-9/]+_[0-9:]+\]", log)
            ' All three offered files count as found: the newer main program, the file missing
            ' from the install, and the file replacing the empty one.
            Assert.Contains("Files_Found=3", log)
            Assert.Contains("Renamed_File_", log)
            Assert.Contains("Zero_Length_File_", log)
            Assert.Matches("Replaced_File_\d=NA_Main.exe", log)
            Assert.Contains("Files replaced", log)
            ' A second Update finds the new files in place and leaves the backups of the old ones.
            UpdaterRun.PressKey("^Nurse.s Aide \(XP\) Program Update$", "alt+u", "^There were no updates found.")
            ' The second run left the backup of the first one in place.
            Assert.Equal("old main", File.ReadAllText(inst & "BackUp/NA_Main.exe"))
        End Using
    End Sub

    <Fact>
    Public Sub NoUpdates_OlderIdenticalAndUpdateNamedFilesAreLeft()
        Using run As New UpdaterRun()
            run.Install()
            UpdaterRun.Put(Path.Combine(run.InstallDir, "Older.txt"), "installed", Newer)
            UpdaterRun.Put(Path.Combine(run.UpdateDir, "Older.txt"), "offered", Older)
            UpdaterRun.Put(Path.Combine(run.InstallDir, "Same.txt"), "installed", Older)
            UpdaterRun.Put(Path.Combine(run.UpdateDir, "Same.txt"), "offered", Older)
            ' The name contains "Update", so the file is not offered, though it is newer.
            UpdaterRun.Put(Path.Combine(run.UpdateDir, "Update_Notes.txt"), "offered", Newer)
            run.Start()
            UpdaterRun.WaitWindow("^There were no updates found.")
            Assert.Equal("installed", File.ReadAllText(Path.Combine(run.InstallDir, "Older.txt")))
            Assert.Equal("installed", File.ReadAllText(Path.Combine(run.InstallDir, "Same.txt")))
            Assert.False(File.Exists(Path.Combine(run.InstallDir, "Update_Notes.txt")))
            Dim log As String = run.LogText()
            Assert.Contains("Newer_Local_File_", log)
            Assert.Contains("Identical_Local_File_", log)
            ' An installed copy that is newer, or has the same time, is not counted.
            Assert.Contains("Files_Found=0", log)
        End Using
    End Sub

    ''' <summary>Names the update files in the order the updater takes them.</summary>
    Private Shared Function UpdateOrder(run As UpdaterRun) As String()
        ' Lists the files as Directory.GetFiles returns them and drops names containing "UPDATE"
        ' in any case, the same files the NoUpdates test shows being left. The rollback tests use
        ' this order to decide which file fails.
        Return Directory.GetFiles(run.UpdateDir).Select(Function(f) Path.GetFileName(f)).Where(Function(f) Not f.ToUpper().Contains("UPDATE")).ToArray()
    End Function

    <Fact>
    Public Sub Rollback_WhenBackupFails_RestoresWhatWasRenamed()
        Using run As New UpdaterRun()
            run.Install()
            For Each name As String In {"Help.txt", "Data.txt"}
                UpdaterRun.Put(Path.Combine(run.InstallDir, name), "old " & name, Older)
                UpdaterRun.Put(Path.Combine(run.UpdateDir, name), "new " & name, Newer)
            Next
            Dim order As String() = UpdateOrder(run)
            ' A folder at the backup path of the second file makes its removal fail with -1, as
            ' Kill_Rpt gives for a folder.
            Directory.CreateDirectory(Path.Combine(run.InstallDir, "BackUp", order(1)))
            run.Start()
            ' Confirms the error message so that the rollback can go on.
            UpdaterRun.PressKey("Error Deleting File", "Return")
            UpdaterRun.WaitWindow("^Updates failed!")
            UpdaterRun.WaitWindow("Restored to previous version.$")
            For Each name As String In order
                ' Both files hold their old contents again and no _old copy is left behind.
                Assert.Equal("old " & name, File.ReadAllText(Path.Combine(run.InstallDir, name)))
                Assert.False(File.Exists(Path.Combine(run.InstallDir, name & "_old")))
            Next
            Dim log As String = run.LogText()
            Assert.Contains("RollBack_RenameFile_1=" & order(0), log)
            ' The logged path joins BackUp with a backslash, and the entry ends with CRLF.
            Assert.Contains("Failed_Removing_File_2=" & run.InstallDir & "/BackUp\" & order(1) & " Error = -1" & vbCrLf, log)
            Assert.Contains("Restored to previous version", log)
        End Using
    End Sub

    <Fact>
    Public Sub Rollback_WhenReplaceFails_DeletesTheNewCopyAndRenamesBack()
        Using run As New UpdaterRun()
            run.Install()
            For Each name As String In {"Help.txt", "Data.txt"}
                UpdaterRun.Put(Path.Combine(run.UpdateDir, name), "new " & name, Newer)
            Next
            Dim order As String() = UpdateOrder(run)
            UpdaterRun.Put(Path.Combine(run.InstallDir, order(0)), "old", Older)
            ' A folder holding a file of the same name, which the copy cannot overwrite.
            UpdaterRun.Put(Path.Combine(run.InstallDir, order(1), order(1)), "in the way", Older)
            run.Start()
            UpdaterRun.PressKey("Error Copying File", "Return")
            UpdaterRun.WaitWindow("^Updates failed!")
            UpdaterRun.WaitWindow("Restored to previous version.$")
            Assert.Equal("old", File.ReadAllText(Path.Combine(run.InstallDir, order(0))))
            Assert.False(File.Exists(Path.Combine(run.InstallDir, order(0) & "_old")))
            Dim log As String = run.LogText()
            ' The first file was replaced before the second one failed, and was then renamed back.
            Assert.Contains("Replaced_File_1=" & order(0), log)
            Assert.Contains("RollBack_RenameFile_1=" & order(0), log)
            Assert.Contains("Failed_Replace_File_2=", log)
        End Using
    End Sub

    <Fact>
    Public Sub CancelOrEsc_ClosesTheWindowAndIsLogged()
        Using run As New UpdaterRun()
            run.Install()
            Dim updater As Process = run.Start()
            UpdaterRun.WaitWindow("^There were no updates found.")
            UpdaterRun.PressKey("^Nurse.s Aide \(XP\) Program Update$", "Escape")
            UpdaterRun.AssertEnds(updater)
            ' The closing bracket ties the message to the end of a log stamp.
            Assert.Contains("]Exit via Cancel", run.LogText())
        End Using
    End Sub

    <Fact>
    Public Sub Log_OverTheLimitIsMovedToBak()
        Using run As New UpdaterRun()
            run.Install()
            Dim logName As String = Path.Combine(run.DataDir, "NA_Log.ini")
            ' One character more than 100000, enough to push the log past its limit.
            File.WriteAllText(logName, New String("x"c, 100001))
            run.Start()
            UpdaterRun.WaitWindow("^There were no updates found.")
            ' The old log is moved intact to NA_Log.ini_bak, and the new log begins with a
            ' CodeUpdate section.
            Assert.Equal(100001, New FileInfo(logName & "_bak").Length)
            Assert.StartsWith("[CodeUpdate_", run.LogText())
        End Using
    End Sub
End Class

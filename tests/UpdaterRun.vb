Imports System.IO

''' <summary>
''' Runs the built updater as a user does: copied alone into an update folder, with a registry of
''' its own (HOME), MONO_IOMAP=all, and the display and LD_LIBRARY_PATH of the test command.
''' Message boxes and the window are found by title with xdotool.
''' </summary>
Public NotInheritable Class UpdaterRun
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "naxp-" & Guid.NewGuid().ToString("N"))
    ' A folder whose path holds "update" would hide every file from the updater.
    Public ReadOnly UpdateDir As String = Path.Combine(Root, "new")
    Public ReadOnly InstallDir As String = Path.Combine(Root, "install")
    Public ReadOnly DataDir As String = Path.Combine(Root, "data")
    Private ReadOnly started As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(UpdateDir)
        File.Copy(GetType(Log2Ini).Assembly.Location, Path.Combine(UpdateDir, "UpdateNAXP.exe"))
    End Sub

    ''' <summary>Runs the installer stand-in for InstallDir and DataDir.</summary>
    Public Sub Install()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "stubs"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        AssertEnds(Start("bash", Quote(Path.Combine(dir, "stubs", "install_NA_Main.sh")) & " " & Quote(InstallDir) & " " & Quote(DataDir)))
    End Sub

    Public Function Start(Optional program As String = "mono", Optional args As String = Nothing) As Process
        Dim info As New ProcessStartInfo(program, If(args, Quote(Path.Combine(UpdateDir, "UpdateNAXP.exe")))) With {.UseShellExecute = False}
        info.EnvironmentVariables("HOME") = Root
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim proc As Process = Process.Start(info)
        started.Add(proc)
        Return proc
    End Function

    ''' <summary>Writes a file with the given text and last write time.</summary>
    Public Shared Sub Put(fileName As String, text As String, writtenUtc As Date)
        Directory.CreateDirectory(Path.GetDirectoryName(fileName))
        File.WriteAllText(fileName, text)
        File.SetLastWriteTimeUtc(fileName, writtenUtc)
    End Sub

    Public Function LogText() As String
        Return File.ReadAllText(Path.Combine(DataDir, "NA_Log.ini"))
    End Function

    ''' <summary>
    ''' Waits for a window whose title matches the pattern and returns its id. The search is tried
    ''' again when it finds none, as xdotool stops when a window closes under it.
    ''' </summary>
    Public Shared Function WaitWindow(pattern As String) As String
        For tries As Integer = 1 To 60
            Dim id As String = FindWindow(pattern)
            If id.Length > 0 Then Return id
            Threading.Thread.Sleep(500)
        Next
        Assert.Fail("No window named " & pattern & "; the windows: " & RunTool("xdotool", "search --name . getwindowname %@"))
        Return ""
    End Function

    ''' <summary>
    ''' Answers the window whose title matches the pattern with a key, until it closes or, when
    ''' untilShown is given, until a window of that name is shown.
    ''' </summary>
    Public Shared Sub PressKey(pattern As String, key As String, Optional untilShown As String = Nothing)
        For tries As Integer = 1 To 10
            RunTool("xdotool", "key --window " & WaitWindow(pattern) & " " & key)
            Threading.Thread.Sleep(500)
            If (FindWindow(If(untilShown, pattern)).Length > 0) = (untilShown IsNot Nothing) Then Return
        Next
        Assert.Fail("The window " & pattern & " does not answer " & key)
    End Sub

    Private Shared Function FindWindow(pattern As String) As String
        Return RunTool("xdotool", "search --name " & Quote(pattern)).Split(ChrW(10))(0).Trim()
    End Function

    Public Shared Sub AssertEnds(proc As Process)
        Assert.True(proc.WaitForExit(30000), "The program did not end")
        Assert.Equal(0, proc.ExitCode)
    End Sub

    Private Shared Function RunTool(program As String, args As String) As String
        Dim info As New ProcessStartInfo(program, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using proc As Process = Process.Start(info)
            Dim output As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return output
        End Using
    End Function

    Private Shared Function Quote(text As String) As String
        Return "'" & text.Replace("'", "'\''") & "'"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each proc As Process In started
            If Not proc.HasExited Then proc.Kill()
            proc.WaitForExit()
        Next
        Directory.Delete(Root, True)
    End Sub
End Class

' Calls the log writer Log2Ini and the file helpers Kill_Rpt, Copy_Rpt and Rename_Rpt directly, on
' a temporary folder that the constructor creates and Dispose deletes. xUnit builds a new instance
' for each test, so every test starts from an empty folder of its own.
Imports System.IO

''' <summary>
''' The log writer and the file helpers whose return codes the update steps act on, called as the
''' updater calls them.
''' </summary>
Public Class LogAndFileToolsTests
    Implements IDisposable

    ''' <summary>
    ''' Ends in a slash so that file names can be appended by plain concatenation.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "naxp-" & Guid.NewGuid().ToString("N")) & "/"

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub LogMulti_WritesEachLineUnderALetteredKey()
        Dim log As New Log2Ini With {.FileName = dir & "NA_Log.ini", .Section = "Run"}
        log.LogNext("one line")
        log.LogMulti("Error while running" & vbCrLf & vbCrLf & "Error: boom")
        log.LogMulti("plain")
        ' Strips the [yyyy/MM/dd HH:mm:ss] stamp from each line so the entries compare whatever
        ' the time of the run.
        Dim lines As String() = File.ReadAllLines(log.FileName).Select(Function(l) System.Text.RegularExpressions.Regex.Replace(l, "\[\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\]", "")).ToArray()
        ' Each call takes the next number; LogMulti gives each CRLF-separated part a letter, so
        ' the doubled CRLF yields the empty Entry_2B, and a text with no break keeps the bare
        ' Entry_3.
        Assert.Equal({"[Run]", "Entry_1=one line", "Entry_2A=Error while running", "Entry_2B=", "Entry_2C=Error: boom", "Entry_3=plain"}, lines)
    End Sub

    <Fact>
    Public Sub KillRpt_MissingIsSuccess_AFolderFails()
        Assert.Equal(0, Kill_Rpt(dir & "missing.txt", True))
        ' A missing parent folder also counts as already gone.
        Assert.Equal(0, Kill_Rpt(dir & "no_folder/missing.txt", True))
        Directory.CreateDirectory(dir & "folder")
        ' A folder at the path is not removed and gives -1.
        Assert.Equal(-1, Kill_Rpt(dir & "folder", True))
        File.WriteAllText(dir & "gone.txt", "x")
        Assert.Equal(0, Kill_Rpt(dir & "gone.txt", True))
        Assert.False(File.Exists(dir & "gone.txt"))
    End Sub

    <Fact>
    Public Sub CopyRpt_ReturnsACodeForEachFailure()
        File.WriteAllText(dir & "from.txt", "from")
        ' Missing source, missing target folder and an existing target each return a code of their
        ' own.
        Assert.Equal(235462, Copy_Rpt(dir & "missing.txt", dir & "to.txt", False))
        Assert.Equal(235463, Copy_Rpt(dir & "from.txt", dir & "no_folder/to.txt", False))
        Assert.Equal(0, Copy_Rpt(dir & "from.txt", dir & "to.txt", False))
        Assert.Equal("from", File.ReadAllText(dir & "to.txt"))
        Assert.Equal(235465, Copy_Rpt(dir & "from.txt", dir & "to.txt", False))
    End Sub

    <Fact>
    Public Sub RenameRpt_MovesOrReplacesKeepingTheOldAsBu()
        File.WriteAllText(dir & "a.txt", "a")
        Assert.Equal(0, Rename_Rpt(dir & "a.txt", dir & "b.txt", False))
        Assert.Equal("a", File.ReadAllText(dir & "b.txt"))
        File.WriteAllText(dir & "c.txt", "c")
        ' The b.txt already there is kept as b.txt_bu.
        Assert.Equal(0, Rename_Rpt(dir & "c.txt", dir & "b.txt", False))
        Assert.Equal("c", File.ReadAllText(dir & "b.txt"))
        Assert.Equal("a", File.ReadAllText(dir & "b.txt_bu"))
        ' a.txt was moved by the first rename, so a missing source gives -1.
        Assert.Equal(-1, Rename_Rpt(dir & "a.txt", dir & "d.txt", False))
    End Sub
End Class

Option Compare Text

''' <summary>
''' Writes timestamped log lines as keys of one INI section through SafeNativeMethods.Set_INI_Val,
''' and swallows every error so logging never interrupts the caller. LogNext and LogMulti both take
''' the next number from the shared counter to name keys, and LogMulti spreads multi-line text over
''' lettered keys that share that number.
''' </summary>
Public Class Log2Ini
    Private cur_FileName As String = "C:\TempIni.ini"
    ''' <summary>
    ''' Section defaults to the time this object was created, so each new logger writes into its own
    ''' section unless Section is set.
    ''' </summary>
    Private cur_Section As String = System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")
    Private nxt_Entry As Integer = 1

    Public Sub New()
        'Do nothing
    End Sub

    'Does only "Next"
    Public Sub LogMulti(ByVal txtEntry As String)
        Try
            Dim nxt_EntryName As String, txtPref As String
            nxt_EntryName = "Entry_" & nxt_Entry.ToString
            nxt_Entry = nxt_Entry + 1
            txtPref = "[" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "]"

            ' Text without a CRLF pair is written as one value under a plain numbered key.
            If Not txtEntry.Contains(CRLF) Then
                LogEntry(nxt_EntryName, txtPref & txtEntry)
            Else
                Dim Chars As String, MultiLines() As String, cl_idx As Integer
                Chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
                ' Dropping every LF before splitting on CR turns each CR-LF pair into a single
                ' break, so "a" CRLF "b" logged under number 3 gives Entry_3A = "a" and Entry_3B =
                ' "b".
                txtEntry = txtEntry.Replace(vbLf, "")
                MultiLines = txtEntry.Split(CChar(vbCr))
                For cl_idx = MultiLines.GetLowerBound(0) To MultiLines.GetUpperBound(0)
                    LogEntry(nxt_EntryName & Chars.Substring(cl_idx, 1), txtPref & MultiLines(cl_idx))
                    ' The check runs after the write, so the last index written is 51, which is
                    ' "z", the final letter in Chars.
                    If cl_idx > 50 Then Exit For   'For safety
                Next
            End If
        Catch ex As Exception
            'Do nothing on error
        End Try
    End Sub

    Public Property FileName() As String
        Get
            Return cur_FileName
        End Get
        Set(ByVal value As String)
            If (value.Length = 0) Then
                cur_FileName = "C:\TempINI.INI"
            Else
                cur_FileName = value
            End If
        End Set
    End Property

    Public Property Section() As String
        Get
            Return cur_Section
        End Get
        Set(ByVal value As String)
            cur_Section = value
        End Set
    End Property

    Public Sub LogEntry(ByRef EntryName As String, ByRef txtEntry As String)
        Try
            SafeNativeMethods.Set_INI_Val(cur_FileName, cur_Section, EntryName, txtEntry)
        Catch ex As Exception
            'Ignore errors
        End Try
    End Sub

    Public Sub LogNext(ByVal txtEntry As String)
        Try
            Dim nxt_EntryName As String, txtPref As String
            nxt_EntryName = "Entry_" & nxt_Entry.ToString
            nxt_Entry = nxt_Entry + 1
            txtPref = "[" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "]"
            LogEntry(nxt_EntryName, txtPref & txtEntry)
        Catch ex As Exception
            'Ignore errors
        End Try
    End Sub

End Class

Option Compare Text

Module Projstuf
    Public LogIt As Log2Ini = Nothing
    Public AppPath_pgm As String = ""
    Public AppPath_data As String = ""

    ''' <summary>
    ''' Carriage return and line feed, used to join the multi-line messages that GenTools shows.
    ''' </summary>
    Public CRLF As String = vbCrLf
End Module

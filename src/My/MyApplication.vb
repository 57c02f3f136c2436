Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices

Namespace My
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Handles two application events: a further launch leaves the running instance at its work
        ''' and brings its window to the front, and an unhandled exception is shown to the user and
        ''' is also logged when LogIt exists.
        ''' </summary>
        Private Sub MyApplication_StartupNextInstance(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            'Multiple instances "should not" be possible
            e.BringToForeground = True
        End Sub

        Private Sub MyApplication_UnhandledException(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            Dim DispStr As String
            DispStr = "Error while running Nurse's Aide (XP) Code Update application." & CRLF & CRLF
            DispStr &= "Error: " & e.Exception.Message
            ' The message holds two CRLF pairs, so LogMulti writes three lettered keys: the title
            ' line, an empty line, and then the error.
            If (LogIt IsNot Nothing) Then LogIt.LogMulti(DispStr)
            MessageBox.Show(DispStr, "Error in Code Update", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Sub
    End Class
End Namespace

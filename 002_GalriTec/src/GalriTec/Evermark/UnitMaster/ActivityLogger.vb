Imports System.IO

Namespace GalriTec.Evermark.UnitMaster
    Public Class ActivityLogger
        ''' <summary>
        ''' The date is fixed when the class is first used, so a process running past midnight keeps
        ''' writing to that first day's file.
        ''' </summary>
        Private Shared LogIDName As String = "ActivityLog" & DateTime.Now.ToString("yyyy-MM-dd") & ".txt"
        Private Shared LogPathName As String = "C:\Logs\ActivityLog\" & LogIDName

        Public Shared Sub Log(ByVal message As String)
            ' AppendText creates a missing file but not a missing folder, so the folder is made
            ' first. Each call opens and closes the file.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(LogPathName)))
            Using w As StreamWriter = File.AppendText(LogPathName)
                Dim s As String = DateTime.Now.ToString()
                Dim value As String
                ' A formatted timestamp of exactly 19 characters is followed by ": ", and any
                ' other length by a space.
                If (s.Length = 19) Then
                    value = String.Format("{0}: {1}", s, message)
                Else
                    value = String.Format("{0} {1}", s, message)
                End If

                w.WriteLine(value)
            End Using
        End Sub
    End Class
End Namespace

''' <summary>
''' Debug log of z0report, z0xls and z0repTool. The file is the one named by [config]
''' debuglogfile, read each time a line is written; with no such setting nothing is written.
''' </summary>
Public Class z0logger
    ''' <summary>
    ''' Appends the message as one line after the date and time. A failure to write is ignored,
    ''' so logging never stops a report.
    ''' </summary>
    Public Shared Sub debug(ByVal vPstrMessage As String)
        Dim strFilename As String = String.Empty

        Try
            If New z0property().getString("config", "debuglogfile", strFilename, "", False) And strFilename <> "" Then
                IO.File.AppendAllText(strFilename, Format(Now(), "yyyy/MM/dd HH:mm:ss") & " " & vPstrMessage & vbCrLf)
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class

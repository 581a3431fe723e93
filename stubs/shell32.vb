''' <summary>
''' Stand-in for the Windows shell32.dll FindExecutable, which is not to be had under Mono. The
''' program that opens any file here is the desktop's opener, xdg-open.
''' </summary>
Module shell32
    ''' <summary>
    ''' Puts "xdg-open" into lpResult and returns a value above 32, as the Windows function does on
    ''' success.
    ''' </summary>
    Public Function FindExecutable(ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As System.Text.StringBuilder) As Integer
        lpResult.Length = 0
        lpResult.Append("xdg-open")
        Return 33
    End Function
End Module

''' <summary>
''' Stand-in for the Windows kernel32.dll profile API, which is not to be had under Mono.
''' GetPrivateProfileString reads an ini file as the Windows function does.
''' </summary>
Module kernel32
    ''' <summary>
    ''' The file is read as Shift-JIS. Section and key names match without regard to case, the
    ''' value is what follows the first "=" with surrounding blanks removed, and lines starting
    ''' with ";" are skipped. A missing file, section or key gives lpDefault. At most nSize - 1
    ''' characters are copied; the number copied is returned.
    ''' </summary>
    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As UInt32, ByVal lpFileName As String) As UInt32
        Dim strValue As String = lpDefault
        Dim blnSection As Boolean = False
        Dim intPos As Integer

        If IO.File.Exists(lpFileName) Then
            For Each strLine As String In IO.File.ReadAllLines(lpFileName, Text.Encoding.GetEncoding("shift-jis"))
                strLine = strLine.Trim()
                intPos = InStr(strLine, "]")
                If Left(strLine, 1) = "[" And intPos > 0 Then
                    ' Only the first section of that name is read.
                    If blnSection Then Exit For
                    blnSection = LCase(Mid(strLine, 2, intPos - 2).Trim()) = LCase(lpApplicationName)
                ElseIf blnSection And Left(strLine, 1) <> ";" And InStr(strLine, "=") > 0 Then
                    intPos = InStr(strLine, "=")
                    If LCase(Left(strLine, intPos - 1).Trim()) = LCase(lpKeyName) Then
                        strValue = Mid(strLine, intPos + 1).Trim()
                        Exit For
                    End If
                End If
            Next
        End If

        strValue = Left(strValue, CInt(nSize) - 1)
        lpReturnedString.Length = 0
        lpReturnedString.Append(strValue)
        Return CUInt(strValue.Length)
    End Function
End Module

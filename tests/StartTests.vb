''' <summary>
''' The start, the script parser and the string rules that the script commands rest on.
''' </summary>
Public Class StartTests
    <Fact> Sub StartRunsScriptEndToEnd()
        NewReport()
        ' "21" and "2" after the report name fill a and b, and multi stores their product, 42, in
        ' $x.
        File.WriteAllText("T01.properties", Page("initparam(a,b)" & vbLf & "multi($x,$a,$b,0)" & vbLf & "putcell(1,1,$x)"))

        ' A zero return signals a successful run.
        Assert.Equal(0, z0main.Main({"T01", "21", "2"}))
        Assert.Equal(42.0, Sheet().Cell(1, 1).GetDouble())
    End Sub

    <Fact> Sub ActionReachesDispatchWithResolvedArguments()
        Dim output As New StringWriter
        NewReport()
        Console.SetOut(output)
        Try
            Assert.Null(Run("[Main]" & vbLf & "initparam(a)" & vbLf & "action(notify,$a,lit)", "21"))
        Finally
            ' The original writer is not kept, so a fresh auto-flushing writer over standard
            ' output replaces the capture.
            Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
        End Try
        ' $a is resolved to 21, while lit passes through unchanged.
        Assert.Equal("notify,21,lit", output.ToString().Trim())
    End Sub

    <Fact> Sub ParametersRunFromFirstOpeningToLastClosingParenthesis()
        NewReport()
        ' pageopen and pageclose in Page are lines without parentheses.
        Assert.Null(Run(Page("putcell(1,1,f(x))")))
        Assert.Equal("f(x)", Sheet().Cell(1, 1).GetString())
    End Sub

    <Fact> Sub ShiftJisLengths()
        Dim str As New z0string
        ' Lengths count Shift_JIS bytes: あ takes 2 and a takes 1.
        Assert.Equal(3, str.length("あa"))
        Assert.Equal("あ", str.midByte("aあb", 2, 2, "shift-jis"))
        ' Bytes 2 to 4 hold あ and half of い, and the half character is dropped.
        Assert.Equal("あ", str.midByte("aあいう", 2, 3, "shift-jis"))
        Assert.Equal("aあ", str.leftValue("aあb", 3))
        Assert.Equal("いう", str.rightValue("あいう", 4))
        ' Three bytes cannot hold い whole, so only う remains; the same rule gives "" in the next
        ' check.
        Assert.Equal("う", str.rightValue("あいう", 3))
        Assert.Equal("", str.rightValue("aあ", 1))
    End Sub

    <Fact> Sub Tokens()
        Dim str As New z0string
        Dim pos As Integer = 1
        ' The index starts at 0 and items are trimmed; an index past the end gives "".
        Assert.Equal("b", str.toknitem(",", "a, b ,c", 1))
        Assert.Equal("", str.toknitem(",", "a,b", 5))
        ' pos moves past the delimiter to 4, and becomes 0 after the last token.
        Assert.Equal("ab", str.tokn(",", "ab,cd", pos))
        Assert.Equal(4, pos)
        Assert.Equal("cd", str.tokn(",", "ab,cd", pos))
        Assert.Equal(0, pos)
    End Sub

    <Fact> Sub CsvStringEscapes()
        Dim str As New z0string
        Assert.Equal("=""a""&CHAR(34)&""b""", str.getCsvString("a""b"))
        ' CR LF collapses into one CHAR(10).
        Assert.Equal("=""x""&CHAR(44)&""y""&CHAR(10)&""z""", str.getCsvString("x,y" & vbCrLf & "z"))
        Assert.Equal("=""""&CHAR(74)&""""", str.getCsvString("J"))
        ' Each curly quote goes into its own quoted piece, and the closing one is doubled.
        Assert.Equal("=""""&""" & ChrW(&H201C) & """&""" & ChrW(&H201D) & ChrW(&H201D) & """", str.getCsvString(ChrW(&H201C) & ChrW(&H201D)))
        Assert.Equal("init", str.getCsvString("", "init"))
    End Sub

    <Fact> Sub RoundValueModes()
        Dim str As New z0string
        ' Halves round away from zero in both signs, and the mode name ignores case.
        Assert.Equal(2.35, str.roundValue(2.345, 2, "round"))
        Assert.Equal(-2.35, str.roundValue(-2.345, 2, "ROUND"))
        Assert.Equal(3.0, str.roundValue(2.3, 0, "up"))
        Assert.Equal(3.0, str.roundValue(2.005, 0, "up"))
        Assert.Equal(2.0, str.roundValue(2.99, 0, "down"))
        ' An unknown mode returns the value unrounded.
        Assert.Equal(1.234, str.roundValue(1.234, 2, "other"))
    End Sub

    <Fact> Sub MultilineBreaksByShiftJisWidthAndLineBreaks()
        Dim str As New z0string
        Dim count As Integer
        Dim lines() As String = Nothing
        str.getMultiline("ABCDE", 2, count, lines)
        Assert.Equal({"AB", "CD", "E"}, lines)
        ' With a width of 3, あ plus い would take 4 bytes, so い starts a line, and the CR LF forces
        ' a third line.
        str.getMultiline("あいa" & vbCrLf & "b", 3, count, lines)
        Assert.Equal({"あ", "いa", "b"}, lines)
        Assert.Equal(3, count)
    End Sub
End Class

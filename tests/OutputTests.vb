''' <summary>
''' What printreport saves: the workbooks, their names, sheets and imported lines.
''' </summary>
Public Class OutputTests
    ''' <summary>
    ''' Two pages, each with one detail line at row 3 and a cell at row 1, column 3; each test
    ''' appends its own printreport line.
    ''' </summary>
    Private Const TwoPages As String = "[Main]
deforgpage(org)
defheadarea(head)
defbodyarea(body)
pageopen(true)
putline(a,1#)
putcell(1,3,first)
pageclose
pageopen(true)
putline(b,2#)
putcell(1,3,second)
pageclose
"

    <Fact> Sub PreviewSavesOneWorkbookWithASheetPerPage()
        NewReport()
        Assert.Null(Run(TwoPages & "printreport(1,false)"))

        Dim book As New XLWorkbook(Saved().Single())
        ' printreport(1,false) puts every page into one workbook, each page a sheet named by its
        ' number.
        Assert.Equal({"1", "2"}, book.Worksheets.Select(Function(ws) ws.Name))
        Assert.Equal({"a", "1", "first"}, {book.Worksheet("1").Cell(3, 1).GetString(), book.Worksheet("1").Cell(3, 2).GetString(), book.Worksheet("1").Cell(1, 3).GetString()})
        Assert.Equal({"b", "2", "second"}, {book.Worksheet("2").Cell(3, 1).GetString(), book.Worksheet("2").Cell(3, 2).GetString(), book.Worksheet("2").Cell(1, 3).GetString()})
    End Sub

    <Fact> Sub PrintWithoutConfirmSavesAWorkbookPerPageAndPrintsNone()
        NewReport()
        Assert.Null(Run(TwoPages & "printreport(0,false,false)"))

        ' printreport(0,false,false) saves one workbook per page, its name ending in an
        ' eight-digit page number; with no spool file, nothing was printed.
        Assert.Equal({"_00000001.xlsx", "_00000002.xlsx"}, Saved().Select(Function(f) Right(f, 14)))
        Assert.Equal("second", New XLWorkbook(Saved()(1)).Worksheet("2").Cell(1, 3).GetString())
        Assert.False(File.Exists("excel-spool.txt"))
    End Sub

    <Fact> Sub DstprefixAndFilenameNameTheOutput()
        NewReport()
        Assert.Null(Run(Page("dstprefix(P)")))
        ' dstprefix puts P_ before the usual name; filename replaces the whole name, dropping the
        ' pid and the page number.
        Assert.Single(Directory.GetFiles(".", "P_T01_*_00000001.xlsx"))
        Assert.Null(Run(Page("putcell(1,1,x)", "filename(monthly)" & vbLf & "pageopen")))
        Assert.Equal("x", New XLWorkbook("monthly.xlsx").Worksheet(1).Cell(1, 1).GetString())
    End Sub

    <Fact> Sub PutlineTextArrivesUnchanged()
        Const Value As String = "売上,""月次"""
        NewReport()
        ' The comma and quotes in the param reach the cell whole and are not split into cells; Run
        ' writes the script as Shift-JIS, so the Japanese text survives.
        Assert.Null(Run(Page("initparam(v)" & vbLf & "putline($v,売上)", "pageopen(true)"), Value))
        Assert.Equal({Value, "売上"}, {Sheet().Cell(3, 1).GetString(), Sheet().Cell(3, 2).GetString()})
    End Sub

    <Fact> Sub FormatNormalRepeatsDetailFormatsWithBreaks()
        NewReport()
        Assert.Null(Run(Page("putline(1)" & vbLf & "putline(2)" & vbLf & "putline(3)" & vbLf & "putline(4)" & vbLf & "putline(5)", "pageopen(true,true)")))

        Dim ws As IXLWorksheet = Sheet()
        ' With five lines, the two-row body format repeats: rows 7 and 8 carry row 3's yellow and
        ' row 4's green, and a break follows rows 4 and 6.
        Assert.Equal(Yellow, ws.Cell(7, 1).Style.Fill.BackgroundColor)
        Assert.Equal(Green, ws.Cell(8, 1).Style.Fill.BackgroundColor)
        Assert.Equal({4, 6}, ws.PageSetup.RowBreaks)
    End Sub

    <Fact> Sub UnknownCommandFails()
        NewReport()
        Assert.Contains("nosuch", Run("[Main]" & vbLf & "nosuch(1)"))
    End Sub

    <Fact> Sub PdfOutputIsWrittenNextToTheWorkbook()
        NewReport()
        ' The fourth argument, pdf, writes the PDF beside the workbook; A1's title and B1's hello
        ' come out as one text line.
        Assert.Null(Run(Page("putcell(1,2,hello)", printreport:="printreport(1,false,,pdf)")))

        Dim pdf As String = File.ReadAllText(Saved().Single().Replace(".xlsx", ".pdf"))
        Assert.StartsWith("%PDF", pdf)
        Assert.Contains("(title hello)", pdf)
    End Sub
End Class

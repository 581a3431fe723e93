''' <summary>
''' The commands that z0xls carries out on the output sheet, read back from the saved workbook.
''' </summary>
Public Class SheetCommandTests
    ''' <summary>
    ''' initparam(c) declares a script parameter, the extra argument to Run supplies its value
    ''' "255,0,0", and $c passes that value as the colour, so row 1, column 2 is expected to be
    ''' filled red.
    ''' </summary>
    <Fact> Sub SetcellbgcolorFillsTheCell()
        NewReport()
        Assert.Null(Run(Page("initparam(c)" & vbLf & "setcellbgcolor(1,2,$c)"), "255,0,0"))
        Assert.Equal(XLColor.FromArgb(255, 0, 0), Sheet().Cell(1, 2).Style.Fill.BackgroundColor)
    End Sub

    <Fact> Sub PutheaderAndPutfooterFillTheirParts()
        NewReport()
        Assert.Null(Run(Page("putheader(left,L)" & vbLf & "putheader(center,C)" & vbLf & "putheader(right,R)" & vbLf & "putfooter(right,F)")))

        ' ClosedXML reads a saved header back whole, with its part codes.
        Dim setup As IXLPageSetup = Sheet().PageSetup
        ' Each putheader or putfooter call fills one part, and the parts join into a single
        ' string: &L, &C and &R mark the left, centre and right parts, so the footer, with only a
        ' right part, reads back as "&RF".
        Assert.Equal({"&LL&CC&RR", "&RF"}, {setup.Header.GetText(XLHFOccurrence.OddPages), setup.Footer.GetText(XLHFOccurrence.OddPages)})
    End Sub

    <Fact> Sub VpagebreakBreaksBeforeTheColumn()
        NewReport()
        Assert.Null(Run(Page("vpagebreak(3)")))
        ' The break is stored after column 2, so column 3 starts the new page.
        Assert.Equal({2}, Sheet().PageSetup.ColumnBreaks)
    End Sub

    <Fact> Sub MergecellsMergesTheBlock()
        NewReport()
        Assert.Null(Run(Page("mergecells(2,2,2,3)")))
        ' The four numbers are expected to give exactly one merged block from B2 to D3.
        Assert.Equal("B2:D3", Sheet().MergedRanges.Single().RangeAddress.ToString(XLReferenceStyle.A1))
    End Sub

    <Fact> Sub FormatspecialcolCopiesColumnWidthAndStyles()
        NewReport()
        ' Destination column 4+0, source column 2, one column.
        Assert.Null(Run(Page("formatspecialcol(4,0,2,1)")))
        ' Column 4 is expected to take width 20 and, in row 3, a bold font from source column 2.
        Assert.Equal(20.0, Sheet().Column(4).Width)
        Assert.True(Sheet().Cell(3, 4).Style.Font.Bold)
    End Sub

    <Fact> Sub SuperfontRaisesThePositions()
        NewReport()
        Assert.Null(Run(Page("initparam(p)" & vbLf & "putcell(1,1,x2y3)" & vbLf & "superfont(1,1,$p)"), "2,4"))
        ' Positions 2 and 4 of "x2y3" are the digits, so only "2" and "3" should come back as
        ' superscript runs.
        Assert.Equal("23", String.Concat(Sheet().Cell(1, 1).RichText.Where(Function(t) t.VerticalAlignment = XLFontVerticalTextAlignmentValues.Superscript).Select(Function(t) t.Text)))
    End Sub

    <Fact> Sub ShowimageHidesOrKeepsThePicture()
        NewReport()
        ' Adds a picture named stamp to the tpl sheet of the template before the script runs.
        Using book As New XLWorkbook("T01.xlsx")
            book.Worksheet("tpl").AddPicture(New MemoryStream(Png), "stamp")
            book.Save()
        End Using
        ' Flag 1 keeps a picture and 0 hides it; hiding "other", which the sheet lacks, must not
        ' make the run fail.
        Assert.Null(Run(Page("showimage(stamp,1)" & vbLf & "showimage(other,0)")))
        Assert.Equal("stamp", Sheet().Pictures.Single().Name)
        ' Saved().Single() needs exactly one output file, so the first output is removed before
        ' the second run.
        File.Delete(Saved().Single())
        Assert.Null(Run(Page("showimage(stamp,0)")))
        Assert.Empty(Sheet().Pictures)
    End Sub

    <Fact> Sub PutolePlacesTheFileAtTheCell()
        NewReport()
        File.WriteAllBytes("ole.png", Png)
        ' The file path reaches putole through $f; row 2, column 3 places the picture's top left
        ' at C2.
        Assert.Null(Run(Page("initparam(f)" & vbLf & "putole(2,3,0,0,1,1,$f)"), Path.GetFullPath("ole.png")))
        Assert.Equal("C2", Sheet().Pictures.Single().TopLeftCell.Address.ToString(XLReferenceStyle.A1))
    End Sub

    ''' <summary>Replays one page of the template with the commands that put writes.</summary>
    Private Shared Function Replay(ByVal put As Action(Of z0report, z0repInfo)) As IXLWorksheet
        ' Drives z0report directly, without a script, so each test can issue its own commands.
        Dim rep As New z0report
        Dim inf As New z0repInfo
        NewReport()
        ' And, unlike AndAlso, evaluates all three calls; the report, the data and a new page on
        ' sheet tpl must be set up before put runs.
        Assert.True(rep.initReport(inf, "T01") And rep.openDat(inf) And rep.putCmdNewPage(inf, "tpl"))
        put(rep, inf)
        rep.closeDat(inf)
        ' getLastError becomes the failure message when the preview cannot be built.
        Assert.True(rep.doPreview(inf, False), rep.getLastError())
        Return Sheet()
    End Function

    <Fact> Sub FormatSpecialCopiesTheRectangleStyles()
        ' Rows 3 to 4 of column 2 are copied onto rows 6 to 7 of column 5, carrying bold to 6,5
        ' and the green fill to 7,5.
        Dim ws As IXLWorksheet = Replay(Sub(rep, inf) rep.putCmdFormatSpecial(inf, 6, 5, 7, 5, 3, 2, 4, 2))
        Assert.True(ws.Cell(6, 5).Style.Font.Bold)
        Assert.Equal(Green, ws.Cell(7, 5).Style.Fill.BackgroundColor)
    End Sub

    <Fact> Sub CellsFitWidensUsedColumns()
        Dim ws As IXLWorksheet = Replay(Sub(rep, inf)
                                            rep.putCmdSetValue(inf, 1, 5, "a rather long text for one column")
                                            rep.putCmdCellsFit(inf)
                                        End Sub)
        Assert.True(ws.Column(5).Width > 20)
    End Sub

    <Fact> Sub SetFirstPageNumberStartsThePages()
        Dim ws As IXLWorksheet = Replay(Sub(rep, inf) rep.putCmdSetFirstPageNumber(inf, 7))
        ' ClosedXML holds FirstPageNumber as an unsigned integer, hence 7UI.
        Assert.Equal(7UI, ws.PageSetup.FirstPageNumber)
    End Sub
End Class

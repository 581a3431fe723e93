' Builds spreadsheet output with ClosedXML: it opens a template workbook, copies one of its sheets
' into a fresh workbook per output, and fills in values, styles, borders, merges, page setup and
' pictures. It then saves, prints or exports the result to PDF through Excel interop, or opens the
' saved files. The caller's z0xlsInfo carries the shared state. fsList keeps every opened file
' stream until sTerm closes it. srcMap maps each workbook made by sCopyPageNewFile to the sheet
' names sSaveFile must delete. outputList gathers saved paths for sShow. The calls need this
' order: sOpenFile before sCopyPageNewFile, sSaveFile before printing, exporting or showing, and
' sTerm last. Methods with an On Error handler log through ErrAction and, if they are functions,
' return False; sSaveFile and sImport log and rethrow, and the picture and font methods swallow
' errors and return True.
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel
Imports Microsoft.VisualBasic.FileIO
Imports System.Reflection
Imports Excel = Microsoft.Office.Interop.Excel

Public Class z0xls

    ''' <summary>
    ''' Path that sOpenFile opened last; sCopyPageNewFile reopens it, so it is Nothing until
    ''' sOpenFile has succeeded once.
    ''' </summary>
    Dim lastFilename As String

    ''' <summary>
    ''' Logs one line of the form "ERROR,&lt;name&gt;,&lt;description&gt;", for example
    ''' "ERROR,sSetValue,..." with the text of the VB Err object that the caller's On Error handler
    ''' caught.
    ''' </summary>
    Private Sub ErrAction(ByVal vPstrFuncName As String)
        Dim errorStr As String = "ERROR," & vPstrFuncName & "," & Err.Description
        Call z0logger.debug(errorStr)
    End Sub

    'Initial
    Public Function sInit(ByRef rPclsApp As z0xlsInfo) As Boolean
        ' Keeps no state and does no work; it always returns True.
        On Error GoTo ErrHand
        sInit = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sInit")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' A mode of 1 selects R1C1 and any other value A1. Only workbooks registered in srcMap are
    ''' changed, so a workbook from sOpenFile or sCreateFile keeps its style. The keys are read as
    ''' Object, so the property is set late-bound.
    ''' </summary>
    Public Function sReferenceStyle(ByRef rPclsApp As z0xlsInfo, ByVal vPintMode As Short) As Boolean
        Dim xl_obj As Object
        Dim xlStyle As XLReferenceStyle

        On Error GoTo ErrHand
        If vPintMode = 1 Then
            xlStyle = XLReferenceStyle.R1C1
        Else
            xlStyle = XLReferenceStyle.A1
        End If
        ' Set on every workbook sCopyPageNewFile has made so far.
        For Each xl_obj In rPclsApp.srcMap.Keys
            xl_obj.ReferenceStyle = xlStyle
        Next

        sReferenceStyle = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sReferenceStyle")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Closes the streams that sOpenFile and sCopyPageNewFile left open, then empties the list so a
    ''' second call has nothing to close. If one Close fails, the handler skips the Clear and the
    ''' later streams stay open.
    ''' </summary>
    Public Sub sTerm(ByRef rPclsApp As z0xlsInfo, Optional vPblnQuit As Boolean = True)
        Dim fs As FileStream
        On Error GoTo ErrHand

        For Each fs In rPclsApp.fsList
            fs.Close()
        Next
        rPclsApp.fsList.Clear()

ErrExit:
        Exit Sub
ErrHand:
        Call ErrAction("sTerm")
        Resume ErrExit
    End Sub

    Public Function sShow(ByRef rPclsApp As z0xlsInfo, Optional ByRef rptSize As String = "", Optional ByRef rptExt As String = "") As Boolean
        ' Runs once for each path that sSaveFile added to outputList, in save order.
        For Each e As String In rPclsApp.outputList
            Try
                If (Not String.IsNullOrEmpty(rptExt)) Then
                    ' rptExt has the form "name:args". For example, "conv:-a" runs conv.exe from
                    ' this assembly's directory with the arguments -a "<path>" and waits for it to
                    ' end. A value without ":" fails at ary(1), and the error is swallowed, so the
                    ' file is still opened below.
                    Dim ary() As String = rptExt.Split(":"c)

                    Dim s As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
                    Dim p As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo()
                    p.FileName = s & System.IO.Path.DirectorySeparatorChar & ary(0) & ".exe"
                    p.Arguments = ary(1) & " " & Chr(34) & e & Chr(34)
                    Dim hProc As System.Diagnostics.Process = System.Diagnostics.Process.Start(p)
                    hProc.WaitForExit()
                End If
            Catch ex As Exception
            End Try

            ' The program FindExecutable writes into sbExe is started with the quoted path as its
            ' only argument.
            Dim prcsStartInf As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo()
            ' The file goes to the program that opens it, found as lcmdShowPdf finds it: Mono does
            ' not start a document itself.
            Dim sbExe As New StringBuilder(1024)
            FindExecutable(e, Nothing, sbExe)
            prcsStartInf.FileName = sbExe.ToString()
            prcsStartInf.Arguments = """" & e & """"

            ' Only "max" and "min" change the window style; any other value or an empty one keeps
            ' the default.
            If Not String.IsNullOrEmpty(rptSize) Then
                If rptSize.Equals("max") Then
                    prcsStartInf.WindowStyle = ProcessWindowStyle.Maximized
                ElseIf rptSize.Equals("min") Then
                    prcsStartInf.WindowStyle = ProcessWindowStyle.Minimized
                End If
            End If

            ' Outside any Try, so a failure to start the viewer reaches the caller instead of
            ' returning False.
            System.Diagnostics.Process.Start(prcsStartInf)
        Next
        Return True
    End Function


    ''' <summary>
    ''' The new workbook exists only in memory until sSaveFile writes it; it is not registered in
    ''' srcMap, so sSaveFile deletes no sheets from it.
    ''' </summary>
    Public Function sCreateFile(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook) As Boolean
        On Error GoTo ErrHand
        rPobjFile = New XLWorkbook()

        sCreateFile = True     'normal return
ErrExit:
        Exit Function
ErrHand:
        Call ErrAction("sCreateFile")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Opens a workbook from disk for reading, usually the template that sCopyPageNewFile later
    ''' copies from.
    ''' </summary>
    Public Function sOpenFile(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrFileName As String) As Boolean
        On Error GoTo ErrHand

        ''////////////////タイミングの問題かちょっとつまるパターンがありました.readonlyなので書き込みはなし
        Dim fs As New FileStream(vPstrFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        ' The stream stays open in fsList, which the workbook was built from, until sTerm closes
        ' it; sCloseFile does not close it.
        rPclsApp.fsList.Add(fs)
        rPobjFile = New ClosedXML.Excel.XLWorkbook(fs, XLEventTracking.Disabled)
        ' Set only after the workbook has loaded, so a failed open leaves the previous path for
        ' sCopyPageNewFile.
        lastFilename = vPstrFileName
        sOpenFile = True     'normal return
ErrExit:
        Exit Function
ErrHand:
        Call ErrAction("sOpenFile")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Writes the workbook to vPstrFileName, first dropping the template sheets that
    ''' sCopyPageNewFile recorded so the file holds only the copied page.
    ''' </summary>
    Public Function sSaveFile(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrFileName As String) As Boolean
        Try
            ' A workbook that sCopyPageNewFile did not make has no entry, and all its sheets are
            ' saved.
            If rPclsApp.srcMap.ContainsKey(rPobjFile) Then
                Dim srcList As ArrayList = rPclsApp.srcMap(rPobjFile)
                For Each s As String In srcList
                    rPobjFile.Worksheet(s).Delete()
                Next
                ' Emptied, so a second save does not delete them again.
                srcList.Clear()
            End If
            ' The name of an earlier save is replaced.
            rPobjFile.CustomProperties.Delete("save_filename")
            rPobjFile.SaveAs(vPstrFileName)
            ' Added after SaveAs, so the path lives in the in-memory workbook, where
            ' sPrintFileWithPrinterId and sExportPdf read it, and not in the file just written.
            rPobjFile.CustomProperties.Add("save_filename", vPstrFileName)
            ' Each successful save adds one entry, so saving the same workbook twice makes sShow
            ' open that path twice.
            rPclsApp.outputList.Add(vPstrFileName)
        Catch ex As Exception
            z0logger.debug(ex.Message)
            ' Unlike the On Error methods, a failed save reaches the caller after being logged.
            Throw ex
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Passing Nothing as the printer makes each sheet go to Excel's current printer.
    ''' </summary>
    Public Function sPrintFile(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook) As Boolean
        Return sPrintFileWithPrinterId(rPclsApp, rPobjFile, Nothing)
    End Function

    ''' <summary>
    ''' Prints the file last written by sSaveFile, not the in-memory workbook, so changes made after
    ''' that save are not printed. Every sheet is printed separately through an Excel instance
    ''' started here and quit before returning.
    ''' </summary>
    Public Function sPrintFileWithPrinterId(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal sPrinterName As String) As Boolean

        ' The property exists only after sSaveFile, so calling this before a save fails before
        ' Excel is started.
        Dim strFileName As String = rPobjFile.CustomProperty("save_filename").Value
        Dim i As Integer

        Dim app As Excel.Application = Nothing
        Dim workbooks As Excel.Workbooks = Nothing
        Dim workbook As Excel.Workbook = Nothing
        Dim worksheets As Excel.Sheets = Nothing

        Try
            ' Microsoft Excel インスタンス生成
            app = New Excel.Application()
            ' Suppresses dialogs so the hidden Excel instance cannot stop on a prompt.
            app.AlertBeforeOverwriting = False
            app.DisplayAlerts = False
            app.ScreenUpdating = False

            workbooks = app.Workbooks
            ' The third argument opens the workbook read-only; all other optional arguments are
            ' passed as Missing.
            workbook = workbooks.Open(strFileName, System.Reflection.Missing.Value, True, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value)

            worksheets = workbook.Worksheets

            Dim max As Integer = worksheets.Count

            ' Excel's sheet collection is 1-based, so the loop runs from 1 to Count.
            For i = 1 To max
                Dim worksheet As Excel.Worksheet = Nothing
                Try
                    worksheet = CType(worksheets(i), Excel.Worksheet)


                    If sPrinterName Is Nothing Then
                        ' One copy (third argument) with collation on (seventh argument); the
                        ' branch below differs only in passing sPrinterName as the active printer.
                        worksheet.PrintOut(System.Reflection.Missing.Value, System.Reflection.Missing.Value, 1, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, True, System.Reflection.Missing.Value)
                    Else
                        worksheet.PrintOut(System.Reflection.Missing.Value, System.Reflection.Missing.Value, 1, System.Reflection.Missing.Value, sPrinterName, System.Reflection.Missing.Value, True, System.Reflection.Missing.Value)
                    End If

                Catch ex As Exception
                    Throw ex
                Finally
                    ' Each worksheet is released at the end of its own iteration, so a failure on
                    ' sheet 3 still releases sheet 3 before the error leaves the loop.
                    If Not (worksheet Is Nothing) Then
                        Try
                        Catch ignored1 As Exception
                        Finally
                            Marshal.ReleaseComObject(worksheet)
                        End Try
                    End If
                End Try
            Next i
        Catch ex As Exception
            Throw ex
        Finally
            ' The COM objects are released in the reverse order of acquisition, each in its own
            ' Finally, so a failing Close or Quit still releases the object and Excel can end.
            If Not (worksheets Is Nothing) Then
                Try
                Catch ignored2 As Exception
                Finally
                    Marshal.ReleaseComObject(worksheets)
                End Try
            End If

            If Not (workbook Is Nothing) Then
                Try
                    workbook.Close()
                Catch ignored3 As Exception
                Finally
                    Marshal.ReleaseComObject(workbook)

                End Try
            End If
            If Not (workbooks Is Nothing) Then
                Try
                    workbooks.Close()
                Catch ignored4 As Exception
                Finally
                    Marshal.ReleaseComObject(workbooks)
                End Try
            End If

            If Not (app Is Nothing) Then
                Try
                    app.Quit()
                Catch ignored5 As Exception
                Finally
                    Marshal.ReleaseComObject(app)
                End Try
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Clears only the caller's reference through ByRef; the stream behind the workbook stays in
    ''' fsList until sTerm.
    ''' </summary>
    Public Sub sCloseFile(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook)
        On Error GoTo ErrHand

        If rPobjFile IsNot Nothing Then
            rPobjFile = Nothing
        End If

ErrExit:
        Exit Sub
ErrHand:
        Call ErrAction("sCloseFile")
        Resume ErrExit

    End Sub

    ''' <summary>
    ''' Copies a sheet within the destination workbook under vPstrPageDst and places it just after
    ''' vPstrPrepageDst.
    ''' </summary>
    Public Function sCopyPage(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFileDst As XLWorkbook, ByVal vPstrPageDst As String, ByVal vPstrPrepageDst As String, _
                              ByRef rPobjFileSrc As XLWorkbook, ByVal vPstrPageSrc As String) As Boolean
        On Error GoTo ErrHand

        ' Position is 1-based, so Position + 1 puts the copy right behind the named sheet; for
        ' example, after sheet 2 the copy becomes sheet 3.
        rPobjFileDst.Worksheet(vPstrPageSrc).CopyTo(rPobjFileDst, vPstrPageDst, rPobjFileDst.Worksheet(vPstrPrepageDst).Position + 1)

        Dim newPageSetup As IXLPageSetup = rPobjFileDst.Worksheet(vPstrPageDst).PageSetup


        ''////とりあえず適当に
        If newPageSetup.Scale < 100 Then
            ' Fits the page to one page wide with no limit on height; a scale of 100 or more is
            ' left as it is.
            newPageSetup.FitToPages(1, 0)
        End If

        sCopyPage = True     'normal return
ErrExit:
        Exit Function
ErrHand:
        ' Errors here are logged under the name CmdNewPage, not sCopyPage.
        Call ErrAction("CmdNewPage")
        Resume ErrExit

    End Function


    ''' <summary>
    ''' Each call builds a new, independent workbook from the file sOpenFile opened last, keeps only
    ''' a copy of one sheet for saving, and registers it in srcMap.
    ''' </summary>
    Public Function sCopyPageNewFile(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFileDst As XLWorkbook, ByVal vPstrPageDst As String, ByRef rPobjFileSrc As XLWorkbook, ByVal vPstrPageSrc As String) As Boolean
        On Error GoTo ErrHand

        ' A second stream on the same file, opened read-only and shared; it is kept in fsList for
        ' sTerm like the one from sOpenFile.
        Dim fs As New FileStream(lastFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        rPclsApp.fsList.Add(fs)
        rPobjFileDst = New ClosedXML.Excel.XLWorkbook(fs, XLEventTracking.Disabled)

        Dim srcSheet As IXLWorksheet = rPobjFileDst.Worksheet(vPstrPageSrc)
        ' The copy goes to the end of the new workbook, which at this point holds only the
        ' template's sheets.
        srcSheet.CopyTo(rPobjFileDst, vPstrPageDst)

        '2015/6/16bug fix
        Dim copiedSheet As IXLWorksheet = rPobjFileDst.Worksheet(vPstrPageDst)

        ' Repeat-at-top rows are copied explicitly. Both bounds must be positive; And evaluates
        ' both sides, so this holds whether or not the first is zero.
        If srcSheet.PageSetup.FirstRowToRepeatAtTop > 0 And srcSheet.PageSetup.LastRowToRepeatAtTop > 0 Then
            copiedSheet.PageSetup.SetRowsToRepeatAtTop(srcSheet.PageSetup.FirstRowToRepeatAtTop, srcSheet.PageSetup.LastRowToRepeatAtTop)
        End If
        Dim newPageSetup As IXLPageSetup = rPobjFileDst.Worksheet(vPstrPageDst).PageSetup

        ''////とりあえず適当に
        If newPageSetup.Scale < 100 Then
            newPageSetup.FitToPages(1, 0)
        End If

        'delete page
        Dim delPageList As New ArrayList
        ' Every sheet except the copy, the source included, is listed for sSaveFile to delete.
        For Each p As IXLWorksheet In rPobjFileDst.Worksheets
            If Not vPstrPageDst.Equals(p.Name) Then
                delPageList.Add(p.Name)
            End If
        Next

        ' The key is the newly made workbook, so it is unique for each call; sSaveFile later
        ' empties its list.
        rPclsApp.srcMap.Add(rPobjFileDst, delPageList)

        sCopyPageNewFile = True     'normal return
ErrExit:
        Exit Function
ErrHand:
        Call ErrAction("CmdNewPage")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Renames a sheet; an unknown old name or a name already in use fails, is logged, and returns
    ''' False.
    ''' </summary>
    Public Function sPageName(ByRef rPclsApp As z0xlsInfo,
                              ByRef rPobjFile As XLWorkbook,
                              ByVal vPstrNewPage As String,
                              ByVal vPstrOldPage As String) As Boolean
        On Error GoTo ErrHand

        Dim wsPage As IXLWorksheet

        wsPage = rPobjFile.Worksheet(vPstrOldPage)
        wsPage.Name = vPstrNewPage

        sPageName = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sPageName")
        Resume ErrExit

    End Function


    ''' <summary>
    ''' Reads the CSV in the system's default encoding, the one PrintLine wrote it in, with quoted
    ''' fields and trimmed whitespace. Each record goes to one row, starting at the given row and
    ''' column. For example, a start of 5,2 puts the first record in B5, C5 and so on.
    ''' </summary>
    Public Function sImport(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngStartRow As Integer, ByVal vPlngStartCol As Integer, ByVal vPstrFileName As String) As Boolean
        Dim wsPage As IXLWorksheet

        wsPage = rPobjFile.Worksheet(vPstrPage)

        Dim parser As New TextFieldParser(vPstrFileName, System.Text.Encoding.Default)
        parser.TextFieldType = FieldType.Delimited

        parser.Delimiters = New String() {","}
        parser.HasFieldsEnclosedInQuotes = True
        parser.TrimWhiteSpace = True

        Try
            ' r starts one row above the start row and grows before each record, so the first
            ' record lands on vPlngStartRow itself.
            Dim r As Integer = vPlngStartRow - 1
            Do Until parser.EndOfData
                r = r + 1
                Dim fields As String() = parser.ReadFields()
                ' The column is reset for each record, so every row begins at vPlngStartCol
                ' however many fields the previous one had.
                Dim l As Integer = vPlngStartCol - 1
                For Each cell As String In fields
                    Try
                        l = l + 1
                        Dim i As Decimal = 0
                        ' Decimal.TryParse uses the current culture and allows group separators,
                        ' so a quoted "1,234" lands as the number 1234. A field starting with "=",
                        ' as getCsvString writes text, is a formula as in sSetValue. Other non-empty
                        ' fields get a leading apostrophe.
                        If Decimal.TryParse(cell, i) Then
                            wsPage.Cell(r, l).Value = i
                        ElseIf Left(cell, 1) = "=" Then
                            wsPage.Cell(r, l).FormulaR1C1 = cell
                        Else
                            If Not String.IsNullOrEmpty(cell) Then
                                wsPage.Cell(r, l).Value = "'" & cell
                            Else
                                ' An empty field still writes an empty value, which clears what
                                ' the template held in that cell.
                                wsPage.Cell(r, l).Value = cell
                            End If
                        End If
                    Catch ex As Exception
                        ' A failing cell is logged here and again by the outer handler before the
                        ' error reaches the caller, and the import stops at that cell.
                        z0logger.debug(ex.Message)
                        Throw ex
                    End Try
                Next
            Loop
        Catch ex As Exception

            z0logger.debug(ex.Message)
            Throw ex
        Finally
            ' Closed on every path, so a failed import does not keep the file open.
            parser.Close()
        End Try
        Return True

    End Function

    ''' <summary>
    ''' The destination corners set the size of the copy; the source start gives only the offset.
    ''' For example, destination rows 5 to 6 and columns 2 to 3 with a source start of 10,1 copy
    ''' (10,1) to (5,2) and (11,2) to (6,3). An end below its start copies nothing.
    ''' </summary>
    Public Function sCopyFormat(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFileDst As XLWorkbook, ByVal vPstrPageDst As String, ByVal vPlngDstStartRow As Integer, ByVal vPlngDstStartCol As Integer, _
                                ByVal vPlngDstEndRow As Integer, ByVal vPlngDstEndCol As Integer, ByRef rPobjFileSrc As XLWorkbook, ByVal vPstrPageSrc As String, _
                                ByVal vPlngSrcStartRow As Integer, ByVal vPlngSrcStartCol As Integer, ByVal vPlngSrcEndRow As Integer, ByVal vPlngSrcEndCol As Integer) As Boolean
        On Error GoTo ErrHand

        Dim wsSrc As IXLWorksheet = rPobjFileSrc.Worksheet(vPstrPageSrc)
        Dim wsDst As IXLWorksheet = rPobjFileDst.Worksheet(vPstrPageDst)

        ' Each destination cell takes the style of the cell at the same offset in the source
        ' rectangle.
        For r As Integer = 0 To vPlngDstEndRow - vPlngDstStartRow
            For c As Integer = 0 To vPlngDstEndCol - vPlngDstStartCol
                wsDst.Cell(vPlngDstStartRow + r, vPlngDstStartCol + c).Style = wsSrc.Cell(vPlngSrcStartRow + r, vPlngSrcStartCol + c).Style
            Next
        Next

        sCopyFormat = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sCopyFormat")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Copies the row style, the height and the per-cell styles of columns 1 to the last used
    ''' source column. The source row advances with the destination row: destination 10..12 taken
    ''' from source 3 reads rows 3, 4 and 5. Past the last source row it starts again at the first,
    ''' so a detail block is repeated.
    ''' </summary>
    Public Function sCopyFormatRow(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFileDst As XLWorkbook, ByVal vPstrPageDst As String, ByVal vPlngDstStartRow As Integer, ByVal vPlngDstEndRow As Integer, _
                                   ByRef rPobjFileSrc As XLWorkbook, ByVal vPstrPageSrc As String, ByVal vPlngSrcStartRow As Integer, ByVal vPlngSrcEndRow As Integer) As Boolean
        On Error GoTo ErrHand

        Dim wsSrc As IXLWorksheet
        Dim wsDst As IXLWorksheet
        Dim lngUseCol As Integer = 0

        wsSrc = rPobjFileSrc.Worksheet(vPstrPageSrc)
        wsDst = rPobjFileDst.Worksheet(vPstrPageDst)

        Dim srcRange As IXLRange = wsSrc.RangeUsed()
        ' An empty source sheet leaves lngUseCol at 0, so only the row style and height are
        ' copied.
        If (srcRange IsNot Nothing) Then lngUseCol = srcRange.RangeAddress.LastAddress.ColumnNumber

        Dim rowIdxSrc As Integer = vPlngSrcStartRow
        For rowIdxDst As Integer = vPlngDstStartRow To vPlngDstEndRow

            ' Only merges that begin on the current source row are taken, collected before the
            ' destination row is touched.
            Dim srcMergeRanges As New ArrayList
            For Each srcMerge As IXLRange In wsSrc.MergedRanges
                If srcMerge.RangeAddress.FirstAddress.RowNumber = rowIdxSrc Then
                    srcMergeRanges.Add(srcMerge)
                End If
            Next

            'rowCopy
            wsDst.Row(rowIdxDst).Style = wsSrc.Row(rowIdxSrc).Style
            wsDst.Row(rowIdxDst).Height = wsSrc.Row(rowIdxSrc).Height

            If lngUseCol > 0 Then
                For c As Integer = 1 To lngUseCol
                    wsDst.Row(rowIdxDst).Cell(c).Style = wsSrc.Row(rowIdxSrc).Cell(c).Style
                Next
            End If

            'mergeList
            Dim dstMergeRanges As New ArrayList
            ' Destination merges are read after the styles are copied, so merges already on the
            ' destination row are found.
            For Each dstMerge As IXLRange In wsDst.MergedRanges
                If dstMerge.RangeAddress.FirstAddress.RowNumber = rowIdxDst Then
                    dstMergeRanges.Add(dstMerge)
                End If
            Next

            'unmerge
            For Each srcMerge As IXLRange In srcMergeRanges
                Dim blnAlreadyExist As Boolean = False
                For Each dstMerge As IXLRange In dstMergeRanges
                    ' A destination merge is matched by its first column only, whatever its width.
                    If srcMerge.RangeAddress.FirstAddress.ColumnNumber = dstMerge.RangeAddress.FirstAddress.ColumnNumber Then
                        blnAlreadyExist = True
                        Exit For
                    End If
                Next
                ' Such a merge is skipped, and the row's other merges are still added.
                If blnAlreadyExist = True Then
                    Continue For
                End If
                ' The merge is made on the destination row alone, over the source merge's columns,
                ' even when the source merge spans several rows.
                wsDst.Range(rowIdxDst, srcMerge.RangeAddress.FirstAddress.ColumnNumber, rowIdxDst, srcMerge.RangeAddress.LastAddress.ColumnNumber).Merge(False)
            Next
            rowIdxSrc = rowIdxSrc + 1
            ' Wraps the source row: destination rows 10 to 14 from source rows 3 to 4 read 3, 4,
            ' 3, 4, 3.
            If rowIdxSrc > vPlngSrcEndRow Then rowIdxSrc = vPlngSrcStartRow
        Next

        sCopyFormatRow = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sCopyFormatRow")
        Resume ErrExit
    End Function

    Public Function sCopyFormatCol(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFileDst As XLWorkbook, ByVal vPstrPageDst As String, ByVal vPlngDstStartCol As Integer, ByVal vPlngDstEndCol As Integer, _
                                   ByRef rPobjFileSrc As XLWorkbook, ByVal vPstrPageSrc As String, ByVal vPlngSrcStartCol As Integer, ByVal vPlngSrcEndCol As Integer) As Boolean
        On Error GoTo ErrHand

        Dim wsSrc As IXLWorksheet = rPobjFileSrc.Worksheet(vPstrPageSrc)
        Dim wsDst As IXLWorksheet = rPobjFileDst.Worksheet(vPstrPageDst)
        Dim lngUseRow As Integer = 0

        ' As sCopyFormatRow does for rows: the column style and width, then the styles of its
        ' cells down to the last used source row. The source column advances with the destination
        ' and starts again at the first after the last.
        Dim srcRange As IXLRange = wsSrc.RangeUsed()
        If (srcRange IsNot Nothing) Then lngUseRow = srcRange.RangeAddress.LastAddress.RowNumber

        ' For example, destination columns 4 to 6 from source columns 2 to 3 read columns 2, 3 and
        ' 2; an empty source sheet leaves lngUseRow at 0 and copies only the column style and
        ' width.
        Dim colIdxSrc As Integer = vPlngSrcStartCol
        For colIdxDst As Integer = vPlngDstStartCol To vPlngDstEndCol
            wsDst.Column(colIdxDst).Style = wsSrc.Column(colIdxSrc).Style
            wsDst.Column(colIdxDst).Width = wsSrc.Column(colIdxSrc).Width
            For r As Integer = 1 To lngUseRow
                wsDst.Cell(r, colIdxDst).Style = wsSrc.Cell(r, colIdxSrc).Style
            Next
            colIdxSrc = colIdxSrc + 1
            If colIdxSrc > vPlngSrcEndCol Then colIdxSrc = vPlngSrcStartCol
        Next

        sCopyFormatCol = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sCopyFormatCol")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' True only when the cell's style carries number format id 49; sSetValue then stores the value
    ''' as text.
    ''' </summary>
    Private Function isStringFormat(ByVal oCell As IXLCell) As Boolean
        Dim rc As Boolean = False

        Dim oStyle As IXLStyle = oCell.Style
        If oStyle IsNot Nothing Then
            If oStyle.NumberFormat IsNot Nothing Then
                If oStyle.NumberFormat.NumberFormatId() = 49 Then
                    rc = True
                End If
            End If
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Writes a string to one cell, choosing its kind: empty input clears the cell, and otherwise
    ''' the checks run in the order below.
    ''' </summary>
    Public Function sSetValue(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal vPstrValue As String) As Boolean
        On Error GoTo ErrHand

        Dim r As IXLCell = rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol)
        Dim i As Decimal = 0
        If (String.IsNullOrEmpty(vPstrValue)) Then
            r.Value = vPstrValue
        Else
            ' The format check runs before the number check, so "007" on such a cell is stored as
            ' the text "'007", while on any other cell it becomes the number 7.
            If (isStringFormat(r)) Then
                r.Value = "'" & vPstrValue
            ElseIf Decimal.TryParse(vPstrValue, i) Then
                r.Value = i
            Else
                ' The value is non-empty here, so Substring(0, 1) always has a character to read.
                If vPstrValue.Substring(0, 1).Equals("=") Then
                    r.FormulaR1C1 = vPstrValue
                Else
                    r.Value = vPstrValue
                End If
            End If
        End If
        sSetValue = True     'normal return
ErrExit:
        Exit Function
ErrHand:
        Call ErrAction("sSetValue")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' vPstrValue is "red,green,blue", for example "255,0,0" for red. An empty string leaves the
    ''' fill unchanged; fewer than three parts or a part that is not a number is logged and returns
    ''' False.
    ''' </summary>
    Public Function sSetBgcolor(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal vPstrValue As String) As Boolean

        Dim a() As String
        On Error GoTo ErrHand

        If vPstrValue <> "" Then
            a = vPstrValue.Split(","c)
            rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol).Style.Fill.BackgroundColor = XLColor.FromArgb(CInt(a(0)), CInt(a(1)), CInt(a(2)))
        End If

        sSetBgcolor = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sSetBgcolor")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' The formula is read in R1C1 notation, so "=R[-1]C" refers to the cell directly above.
    ''' </summary>
    Public Function sSetFormula(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal vPstrValue As String) As Boolean
        On Error GoTo ErrHand
        rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol).FormulaR1C1 = vPstrValue
        sSetFormula = True     'normal return

ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sSetFormula")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Draws thin borders on the rectangle from the start to the end cell; every border drawn is
    ''' thin whatever style, weight or color index is passed.
    ''' </summary>
    Public Function sSetBorder(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String,
                               ByVal vPlngStartRow As Integer,
                               ByVal vPlngStartCol As Integer,
                               ByVal vPlngEndRow As Integer,
                               ByVal vPlngEndCol As Integer,
                               ByVal vPstrLines As String,
                               ByVal vPlngLineStyle As Integer,
                               ByVal vPlngWeight As Integer,
                               ByVal vPlngColorIndex As Integer) As Boolean
        Dim wsPage As IXLWorksheet = Nothing
        Dim frmRng As IXLRange = Nothing
        Dim i As Integer

        On Error GoTo ErrHand
        Dim borderStyle As XLBorderStyleValues = XLBorderStyleValues.Thin
        'Bad but, only support thin border

        wsPage = rPobjFile.Worksheet(vPstrPage)
        ' Each character of vPstrLines switches one border: position 1 top, 2 left, 3 bottom, 4
        ' right, and both 5 and 6 the inside borders. For example, "1010" draws the top and bottom
        ' only.
        For i = 1 To 6
            frmRng = wsPage.Range(wsPage.Cell(vPlngStartRow, vPlngStartCol), wsPage.Cell(vPlngEndRow, vPlngEndCol))
            ' Mid returns an empty string past the end, so a shorter string such as "11" leaves
            ' the remaining borders off without error.
            If Mid(vPstrLines, i, 1) = "1" Then
                Select Case i

                    Case 1
                        frmRng.Style.Border.SetTopBorder(borderStyle)
                    Case 2
                        frmRng.Style.Border.SetLeftBorder(borderStyle)
                    Case 3
                        frmRng.Style.Border.SetBottomBorder(borderStyle)
                    Case 4
                        frmRng.Style.Border.SetRightBorder(borderStyle)
                    Case 5
                        frmRng.Style.Border.SetInsideBorder(borderStyle)
                    Case 6
                        frmRng.Style.Border.SetInsideBorder(borderStyle)

                End Select
            End If
            frmRng = Nothing
        Next i
        wsPage = Nothing
        sSetBorder = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sSetBorder")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' vPlngPos picks the left, centre or right part of the header, as lsetHeaderFooter maps it.
    ''' </summary>
    Public Function sSetHeader(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPos As Integer, ByVal vPstrValue As String) As Boolean
        On Error GoTo ErrHand

        Call lsetHeaderFooter(rPobjFile.Worksheet(vPstrPage).PageSetup.Header, vPlngPos, vPstrValue)

        sSetHeader = True     'normal return
ErrExit:
        Exit Function
ErrHand:
        Call ErrAction("sSetHeader")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Same as sSetHeader, applied to the footer.
    ''' </summary>
    Public Function sSetFooter(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPos As Integer, ByVal vPstrValue As String) As Boolean
        On Error GoTo ErrHand

        Call lsetHeaderFooter(rPobjFile.Worksheet(vPstrPage).PageSetup.Footer, vPlngPos, vPstrValue)

        sSetFooter = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sSetFooter")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Position 1, 2 and 3 is the left, centre and right part, which gets the text in place of
    ''' what it held. Any other position changes nothing.
    ''' </summary>
    Private Sub lsetHeaderFooter(ByVal rPobjHF As IXLHeaderFooter, ByVal vPlngPos As Integer, ByVal vPstrValue As String)
        Dim item As IXLHFItem = Nothing

        Select Case vPlngPos
            Case 1
                item = rPobjHF.Left
            Case 2
                item = rPobjHF.Center
            Case 3
                item = rPobjHF.Right
        End Select
        If item IsNot Nothing Then
            item.Clear(XLHFOccurrence.AllPages)
            item.AddText(vPstrValue, XLHFOccurrence.AllPages)
        End If
    End Sub

    Public Function sVPageBreak(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPosCol As Integer) As Boolean
        On Error GoTo ErrHand
        ' The break is added after the previous column, so vPlngPosCol starts a new page. Column 1
        ' or lower adds nothing.
        If vPlngPosCol > 1 Then
            rPobjFile.Worksheet(vPstrPage).PageSetup().ColumnBreaks.Add(vPlngPosCol - 1)
        End If
        sVPageBreak = True     'normal return
ErrExit:
        Exit Function
ErrHand:
        Call ErrAction("sVPageBreak")
        Resume ErrExit
    End Function

    ''' <summary>
    ''' As in sVPageBreak, the break goes after the previous row, so row 10 starts a new page; row 1
    ''' or lower adds nothing.
    ''' </summary>
    Public Function sHPageBreak(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPosRow As Integer) As Boolean
        On Error GoTo ErrHand
        If vPlngPosRow > 1 Then
            rPobjFile.Worksheet(vPstrPage).PageSetup().RowBreaks.Add(vPlngPosRow - 1)
        End If

        sHPageBreak = True     'normal return
ErrExit:
        Exit Function
ErrHand:
        Call ErrAction("sHPageBreak")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' The number the sheet's first printed page carries, which header and footer page numbers
    ''' count from.
    ''' </summary>
    Public Function sSetFirstPageNumber(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPageNo As Integer) As Boolean
        On Error GoTo ErrHand
        rPobjFile.Worksheet(vPstrPage).PageSetup.FirstPageNumber = vPlngPageNo
        sSetFirstPageNumber = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sSetFirstPageNumber")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Returns the number of the last used row, not a count of rows. It has no error handler, so an
    ''' exception, for example on a sheet with no used rows, reaches the caller.
    ''' </summary>
    Public Function sGetLineCount(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String) As Integer

        Return rPobjFile.Worksheet(vPstrPage).LastRowUsed().RowNumber
    End Function

    ''' <summary>
    ''' The workbook arrives as Object and is cast to XLWorkbook; only used columns are widened or
    ''' narrowed to fit their content.
    ''' </summary>
    Public Function sSetCellsFit(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFileSrc As Object, ByRef vPstrPage As String) As Boolean
        On Error GoTo ErrHand

        CType(rPobjFileSrc, XLWorkbook).Worksheet(vPstrPage).ColumnsUsed().AdjustToContents()

        sSetCellsFit = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sSetCellsFit")
        Resume ErrExit
    End Function

    ''' <summary>
    ''' Returns the cell value converted to String; on an error it is logged and the result stays
    ''' Nothing.
    ''' </summary>
    Public Function sGetValue(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer) As String
        On Error GoTo ErrHand
        sGetValue = rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol).Value

ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sGetValue")
        Resume ErrExit

    End Function


    ''' <summary>
    ''' The last two arguments are sizes, not end positions: a start of 2,3 with sizes 2 and 4
    ''' merges rows 2 to 3 and columns 3 to 6.
    ''' </summary>
    Public Function sMergeCells(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFileDst As Object, ByVal vPstrPageDst As String, ByVal vPlngStartRow As Integer, ByVal vPlngStartCol As Integer, ByVal vPlngMergeRowSize As Integer, ByVal vPlngMergeColSize As Integer) As Boolean
        On Error GoTo ErrHand

        CType(rPobjFileDst, XLWorkbook).Worksheet(vPstrPageDst).Range(vPlngStartRow, vPlngStartCol, vPlngStartRow + vPlngMergeRowSize - 1, vPlngStartCol + vPlngMergeColSize - 1).Merge()

        sMergeCells = True     'normal return
ErrExit:
        Exit Function

ErrHand:
        Call ErrAction("sMergeCells")
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Adds the picture file free-floating at the top-left corner of the given cell. Any error,
    ''' such as a missing file, is swallowed and True is still returned.
    ''' </summary>
    Public Function sAddImage(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal dbl_add_x As Double, ByVal dbl_add_y As Double, ByVal dbl_size_x As Double, ByVal dbl_size_y As Double, ByVal str_imageFilename As String) As Boolean
        Try
            Dim wsPage As IXLWorksheet = rPobjFile.Worksheet(vPstrPage)
            Dim picture As Drawings.IXLPicture = wsPage.AddPicture(str_imageFilename)
            picture.Placement = Drawings.XLPicturePlacement.FreeFloating
            Dim r As IXLCell = rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol)
            ' MoveTo with a cell anchors the picture's corner to that cell without changing its
            ' size.
            picture.MoveTo(r)
        Catch ex As Exception
            'ロゴの値がないと起こりうる
        End Try

        Return True
    End Function

    Public Function sAddOleObject(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal dbl_add_x As Double, ByVal dbl_add_y As Double, ByVal dbl_size_x As Double, ByVal dbl_size_y As Double, ByVal str_imageFilename As String) As Boolean
        Try
            ' Placed at the cell as a picture is.
            Call sAddImage(rPclsApp, rPobjFile, vPstrPage, vPlngPosRow, vPlngPosCol, dbl_add_x, dbl_add_y, dbl_size_x, dbl_size_y, str_imageFilename)
        Catch ex As Exception
        End Try
        Return True
    End Function
    Public Function sShowImage(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPstrImgId As String, ByVal blnVisible As Boolean) As Boolean

        Try
            Dim wsPage As IXLWorksheet = rPobjFile.Worksheet(vPstrPage)
            ' ClosedXML pictures have no hidden state, so a hidden picture is deleted from this
            ' sheet. An unknown id changes nothing.
            If Not blnVisible And wsPage.Pictures.Contains(vPstrImgId) Then
                wsPage.Pictures.Delete(vPstrImgId)
            End If
        Catch ex As Exception
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Turns single characters of the cell's text to superscript.
    ''' </summary>
    Public Function sSuperFont(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook, ByVal vPstrPage As String, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal vPstrIndexes As String) As Boolean
        Try
            If (String.IsNullOrEmpty(vPstrIndexes)) Then Return True
            ' The positions are 1-based characters of the cell's text, separated by ",".
            Dim rt As IXLRichText = rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol).RichText
            For Each strPos As String In vPstrIndexes.Split(","c)
                ' For example, "1,3" raises the first and third characters. A position past the
                ' text or a part that is not a number stops the loop there; earlier positions stay
                ' raised and True is still returned.
                rt.Substring(CInt(strPos) - 1, 1).VerticalAlignment = XLFontVerticalTextAlignmentValues.Superscript
            Next

        Catch ex As Exception
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Excel opens the saved file read-only, as sPrintFileWithPrinterId does, and exports it as
    ''' PDF to vPstrFileName. The objects are not released: under Mono ReleaseComObject refuses
    ''' what is not a real COM object.
    ''' </summary>
    Public Function sExportPdf(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As Object, ByVal vPstrFileName As String) As Boolean
        Dim app As New Excel.Application()
        ' The path comes from the save_filename property, so sSaveFile must run first, and the PDF
        ' shows the saved file, not later in-memory changes.
        Dim book As Excel.Workbook = app.Workbooks.Open(CType(rPobjFile, XLWorkbook).CustomProperty("save_filename").Value, System.Reflection.Missing.Value, True)

        book.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, vPstrFileName)
        book.Close()
        app.Quit()
        Return True
    End Function

End Class

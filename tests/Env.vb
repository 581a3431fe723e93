<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A report folder for one test, made the current folder, with app.ini, its settings file and the
''' template T01.xlsx: sheet "tpl" (head rows 1-2, detail rows 3-4, column B 20 wide) and sheet
''' "memo". Scripts run as the start runs them.
''' </summary>
Module Env
    Public Const DbConnection As String = "Host=127.0.0.1;Port=55432;Username=postgres;Database=postgres"
    Public ReadOnly Yellow As XLColor = XLColor.FromArgb(255, 255, 0)
    Public ReadOnly Green As XLColor = XLColor.FromArgb(0, 128, 0)
    ''' <summary>A 1x1 PNG.</summary>
    Public ReadOnly Png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNkYPhfDwAChwGA60e6kgAAAABJRU5ErkJggg==")

    Function NewReport(Optional ByVal dbconnection As String = DbConnection, Optional ByVal extra As String = "") As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "torrelio-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Directory.SetCurrentDirectory(dir)
        File.WriteAllText("app.ini", "[config]" & vbLf & "path=./" & vbLf & "filename=settings.ini" & vbLf)
        File.WriteAllText("settings.ini", "[config]" & vbLf & extra & vbLf & "rptpath=" & vbLf & "rptsrcpath=" & vbLf & "rptworkpath=" & vbLf &
                          "rptfileext=xlsx" & vbLf & "reptool.dir=" & vbLf & "dbconnection=" & dbconnection & vbLf)
        File.WriteAllText("T01.def", "[define]" & vbLf & "org=tpl" & vbLf & "[name]" & vbLf & "head=1,1,2,3" & vbLf & "body=3,1,4,3" & vbLf)
        Using book As New XLWorkbook()
            Dim ws As IXLWorksheet = book.AddWorksheet("tpl")
            ws.Cell(1, 1).Value = "title"
            ws.Row(3).Style.Fill.BackgroundColor = Yellow
            ws.Row(4).Style.Fill.BackgroundColor = Green
            ws.Column(2).Width = 20
            ws.Cell(3, 2).Value = "detail"
            ws.Cell(3, 2).Style.Font.Bold = True
            book.AddWorksheet("memo")
            book.SaveAs("T01.xlsx")
        End Using
        Return dir
    End Function

    ''' <summary>
    ''' Writes the script T01.properties and runs its Main section with the params as the start
    ''' joins them. Gives Nothing on success, else the tool's last error.
    ''' </summary>
    Function Run(ByVal script As String, ByVal ParamArray params() As String) As String
        Dim utils As New z0repUtils
        Dim strParams As String = String.Empty
        Dim tool As New z0repTool

        File.WriteAllText("T01.properties", script, Text.Encoding.GetEncoding("shift-jis"))
        For Each p As String In params
            strParams = utils.addParam(strParams, p)
        Next
        tool.setParameters(strParams)
        If tool.doPrint(New z0main("T01")) Then Return Nothing
        Return tool.getLastError()
    End Function

    ''' <summary>
    ''' A Main section that opens one page of the template, runs the lines and previews it
    ''' without showing it.
    ''' </summary>
    Function Page(ByVal lines As String, Optional ByVal pageopen As String = "pageopen", Optional ByVal printreport As String = "printreport(1,false)") As String
        Return "[Main]" & vbLf & "deforgpage(org)" & vbLf & "defheadarea(head)" & vbLf & "defbodyarea(body)" & vbLf &
               pageopen & vbLf & lines & vbLf & "pageclose" & vbLf & printreport & vbLf
    End Function

    ''' <summary>The saved workbooks, in name order.</summary>
    Function Saved() As String()
        Return Directory.GetFiles(".", "T01_*.xlsx").OrderBy(Function(f) f).ToArray()
    End Function

    ''' <summary>The first sheet of the one saved workbook.</summary>
    Function Sheet() As IXLWorksheet
        Return New XLWorkbook(Saved().Single()).Worksheet(1)
    End Function
End Module

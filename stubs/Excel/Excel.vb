' Stand-in for Microsoft.Office.Interop.Excel: Excel is a host program that does not run here.
' Only the members that z0xls calls. A workbook is read with ClosedXML, PrintOut records each
' printed sheet as a line in the spool file excel-spool.txt of the current folder, and
' ExportAsFixedFormat writes a plain PDF, one page per sheet with its cell values as text.

Public Enum XlFixedFormatType
    xlTypePDF = 0
End Enum

Public Class Application
    Public AlertBeforeOverwriting As Boolean
    Public DisplayAlerts As Boolean
    Public ScreenUpdating As Boolean
    Public ReadOnly Property Workbooks As New Workbooks

    Public Sub Quit()
    End Sub
End Class

Public Class Workbooks
    ''' <summary>
    ''' Options are Excel's optional arguments after the file name; the file is only read.
    ''' </summary>
    Public Function Open(ByVal Filename As String, ByVal ParamArray Options() As Object) As Workbook
        Return New Workbook(Filename)
    End Function

    Public Sub Close()
    End Sub
End Class

Public Class Workbook
    Public ReadOnly Property Worksheets As New Sheets

    Friend Sub New(ByVal Filename As String)
        Using book As New ClosedXML.Excel.XLWorkbook(Filename)
            For Each sheet In book.Worksheets
                Worksheets.Items.Add(New Worksheet(Filename, sheet.Name,
                    sheet.RowsUsed().Select(Function(row) String.Join(" ", row.CellsUsed().Select(Function(cell) cell.GetString())))))
            Next
        End Using
    End Sub

    Public Sub Close()
    End Sub

    ''' <summary>
    ''' Writes a PDF with one page per sheet, its used rows as lines of text in Helvetica.
    ''' Characters outside Latin-1 come out as "?".
    ''' </summary>
    Public Sub ExportAsFixedFormat(ByVal Type As XlFixedFormatType, ByVal Filename As String, ByVal ParamArray Options() As Object)
        Dim pdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim objects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
        Dim kids As New List(Of String)
        Dim offsets As New List(Of Integer)

        For Each sheet As Worksheet In Worksheets.Items
            Dim content As String = "BT /F1 10 Tf 12 TL 40 800 Td" & String.Concat(sheet.Lines.Select(Function(line) " (" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")) & " ET"
            objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (objects.Count + 2) & " 0 R >>")
            kids.Add(objects.Count & " 0 R")
            objects.Add("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream")
        Next
        objects(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & kids.Count & " >>"
        For i As Integer = 0 To objects.Count - 1
            offsets.Add(pdf.Length)
            pdf.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref As Integer = pdf.Length
        pdf.Append("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset As Integer In offsets
            pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        IO.File.WriteAllText(Filename, pdf.ToString(), Text.Encoding.GetEncoding(28591))
    End Sub
End Class

Public Class Sheets
    Friend ReadOnly Items As New List(Of Worksheet)

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    ''' <summary>
    ''' 1-based, as Excel's collections are.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Object
        Get
            Return Items(CInt(Index) - 1)
        End Get
    End Property
End Class

Public Class Worksheet
    Private ReadOnly lvstr_book As String
    Friend ReadOnly Name As String
    Friend ReadOnly Lines As List(Of String)

    Friend Sub New(ByVal book As String, ByVal name As String, ByVal lines As IEnumerable(Of String))
        lvstr_book = book
        Me.Name = name
        Me.Lines = lines.ToList()
    End Sub

    ''' <summary>
    ''' Records the sheet as one line: the printer (or "default printer"), the workbook path and
    ''' the sheet name, separated by tabs.
    ''' </summary>
    Public Sub PrintOut(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Copies As Object = Nothing,
                        Optional ByVal Preview As Object = Nothing, Optional ByVal ActivePrinter As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing,
                        Optional ByVal Collate As Object = Nothing, Optional ByVal PrToFileName As Object = Nothing)
        Dim strPrinter As String = If(TypeOf ActivePrinter Is String, ActivePrinter, "default printer")
        IO.File.AppendAllText("excel-spool.txt", strPrinter & vbTab & lvstr_book & vbTab & Name & vbLf)
    End Sub
End Class

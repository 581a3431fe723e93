' Measures and cuts text by its Shift-JIS byte count, where half-width characters take one byte
' and full-width characters two: midValue, leftValue and rightValue all go through midByte, and
' length goes through lenByte. Delimited text is read either by field index (toknitem) or with a
' moving cursor (tokn). split builds its array from tokn, while str2array scans for the separator
' itself. Other helpers escape values as spreadsheet formula text for CSV, round doubles, wrap
' text to a byte width and read array bounds without raising errors.
Imports System.Text

Public Class z0string
    ''' <summary>
    ''' Counts the bytes the string takes in the named encoding, so with shift-jis "Aあ" gives 3.
    ''' </summary>
    Public Function lenByte(ByVal target As String, ByVal encType As String) As Long
        Return Encoding.GetEncoding(encType).GetByteCount(target)
    End Function
    ''' <summary>
    ''' Cuts by byte position. startPosition is 1-based, and a byteNum of 0 or one larger than what
    ''' remains takes everything to the end. With shift-jis, midByte("ABCDE",2,3) copies bytes 2 to
    ''' 4 and returns "BCD", while midByte("ABCDE",2,0) returns "BCDE".
    ''' </summary>
    Public Function midByte(ByVal target As String, ByVal startPosition As Integer, ByVal byteNum As Integer, ByVal encType As String) As String
        If target = "" Then Return ""
        '文字数を求める
        Dim iLen As Integer = Encoding.GetEncoding(encType).GetByteCount(target) - startPosition + 1
        '切り出し文字数
        If byteNum = 0 OrElse iLen < byteNum Then byteNum = iLen
        Dim encode As Encoding = Encoding.GetEncoding(encType)
        'エンコード
        Dim btOutByte As Byte() = CType(Array.CreateInstance(GetType(Byte), byteNum), Byte())
        '置換後用バイト配列
        '置換後用バイト配列へコピー(元のバイト配列、コピーはじめインデックス、コピー後バイト配列、コピー後ポインタ起点、コピーするバイト数)
        Array.Copy(encode.GetBytes(target), startPosition - 1, btOutByte, 0, byteNum)
        '元のエンコードで戻す
        '文字列に変換する'エンコード
        Dim returnString As String = encode.GetString(btOutByte)
        '終端のNULL文字除去
        If (Asc(Right(returnString, 1)) = 0) Then
            returnString = returnString.Substring(0, returnString.Length - 1)
        End If
        '２バイト文字の欠け
        ' The result is re-measured in bytes, and the last character, the half of a double-byte
        ' one, is dropped when that count is one more than byteNum.
        Dim returnLen As Integer = Encoding.GetEncoding(encType).GetByteCount(returnString)
        If byteNum = returnLen - 1 Then
            returnString = returnString.Substring(0, returnString.Length - 1)
        End If
        Return returnString
    End Function
    Public Function addParam(ByVal vPstrParam As String, Optional ByRef vPstrParamAdd As String = "") As String
        ' vbBack ends each appended parameter. addParam("a","b") returns "ab" & vbBack.
        addParam = vPstrParam & vPstrParamAdd & vbBack
    End Function
    ''' <summary>
    ''' Returns the field at zero-based index p_no with its spaces trimmed, or "" when the text has
    ''' fewer separators than p_no. toknitem(",","a, b ,c",1) skips past the first comma to " b ,c"
    ''' and returns "b".
    ''' </summary>
    Public Function toknitem(ByVal p_sep As String, ByVal p_bas As String, ByVal p_no As Integer) As String
        Dim target As String
        Dim W As String
        Dim no As Short
        Dim pos As Short

        toknitem = ""

        target = p_bas
        no = 0
        ' Each pass drops the text up to and including the first character of the next separator.
        ' Running out of separators ends the loop early with no still below p_no.
        Do While no < p_no
            pos = InStr(target, p_sep)
            If pos = 0 Then
                Exit Do
            Else
                target = Mid(target, pos + 1)
            End If
            no = no + 1
        Loop
        If no < p_no Then
            Exit Function
        End If
        pos = InStr(target, p_sep)
        If pos = 0 Then
            W = Trim(target)
        Else
            W = Trim(Left(target, pos - 1))
        End If
        toknitem = W
    End Function
    ''' <summary>
    ''' Reads one token starting at the 1-based p_pos and moves p_pos past the separator, or to 0
    ''' after the last token. For tokn(",","ab,cd",p) with p=1, it returns "ab" and sets p to 4; the
    ''' next call returns "cd" and sets p to 0. Tokens are not trimmed.
    ''' </summary>
    Public Function tokn(ByVal p_sep As String, ByVal p_bas As String, ByRef p_pos As Integer) As String
        Dim W As String
        Dim target As String
        Dim pos As Integer

        tokn = String.Empty

        ' A cursor of 0 or below, as left after the last token, yields "" and stays unchanged.
        If Not p_pos > 0 Then
            Exit Function
        End If
        target = Mid(p_bas, p_pos)
        pos = InStr(target, p_sep)
        If pos > 0 Then
            W = Left(target, pos - 1)
            p_pos = p_pos + (pos - 1) + Len(p_sep)
        Else
            W = target
            p_pos = 0
        End If
        tokn = W
    End Function
    ''' <summary>
    ''' Shift-JIS byte length, the width unit that rightValue, getMultiline and getDecimalLength
    ''' rely on.
    ''' </summary>
    Public Function length(ByVal p_src As String) As Integer
        length = lenByte(p_src, "shift-jis")
    End Function
    ''' <summary>
    ''' Replaces every occurrence and, because the parameter is ByRef, also rewrites the caller's
    ''' vPstrWords. The search resumes after the inserted text, so a replacement that contains the
    ''' search text is not replaced again: replace("aXbX","X","YY") gives "aYYbYY" after two passes.
    ''' </summary>
    Public Function replace(ByRef vPstrWords As String, ByRef vPstrtext1 As String, ByRef vPstrtext2 As String) As String
        Dim iPos As Integer
        Dim iPosMae As Object = 1
        Do While InStr(iPosMae, vPstrWords, vPstrtext1) <> 0
            iPos = InStr(iPosMae, vPstrWords, vPstrtext1)
            vPstrWords = Left(vPstrWords, iPos - 1) & vPstrtext2 & Mid(vPstrWords, iPos + Len(vPstrtext1))
            iPosMae = iPos + Len(vPstrtext2)
        Loop
        replace = vPstrWords
    End Function
    ''' <summary>
    ''' The comma is always inserted, so appending "x" to an empty string gives ",x".
    ''' </summary>
    Public Sub addCsv(ByRef vPstrCSV As String, ByVal vPstrCSV_Add As String)
        vPstrCSV = vPstrCSV & "," & vPstrCSV_Add
    End Sub
    ''' <summary>
    ''' Returns vPstrInit for DBNull or empty input. Otherwise it wraps the text as a spreadsheet
    ''' formula ="..." so that it is read as text: "a,b" becomes ="a"&amp;CHAR(44)&amp;"b", which
    ''' keeps the comma from splitting the CSV field.
    ''' </summary>
    Public Function getCsvString(ByRef vPstrDat As Object, Optional ByRef vPstrInit As String = "") As String
        getCsvString = vPstrInit
        If IsDBNull(vPstrDat) Then Exit Function
        If CStr(vPstrDat) = "" Then Exit Function

        Dim wk As String
        wk = CStr(vPstrDat)

        ' Quotes are escaped first because the later substitutions insert quote characters of
        ' their own, which a later quote pass would escape again.
        wk = replace(wk, """", """&CHAR(34)&""")  'ダブルクォーテーション
        wk = replace(wk, "J", """&CHAR(74)&""") '   Ｊいそんけいごマークに対応
        wk = replace(wk, ChrW(&H201C), """&""" & ChrW(&H201C) & """&""") 'Ｊいそんけいごマークに対応
        wk = replace(wk, ChrW(&H201D), ChrW(&H201D) & ChrW(&H201D)) '   Ｊきごういそんけいごマークに対応
        wk = replace(wk, ",", """&CHAR(44)&""")     'カンマ
        ' Only CRLF pairs become CHAR(10); a lone CR or LF stays in the text.
        wk = replace(wk, vbCrLf, """&CHAR(10)&""")  '改行はCHAR(10)関数を使います。

        getCsvString = "=""" & wk & """"
    End Function
    ''' <summary>
    ''' Uses the same DBNull and empty fallback as getCsvString, but the value passes through CStr
    ''' with no escaping.
    ''' </summary>
    Public Function getCsvNumber(ByRef vPstrDat As Object, Optional ByRef vPstrInit As String = "") As String
        getCsvNumber = vPstrInit
        If IsDBNull(vPstrDat) Then Exit Function
        If CStr(vPstrDat) = "" Then Exit Function
        getCsvNumber = CStr(vPstrDat)
    End Function
    ''' <summary>
    ''' Splits psData on a separator of any length into a zero-based array. Splitting "a::b" on "::"
    ''' gives "a" and "b", and a trailing separator, as in "a,", adds a final empty element.
    ''' </summary>
    Public Sub str2array(ByRef psArray() As String, ByRef psData As String, ByRef psSeparater As String)
        Dim piPos As Integer
        Dim piPos1 As Integer
        Dim psBuf As String
        Dim piIdx As Short

        piIdx = 0

        ReDim psArray(0)

        ' Empty data leaves the one-element array from the ReDim, and that element is Nothing.
        If Len(psData) <= 0 Then
            Exit Sub
        End If

        piPos = 0
        Do
            piPos1 = InStr(piPos + 1, psData, psSeparater)
            If piPos1 = 0 Then
                psBuf = Mid(psData, piPos + 1, Len(psData) - piPos)
                piPos = piPos1
                ReDim Preserve psArray(piIdx)
                psArray(piIdx) = psBuf
                Exit Do
            End If
            ReDim Preserve psArray(piIdx)
            psBuf = Mid(psData, piPos + 1, piPos1 - (piPos + 1))
            ' The next element starts after the whole separator.
            piPos = piPos1 + Len(psSeparater) - 1
            psArray(piIdx) = psBuf
            piIdx = piIdx + 1
        Loop

    End Sub
    '半角文字は１、全角文字は２と計算して、左から指定バイト数の文字列を返す
    Public Function leftValue(ByVal psChar As String, ByVal piLen As Short) As String
        ' A piLen of 0 returns the whole string, because midByte reads a byteNum of 0 as
        ' everything to the end.
        leftValue = midValue(psChar, 1, piLen)
    End Function
    '半角文字は１、全角文字は２と計算して、右から指定バイト数の文字列を返す
    Public Function rightValue(ByVal psChar As String, ByVal piLen As Short) As String
        Dim piLen_ As Short
        Dim piStt As Short
        piLen_ = length(psChar)
        ' Start is the byte position piLen bytes before the end: rightValue("ABCDE",2) returns
        ' "DE" and rightValue("あいう",4) "いう". A start on the second byte of a double-byte
        ' character moves past it, so rightValue("あいう",3) returns "う".
        piStt = piLen_ - piLen + 1
        ' A piLen longer than the text starts at the first byte, so rightValue("AB",5) returns
        ' "AB".
        If piStt <= 0 Then piStt = 1
        If length(leftValue(psChar, piStt - 1)) < piStt - 1 Then piStt = piStt + 1
        ' A piLen of 0 puts the start one byte past the end, so the result is "".
        If piStt > piLen_ Then Return ""
        rightValue = midValue(psChar, piStt, piLen)
    End Function
    '半角文字は１、全角文字は２と計算して、指定位置〜指定バイト数の文字列を返す
    Public Function midValue(ByVal psChar As String, ByVal piStt As Short, ByVal piLen As Short) As String
        midValue = midByte(psChar, piStt, piLen, "shift-jis")
    End Function
    '文字列を分割する
    Public Sub split(ByVal vpstr_value As String, ByVal vpstr_sep As String, ByRef rpstr_items() As String)
        Dim lngPos As Integer
        Dim intIndex As Short

        ' Clearing the array first lets ReDim Preserve rebuild it from nothing. The array always
        ' gets at least one element: split("a,b,",",") gives "a", "b" and "", and an empty value
        ' gives one empty element.
        rpstr_items = Nothing
        lngPos = 1
        intIndex = 0
        ' tokn sets lngPos to 0 after the last token, which ends the loop.
        Do While lngPos <> 0
            ReDim Preserve rpstr_items(intIndex)
            rpstr_items(intIndex) = tokn(vpstr_sep, vpstr_value, lngPos)
            intIndex = intIndex + 1
        Loop
    End Sub
    '値の丸めルーチン（モード：round=丸める、up=切り上げ、down=切り捨て）
    Public Function roundValue(ByVal vpdbl_value As Double, ByVal vpint_pos As Short, ByVal vpstr_kbn As String) As Double
        Dim dblPowerRate As Double
        Dim intPosIndex As Short

        ' Builds 10 to the power vpint_pos. Zero or negative positions apply no scaling, so the
        ' value is rounded to a whole number.
        dblPowerRate = 1.0#
        If vpint_pos > 0 Then
            For intPosIndex = 0 To vpint_pos - 1
                dblPowerRate = dblPowerRate * 10.0#
            Next
        End If
        roundValue = vpdbl_value
        If vpint_pos > 0 Then roundValue = roundValue * dblPowerRate
        ' The mode is matched case-insensitively. Any other mode leaves the scaled value unrounded
        ' before it is scaled back.
        Select Case LCase(vpstr_kbn)
            ' Rounds half away from zero. roundValue(1.25,1,"round") scales to 12.5, adds 0.5 and
            ' truncates to 13, giving 1.3, and -12.5 becomes -13.
            Case "round"
                If roundValue < 0 Then
                    roundValue = Fix(CDbl(CStr(roundValue - 0.5)))
                Else
                    roundValue = Fix(CDbl(CStr(roundValue + 0.5)))
                End If
            Case "up"
                If roundValue < 0 Then
                    ' After the same CStr round trip as "round", any fraction moves away from
                    ' zero. For example, 2.3 and 2.005 give 3.
                    roundValue = Math.Floor(CDbl(CStr(roundValue)))
                Else
                    roundValue = Math.Ceiling(CDbl(CStr(roundValue)))
                End If
            Case "down"
                ' Truncates toward zero, so -1.27 at one place scales to -12.7, becomes -12 and
                ' gives -1.2.
                roundValue = Fix(CDbl(CStr(roundValue)))
        End Select
        If vpint_pos > 0 Then roundValue = roundValue / dblPowerRate
    End Function
    '配列の最初のインデックス番号を返す（vpint_dim=次元数）
    Public Overloads Function getArrayFirst(ByRef vpstr_values() As String, Optional ByRef vpint_dim As Short = 1) As Integer
        ' The result stays -1 when LBound raises, for example on a Nothing array or on a dimension
        ' the array lacks.
        getArrayFirst = -1
        On Error Resume Next
        getArrayFirst = LBound(vpstr_values, vpint_dim)
        On Error GoTo 0
    End Function
    '配列の最後のインデックス番号を返す（vpint_dim=次元数）
    Public Overloads Function getArrayLast(ByRef vpstr_values() As String, Optional ByRef vpint_dim As Short = 1) As Integer
        getArrayLast = -1
        On Error Resume Next
        getArrayLast = UBound(vpstr_values, vpint_dim)
        On Error GoTo 0
    End Function
    '配列の要素数を返す（vpint_dim=次元数）
    Public Overloads Function getArraySize(ByRef vpstr_values() As String, Optional ByRef vpint_dim As Short = 1) As Integer
        ' A Nothing array gets -1 from getArrayLast and so a size of 0. The count assumes the
        ' array starts at index 0.
        getArraySize = 1 + getArrayLast(vpstr_values, vpint_dim)
    End Function
    '半角の数字かどうか（vpint_key=Asc関数で取得したキーコード）
    Public Overloads Function isKeyNumeric(ByVal vpint_key As Short) As Boolean
        isKeyNumeric = False
        ' 8 is the backspace code and 48 to 57 are the ASCII digits 0 to 9, so backspace is
        ' accepted along with digits.
        Select Case vpint_key
            Case 8, 48 To 57
                isKeyNumeric = True
        End Select
    End Function
    '複数行のデータを指定文字幅で改行を入れる（vplng_colsize=桁数）
    Public Sub getMultiline(ByVal vpstr_value As String, ByVal vplng_colsize As Integer, ByRef rplng_rowcount As Integer, ByRef rpstr_lines() As String)
        ' CRLF is collapsed to a single CR, which is the break marker. A lone CR also breaks a
        ' line, while a lone LF is kept as an ordinary character.
        Dim strText As String
        Dim strLine As String
        Dim strChar As String
        Dim lngLen As Integer
        Dim intPos As Integer
        Dim lngIndex As Integer

        strLine = String.Empty
        rplng_rowcount = 0
        rpstr_lines = Nothing
        strText = replace(vpstr_value, vbCrLf, vbCr)
        lngLen = Len(strText)
        For lngIndex = 0 To lngLen - 1
            strChar = Mid(strText, 1 + lngIndex, 1)
            If strChar = vbCr Then
                ReDim Preserve rpstr_lines(rplng_rowcount)
                rpstr_lines(rplng_rowcount) = strLine
                rplng_rowcount = rplng_rowcount + 1
                strLine = ""
            Else
                ' Width is measured in Shift-JIS bytes. With vplng_colsize 4, "あいう" fills "あい" at
                ' 4 bytes, and adding "う" would make 6, so "う" starts a new line.
                intPos = length(strLine & strChar)
                If intPos > vplng_colsize Then
                    ReDim Preserve rpstr_lines(rplng_rowcount)
                    rpstr_lines(rplng_rowcount) = strLine
                    rplng_rowcount = rplng_rowcount + 1
                    strLine = strChar
                Else
                    strLine = strLine & strChar
                End If
            End If
        Next
        ' Keeps the last unfinished line. Empty input leaves rplng_rowcount at 0 and rpstr_lines
        ' as Nothing, and a trailing break adds no empty line.
        If strLine <> "" Then
            ReDim Preserve rpstr_lines(rplng_rowcount)
            rpstr_lines(rplng_rowcount) = strLine
            rplng_rowcount = rplng_rowcount + 1
        End If
    End Sub
    '整数かどうか
    Public Function isInt(ByVal vpdbl_value As Double) As Boolean
        Dim strValue As String
        Dim lngPos As Short
        isInt = False
        ' Written without an exponent, so 0.00001 reads "0.00001" and not "1E-05".
        strValue = vpdbl_value.ToString("0.##############################")
        ' The # digits drop trailing zeros, so a point appears only for a written nonzero
        ' fraction: 2.5 gives "2.5" and False, while 3 gives "3" and True.
        lngPos = InStr(strValue, ".")
        If lngPos Then
            If Val(Mid(strValue, InStr(strValue, ".") + 1)) Then
                isInt = False
            Else
                isInt = True
            End If
        Else
            isInt = True
        End If
    End Function
    '小数点以下の桁数
    Public Function getDecimalLength(ByVal vpdbl_value As Double) As Integer
        Dim strValue As String
        Dim lngPos As Short
        ' Written without an exponent, as in isInt.
        strValue = vpdbl_value.ToString("0.##############################")
        ' Counts the characters after the point, so 12.345 gives 3, and 1.50, written as "1.5",
        ' gives 1.
        lngPos = InStr(strValue, ".")
        If lngPos Then
            If Val(Mid(strValue, InStr(strValue, ".") + 1)) Then
                getDecimalLength = length(strValue) - InStr(strValue, ".")
            Else
                getDecimalLength = 0
            End If
        Else
            getDecimalLength = 0
        End If
    End Function
End Class
Public Class z0xlsInfo
    ''' <summary>
    ''' Each instance starts with its own empty lists and map, and nothing in the class fills or
    ''' reads them.
    ''' </summary>
    Public fsList As New ArrayList
    Public outputList As New ArrayList
    Public srcMap As New Hashtable
    Private Sub Class_Initialize()
    End Sub
    Private Sub Class_Terminate()
    End Sub
    ''' <summary>
    ''' The constructor only runs Class_Initialize, which is empty.
    ''' </summary>
    Public Sub New()
        Call Class_Initialize()
    End Sub
End Class

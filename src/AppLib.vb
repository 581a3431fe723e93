' Wraps PostgreSQL access through Npgsql in a record-set style API, reads settings from INI files,
' packs parameter strings, and holds the state of a report output job. z0oleDb works on
' z0oleDbConnection and z0oleDbRecordSet objects passed by reference: connect opens the
' connection, tranBegin optionally stores a transaction on it, openResultset and execute run SQL
' inside that transaction, tranCommit or tranRollback clear it, and closeResultset and disconnect
' release the objects. On failure, connect, openResultset, execute and the transaction calls
' return False and leave the message for getLastError rather than throwing. z0property first finds
' the target INI file through app.ini, then reads one key or a whole section from it. z0repInfo
' only stores values through its properties.
Imports System.IO
Imports System.Text
Imports Npgsql
Imports ClosedXML
Imports ClosedXML.Excel

''' <summary>
''' connect, openResultset, execute, tranBegin, tranCommit and tranRollback all catch errors through
''' an L1 label, record the message with lsetErrorException and resume at L0, so the caller gets
''' False instead of an exception.
''' </summary>
Public Class z0oleDb
    Const LCS_MODULE As String = "z0oleDb"

    Private LVS_msg As String
    Private LVS_err As String
    ''' <summary>
    ''' Command timeout in seconds, applied to every command this instance builds. Any negative
    ''' value, including the starting -1, leaves the Npgsql default. Only the connect call that
    ''' opens a new connection sets it, so one z0oleDb instance shares one timeout across all the
    ''' connections it serves.
    ''' </summary>
    Private LVL_timeout As Integer = -1

    Private Sub lgetError(ByRef p_msg As String)
        p_msg = LVS_msg
    End Sub
    Private Sub lsetError(p_msg As String)
        LVS_msg = p_msg
    End Sub
    Private Sub lsetErrorLib(p_msg As String)
        LVS_msg = "<z0oleDb>" & vbCrLf & p_msg
    End Sub
    Private Sub lsetErrorException()
        ' Err.Description holds the text of the error caught by the On Error handler, and the tag
        ' puts it on its own line under a marker.
        LVS_msg = "<z0oleDb:SYSTEM>" & vbCrLf & Err.Description
    End Sub
    ''' <summary>
    ''' Returns the latest recorded failure text. A successful call does not reset it, so the text
    ''' is only meaningful right after a False result.
    ''' </summary>
    Public Function getLastError() As String
        Dim s As String = String.Empty

        lgetError(s)
        Return s
    End Function

    Public Function connect(ByRef vpobj_db As z0oleDbConnection, connStr As String, Optional vplng_timeout As Integer = -1) As Boolean
        Const LCS_METHOD As String = LCS_MODULE & ":connect"
        Dim blnRtn = False

        On Error GoTo L1

        ' An existing connection object is left as it is and the call still returns True, without
        ' reopening it or changing the timeout.
        If vpobj_db Is Nothing Then
            vpobj_db = New z0oleDbConnection
            vpobj_db.clsConn.ConnectionString = connStr
            ' Open runs before the timeout is stored, so a failed open leaves the earlier timeout
            ' in place.
            vpobj_db.clsConn.Open()

            LVL_timeout = vplng_timeout
        End If

        blnRtn = True
L0:
        On Error GoTo 0
        Return blnRtn

L1:
        lsetErrorException()
        ' A connection that did not open is dropped, so a later connect opens a new one.
        vpobj_db = Nothing
        Resume L0
    End Function

    Public Sub disconnect(ByRef rpobj_db As z0oleDbConnection)
        Const LCS_METHOD As String = LCS_MODULE & ":disconnect"

        ' Close errors are swallowed, so whenever an object was passed the caller's variable ends
        ' as Nothing, even if closing failed.
        If rpobj_db Is Nothing = False Then
            Try
                rpobj_db.clsConn.Close()
                rpobj_db.clsConn = Nothing
            Catch ex As Exception

            End Try

            rpobj_db = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs a query and loads the whole result into memory: the adapter fills a DataTable, a
    ''' DataTableReader walks it, and the first row is read ahead so isEOF is already valid. Callers
    ''' loop while isEOF is False, read columns with the get*Value methods, call moveNext, and end
    ''' with closeResultset.
    ''' </summary>
    Public Function openResultset(ByRef vpobj_db As z0oleDbConnection, ByRef rpobj_rs As z0oleDbRecordSet, vpstr_sql As String, Optional vpobj_params As NpgsqlParameter() = Nothing) As Boolean
        Const LCS_METHOD As String = LCS_MODULE & ":openResultset"
        Dim blnRtn = False

        On Error GoTo L1

        ' A fresh record set replaces whatever the caller passed in. The old one is not closed
        ' here.
        rpobj_rs = New z0oleDbRecordSet
        Dim cmd = New NpgsqlCommand
        cmd.Connection = vpobj_db.clsConn
        ' Binding clsTran makes the query part of the transaction opened by tranBegin. It is
        ' Nothing when no transaction is open.
        cmd.Transaction = vpobj_db.clsTran
        cmd.CommandText = vpstr_sql
        cmd.CommandType = CommandType.Text
        ' The parameters, if any, are bound in the order given.
        If vpobj_params IsNot Nothing Then cmd.Parameters.AddRange(vpobj_params)
        ' A negative stored timeout leaves CommandTimeout at its default. Zero is passed through,
        ' and in ADO.NET a zero command timeout means waiting without limit.
        If 0 <= LVL_timeout Then cmd.CommandTimeout = LVL_timeout
        Dim da = New NpgsqlDataAdapter(cmd)
        rpobj_rs.clsTbl = New DataTable
        ' Fill pulls every row before the method returns. Large results cost memory, but the
        ' command and adapter can be disposed right away while the caller still iterates.
        da.Fill(rpobj_rs.clsTbl)
        rpobj_rs.clsRdr = rpobj_rs.clsTbl.CreateDataReader
        da.Dispose()
        da = Nothing
        cmd.Dispose()
        cmd = Nothing


        ' Reading the first row here means an empty result gives blnEOF = True at once. For
        ' example, a query that returns 0 rows makes Read return False, so blnEOF is True before
        ' the caller reads anything.
        rpobj_rs.blnEOF = Not rpobj_rs.clsRdr.Read()


        blnRtn = True
L0:
        On Error GoTo 0
        Return blnRtn

L1:
        lsetErrorException()
        ' A failed query leaves no record set, so closing it afterwards does nothing.
        rpobj_rs = Nothing
        Resume L0
    End Function
    ''' <summary>
    ''' Releases the reader and the table and clears the caller's variable, so a second call does
    ''' nothing. It expects both clsRdr and clsTbl to be set, which a successful openResultset
    ''' provides.
    ''' </summary>
    Public Sub closeResultset(ByRef rpobj_rs As z0oleDbRecordSet)
        Const LCS_METHOD As String = LCS_MODULE & ":closeResultset"

        If rpobj_rs Is Nothing = False Then
            rpobj_rs.clsRdr.Close()
            rpobj_rs.clsRdr = Nothing

            rpobj_rs.clsTbl.Dispose()
            rpobj_rs.clsTbl = Nothing

            rpobj_rs = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs a statement that returns no rows, inside the current transaction if one is open. The
    ''' affected-row count from ExecuteNonQuery is discarded. There is no parameter argument, so any
    ''' values have to be part of vpstr_sql.
    ''' </summary>
    Public Function execute(ByRef vpobj_db As z0oleDbConnection, vpstr_sql As String) As Boolean
        Const LCS_METHOD As String = LCS_MODULE & ":execute"
        Dim blnRtn = False

        On Error GoTo L1

        Dim cmd = New NpgsqlCommand

        cmd.Connection = vpobj_db.clsConn
        cmd.Transaction = vpobj_db.clsTran
        cmd.CommandText = vpstr_sql
        cmd.CommandType = CommandType.Text
        If 0 <= LVL_timeout Then cmd.CommandTimeout = LVL_timeout
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        cmd = Nothing

        blnRtn = True
L0:
        On Error GoTo 0
        Return blnRtn

L1:
        lsetErrorException()
        Resume L0
    End Function

    ''' <summary>
    ''' Stores the new transaction on the connection object, where openResultset and execute pick it
    ''' up. It stays there until tranCommit or tranRollback clears it.
    ''' </summary>
    Public Function tranBegin(ByRef rpobj_db As z0oleDbConnection) As Boolean
        Const LCS_METHOD As String = LCS_MODULE & ":tranBegin"
        Dim blnRtn = False

        On Error GoTo L1

        rpobj_db.clsTran = rpobj_db.clsConn.BeginTransaction

        blnRtn = True
L0:
        On Error GoTo 0
        Return blnRtn

L1:
        lsetErrorException()
        Resume L0
    End Function
    Public Function tranCommit(ByRef rpobj_db As z0oleDbConnection) As Boolean
        Const LCS_METHOD As String = LCS_MODULE & ":tranCommit"
        Dim blnRtn = False

        On Error GoTo L1

        ' With no open transaction this is a no-op that still returns True. If Commit throws, the
        ' handler skips the clearing step, so clsTran keeps the failed transaction.
        If rpobj_db.clsTran Is Nothing = False Then
            rpobj_db.clsTran.Commit()
            ' The finished transaction is dropped, so later commands run outside it.
            rpobj_db.clsTran = Nothing
        End If

        blnRtn = True
L0:
        On Error GoTo 0
        Return blnRtn

L1:
        lsetErrorException()
        Resume L0
    End Function
    Public Function tranRollback(ByRef rpobj_db As z0oleDbConnection) As Boolean
        Const LCS_METHOD As String = LCS_MODULE & ":tranRollback"
        Dim blnRtn = False

        On Error GoTo L1

        ' Same no-op and failure behaviour as tranCommit: a Rollback that throws leaves clsTran
        ' set.
        If rpobj_db.clsTran Is Nothing = False Then
            rpobj_db.clsTran.Rollback()
            ' The finished transaction is dropped, so later commands run outside it.
            rpobj_db.clsTran = Nothing
        End If

        blnRtn = True
L0:
        On Error GoTo 0
        Return blnRtn

L1:
        lsetErrorException()
        Resume L0
    End Function

    ''' <summary>
    ''' Column count and names come from the reader, so they are available even when the result has
    ''' no rows. Ordinals run from 0 to getColCount - 1, and with no error handler an out-of-range
    ''' number throws to the caller.
    ''' </summary>
    Public Function getColCount(ByRef vpobj_rs As z0oleDbRecordSet) As Integer
        Return vpobj_rs.clsRdr.FieldCount
    End Function
    Public Function getColName(ByRef vpobj_rs As z0oleDbRecordSet, vplng_no As Integer) As String
        Return vpobj_rs.clsRdr.GetName(vplng_no)
    End Function

    ''' <summary>
    ''' Reads the named column of the current row. On Error Resume Next turns an unknown name, a
    ''' read past the last row or a failed conversion into the same result as SQL NULL: an empty
    ''' string.
    ''' </summary>
    Public Function getStringValue(ByRef vpobj_rs As z0oleDbRecordSet, vpstr_field As String) As String
        Dim strRtn As String = String.Empty
        Dim va As Object

        On Error Resume Next

        va = vpobj_rs.clsRdr(vpstr_field)
        If IsDBNull(va) = False Then
            strRtn = CStr(va)
        End If

        On Error GoTo 0
        Return strRtn
    End Function
    ''' <summary>
    ''' Returns 0 for NULL or any failure. CInt rounds half to even, so 2.5 gives 2 and 3.5 gives 4.
    ''' A bigint above 2147483647 overflows, the assignment is skipped, and 0 is returned.
    ''' </summary>
    Public Function getLongValue(ByRef vpobj_rs As z0oleDbRecordSet, vpstr_field As String) As Integer
        On Error Resume Next

        Dim lngRtn As Integer
        Dim va As Object

        va = vpobj_rs.clsRdr(vpstr_field)
        If IsDBNull(va) = False Then
            lngRtn = CInt(va)
        End If

        On Error GoTo 0
        Return lngRtn
    End Function
    ''' <summary>
    ''' Returns 0 for NULL or any failure. Integer and numeric columns are widened through CDbl.
    ''' </summary>
    Public Function getDoubleValue(ByRef vpobj_rs As z0oleDbRecordSet, vpstr_field As String) As Double
        On Error Resume Next

        Dim dblRtn As Double
        Dim va As Object

        va = vpobj_rs.clsRdr(vpstr_field)
        If IsDBNull(va) = False Then
            dblRtn = CDbl(va)
        End If

        On Error GoTo 0
        Return dblRtn
    End Function
    ''' <summary>
    ''' Returns Nothing for NULL or any failure. The assignment converts the column object to a Byte
    ''' array, so a column of another type, such as text, also ends as Nothing.
    ''' </summary>
    Public Function getByteaValue(ByRef vpobj_rs As z0oleDbRecordSet, vpstr_field As String) As Byte()
        Dim bytRtn As Byte() = Nothing
        Dim va As Object

        On Error Resume Next

        va = vpobj_rs.clsRdr(vpstr_field)
        If IsDBNull(va) = False Then
            bytRtn = va
        End If

        On Error GoTo 0
        Return bytRtn
    End Function

    Public Function isEOF(ByRef vpobj_rs As z0oleDbRecordSet) As Boolean
        Return vpobj_rs.blnEOF
    End Function
    ''' <summary>
    ''' Advances one row and updates blnEOF. No value is assigned to the function, so its own result
    ''' is always False and loops test isEOF instead. Errors, such as a closed reader, are ignored
    ''' and leave blnEOF unchanged.
    ''' </summary>
    Public Function moveNext(ByRef vpobj_rs As z0oleDbRecordSet) As Boolean
        On Error Resume Next

        vpobj_rs.blnEOF = Not vpobj_rs.clsRdr.Read()

        On Error GoTo 0
    End Function
End Class
''' <summary>
''' Holds one Npgsql connection and the transaction currently active on it. The constructor creates
''' an unopened connection, which connect configures and opens.
''' </summary>
Public Class z0oleDbConnection
    Public clsConn As NpgsqlConnection = Nothing
    Public clsTran As NpgsqlTransaction = Nothing

    Public Sub New()
        clsConn = New NpgsqlConnection
    End Sub
End Class
''' <summary>
''' Holds a fully loaded query result: the table owns the rows, the reader is the cursor over them,
''' and blnEOF turns True once the cursor has passed the last row.
''' </summary>
Public Class z0oleDbRecordSet
    Public clsTbl As DataTable = Nothing
    Public clsRdr As DataTableReader = Nothing
    Public blnEOF As Boolean = False
End Class

''' <summary>
''' Builds and splits parameter strings in which each value is followed by a backspace character
''' (vbBack).
''' </summary>
Class z0procUtils
    Private Const LC_CLASS_NAME As String = "z0procUtils"

    Private lvcls_str As z0string
    Private lvstr_errormessage As String

    Public Sub New()
        lvcls_str = New z0string
    End Sub
    Private Sub lsetError(ByVal vpstr_value As String)
        lvstr_errormessage = "(z0procUtils)->" & vpstr_value
    End Sub
    Private Sub lsetErrorException()
        lsetError("[Exception]" & Err.Description)
    End Sub
    Public Function getLastError() As String
        Return lvstr_errormessage
    End Function

    ''' <summary>
    ''' Appends one value and a trailing vbBack to the accumulated string. Starting from an empty
    ''' string, adding "A" and then "B" gives "A" &amp; vbBack &amp; "B" &amp; vbBack.
    ''' </summary>
    Public Function addParam(vpstr_value As String, vpstr_param As String) As String
        Return vpstr_value & vpstr_param & vbBack
    End Function
    ''' <summary>
    ''' Drops one trailing colon, then hands the text, vbBack as the separator and the caller's
    ''' array to lvcls_str.split. The trailing vbBack left by addParam is not removed here: "A"
    ''' &amp; vbBack &amp; ":" becomes "A" &amp; vbBack.
    ''' </summary>
    Public Sub getParams(vpstr_value As String, ByRef rpstr_params() As String)
        If Right(vpstr_value, 1) = ":" Then
            vpstr_value = Left(vpstr_value, Len(vpstr_value) - 1)
        End If
        lvcls_str.split(vpstr_value, vbBack, rpstr_params)
    End Sub
End Class
''' <summary>
''' Reads settings from INI files whose location is itself taken from app.ini. lgetIniNamePath
''' resolves the target file, then lgetProfileString reads one value, or getSectionAllString parses
''' a whole section line by line.
''' </summary>
Public Class z0property
    Private Const LC_CLASS_NAME As String = "z0property"
    Private Const LC_INI_FILENAME As String = "app.ini"
    Private Const LC_INI_SECTION As String = "config"
    Private Const LC_INI_KEY_PATH As String = "path"
    Private Const LC_INI_KEY_FILE As String = "filename"

    Private Const BUFF_LEN As Integer = 512
    Private lvstr_errormessage As String
    Private lvstr_ini_filename As String

    Public Sub New()
    End Sub
    Private Sub lsetError(ByVal vpstr_value As String)
        lvstr_errormessage = "(z0property)->" & vpstr_value
    End Sub
    Private Sub lsetErrorException()
        lsetError("[Exception]" & Err.Description)
    End Sub
    ''' <summary>
    ''' vPblnErr only decides whether a missing key counts as a failure. With False, a missing key
    ''' returns True and an empty value. The 512-character buffer bounds how long a value read back
    ''' can be.
    ''' </summary>
    Private Function lgetProfileString(ByVal fileName As String,
               ByVal sectionId As String, ByVal keyword As String,
               ByRef retValue As String, Optional vPblnErr As Boolean = True) As Boolean
        Dim blnRtn As Boolean = False

        Try
            Const DEFAULT_VALUE As String = "@DefaultValue@"

            Dim buffer As New StringBuilder(BUFF_LEN)

            Call GetPrivateProfileString(sectionId, keyword,
                                        DEFAULT_VALUE, buffer,
                                        Convert.ToUInt32(buffer.Capacity),
                                        fileName)
            retValue = buffer.ToString
            '初期値と返却値が同じなら取得失敗
            If retValue = DEFAULT_VALUE Then
                retValue = String.Empty

                If vPblnErr Then
                    Call lsetError("ファイル｢" & fileName & "｣からセクション｢" & sectionId & "｣キー｢" & keyword & "｣の取得に失敗しました。")
                    Exit Try
                End If
            End If

            blnRtn = True
        Catch e As Exception
            Call lsetError(e.Message)
        End Try

        Return blnRtn
    End Function
    ''' <summary>
    ''' Resolves the full path of the target file. A name with a drive letter ("C:\...") or a UNC
    ''' prefix ("\\") is used as given. Otherwise app.ini is looked for in the current directory,
    ''' then in the application directory, and its [config] path and filename keys are read. For
    ''' example, path "D:\conf\" and filename "main.ini" give "D:\conf\main.ini" for an empty name,
    ''' or "D:\conf\other.ini" when "other.ini" was passed. No separator is inserted, so the path
    ''' value needs its own trailing backslash.
    ''' </summary>
    Private Function lgetIniNamePath(ByRef vpstr_ini_filename As String) As Boolean
        Dim blnRtn As Boolean
        Dim lc_ini_namepath As String
        Dim strDirPath As String
        Dim strIniFileName As String
        Dim strFilePath As String
        strDirPath = String.Empty
        strIniFileName = String.Empty

        If Mid(lvstr_ini_filename, 2, 1) = ":" Or Left(lvstr_ini_filename, 2) = "\\" Then
            lc_ini_namepath = lvstr_ini_filename
        Else
            strFilePath = Directory.GetCurrentDirectory() & "\" & LC_INI_FILENAME
            '*********************************************
            ' まずは、実行中のディレクトリに app.ini があるかどうか調べる
            '*********************************************
            If Dir(strFilePath) = "" Then
                strFilePath = My.Application.Info.DirectoryPath & "\" & LC_INI_FILENAME
                If Dir(strFilePath) = "" Then
                    lsetError("プロパティファイル｢" & strFilePath & "｣が見つかりません。")
                    GoTo L0
                End If
            End If

            ' Both keys are required even when a file name was passed, since a failed read of
            ' either one ends the call with False.
            If lgetProfileString(strFilePath,
                                  LC_INI_SECTION,
                                  LC_INI_KEY_PATH,
                                  strDirPath) = False Then
                GoTo L0
            End If

            If lgetProfileString(strFilePath,
                                  LC_INI_SECTION,
                                  LC_INI_KEY_FILE,
                                  strIniFileName) = False Then
                GoTo L0
            End If

            If lvstr_ini_filename = "" Then
                lc_ini_namepath = strDirPath & strIniFileName
            Else
                lc_ini_namepath = strDirPath & lvstr_ini_filename
            End If
        End If

        vpstr_ini_filename = lc_ini_namepath

        blnRtn = True
L0:
        Return blnRtn
    End Function

    Public Function GetLastError() As String
        Return lvstr_errormessage
    End Function
    ''' <summary>
    ''' The file name reaches lgetIniNamePath through the shared field lvstr_ini_filename, so that
    ''' field is set first. The result stays False unless both lookups succeed, and each failure
    ''' leaves its message for GetLastError.
    ''' </summary>
    Public Function getString(vPstrSec As String, vPstrKey As String, ByRef rPstrValue As String, Optional ByRef vpstr_ini_filename As String = "", Optional ByRef vPblnErr As Boolean = True) As Boolean
        Dim lc_ini_namepath As String = String.Empty

        lvstr_ini_filename = vpstr_ini_filename

        '*********************************************
        ' 実行パス of app.iniのフルパスを取得する
        '*********************************************
        If lgetIniNamePath(lc_ini_namepath) = False Then
            GoTo L0
        End If

        '**************************************
        ' プロパティファイルから該当項目の取得
        '**************************************
        If lgetProfileString(lc_ini_namepath, vPstrSec, vPstrKey, rPstrValue, vPblnErr) = False Then
            GoTo L0
        End If

        getString = True
L0:
    End Function
    ''' <summary>
    ''' Same as getSectionAllString with vpbln_sectionlimit False, so a "[" anywhere before a "]" in
    ''' a line marks a section header.
    ''' </summary>
    Public Function getSectionStrings(vpstr_section As String, ByRef rplng_count As Integer, ByRef rpstr_keys() As String, ByRef rpstr_values() As String, Optional ByRef vpstr_ini_filename As String = "") As Boolean
        Return getSectionAllString(vpstr_section, rplng_count, rpstr_keys, rpstr_values, vpstr_ini_filename, False)
    End Function
    ''' <summary>
    ''' Returns every key and value of one section in file order, as parallel arrays of rplng_count
    ''' entries; both arrays are Nothing when no key is found. The file is read as Shift-JIS, and
    ''' every line is trimmed first. Section names match without regard to case, and reading stops
    ''' at the next header, so only the first block of a repeated section is returned. An empty
    ''' section name collects the key lines of the whole file and skips the headers themselves.
    ''' </summary>
    Public Function getSectionAllString(vpstr_section As String, ByRef rplng_count As Integer, ByRef rpstr_keys() As String, ByRef rpstr_values() As String, Optional ByRef vpstr_ini_filename As String = "", Optional ByRef vpbln_sectionlimit As Boolean = False) As Boolean
        Dim blnRtn As Boolean
        Dim lc_ini_namepath As String = String.Empty
        Dim sRead As StreamReader = Nothing
        Dim strBuf As String
        Dim sSec As String
        Dim sKey As String
        Dim sVal As String
        Dim intPos1 As Short
        Dim intPos2 As Short
        Dim ReadFlg As Boolean

        rplng_count = 0
        rpstr_keys = Nothing
        rpstr_values = Nothing
        lvstr_ini_filename = vpstr_ini_filename

        '*********************************************
        ' 実行パス of app.iniのフルパスを取得する
        '*********************************************
        If lgetIniNamePath(lc_ini_namepath) = False Then
            GoTo LB
        End If

        sRead = New StreamReader(lc_ini_namepath, Encoding.GetEncoding("shift-jis"))

        If vpstr_section = "" Then
            ReadFlg = True
        End If

        Do While sRead.Peek() > -1
            strBuf = sRead.ReadLine()
            strBuf = Trim(strBuf)
            '**********************************************
            ' 空行とコメント行以外の文字列を変数に読み込む
            '**********************************************
            If strBuf <> "" And InStr(";#", Left(strBuf, 1)) < 1 Then
                '**************************
                ' [] がある場合はセクション
                '**************************
                intPos1 = InStr(strBuf, "[")
                ' With the limit on, only a "[" in the first column starts a header. A line such
                ' as "key=[a]" then stays a key line with key "key" and value "[a]"; without the
                ' limit, the same line would be taken as a header.
                If vpbln_sectionlimit Then
                    If 1 < intPos1 Then
                        intPos1 = 0
                    End If
                End If
                intPos2 = InStr(strBuf, "]")
                ' A "]" before the "[", or either bracket missing, makes the line a key line.
                If 0 < intPos1 And 0 < intPos2 And intPos1 < intPos2 Then
                    If vpstr_section <> "" Then
                        ' ReadFlg already True means the wanted section was open, so this next
                        ' header ends it.
                        If ReadFlg Then
                            Exit Do
                        End If
                        '*******************************
                        ' [] に囲まれた部分を取り出す
                        '*******************************
                        sSec = Mid(strBuf, intPos1 + 1, intPos2 - intPos1 - 1)
                        '*******************************
                        ' 必要なセクションだけ処理する
                        '*******************************
                        If LCase(sSec) = LCase(vpstr_section) Then
                            ReadFlg = True
                        End If
                    End If
                Else
                    If ReadFlg Then
                        '**************************************************
                        ' キーと値をセパレートするために "=" の場所を調べる
                        '**************************************************
                        intPos1 = InStr(strBuf, "=")
                        ' A line without "=" becomes a key with an empty value, so "flag" gives
                        ' key "flag" and value "". Key and value are trimmed, and only the first
                        ' "=" splits the line, so "a = b=c" gives key "a" and value "b=c".
                        If intPos1 < 1 Then
                            sKey = strBuf
                            sVal = ""
                        Else
                            '***************************************************
                            ' キー名 と 値 をセパレートして変数に読み込む
                            ' ReDimで要素数を1つ増やしてから配列に代入している
                            ' Preserveは元の内容を保ったまま再定義するオプション
                            '***************************************************
                            sKey = Trim(Left$(strBuf, intPos1 - 1))
                            sVal = Trim(Mid$(strBuf, intPos1 + 1))
                        End If
                        '**********************************************************************************
                        ' キー名と、その値を接続するには上記をかえれば、視認性は落ちるが速度は上がります
                        '**********************************************************************************
                        ReDim Preserve rpstr_keys(rplng_count)
                        ReDim Preserve rpstr_values(rplng_count)
                        rpstr_keys(rplng_count) = sKey
                        rpstr_values(rplng_count) = sVal
                        rplng_count = rplng_count + 1
                    End If
                End If
            End If
        Loop

        blnRtn = True
' Reached both on success and after a failed path lookup, so the reader, when one was opened, is
' closed on both paths.
LB:
        If sRead Is Nothing = False Then
            Try
                sRead.Close()
                sRead = Nothing
            Catch ex As Exception
            End Try
        End If

        Return blnRtn
    End Function

End Class

''' <summary>
''' Carries the settings and handles of one report output job. Apart from three indexed filename
''' lists, each property stores and returns its value without checks.
''' </summary>
Class z0repInfo
    Private MstrPID As String                                       '報告書ＩＤ('00-000-00-000')
    Private MstrSID As String                                       'システムＩＤ('00-000'の部分を抜き出した文字列)
    Private MstrFilename As String                                  ' ファイル名（ここにmakeRepDstで作ったファイル名が入る）
    Private MstrPathDst As String                                   '出力ファイルを置くフォルダパス　
    Private MstrPathSrc As String                                   '帳票フォーマットファイルフォルダパス
    Private MstrPathDat As String                                   'データファイルフォルダパス
    Private MstrPathCmd As String                                   'コマンドファイルフォルダパス
    Private MintFileDat As Short                                    'データファイルハンドル
    Private MobjFileCmd As StreamWriter                                   'コマンドファイルハンドル
    Private MlngDatCount As Integer                                 'データファイルのレコード数	
    ''' <summary>
    ''' Number of entries stored through strFilenameDst. The getter treats any index at or above it
    ''' as unset.
    ''' </summary>
    Private MintFilenameDstCnt As Short                             '
    Private MstrFilenameDst() As String                             '優先して使用するファイル名
    Private MstrFilenameSrc As String                               '帳票フォーマットファイル名
    Private MintFilenameDatCnt As Short                             '
    Private MstrFilenameDat() As String                             'データファイル名
    Private MintFilenameCmdCnt As Short                             '
    Private MstrFilenameCmd() As String                             'コマンドファイル名
    Private MudtApp As z0xlsInfo                                    'xlsアプリケーション
    Private MobjDst As Object                                       '出力ファイルオブジェクト
    Private MstrPageDst As String                                   '出力ファイルシート名
    Private MobjSrc As Object                                       '帳票フォーマットファイルオブジェクト
    Private MstrPageSrc As String                                   '帳票フォーマットファイルシート名
    Private MblnOpenDst As Boolean                                  '出力ファイルオープン状態
    Private MintRefMode As Short                                    '帳票フォーマット参照モード
    Private MstrPrefixDst As String                                 'ファイル名プレフィックス
    Private MstrPrinterId As String                                 'プリンタID
    Private MstrOutputFormat As String                              '出力フォーマット（csv/xls/xlsx/pdf/txt）

    Private Sub Class_Initialize()
    End Sub
    ''' <summary>
    ''' MudtApp is created before Class_Initialize runs, so each job starts with a fresh z0xlsInfo
    ''' while every other field keeps its default.
    ''' </summary>
    Public Sub New()
        MudtApp = New z0xlsInfo
        Class_Initialize()
    End Sub
    Private Sub Class_Terminate()
        MstrFilenameDst = Nothing
        MstrFilenameDat = Nothing
        MstrFilenameCmd = Nothing
        MudtApp = Nothing
        MobjDst = Nothing
        MobjSrc = Nothing
    End Sub
    ''' <summary>
    ''' Only references are dropped here. The StreamWriter in objFileCmd is not closed, so its
    ''' owner must close it.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Class_Terminate()
        MyBase.Finalize()
    End Sub
    Public Property strPID() As String
        Get
            strPID = MstrPID
        End Get
        Set(ByVal Value As String)
            MstrPID = Value
        End Set
    End Property
    Public Property strSID() As String
        Get
            strSID = MstrSID
        End Get
        Set(ByVal Value As String)
            MstrSID = Value
        End Set
    End Property
    Public Property strFilename() As String
        Get
            strFilename = MstrFilename
        End Get
        Set(ByVal Value As String)
            MstrFilename = Value
        End Set
    End Property
    Public Property strPathDst() As String
        Get
            strPathDst = MstrPathDst
        End Get
        Set(ByVal Value As String)
            MstrPathDst = Value
        End Set
    End Property
    Public Property strPathSrc() As String
        Get
            strPathSrc = MstrPathSrc
        End Get
        Set(ByVal Value As String)
            MstrPathSrc = Value
        End Set
    End Property
    Public Property strPathDat() As String
        Get
            strPathDat = MstrPathDat
        End Get
        Set(ByVal Value As String)
            MstrPathDat = Value
        End Set
    End Property
    Public Property strPathCmd() As String
        Get
            strPathCmd = MstrPathCmd
        End Get
        Set(ByVal Value As String)
            MstrPathCmd = Value
        End Set
    End Property
    Public Property intFileDat() As Short
        Get
            intFileDat = MintFileDat
        End Get
        Set(ByVal Value As Short)
            MintFileDat = Value
        End Set
    End Property
    Public Property objFileCmd() As StreamWriter
        Get
            objFileCmd = MobjFileCmd
        End Get
        Set(ByVal Value As StreamWriter)
            MobjFileCmd = Value
        End Set
    End Property
    Public Property lngDatCount() As Integer
        Get
            lngDatCount = MlngDatCount
        End Get
        Set(ByVal Value As Integer)
            MlngDatCount = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the default property, so info(0) reads strFilenameDst(0). Reading an index at or
    ''' above the count gives an empty string. Writing past the end resizes the array up to that
    ''' index but adds only 1 to the count, so indexes are meant to be filled in order 0, 1, 2. For
    ''' example, writing 0 and then 2 leaves the count at 2, and reading index 2 then returns an
    ''' empty string.
    ''' </summary>
    Default Public Property strFilenameDst(ByVal vpint_no As Short) As String
        Get
            If vpint_no < MintFilenameDstCnt Then
                strFilenameDst = MstrFilenameDst(vpint_no)
            Else
                strFilenameDst = String.Empty
            End If
        End Get
        Set(ByVal Value As String)
            If vpint_no >= MintFilenameDstCnt Then
                ReDim Preserve MstrFilenameDst(vpint_no)
                MintFilenameDstCnt = MintFilenameDstCnt + 1
            End If

            MstrFilenameDst(vpint_no) = Value
        End Set
    End Property
    Public Property strFilenameSrc() As String
        Get
            strFilenameSrc = MstrFilenameSrc
        End Get
        Set(ByVal Value As String)
            MstrFilenameSrc = Value
        End Set
    End Property
    ''' <summary>
    ''' Follows the same growth and count rule as strFilenameDst, applied to the data file names and
    ''' counted by MintFilenameDatCnt.
    ''' </summary>
    Public Property strFilenameDat(ByVal vpint_no As Short) As String
        Get
            If vpint_no < MintFilenameDatCnt Then
                strFilenameDat = MstrFilenameDat(vpint_no)
            Else
                strFilenameDat = String.Empty
            End If
        End Get
        Set(ByVal Value As String)
            If vpint_no >= MintFilenameDatCnt Then
                ReDim Preserve MstrFilenameDat(vpint_no)
                MintFilenameDatCnt = MintFilenameDatCnt + 1
            End If

            MstrFilenameDat(vpint_no) = Value
        End Set
    End Property
    ''' <summary>
    ''' Follows the same rule again for the command file names, counted by MintFilenameCmdCnt.
    ''' </summary>
    Public Property strFilenameCmd(ByVal vpint_no As Short) As String
        Get
            If vpint_no < MintFilenameCmdCnt Then
                strFilenameCmd = MstrFilenameCmd(vpint_no)
            Else
                strFilenameCmd = String.Empty
            End If
        End Get
        Set(ByVal Value As String)
            If vpint_no >= MintFilenameCmdCnt Then
                ReDim Preserve MstrFilenameCmd(vpint_no)
                MintFilenameCmdCnt = MintFilenameCmdCnt + 1
            End If

            MstrFilenameCmd(vpint_no) = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting udtApp replaces the z0xlsInfo that New created.
    ''' </summary>
    Public Property udtApp() As z0xlsInfo
        Get
            udtApp = MudtApp
        End Get
        Set(ByVal Value As z0xlsInfo)
            MudtApp = Value
        End Set
    End Property
    Public Property objDst() As Object
        Get
            objDst = MobjDst
        End Get
        Set(ByVal Value As Object)
            MobjDst = Value
        End Set
    End Property
    Public Property strPageDst() As String
        Get
            strPageDst = MstrPageDst
        End Get
        Set(ByVal Value As String)
            MstrPageDst = Value
        End Set
    End Property
    Public Property objSrc() As Object
        Get
            objSrc = MobjSrc
        End Get
        Set(ByVal Value As Object)
            MobjSrc = Value
        End Set
    End Property
    Public Property strPageSrc() As String
        Get
            strPageSrc = MstrPageSrc
        End Get
        Set(ByVal Value As String)
            MstrPageSrc = Value
        End Set
    End Property
    Public Property blnOpenDst() As Boolean
        Get
            blnOpenDst = MblnOpenDst
        End Get
        Set(ByVal Value As Boolean)
            MblnOpenDst = Value
        End Set
    End Property
    Public Property intRefMode() As Short
        Get
            intRefMode = MintRefMode
        End Get
        Set(ByVal Value As Short)
            MintRefMode = Value
        End Set
    End Property
    Public Property strPrefixDst() As String
        Get
            strPrefixDst = MstrPrefixDst
        End Get
        Set(ByVal Value As String)
            MstrPrefixDst = Value
        End Set
    End Property
    Public Property strPrinterId() As String
        Get
            strPrinterId = MstrPrinterId
        End Get
        Set(ByVal Value As String)
            MstrPrinterId = Value
        End Set
    End Property
    Public Property strOutputFormat() As String
        Get
            strOutputFormat = MstrOutputFormat
        End Get
        Set(ByVal Value As String)
            MstrOutputFormat = Value
        End Set
    End Property

End Class

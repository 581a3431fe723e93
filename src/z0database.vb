''' <summary>
''' The database of z0repTool: one connection, opened from the setting [config] dbconnection,
''' whose work is handed to z0oleDb. Methods return False on failure and keep the reason for
''' getLastError.
''' </summary>
Class z0database
    Private lvcls_db As New z0oleDb
    Private lvobj_conn As z0oleDbConnection
    Private lvcls_prop As New z0property
    Private lvstr_errormessage As String

    Public Function getLastError() As String
        Return lvstr_errormessage
    End Function

    Public Function connect() As Boolean
        Dim strConn As String = String.Empty

        If Not lvcls_prop.getString("config", "dbconnection", strConn) Then
            lvstr_errormessage = lvcls_prop.GetLastError
            Exit Function
        End If
        If Not lvcls_db.connect(lvobj_conn, strConn) Then
            lvstr_errormessage = lvcls_db.getLastError
            Exit Function
        End If
        connect = True
    End Function

    Public Sub disconnect()
        lvcls_db.disconnect(lvobj_conn)
    End Sub

    ''' <summary>
    ''' dbselect: runs the SQL of the file &lt;reptool.dir&gt;&lt;pid&gt;_&lt;table&gt;.sql and
    ''' loads its rows into rpobj_rs. The items of vpstr_value, a list built by addparam, are
    ''' bound in order as the parameters @p1, @p2 and so on.
    ''' </summary>
    Public Function openResultsetFile(ByRef rpobj_rs As z0oleDbRecordSet, ByVal vpstr_pid As String, ByVal vpstr_table As String, ByVal vpstr_value As String) As Boolean
        Dim strDir As String = String.Empty
        Dim strSql As String
        Dim strItems() As String = Nothing
        Dim objParams As New List(Of Npgsql.NpgsqlParameter)
        Dim i As Integer

        If Not lvcls_prop.getString("config", "reptool.dir", strDir) Then
            lvstr_errormessage = lvcls_prop.GetLastError
            Exit Function
        End If
        Try
            strSql = IO.File.ReadAllText(strDir & vpstr_pid & "_" & vpstr_table & ".sql", Text.Encoding.GetEncoding("shift-jis"))
        Catch ex As Exception
            lvstr_errormessage = ex.Message
            Exit Function
        End Try
        ' Every item is ended by vbBack, so the last piece of the split is empty.
        Call New z0repUtils().getParams(vpstr_value, strItems)
        For i = 0 To UBound(strItems) - 1
            objParams.Add(lnewParam("p" & (i + 1), strItems(i)))
        Next
        If Not lvcls_db.openResultset(lvobj_conn, rpobj_rs, strSql, objParams.ToArray()) Then
            lvstr_errormessage = lvcls_db.getLastError
            Exit Function
        End If
        openResultsetFile = True
    End Function

    ''' <summary>
    ''' dbprocedure: calls the function vpstr_name with each in-value passed to the argument named
    ''' by its in-name without the "@", and reads the output columns named by the out-names from
    ''' the row it returns.
    ''' </summary>
    Public Function doProcedure(ByVal vpstr_name As String, ByVal vplng_incount As Integer, ByVal vpobj_innames() As Object, ByVal vpobj_invalues() As Object,
                                ByVal vplng_outcount As Integer, ByVal vpobj_outnames() As Object, ByRef rpobj_outvalues() As Object) As Boolean
        Dim strArgs As String = String.Empty
        Dim strArg As String
        Dim objParams As New List(Of Npgsql.NpgsqlParameter)
        Dim rs As z0oleDbRecordSet = Nothing
        Dim i As Integer

        For i = 0 To vplng_incount - 1
            strArg = Mid(vpobj_innames(i), 2)
            If i > 0 Then strArgs = strArgs & ", "
            strArgs = strArgs & strArg & " => @" & strArg
            objParams.Add(lnewParam(strArg, vpobj_invalues(i)))
        Next
        If Not lvcls_db.openResultset(lvobj_conn, rs, "SELECT * FROM " & vpstr_name & "(" & strArgs & ")", objParams.ToArray()) Then
            lvstr_errormessage = lvcls_db.getLastError
            Exit Function
        End If
        For i = 0 To vplng_outcount - 1
            rpobj_outvalues(i) = lvcls_db.getStringValue(rs, Mid(vpobj_outnames(i), 2))
        Next
        lvcls_db.closeResultset(rs)
        doProcedure = True
    End Function

    ''' <summary>
    ''' Values reach the database bound as parameters, so no quoting is added.
    ''' </summary>
    Public Function getSqlString(ByVal vpstr_value As String) As String
        Return vpstr_value
    End Function

    ''' <summary>
    ''' The value goes as text of unknown type, so the server takes it as it would take a quoted
    ''' literal in its place.
    ''' </summary>
    Private Function lnewParam(ByVal vpstr_name As String, ByVal vpobj_value As Object) As Npgsql.NpgsqlParameter
        Return New Npgsql.NpgsqlParameter(vpstr_name, NpgsqlTypes.NpgsqlDbType.Unknown) With {.Value = vpobj_value}
    End Function

    Public Sub closeResultset(ByVal rpobj_rs As z0oleDbRecordSet)
        lvcls_db.closeResultset(rpobj_rs)
    End Sub
    Public Function isEOF(ByVal vpobj_rs As z0oleDbRecordSet) As Boolean
        Return lvcls_db.isEOF(vpobj_rs)
    End Function
    Public Function moveNext(ByVal vpobj_rs As z0oleDbRecordSet) As Boolean
        Return lvcls_db.moveNext(vpobj_rs)
    End Function
    Public Function getStringValue(ByVal vpobj_rs As z0oleDbRecordSet, ByVal vpstr_field As String) As String
        Return lvcls_db.getStringValue(vpobj_rs, vpstr_field)
    End Function
    Public Function getByteaValue(ByVal vpobj_rs As z0oleDbRecordSet, ByVal vpstr_field As String) As Byte()
        Return lvcls_db.getByteaValue(vpobj_rs, vpstr_field)
    End Function
End Class

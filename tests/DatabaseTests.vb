''' <summary>
''' The database commands against the PostgreSQL on 127.0.0.1:55432 that .ci/pg-start runs.
''' </summary>
Public Class DatabaseTests
    ''' <summary>Runs SQL on the test database, the values bound as @p1, @p2 and so on.</summary>
    Private Shared Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        ' Each call uses its own connection, so its rows are committed before the code under test
        ' reads them.
        Using conn As New Npgsql.NpgsqlConnection(DbConnection)
            conn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, conn)
                For i As Integer = 0 To values.Length - 1
                    ' AddWithValue takes the type from the value: an array goes as a PostgreSQL
                    ' array for unnest, and a Byte() goes as bytea.
                    cmd.Parameters.AddWithValue("p" & (i + 1), values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    <Fact> Sub DbselectRowsLoopWithKeyBreaks()
        NewReport()
        ' unnest zips the three arrays into four rows; a0 has qty 0, which falls below the param
        ' 1, so the filter drops it.
        Exec("DROP TABLE IF EXISTS t_items; CREATE TABLE t_items (grp text, name text, qty integer);" &
             "INSERT INTO t_items SELECT * FROM unnest(@p1, @p2, @p3)", {"B", "A", "A", "A"}, {"b1", "a0", "a1", "a2"}, {3, 0, 1, 2})
        ' With reptool.dir empty, dbselect(items) under pid T01 reads this file from the current
        ' folder.
        File.WriteAllText("T01_items.sql", "SELECT grp, name, qty FROM t_items WHERE qty >= @p1 ORDER BY grp, name")

        ' The param 1 becomes $min and is bound as @p1, as text of unknown type, which the server
        ' compares with the integer qty.
        Assert.Null(Run("[Main]
dbuse(true)
initparam(min)
addparam($list,$min)
dbselect(items,@rs,$list)
deforgpage(org)
defheadarea(head)
defbodyarea(body)
pageopen(true)
loop(Row,@rs,grp)
pageclose
printreport(1,false)
[KeyInfo_grp]
keyvalue(@rs.grp)
keybreakproc(Begin,End)
[Begin]
putline(begin,@rs.grp)
[Row]
putline(@rs.name,@rs.qty#)
[End]
putline(end)", "1"))
        Dim ws As IXLWorksheet = Sheet()
        ' Rows 3 to 10 read begin A, a1, a2, end, begin B, b1, end, then an empty row; a one-cell
        ' line leaves column 2 blank, hence the trailing spaces.
        Assert.Equal({"begin A", "a1 1", "a2 2", "end ", "begin B", "b1 3", "end ", " "},
                     Enumerable.Range(3, 8).Select(Function(r) ws.Cell(r, 1).GetString() & " " & ws.Cell(r, 2).GetString()))
    End Sub

    <Fact> Sub DbprocedurePassesStatusAndMessage()
        NewReport()
        ' The OUT parameters become the columns status and message of the returned row, which
        ' dbprocedure reads by name.
        Exec("CREATE OR REPLACE FUNCTION t_check(p_code integer, OUT status integer, OUT message text) AS 'SELECT p_code, ''code '' || p_code' LANGUAGE sql")
        Dim script As String = "[Main]
dbuse(true)
initparam(code)
addparam($names,p_code,name)
addparam($values,$code)
addparam($outs,status,name)
addparam($outs,message,name)
dbprocedure(t_check,$names,$values,$outs)"

        Assert.Null(Run(script, "0"))
        ' Code 0 gives status 0 and the run succeeds; code 3 gives status 3, and the run fails
        ' with the message in brackets.
        Assert.Contains("[code 3]", Run(script, "3"))
    End Sub

    <Fact> Sub TempimageBytesArePlacedByPutimage()
        NewReport()
        Exec("DROP TABLE IF EXISTS t_logo; CREATE TABLE t_logo (img bytea); INSERT INTO t_logo VALUES (@p1)", Png)
        File.WriteAllText("T01_logo.sql", "SELECT img FROM t_logo")

        Assert.Null(Run("[Main]
dbuse(true)
dbselect(logo,@rs)
deforgpage(org)
defheadarea(head)
defbodyarea(body)
pageopen
tempimage(logo,@rs.img)
putimage(2,3,0,0,1,1,logo)
pageclose
printreport(1,false)"))
        ' The bytea comes back unchanged in the image file, and putimage(2,3,...) anchors it at
        ' row 2, column 3, which is C2.
        Assert.Equal(Png, File.ReadAllBytes(Directory.GetFiles(".", "*_image_1.png").Single()))
        Assert.Equal("C2", Sheet().Pictures.Single().TopLeftCell.Address.ToString(XLReferenceStyle.A1))
    End Sub

    <Fact> Sub DbuseReportsARefusedConnection()
        NewReport(dbconnection:="Host=127.0.0.1;Port=1;Username=postgres")
        ' Nothing listens on port 1, so the text of the connect exception is what Run returns.
        Assert.Contains("Exception while connecting", Run("[Main]" & vbLf & "dbuse(true)"))
    End Sub

    <Fact> Sub OleDbTransactionsAndNullValues()
        Dim db As New z0oleDb
        Dim conn As z0oleDbConnection = Nothing
        Dim rs As z0oleDbRecordSet = Nothing
        Exec("DROP TABLE IF EXISTS t_tran; CREATE TABLE t_tran (n integer, d float8)")

        ' A refused connection leaves nothing behind, so the retry opens one.
        Assert.False(db.connect(conn, "Host=127.0.0.1;Port=1;Username=postgres"))
        Assert.True(db.connect(conn, DbConnection))
        Assert.False(db.openResultset(conn, rs, "SELECT no_such_column"))
        db.closeResultset(rs)
        ' VB's And does not short-circuit, so all three calls run; the rolled-back 1 is gone and
        ' only the committed 2 stays.
        Assert.True(db.tranBegin(conn) And db.execute(conn, "INSERT INTO t_tran (n) VALUES (1)") And db.tranRollback(conn))
        Assert.True(db.tranBegin(conn) And db.execute(conn, "INSERT INTO t_tran (n) VALUES (2)") And db.tranCommit(conn))
        Assert.True(db.openResultset(conn, rs, "SELECT n, d, NULL::integer AS e FROM t_tran"), db.getLastError())
        Assert.Equal(2, db.getLongValue(rs, "n"))
        ' NULL reads as 0 from getLongValue and as 0.0 from getDoubleValue, as the never-set d
        ' shows.
        Assert.Equal(0, db.getLongValue(rs, "e"))
        Assert.Equal(0.0, db.getDoubleValue(rs, "d"))
        db.moveNext(rs)
        ' The table holds one row, so a single moveNext reaches the end.
        Assert.True(db.isEOF(rs))
        db.disconnect(conn)
    End Sub
End Class

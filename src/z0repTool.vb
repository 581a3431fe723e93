' Runs a report script kept in a properties file named after the caller's pid: each section of
' that file is a list of commands such as "putcell(1,2,$x)", and running a section parses it,
' caches it and executes its commands in order. doPrint prepares a value collection and a
' recordset collection, sets up the report object and then runs the startup section. Commands read
' and write named values ("$name") and recordset fields ("@key.field"), and they send output
' commands to lvcls_rep together with lvcls_repinf. Sections can call other sections through loop,
' iterate, subroutine and key-break handlers, so control keeps re-entering ldoActionProc. Shared
' state (the values, recordsets, loop stack, active key break and page position) persists across
' those nested calls until doPrint's cleanup releases it.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Collections
Imports System.IO
Friend Class z0repTool
    Const LC_CLASS_NAME As String = "z0repTool"

    '=========================================================
    'private field
    '=========================================================
    Private lvstr_errormessage As String
    ''' <summary>
    ''' Process id taken from the caller's getPid; it names the script file and is passed to
    ''' initReport and openResultsetFile.
    ''' </summary>
    Private lvstr_pid As String
    ''' <summary>
    ''' Full path of the script file, built in doPrint as the configured reptool.dir, then the pid,
    ''' then ".properties".
    ''' </summary>
    Private lvstr_filename As String
    ''' <summary>
    ''' Caller object, held only during doPrint; it is called late-bound for getPid and for dispatch
    ''' by the action command.
    ''' </summary>
    Private lvcls_this As Object
    ''' <summary>
    ''' Raw parameter string from setParameters; initparam splits it into positional values.
    ''' </summary>
    Private lvstr_params As String
    ''' <summary>
    ''' Named script values; keys are stored lowercased, so "$Total" and "$total" refer to the same
    ''' entry.
    ''' </summary>
    Private lvcol_vals As Collection
    ''' <summary>
    ''' Open recordsets keyed by lowercased name; lsetRs closes any previous recordset stored under
    ''' the same key.
    ''' </summary>
    Private lvcol_rss As Collection
    Private lvbln_dbuse As Boolean
    ''' <summary>
    ''' Define key last used by deforgpage or chgorgpage; lvstr_deforgpage holds the string that key
    ''' resolved to, and pageopen and resetorg use it.
    ''' </summary>
    Private lvstr_defkeyorgpage As String
    Private lvstr_defkeyheadarea As String
    Private lvstr_defkeybodyarea As String
    Private lvstr_deforgpage As String
    ''' <summary>
    ''' Head and body area bounds filled by defheadarea and defbodyarea; pageopen and pageclose use
    ''' them, and they stay 0 if those commands never ran.
    ''' </summary>
    Private lvlng_defheadstartrow As Integer
    Private lvlng_defheadstartcol As Integer
    Private lvlng_defheadendrow As Integer
    Private lvlng_defheadendcol As Integer
    Private lvlng_defbodystartrow As Integer
    Private lvlng_defbodystartcol As Integer
    Private lvlng_defbodyendrow As Integer
    Private lvlng_defbodyendcol As Integer
    ''' <summary>
    ''' Depth of the loop stack; entries are stored from index 1 upward, and index 0 is never
    ''' assigned.
    ''' </summary>
    Private lvlng_loopcount As Integer
    Private lvcls_loops() As z0repToolLoopInfo
    ''' <summary>
    ''' Key break being configured while its "KeyInfo_&lt;id&gt;" section runs; keyvalue and
    ''' keybreakproc write into it, and it is Nothing at all other times.
    ''' </summary>
    Private lvcls_activekeybreak As z0repToolKeyInfo
    ''' <summary>
    ''' Number of pages opened by pageopen; printreport does nothing while it is 0, and doPrint does
    ''' not reset it.
    ''' </summary>
    Private lvlng_pagecount As Integer
    ''' <summary>
    ''' Current output row; pageopen sets it to the body start row, each putline adds one, and the
    ''' value is mirrored into "_row".
    ''' </summary>
    Private lvlng_pagepos As Integer
    '---cls    
    Private lvcls_rep As z0report
    Private lvcls_repinf As z0repInfo
    Private lvcls_db As z0database
    Private lvcls_str As New z0string
    Private lvcls_prop As New z0property
    ''' <summary>
    ''' Cache of parsed sections keyed by section name, each entry holding {count, defines}, so a
    ''' section called repeatedly from a loop is read from the file only once.
    ''' </summary>
    Private lvobj_eventMap As Hashtable = New Hashtable
    ''' <summary>
    ''' Frame id mapped to the path of an image file written by tempimage; putimage looks up paths
    ''' here.
    ''' </summary>
    Private lvobj_imageMap As Hashtable = New Hashtable
    Private Shared bDebugMode As Boolean = False
    ''' <summary>
    ''' Counter that makes the file names written by tempimage distinct within one instance.
    ''' </summary>
    Private lvint_imageCnt As Integer = 0

    ''' <summary>
    ''' Runs once per process; any non-empty debuglogfile setting in the config section turns on
    ''' per-command debug logging in leditItem.
    ''' </summary>
    Shared Sub New()
        Dim lvstr_debuglogfile As String = String.Empty
        Dim lvobj_prop As New z0property
        lvobj_prop.getString("config",               "debuglogfile",     lvstr_debuglogfile,     "",True)
        If Not String.Empty.Equals(lvstr_debuglogfile) Then
            bDebugMode = True
        End If
    End Sub


    '---クラス終了処理
    Private Sub Class_Terminate()

        '---全オブジェクトの解放
        lunloadAllObjects()

    End Sub

    '---エラーを設定する
    Private Sub lsetError(ByVal vpstr_value As String)
        ' Messages are prefixed with the class name, so "x" is stored as "(z0repTool)->x";
        ' getLastError returns whatever was set last.
        lvstr_errormessage = "(" & LC_CLASS_NAME & ")->" & vpstr_value
    End Sub

    '---エラーを設定する
    Private Sub lsetErrorException()
        ' Uses the legacy Err object, so it reports the most recent error raised under On Error
        ' handling.
        lsetError("[Exception]" & Err.Description)
    End Sub

    '---値コレクションを初期化する
    Private Sub linitVals()
        lvcol_vals = New Collection
    End Sub

    '---レコードセットコレクションを初期化する
    Private Sub linitRss()
        lvcol_rss = New Collection
    End Sub

    '---値を未定義にする
    Private Sub lregVal(ByVal vpstr_key As String)
        ' Clearing a value stores an empty string rather than removing the key; a read of a
        ' cleared value and a read of a missing value both give "".
        setValString(vpstr_key, "")
    End Sub

    '---レコードセットを設定する
    Private Sub lsetRs(ByVal vpstr_key As String, ByRef rpcls_rs As Object)

        Dim lvrs_old As Object
        ' An empty key is ignored, and the new recordset is then neither stored nor closed here.
        If vpstr_key <> "" Then
            ' Item raises when the key is absent, and Remove raises the same way; both errors are
            ' skipped so that a first-time key falls straight through to Add.
            On Error Resume Next
            lvrs_old = lvcol_rss.Item(LCase(vpstr_key))
            If Not lvrs_old Is Nothing Then
                ' The earlier recordset under this key is closed before it is replaced, so
                ' re-running dbselect with the same target does not leave it open.
                lvcls_db.closeResultset(lvrs_old)
                lvrs_old = Nothing
            End If
            lvcol_rss.Remove(LCase(vpstr_key))
            lvcol_rss.Add(rpcls_rs, LCase(vpstr_key))
            On Error GoTo 0
        End If
        lvrs_old = Nothing

    End Sub

    '---レコードセットを参照する
    Private Sub lgetRs(ByRef cls_rs As Object, ByVal vpstr_key As String)

        ' When the key is missing or empty, cls_rs is left as the caller passed it, which is
        ' Nothing at every call site in this class.
        On Error Resume Next
        If vpstr_key <> "" Then
            cls_rs = lvcol_rss.Item(LCase(vpstr_key))
        End If
        On Error GoTo 0

    End Sub

    '---ループを落とす
    Private Function lloopPush(ByRef rpcls_loop As z0repToolLoopInfo) As Boolean

        ' Increments before storing, so the first push fills index 1; ReDim Preserve grows the
        ' array by one and keeps the outer loops. Example: depth 1 becomes depth 2, and the new
        ' loop goes into lvcls_loops(2).
        lvlng_loopcount = lvlng_loopcount + 1
        ReDim Preserve lvcls_loops(lvlng_loopcount)
        lvcls_loops(lvlng_loopcount) = rpcls_loop
        lloopPush = True

    End Function

    '---ループを上げる
    Private Function lloopPop() As Boolean

        ' Must be paired with lloopPush; lloopKeyNewValue reads the top entry, so the loop being
        ' processed has to be on top when its breaks are evaluated.
        lvcls_loops(lvlng_loopcount) = Nothing
        lvlng_loopcount = lvlng_loopcount - 1
        lloopPop = True

    End Function

    '---ループのキーエリアを登録する
    Private Function lloopKeyInfo(ByRef rpcls_break As z0repToolKeyInfo) As Boolean


        ' keyvalue and keybreakproc write into this object while the section runs, which is why it
        ' is set before the call and cleared after.
        lvcls_activekeybreak = rpcls_break
        ' Each break id from a loop command names the section "KeyInfo_<id>", which defines that
        ' break's keys and handlers.
        Dim lvstr_procname As String = "KeyInfo_" & rpcls_break.strId
        If ldoActionProc(lvstr_procname) Then
            lloopKeyInfo = True
        End If
        lvcls_activekeybreak = Nothing

    End Function

    '---ループの新キーを設定する
    Private Function lloopKeyNewValue(ByVal vplng_no As Integer) As Boolean

        Dim lvcls_break As z0repToolKeyInfo
        ' Reads the top of the loop stack rather than a passed-in loop; leditLoop pushes before
        ' the first break evaluation, so the top is the loop being iterated.
        lvcls_break = lvcls_loops(lvlng_loopcount).clsBreaks(vplng_no)

        Dim lvstr_newkey As String
        lvstr_newkey = ""
        Dim i As Integer
        ' Each key is resolved for the current row, and every part is prefixed with ":". Example:
        ' keys "$a" and "@rs.dept" holding "X" and "10" give ":X:10". With one or more keys the
        ' result is never empty; with none it is "", and the begin handler then never runs.
        For i = 0 To lvcls_break.lngKeyCount - 1
            lvstr_newkey = lvstr_newkey & ":" & getArgString(lvcls_break.strKeys(i))
        Next
        lvcls_break.strNewKey = lvstr_newkey

        lvcls_break = Nothing
    End Function

    '---ループのキーブレイクを処理する
    Private Function lloopKeyBreakProcs(ByRef rpcls_loop As z0repToolLoopInfo, Optional ByVal vpbln_break As Boolean = False) As Boolean

        Dim lvcls_break As z0repToolKeyInfo
        Dim i As Integer
        '---key update
        For i = 0 To rpcls_loop.lngBreakCount - 1
            lvcls_break = rpcls_loop.clsBreaks(i)
            ' For the final call every new key is cleared, so every break that had a key closes
            ' and none opens.
            If vpbln_break Then
                lvcls_break.strNewKey = ""
            Else
                lloopKeyNewValue(i)
            End If
            lvcls_break = Nothing
        Next i
        '---(for)
        For i = rpcls_loop.lngBreakCount - 1 To 0 Step -1
            lvcls_break = rpcls_loop.clsBreaks(i)
            If vpbln_break Or _
               lvcls_break.strNowKey <> lvcls_break.strNewKey Then
                If lvcls_break.strNowKey <> "" Then
                    If Not ldoActionProc(lvcls_break.strSecend) Then Exit Function
                End If
            End If
        Next i
        '---(for)
        For i = 0 To rpcls_loop.lngBreakCount - 1
            lvcls_break = rpcls_loop.clsBreaks(i)
            If vpbln_break Or _
               lvcls_break.strNowKey <> lvcls_break.strNewKey Then
                If lvcls_break.strNewKey <> "" Then
                    If Not ldoActionProc(lvcls_break.strSecbegin) Then Exit Function
                End If
                ' The new key is adopted only after the begin handler succeeds; if the handler
                ' fails, the function exits before this point.
                lvcls_break.strNowKey = lvcls_break.strNewKey
            End If
            lvcls_break = Nothing
        Next i
        lloopKeyBreakProcs = True

        lvcls_break = Nothing
    End Function

    '---値コレクションを解放
    Private Sub lunloadVals()

        Dim i As Integer
        Dim lvlng_cou As Integer

        If lvcol_vals Is Nothing = False Then
            lvlng_cou = lvcol_vals.Count
            If lvlng_cou > 0 Then
                ' Removes by position from the end so that earlier indexes stay valid while items
                ' are deleted.
                For i = lvlng_cou To 1 Step -1
                    lvcol_vals.Remove(i)
                Next i
            End If
            lvcol_vals = Nothing
        End If

    End Sub

    '---レコードセットコレクションを解放
    Private Sub lunloadRss()

        Dim i As Integer
        Dim lvlng_cou As Integer
        If lvcol_rss Is Nothing = False Then
            lvlng_cou = lvcol_rss.Count
            If lvlng_cou > 0 Then
                For i = lvlng_cou To 1 Step -1
                    ' Each recordset is closed through lvcls_db before it is dropped, so this must
                    ' run before the connection is released.
                    lvcls_db.closeResultset(lvcol_rss.Item(i))
                    lvcol_rss.Remove(i)
                Next i
            End If
            lvcol_rss = Nothing
        End If

    End Sub

    '---全オブジェクト解放
    Private Sub lunloadAllObjects()

        ' Order matters: the recordsets are closed while the connection still exists, then the
        ' connection is closed, then the values are dropped.
        lunloadRss()
        If Not lvcls_db Is Nothing Then
            lvcls_db.disconnect()
            lvcls_db = Nothing
        End If
        lunloadVals()
    End Sub

    '---参照値かを返す
    Private Function lgetValKey(ByRef str_key As String, ByVal vpstr_value As String) As Boolean

        lgetValKey = False
        ' Only a leading "$" marks a value reference. Example: "$total" gives key "total"; any
        ' other text returns False and leaves str_key unchanged, which is why callers preset it to
        ' empty.
        If Left(vpstr_value, 1) = "$" Then
            lgetValKey = True
            str_key = Mid(vpstr_value, 2)
        End If

    End Function

    '---参照レコードセットかを返す
    Private Function lgetRsKey(ByRef str_key As String, ByRef str_field As String, ByVal vpstr_value As String) As Boolean

        Dim i As Short
        lgetRsKey = False
        ' Splits at the first dot only. Example: "@rs.name" gives key "rs" and field "name", "@rs"
        ' gives key "rs" and an empty field, and "@rs.a.b" gives field "a.b".
        If Left(vpstr_value, 1) = "@" Then
            lgetRsKey = True
            str_key = Mid(vpstr_value, 2)
            i = InStr(1, str_key, ".")
            If i < 1 Then
                str_field = ""
            Else
                str_field = Mid(str_key, i + 1)
                str_key = Left(str_key, i - 1)
            End If
        End If

    End Function

#Region "public functionality"

    '---Reportオブジェクトとその排他制御の入るObjectを生成する
    Private Function lrepInit() As Boolean

        ' Both objects are assigned before initReport, so a failed init still leaves them set and
        ' lrepTerm can terminate them during doPrint's cleanup.
        lvcls_rep = New z0report
        lvcls_repinf = New z0repInfo

        If Not lvcls_rep.initReport(lvcls_repinf, lvstr_pid) Then
            Exit Function
        End If

        lrepInit = True

    End Function

    '---Reportオブジェクトを解放する
    Private Sub lrepTerm()

        ' Checks only lvcls_rep, since lrepInit assigns both objects together.
        If Not lvcls_rep Is Nothing Then
            lvcls_rep.termReport(lvcls_repinf)
            lvcls_repinf = Nothing
            lvcls_rep = Nothing
        End If

    End Sub

    '---dbuseを行なう
    Private Function leditDbuse(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        ' The string parameter is converted implicitly to Boolean, so "True", "False" or numeric
        ' text are the usable forms; any non-Boolean text raises a conversion error.
        lvbln_dbuse = vpstr_params(0)
        If lvbln_dbuse Then
            ' The connection is created only when dbuse is true; every database command that
            ' follows assumes lvcls_db exists.
            lvcls_db = z1daoFactory.getDao
            If Not lvcls_db.connect() Then
                lsetError(lvcls_db.getLastError)
                Exit Function
            End If
        End If

        leditDbuse = True

    End Function

    '---dbselectを行なう
    Private Function leditDbselect(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        ' Parameters are: table name, "@key" under which to store the result, and an optional
        ' "$value" whose content is passed as the condition.
        Dim rs As Object = Nothing
        Dim ls_table As String
        Dim ls_key As String = String.Empty
        Dim ls_field As String = String.Empty
        Dim ls_value As String = String.Empty
        Dim fc As Boolean

        rs = z1daoFactory.getDbResultset()
        ls_table = vpstr_params(0)
        lgetRsKey(ls_key, ls_field, vpstr_params(1))
        If vplng_paramcount > 2 Then
            ' When the third parameter is missing or lacks "$", ls_value stays empty, and
            ' getValString then returns "" for the condition.
            lgetValKey(ls_value, vpstr_params(2))
        End If
        fc = lvcls_db.openResultsetFile(rs, lvstr_pid, ls_table, getValString(ls_value))
        If Not fc Then
            lsetError(lvcls_db.getLastError)
            Exit Function
        End If
        ' A target without "@" leaves ls_key empty, and lsetRs then stores nothing.
        lsetRs(ls_key, rs)

        leditDbselect = True

    End Function

    '---dbprocedureを行なう
    Private Function leditDbprocedure(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim lvint_pc As Integer
        Dim i As Integer
        Dim fc As Boolean
        Dim ls_prname As String
        Dim ls_prparams As String
        Dim ls_prvalues As String
        Dim lvstr_names() As String = Nothing
        Dim lvstr_values() As String = Nothing
        Dim lvstr_invalues() As Object = Nothing
        Dim lvobj_params() As Object
        Dim lvint_opc As Integer
        Dim lvobj_outparams() As Object = Nothing
        Dim lvstr_outnames() As String = Nothing
        Dim lvstr_outvalues() As Object = Nothing
        '---get prname
        ls_prname = getArgString(vpstr_params(0))
        '---get prparams
        ls_prparams = getArgString(vpstr_params(1))
        ls_prvalues = getArgString(vpstr_params(2))
        ' Trailing vbBack separators are trimmed so the split does not yield an empty final name
        ' or value.
        If Right(ls_prparams, 1) = vbBack Then
            ls_prparams = Left(ls_prparams, Len(ls_prparams) - 1)
        End If
        lvcls_str.split(ls_prparams, vbBack, lvstr_names)
        If Right(ls_prvalues, 1) = vbBack Then
            ls_prvalues = Left(ls_prvalues, Len(ls_prvalues) - 1)
        End If
        lvcls_str.split(ls_prvalues, vbBack, lvstr_values)
        lvint_pc = lvcls_str.getArraySize(lvstr_names, 1)
        If lvint_pc > 0 Then
            ReDim lvobj_params(0 To lvint_pc - 1)
            ReDim lvstr_invalues(0 To lvint_pc - 1)
            For i = 0 To lvint_pc - 1
                ' Every name gets an "@" prefix before it is passed to doProcedure. Example:
                ' "a<BS>b<BS>" becomes "@a","@b".
                lvobj_params(i) = "@" + lvstr_names(i)
                lvstr_invalues(i) = lvstr_values(i)
            Next i
        Else
            lvobj_params = Nothing
            lvstr_invalues = Nothing
        End If
        '---Output除外16.4.6
        '---set outparams
        ls_prparams = getArgString(vpstr_params(3))
        If Right(ls_prparams, 1) = vbBack Then
            ls_prparams = Left(ls_prparams, Len(ls_prparams) - 1)
        End If
        lvcls_str.split(ls_prparams, vbBack, lvstr_outnames)
        lvint_opc = lvcls_str.getArraySize(lvstr_outnames, 1)
        If lvint_opc > 0 Then
            ReDim lvobj_outparams(0 To lvint_opc - 1)
            ReDim lvstr_outvalues(0 To lvint_opc - 1)
            For i = 0 To lvint_opc - 1
                ' Output names are prefixed the same way; lvstr_outvalues is sized to match and is
                ' filled by doProcedure.
                lvobj_outparams(i) = "@" + lvstr_outnames(i)
            Next i
        Else
            lvobj_outparams = Nothing
            lvstr_outvalues = Nothing
        End If
        fc = lvcls_db.doProcedure(ls_prname, lvint_pc, lvobj_params, lvstr_invalues, lvint_opc, lvobj_outparams, lvstr_outvalues)
        If Not fc Then
            lsetError(lvcls_db.getLastError)
            Exit Function
        End If
        ' The first output value is treated as a status: any non-zero value makes the command
        ' fail, with the second output placed in the error message.
        If lvstr_outvalues(0) <> 0 Then
            lsetError("PRNURIDEN_PROC[" & lvstr_outvalues(1) & "]")
            Exit Function
        End If

        leditDbprocedure = True
    End Function

    '---initparamを行なう
    Private Function leditInitparam(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim cparams As New z0repUtils
        Dim i As Integer
        Dim names() As String = Nothing
        Dim parafcnt As Integer

        ' Splits the string stored by setParameters; each name given to initparam is a plain key
        ' (no "$") and receives the value in the same position.
        cparams.getParams(lvstr_params, names)
        ' UBound raises when getParams returned no array; skipping the error leaves parafcnt at 0,
        ' so every named value becomes "".
        On Error Resume Next
        parafcnt = UBound(names, 1) + 1
        On Error GoTo 0
        For i = 0 To vplng_paramcount - 1
            lregVal(vpstr_params(i))
            ' Extra names beyond the parsed values receive "". Example: names a,b,c with two
            ' parsed values leave c empty.
            If i < parafcnt Then
                setValString(vpstr_params(i), names(i))
            Else
                setValString(vpstr_params(i), "")
            End If
        Next i
        leditInitparam = True

    End Function

    '---filenameを行なう
    Private Function leditFilename(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean

        fc = lvcls_rep.setFilename(lvcls_repinf, getArgString(vpstr_params(0)))
        If Not fc Then
            Exit Function
        End If
        leditFilename = True

    End Function

    '---deforgpageを行なう
    Private Function leditDeforgpage(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean

        lvstr_defkeyorgpage = getArgString(vpstr_params(0))
        ' Looks up the resolved key in the "define" section and keeps the result in
        ' lvstr_deforgpage for later pageopen and resetorg commands.
        fc = lvcls_rep.getDefString(lvcls_repinf, "define", lvstr_defkeyorgpage, lvstr_deforgpage)
        If Not fc Then
            Exit Function
        End If
        leditDeforgpage = True

    End Function

    '---chgorgpageを行なう
    Private Function leditChgorgpage(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_a As String
        Dim ls_b As String
        Dim fc As Boolean

        lvstr_defkeyorgpage = getArgString(vpstr_params(0))
        ls_a = getArgString(vpstr_params(1))
        ls_b = getArgString(vpstr_params(2))
        ' Picks the fourth parameter's key when the second and third resolve to equal text, and
        ' otherwise keeps the first. Example: params k1,$a,$b,k2 with a="x" and b="x" select k2.
        If ls_a = ls_b Then
            lvstr_defkeyorgpage = getArgString(vpstr_params(3))
        End If
        fc = lvcls_rep.getDefString(lvcls_repinf, "define", lvstr_defkeyorgpage, lvstr_deforgpage)
        If Not fc Then
            Exit Function
        End If
        leditChgorgpage = True

    End Function

    '---defheadareaを行なう
    Private Function leditDefheadarea(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean

        lvstr_defkeyheadarea = getArgString(vpstr_params(0))
        ' getDefRange fills the four bound fields by reference from the named range.
        fc = lvcls_rep.getDefRange(lvcls_repinf, "name", lvstr_defkeyheadarea, _
                                   lvlng_defheadstartrow, lvlng_defheadstartcol, _
                                   lvlng_defheadendrow, lvlng_defheadendcol)
        If Not fc Then
            Exit Function
        End If
        ' The bounds are also stored as values so that scripts can compute positions with
        ' "$_headstartrow" and the related keys.
        setValNumber("_headstartrow", lvlng_defheadstartrow)
        setValNumber("_headstartcol", lvlng_defheadstartcol)
        setValNumber("_headendrow", lvlng_defheadendrow)
        setValNumber("_headendcol", lvlng_defheadendcol)
        leditDefheadarea = True

    End Function

    '---defbodyareaを行なう
    Private Function leditDefbodyarea(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean

        lvstr_defkeybodyarea = getArgString(vpstr_params(0))
        fc = lvcls_rep.getDefRange(lvcls_repinf, "name", lvstr_defkeybodyarea, _
                                   lvlng_defbodystartrow, lvlng_defbodystartcol, _
                                   lvlng_defbodyendrow, lvlng_defbodyendcol)
        If Not fc Then
            Exit Function
        End If
        ' Stored as "$_bodystartrow" and the related keys; pageopen also places the output row at
        ' lvlng_defbodystartrow.
        setValNumber("_bodystartrow", lvlng_defbodystartrow)
        setValNumber("_bodystartcol", lvlng_defbodystartcol)
        setValNumber("_bodyendrow", lvlng_defbodyendrow)
        setValNumber("_bodyendcol", lvlng_defbodyendcol)
        leditDefbodyarea = True

    End Function

    '---dstpathを行なう
    Private Function leditDstpath(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean

        fc = lvcls_rep.setDstPath(lvcls_repinf, getArgString(vpstr_params(0)))
        If Not fc Then
            Exit Function
        End If
        leditDstpath = True

    End Function

    '---printeridを行なう
    Private Function leditPrinterid(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_printer As String
        Dim fc As Boolean

        ls_printer = String.Empty
        ' The parameter is a logical id that maps to the config key "printer.<ID>" in upper case;
        ' a missing or blank entry leaves the printer unchanged and still succeeds.
        lvcls_prop.getString("config", _
            "printer." & UCase(getArgString(vpstr_params(0))), _
            ls_printer, "", True)
        If Trim(ls_printer) <> "" Then
            fc = lvcls_rep.setPrinterId(lvcls_repinf, ls_printer)
            If Not fc Then
                Exit Function
            End If
        End If
        leditPrinterid = True

    End Function

    '---dstprefixを行なう
    Private Function leditDstprefix(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean

        fc = lvcls_rep.putCmdSetDstPrefix(lvcls_repinf, getArgString(vpstr_params(0)))
        If Not fc Then
            Exit Function
        End If
        leditDstprefix = True

    End Function
    Private Function leditNew(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim ls_key As String
        ls_key = String.Empty
        ' Only a "$"-prefixed parameter is cleared; any other parameter is ignored and the command
        ' still succeeds.
        If lgetValKey(ls_key, vpstr_params(0)) Then
            lregVal(ls_key)
        End If
        leditNew = True
    End Function
    '---addparamを行なう
    Private Function leditAddparam(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key As String

        ls_key = String.Empty
        If lgetValKey(ls_key, vpstr_params(0)) Then
            ' With more than two parameters the resolved value is used unchanged; otherwise it is
            ' passed through lvcls_db.getSqlString, which needs a connection from dbuse.
            Dim ls_value As String = getArgString(vpstr_params(1))
            If vpstr_params.Length > 2 Then
            Else
                ls_value = lvcls_db.getSqlString(ls_value)
            End If
            ' The new piece is combined with the value's current content through
            ' lvcls_str.addParam, so repeated calls build up one value.
            setValString(ls_key, lvcls_str.addParam(getValString(ls_key), ls_value))
        End If
        leditAddparam = True

    End Function

    '---setdoubleを行なう
    Private Function leditSetdouble(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key As String
        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        ' Val reads only the leading number, so "12abc" stores 12 and non-numeric text stores 0; a
        ' first parameter without "$" leaves the key empty, and nothing is stored.
        setValNumber(ls_key, Val(getArgString(vpstr_params(1))))
        leditSetdouble = True

    End Function

    '---sumを行なう
    Private Function leditSum(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key As String
        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        ' A missing value reads as 0 through Val(""), so the first sum into a fresh key simply
        ' stores the addend.
        setValNumber(ls_key, getValNumber(ls_key) + Val(getArgString(vpstr_params(1))))
        leditSum = True

    End Function

    ''' <summary>
    ''' Parameters are: "$result", dividend, divisor, rounding mode and an optional scale (decimal
    ''' places, default 2). Mode 0 truncates with Int, mode 1 rounds up by adding 0.99999, mode 2
    ''' rounds half up by adding 0.5; any other mode stores 0.
    ''' </summary>
    Private Function leditRealDiv(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim ls_key As String
        Dim vpdbl_kisu1 As Double
        Dim vpdbl_kisu2 As Double
        Dim vpdbl_result As Double
        Dim vpint_scale As Short = 0
        Dim vpint_base As Integer = 1
        Dim vpshort_i As Short
        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        If vplng_paramcount <= 4 Then
            vpint_scale = 2
        Else
            vpint_scale = CShort(Val(vpstr_params(4)))
        End If
        ' vpint_base becomes 10 to the power of the scale. Example: scale 2 gives 100.
        For vpshort_i = 1 To vpint_scale
            vpint_base = vpint_base * 10
        Next
        vpdbl_kisu1 = Val(getArgString(vpstr_params(1)))
        vpdbl_kisu2 = Val(getArgString(vpstr_params(2)))
        ' A zero divisor stores 0 and succeeds instead of raising an error.
        If vpdbl_kisu2 = 0 Then
            setValNumber(ls_key, 0)
            leditRealDiv = True
            Exit Function
        End If
        ' The mode parameter is converted directly with CDbl and is not resolved through
        ' getArgString, so it must be a literal number. Example: 10/3 at scale 2 gives 333.33
        ' scaled, which is 3.33 for mode 0, 3.34 for mode 1 and 3.33 for mode 2.
        Select Case CDbl(vpstr_params(3))
            Case 0
                vpdbl_result = Int(vpdbl_kisu1 * vpint_base / vpdbl_kisu2) / vpint_base
            Case 1
                vpdbl_result = Int(vpdbl_kisu1 * vpint_base / vpdbl_kisu2 + 0.99999) / vpint_base
            Case 2
                vpdbl_result = Int(vpdbl_kisu1 * vpint_base / vpdbl_kisu2 + 0.5) / vpint_base
        End Select

        setValNumber(ls_key, vpdbl_result)
        leditRealDiv = True
    End Function
    '---compareを行なう
    Private Function leditCompare(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key As String
        Dim vpdbl_kisu1 As Double
        Dim vpdbl_kisu2 As Double

        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        vpdbl_kisu1 = Val(getArgString(vpstr_params(1)))
        vpdbl_kisu2 = Val(getArgString(vpstr_params(2)))
        ' Stores 1, -1 or 0 after a numeric comparison; text that does not parse compares as 0.
        If vpdbl_kisu1 > vpdbl_kisu2 Then
            setValNumber(ls_key, 1)
        ElseIf vpdbl_kisu1 < vpdbl_kisu2 Then
            setValNumber(ls_key, -1)
        Else
            setValNumber(ls_key, 0)
        End If
        leditCompare = True
    End Function
    '---multiを行なう
    Private Function leditMulti(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim ls_key As String
        Dim vpdbl_result As Double
        Dim vpint_division As Integer
        Dim vpdbl_kisu1 As Double
        Dim vpdbl_kisu2 As Double
        Dim vpint_scale As Short = 0
        Dim vpint_base As Integer = 1
        Dim vpshort_i As Short
        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        vpdbl_kisu1 = Val(getArgString(vpstr_params(1)))
        vpdbl_kisu2 = Val(getArgString(vpstr_params(2)))
        If vplng_paramcount <= 4 Then
            vpint_scale = 0
        Else
            vpint_scale = CShort(Val(vpstr_params(4)))
        End If
        For vpshort_i = 1 To vpint_scale
            vpint_base = vpint_base * 10
        Next
        vpint_division = Val(getArgString(vpstr_params(3)))
        If vpint_division = 0 Then
            vpdbl_result = Int(Val(CStr(vpdbl_kisu1)) * Val(CStr(vpdbl_kisu2)) * vpint_base) / vpint_base
        ElseIf vpint_division = 1 Then
            vpdbl_result = Int(Val(CStr(vpdbl_kisu1)) * Val(CStr(vpdbl_kisu2)) * vpint_base + 0.99999) / vpint_base
        ElseIf vpint_division = 2 Then
            vpdbl_result = Int(Val(CStr(vpdbl_kisu1)) * Val(CStr(vpdbl_kisu2)) * vpint_base + 0.5) / vpint_base
        End If
        setValNumber(ls_key, vpdbl_result)
        leditMulti = True
    End Function
    Private Function leditDiff(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key As String
        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        ' Same pattern as sum, but it subtracts the resolved amount from the current value.
        setValNumber(ls_key, getValNumber(ls_key) - Val(getArgString(vpstr_params(1))))
        leditDiff = True

    End Function

    '---divを行なう
    Private Function leditDiv(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key1 As String
        Dim ls_key2 As String
        Dim vpdbl_num1 As Double
        Dim vpdbl_num2 As Double

        ls_key1 = String.Empty
        ls_key2 = String.Empty
        ' The first two parameters are the operands; the third and fourth are the "$" targets for
        ' the quotient and the remainder.
        lgetValKey(ls_key1, vpstr_params(2))
        lgetValKey(ls_key2, vpstr_params(3))
        vpdbl_num1 = Val(getArgString(vpstr_params(0)))
        vpdbl_num2 = Val(getArgString(vpstr_params(1)))

        If vpdbl_num2 <> 0 Then
            ' Example: 7 and 2 give quotient Int(3.5)=3 and remainder 1; a zero divisor sets both
            ' targets to 0.
            setValNumber(ls_key1, Int(vpdbl_num1 / vpdbl_num2))
            setValNumber(ls_key2, vpdbl_num1 Mod vpdbl_num2)
        Else
            setValNumber(ls_key1, 0)
            setValNumber(ls_key2, 0)
        End If
        leditDiv = True

    End Function

    '---cmpを行なう
    Private Function leditCmp(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key As String
        Dim vpdbl_cmp As Double
        Dim vpdbl_num1 As Double
        Dim vpdbl_num2 As Double

        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        vpdbl_num1 = Val(getArgString(vpstr_params(1)))
        vpdbl_num2 = Val(getArgString(vpstr_params(2)))

        ' Produces the same -1, 0 or 1 results as compare; both commands are kept in the dispatch
        ' table.
        If vpdbl_num1 < vpdbl_num2 Then
            vpdbl_cmp = -1
        ElseIf vpdbl_num1 > vpdbl_num2 Then
            vpdbl_cmp = 1
        Else
            vpdbl_cmp = 0
        End If

        setValNumber(ls_key, vpdbl_cmp)
        leditCmp = True

    End Function

     '---concatenateを行なう
    Private Function leditConcatenate(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key As String
        Dim ls_value As String
        Dim lp_i As Integer

        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        ls_value = ""
        ' Joins parameters 1 through n-1 after resolving each one, with no separator. Example:
        ' "$a","-","@rs.code" gives a's value, then "-", then the field.
        For lp_i = 1 To vplng_paramcount - 1
           ls_value = ls_value & getArgString(vpstr_params(lp_i))
        Next

        setValString(ls_key, ls_value)
        leditConcatenate = True

    End Function

    '---Substring
    Private Function leditSubstring(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key As String
        Dim ll_start, ll_end As Integer
        Dim ls_value As String

        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        ls_value = getArgString(vpstr_params(1))
        ll_start = Val(getArgString(vpstr_params(2)))
        ll_end = Val(getArgString(vpstr_params(3)))

        ' Start and end are narrowed to Short before midValue is called, so values outside the
        ' Short range raise an overflow.
        ls_value = lvcls_str.midValue(ls_value, CShort(ll_start), CShort(ll_end))
        setValString(ls_key, ls_value)
        leditSubstring = True

    End Function
    '---formatstringを行なう
    Private Function leditFormatstring(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key As String
        Dim ls_value As String

        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        ls_value = getArgString(vpstr_params(1))
        ' An empty input is stored as "" without formatting; the format pattern is the raw third
        ' parameter and is not resolved.
        If ls_value <> "" Then
            ls_value = Format(ls_value, vpstr_params(2))
        End If
        setValString(ls_key, ls_value)
        leditFormatstring = True

    End Function

    ''' <summary>
    ''' Parameters are: "$result", the subject, then pairs of match and result, with an optional
    ''' single trailing default. No match and no default stores "".
    ''' </summary>
    Private Function leditCase(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key As String
        Dim ls_value As String
        Dim i As Integer
        Dim ls_cmp As String

        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        ls_cmp = getArgString(vpstr_params(1))
        ls_value = ""
        ' Walks in steps of two from index 2; when i is the last index, that lone parameter is the
        ' default. Example: subject "C" with "A","x","B","y","z" gives seven parameters, so i=6 is
        ' the default "z", while subject "B" stops at i=4 and gives "y".
        For i = 2 To vplng_paramcount - 1 Step 2
            If i < vplng_paramcount - 1 Then
                If ls_cmp = getArgString(vpstr_params(i)) Then
                    ls_value = getArgString(vpstr_params(i + 1))
                    Exit For
                End If
            Else
                ls_value = getArgString(vpstr_params(i))
            End If
        Next i
        setValString(ls_key, ls_value)
        leditCase = True

    End Function

    ''' <summary>
    ''' Parameters are: "$result", text, width and line number; the text is wrapped by getMultiline
    ''' and one line is selected from the result.
    ''' </summary>
    Private Function leditMultiline(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_key As String
        Dim ls_value As String
        Dim ll_width As Integer
        Dim ll_line As Integer
        Dim ll_count As Integer
        Dim la_value() As String = Nothing
        Dim ls_result As String = String.Empty

        ls_key = String.Empty
        lgetValKey(ls_key, vpstr_params(0))
        ls_value = getArgString(vpstr_params(1))
        ll_width = Val(getArgString(vpstr_params(2)))
        ll_line = Val(getArgString(vpstr_params(3)))
        lvcls_str.getMultiline(ls_value, ll_width, ll_count, la_value)

        ' A line number at or beyond the wrapped line count yields "" rather than an index error.
        If ll_line < ll_count Then
            ls_result = la_value(ll_line)
        End If
        setValString(ls_key, ls_result)
        leditMultiline = True

    End Function

    '---putcellを行なう
    Private Function leditPutcell(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ll_row As Integer
        Dim ll_col As Integer
        Dim ls_value As String
        Dim fc As Boolean

        ll_row = Val(getArgString(vpstr_params(0)))
        ll_col = Val(getArgString(vpstr_params(1)))
        ls_value = getArgString(vpstr_params(2))
        ' Only values containing CRLF are passed through getCsvString before they are sent; all
        ' other values are sent unchanged.
        If InStr(ls_value, vbCrLf) > 0 Then
            ls_value = lvcls_str.getCsvString(ls_value, "")
        End If

        fc = lvcls_rep.putCmdSetValue(lvcls_repinf, ll_row, ll_col, ls_value)
        If Not fc Then
            Exit Function
        End If
        leditPutcell = True

    End Function

    '---putimageを行なう
    Private Function leditPutImage(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ll_row As Integer
        Dim ll_col As Integer
        Dim ld_posx As Double
        Dim ld_posy As Double
        Dim ld_scalex As Double
        Dim ld_scaley As Double
        Dim ls_frId As String
        Dim ls_imagePath As String

        ll_row = Val(getArgString(vpstr_params(0)))
        ll_col = Val(getArgString(vpstr_params(1)))
        ld_posx = Val(getArgString(vpstr_params(2)))
        ld_posy = Val(getArgString(vpstr_params(3)))
        ld_scalex = Val(getArgString(vpstr_params(4)))
        ld_scaley = Val(getArgString(vpstr_params(5)))
        ls_frId = getArgString(vpstr_params(6))

        ' An image is placed only if tempimage has registered a file for this frame id; otherwise
        ' the command succeeds without output.
        If lvobj_imageMap.ContainsKey(ls_frId) = True Then
            ls_imagePath = CStr(lvobj_imageMap.Item(ls_frId))
            fc = lvcls_rep.putCmdAddImage(lvcls_repinf, ll_row, ll_col, ld_posx, ld_posy, ld_scalex, ld_scaley, ls_imagePath)
            If Not fc Then
                Exit Function
            End If
        End If
        leditPutImage = True

    End Function

    '---showimageを行なう
    Private Function leditShowImage(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ls_command As String
        Dim ls_value As String

        ls_command = getArgString(vpstr_params(0))
        ls_value = getArgString(vpstr_params(1))

        fc = lvcls_rep.putCmdShowImage(lvcls_repinf, ls_command, ls_value)
        If Not fc Then
            Exit Function
        End If
        leditShowImage = True

    End Function

    '---putoleを行なう
    Private Function leditPutOle(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ll_row As Integer
        Dim ll_col As Integer
        Dim ld_posx As Double
        Dim ld_posy As Double
        Dim ld_scalex As Double
        Dim ld_scaley As Double
        Dim ls_frId As String
        Dim fc As Boolean

        ll_row = Val(getArgString(vpstr_params(0)))
        ll_col = Val(getArgString(vpstr_params(1)))
        ld_posx = Val(getArgString(vpstr_params(2)))
        ld_posy = Val(getArgString(vpstr_params(3)))
        ld_scalex = Val(getArgString(vpstr_params(4)))
        ld_scaley = Val(getArgString(vpstr_params(5)))
        ls_frId = getArgString(vpstr_params(6))

        fc = lvcls_rep.putCmdAddOle(lvcls_repinf, ll_row, ll_col, ld_posx, ld_posy, ld_scalex, ld_scaley, ls_frId)
        If Not fc Then
            Exit Function
        End If
        leditPutOle = True

    End Function

    Private Function leditTempImage(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_frId As String
        Dim ls_table As String
        Dim ls_key As String = String.Empty
        Dim ls_field As String = String.Empty
        Dim ls_value As String = String.Empty
        Dim lvbyte_value() As Byte
        Dim rs As Object = Nothing

        ' Parameters are: frame id and "@key.field" naming the binary column; neither is resolved
        ' through getArgString.
        ls_frId = vpstr_params(0)
        ls_table = vpstr_params(1)
        lgetRsKey(ls_key, ls_field, ls_table)
        lgetRs(rs, ls_key)
        lvbyte_value = lvcls_db.getByteaValue(rs, ls_field)

        If Not lvbyte_value Is Nothing Then

            lvint_imageCnt += 1

            ' The file name combines the report's data path, its SID and the running counter.
            ' Example: the third image becomes "<strPathDat><strSID>_image_3.png".
            Dim imagePath As String = lvcls_repinf.strPathDat & lvcls_repinf.strSID & "_image_" & lvint_imageCnt & ".png"
            Dim data() As Byte = decodeDbBytea(lvbyte_value)

            File.WriteAllBytes(imagePath, data)

            ' A later tempimage with the same frame id replaces the earlier path, so putimage uses
            ' the newest image.
            If lvobj_imageMap.ContainsKey(ls_frId) = True Then
                lvobj_imageMap.Remove(ls_frId)
            End If
            lvobj_imageMap.Add(ls_frId, imagePath)
        Else
            ' When the field has no data the mapping is dropped, so a later putimage for this
            ' frame outputs nothing.
            Try
                If lvobj_imageMap.ContainsKey(ls_frId) = True Then
                    lvobj_imageMap.Remove(ls_frId)
                End If
            Catch ex As Exception
            End Try
        End If

        leditTempImage = True
    End Function

    '---setcellbgcolorを行なう
    Private Function leditSetcellBgcolor(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ll_row As Integer
        Dim ll_col As Integer
        Dim ls_value As String
        Dim fc As Boolean

        ll_row = Val(getArgString(vpstr_params(0)))
        ll_col = Val(getArgString(vpstr_params(1)))
        ls_value = getArgString(vpstr_params(2))

        ' An empty colour resolves to no output and still succeeds.
        If ls_value <> "" Then
            fc = lvcls_rep.putCmdSetcellBgcolor(lvcls_repinf, ll_row, ll_col, ls_value)
            If Not fc Then
                Exit Function
            End If
        End If
        leditSetcellBgcolor = True

    End Function

    '---putformulaを行なう
    Private Function leditPutformula(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ll_row As Integer
        Dim ll_col As Integer
        Dim ls_value As String
        Dim fc As Boolean

        ll_row = Val(getArgString(vpstr_params(0)))
        ll_col = Val(getArgString(vpstr_params(1)))
        ls_value = getArgString(vpstr_params(2))
        '可変文字の変換
        Dim ll_index As Integer
        Dim ls_hexcode As String
        Dim ln_hexcode As Integer
        Dim ls_tkcode As String
        Dim ls_chr As Char

        ' Each "\x" followed by two hex digits is replaced by the character with that code;
        ' Replace swaps every copy of the same four-character token at once, and the loop ends
        ' when no "\x" remains. At least two characters must follow "\x", or Substring raises.
        Do While True
            ll_index = ls_value.IndexOf("\x")
            If ll_index < 0 Then
                Exit Do
            End If
            ls_hexcode = ls_value.Substring(ll_index + 2, 2)
            ln_hexcode = Val("&H" & ls_hexcode)
            ls_tkcode = ls_value.Substring(ll_index, 4)
            ls_chr = Chr(ln_hexcode)
            ls_value = ls_value.Replace(ls_tkcode, New String(ls_chr, 1))
        Loop

        ' The "=" is added here, so script formulas are written without it.
        fc = lvcls_rep.putCmdSetFormula(lvcls_repinf, ll_row, ll_col, "=" & ls_value)
        If Not fc Then
            Exit Function
        End If
        leditPutformula = True

    End Function

    '---superfontを行なう
    Private Function leditSuperFont(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ll_row As Integer
        Dim ll_col As Integer
        Dim ls_value As String
        Dim fc As Boolean

        ll_row = Val(getArgString(vpstr_params(0)))
        ll_col = Val(getArgString(vpstr_params(1)))
        ls_value = getArgString(vpstr_params(2))

        fc = lvcls_rep.putCmdSuperFont(lvcls_repinf, ll_row, ll_col, ls_value)
        If Not fc Then
            Exit Function
        End If
        leditSuperFont = True

    End Function

    '---putlineを行なう
    Private Function leditPutline(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim i As Integer
        Dim ls_result As String
        Dim fc As Boolean
        Dim ls_tmp As String

        ls_result = ""
        ' Parameters ending in "#" are written as CSV numbers and all others as CSV strings (see
        ' getCsvValue), joined into one line with lvcls_str.addCsv.
        For i = 0 To vplng_paramcount - 1
            ls_tmp = getCsvValue(vpstr_params(i))
            If i = 0 Then
                ls_result = ls_tmp
            Else
                lvcls_str.addCsv(ls_result, ls_tmp)
            End If
        Next i
        fc = lvcls_rep.putDatLine(lvcls_repinf, ls_result)
        If Not fc Then
            Exit Function
        End If
        ' The row counter advances only after a successful write, and "_row" tracks it so scripts
        ' can place cells relative to the current line.
        lvlng_pagepos = lvlng_pagepos + 1
        setValNumber("_row", lvlng_pagepos)
        leditPutline = True

    End Function

    '---putheaderを行なう
    Private Function leditPutheader(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ls_position As String
        Dim ll_position As Integer
        Dim ls_value As String

        ls_position = getArgString(vpstr_params(0))
        ' Matching ignores case; any text other than left, center or right leaves the position at
        ' 0.
        Select Case LCase(ls_position)
            Case "left"
                ll_position = 1
            Case "center"
                ll_position = 2
            Case "right"
                ll_position = 3
        End Select
        ls_value = getArgString(vpstr_params(1))
        fc = lvcls_rep.putCmdSetHeader(lvcls_repinf, ll_position, ls_value)
        If Not fc Then
            Exit Function
        End If
        leditPutheader = True

    End Function

    '---putfooterを行なう
    Private Function leditPutfooter(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ls_position As String
        Dim ll_position As Integer
        Dim ls_value As String

        ls_position = getArgString(vpstr_params(0))
        Select Case LCase(ls_position)
            Case "left"
                ll_position = 1
            Case "center"
                ll_position = 2
            Case "right"
                ll_position = 3
        End Select
        ls_value = getArgString(vpstr_params(1))
        fc = lvcls_rep.putCmdSetFooter(lvcls_repinf, ll_position, ls_value)
        If Not fc Then
            Exit Function
        End If
        leditPutfooter = True

    End Function

    '---setborderを行なう
    Private Function leditSetborder(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ll_rowpos As Integer
        Dim ll_colpos As Integer
        Dim ll_rowoffs As Integer
        Dim ll_coloffs As Integer
        Dim ll_rowwidth As Integer
        Dim ll_colwidth As Integer
        Dim ls_position As String
        Dim ll_r As Integer
        Dim ll_g As Integer
        Dim ll_b As Integer
        ll_rowpos = Val(getArgString(vpstr_params(0)))
        ll_rowoffs = Val(getArgString(vpstr_params(1)))
        ll_colpos = Val(getArgString(vpstr_params(2)))
        ll_coloffs = Val(getArgString(vpstr_params(3)))
        ll_rowwidth = Val(getArgString(vpstr_params(4)))
        ll_colwidth = Val(getArgString(vpstr_params(5)))
        ls_position = getArgString(vpstr_params(6))
        ll_r = Val(getArgString(vpstr_params(7)))
        ll_g = Val(getArgString(vpstr_params(8)))
        ll_b = Val(getArgString(vpstr_params(9)))

        ' Start cells are position plus offset, and end cells add the width minus one. Example:
        ' row 5, offset 2, width 3 covers rows 7 through 9.
        fc = lvcls_rep.putCmdSetBorder(lvcls_repinf, ll_rowpos + ll_rowoffs, ll_colpos + ll_coloffs, ll_rowpos + ll_rowoffs + ll_rowwidth - 1, ll_colpos + ll_coloffs + ll_colwidth - 1, ls_position, ll_r, ll_g, ll_b)
        If Not fc Then
            Exit Function
        End If
        leditSetborder = True

    End Function

    '---formatspecialrowを行なう
    Private Function leditFormatspecialrow(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ll_pos As Integer
        Dim ll_srcpos As Integer
        Dim ll_offs As Integer
        Dim ll_count As Integer

        ll_pos = Val(getArgString(vpstr_params(0)))
        ll_offs = Val(getArgString(vpstr_params(1)))
        ll_srcpos = Val(getArgString(vpstr_params(2)))
        ll_count = Val(getArgString(vpstr_params(3)))

        ' The destination starts at position plus offset and the source at srcpos, and both span
        ' count rows. Example: pos 10, offs 1, src 3, count 2 formats rows 11-12 from rows 3-4.
        fc = lvcls_rep.putCmdFormatSpecialRow(lvcls_repinf, ll_pos + ll_offs, ll_pos + ll_offs + ll_count - 1, ll_srcpos, ll_srcpos + ll_count - 1)
        If Not fc Then
            Exit Function
        End If
        leditFormatspecialrow = True

    End Function

    '---formatspecialrowrangeを行なう
    Private Function leditFormatspecialrowrange(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ll_row As Integer
        Dim ll_srcrow As Integer
        Dim ll_rows As Integer
        Dim ll_srcrows As Integer

        ' Example: row 20, rows 3, source 5, source rows 1 formats rows 20-22 from row 5.
        ll_row = Val(getArgString(vpstr_params(0)))
        ll_rows = Val(getArgString(vpstr_params(1)))
        ll_srcrow = Val(getArgString(vpstr_params(2)))
        ll_srcrows = Val(getArgString(vpstr_params(3)))

        ' Destination rows run from the first parameter for the second parameter's count, and
        ' source rows from the third parameter for the fourth parameter's count.
        fc = lvcls_rep.putCmdFormatSpecialRow(lvcls_repinf, ll_row, _
                                              ll_row + ll_rows - 1, _
                                              ll_srcrow, ll_srcrow + ll_srcrows - 1)
        If Not fc Then
            Exit Function
        End If
        leditFormatspecialrowrange = True

    End Function

    '---formatspecialcolを行なう
    Private Function leditFormatspecialcol(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ll_pos As Integer
        Dim ll_srcpos As Integer
        Dim ll_offs As Integer
        Dim ll_count As Integer

        ll_pos = Val(getArgString(vpstr_params(0)))
        ll_offs = Val(getArgString(vpstr_params(1)))
        ll_srcpos = Val(getArgString(vpstr_params(2)))
        ll_count = Val(getArgString(vpstr_params(3)))

        ' Same arithmetic as formatspecialrow, applied to columns.
        fc = lvcls_rep.putCmdFormatSpecialCol(lvcls_repinf, ll_pos + ll_offs, ll_pos + ll_offs + ll_count - 1, ll_srcpos, ll_srcpos + ll_count - 1)
        If Not fc Then
            Exit Function
        End If
        leditFormatspecialcol = True

    End Function
    Private Function leditMergecells(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim fc As Boolean
        Dim ll_rowpos As Integer
        Dim ll_colpos As Integer
        Dim ll_rows As Integer
        Dim ll_cols As Integer


        ll_rowpos = Val(getArgString(vpstr_params(0)))
        ll_colpos = Val(getArgString(vpstr_params(1)))
        ll_rows = Val(getArgString(vpstr_params(2)))
        ll_cols = Val(getArgString(vpstr_params(3)))

        ' Unlike setborder, the row and column counts are passed through as given and not
        ' converted to end positions.
        fc = lvcls_rep.putCmdMergeCells(lvcls_repinf, ll_rowpos, ll_colpos, ll_rows, ll_cols)
        If Not fc Then
            Exit Function
        End If
        leditMergecells = True

    End Function
    '---vpagebreakを行なう
    Private Function leditVpagebreak(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ll_rowpos As Integer

        ll_rowpos = Val(getArgString(vpstr_params(0)))
        fc = lvcls_rep.putCmdVPageBreak(lvcls_repinf, ll_rowpos)
        If Not fc Then
            Exit Function
        End If
        leditVpagebreak = True
    End Function

    '---hpagebreakを行なう
    Private Function leditHpagebreak(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim fc As Boolean
        Dim ll_colpos As Integer

        ll_colpos = Val(getArgString(vpstr_params(0)))
        fc = lvcls_rep.putCmdHPageBreak(lvcls_repinf, ll_colpos)
        If Not fc Then
            Exit Function
        End If
        leditHpagebreak = True
    End Function

    '---pageopenを行なう
    Private Function leditPageopen(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ff_c As Boolean
        Dim ff_r As Boolean

        ff_c = False
        ff_r = False
        If vplng_paramcount > 0 Then
            ' Both optional flags are converted implicitly from the parameter text to Boolean: the
            ' first requests an import at the body origin and the second a normal format of the
            ' head and body rows.
            ff_c = vpstr_params(0)
        End If
        If vplng_paramcount > 1 Then
            ff_r = vpstr_params(1)
        End If
        ' Each pageopen opens the data output, adds one page and resets the output row to the body
        ' start, so defbodyarea and deforgpage must have run earlier for meaningful positions.
        fc = lvcls_rep.openDat(lvcls_repinf)
        If Not fc Then
            Exit Function
        End If
        lvlng_pagecount = lvlng_pagecount + 1
        lvlng_pagepos = lvlng_defbodystartrow
        setValNumber("_row", lvlng_pagepos)
        fc = lvcls_rep.putCmdNewPage(lvcls_repinf, lvstr_deforgpage)
        If Not fc Then
            Exit Function
        End If
        If ff_c Then
            fc = lvcls_rep.putCmdImport(lvcls_repinf, _
                                        lvlng_defbodystartrow, _
                                        lvlng_defbodystartcol)
            If Not fc Then
                Exit Function
            End If
        End If
        If ff_r Then
            fc = lvcls_rep.putCmdFormatNormal(lvcls_repinf, _
                                              lvlng_defheadstartrow, _
                                              lvlng_defheadendrow, _
                                              lvlng_defbodystartrow, _
                                              lvlng_defbodyendrow)
            If Not fc Then
                Exit Function
            End If
        End If
        leditPageopen = True

    End Function

    '---pagecloseを行なう
    Private Function leditPageclose(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ff_r As Boolean

        ff_r = False
        If vplng_paramcount > 0 Then
            ' The optional flag repeats the head and body formatting before closing; the result of
            ' closeDat is not checked.
            ff_r = vpstr_params(0)
        End If
        If ff_r Then
            fc = lvcls_rep.putCmdFormatNormal(lvcls_repinf, _
                                              lvlng_defheadstartrow, _
                                              lvlng_defheadendrow, _
                                              lvlng_defbodystartrow, _
                                              lvlng_defbodyendrow)
            If Not fc Then
                Exit Function
            End If
        End If
        lvcls_rep.closeDat(lvcls_repinf)
        leditPageclose = True

    End Function

    '---resetorgを行なう
    Private Function leditResetorg(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        ' Sends the template page chosen by deforgpage or chgorgpage.
        fc = lvcls_rep.putCmdSetSrc(lvcls_repinf, lvstr_deforgpage)
        If Not fc Then
            Exit Function
        End If
        leditResetorg = True

    End Function

    '---printreportを行なう
    Private Function leditPrintreport(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        Dim ls_pvpr As String
        Dim ff_confirm As Boolean
        Dim ff_showsetting As Boolean = True

        ' With no pages opened, nothing is printed or previewed and the command succeeds.
        If lvlng_pagecount <= 0 Then
            leditPrintreport = True
            Exit Function
        End If
        ls_pvpr = getArgString(vpstr_params(0))
        ' The third parameter, when present and non-empty, decides whether the print settings step
        ' is shown; it defaults to True.
        If vplng_paramcount > 2 AndAlso String.IsNullOrEmpty(vpstr_params(2)) = False Then
            ff_showsetting = vpstr_params(2)
        End If
        '17.5.9
        lvcls_repinf.strOutputFormat = ""
        If vplng_paramcount > 3 Then
            lvcls_repinf.strOutputFormat = vpstr_params(3)
        End If
        ' "1" previews and "0" prints; any other mode does nothing and succeeds. The second
        ' parameter supplies the confirm flag, which defaults to True.
        Select Case LCase(ls_pvpr)
            Case "1"
                ff_confirm = True
                If vplng_paramcount > 1 Then
                    ff_confirm = vpstr_params(1)
                End If
                fc = lvcls_rep.doPreview(lvcls_repinf, ff_confirm)
                If Not fc Then
                    lsetError(lvcls_rep.getLastError)
                    Exit Function
                End If
            Case "0"
                ff_confirm = True
                If vplng_paramcount > 1 Then
                    ff_confirm = vpstr_params(1)
                End If
                ' With the settings step enabled, doPrintSet runs instead of doPrint, so the
                ' confirm flag is used only when the third parameter is False.
                If ff_showsetting Then
                    fc = lvcls_rep.doPrintSet(lvcls_repinf)
                    If Not fc Then
                        lsetError(lvcls_rep.getLastError)
                        Exit Function
                    End If
                Else
                    fc = lvcls_rep.doPrint(lvcls_repinf, ff_confirm)
                    If Not fc Then
                        lsetError(lvcls_rep.getLastError)
                        Exit Function
                    End If
                End If
        End Select
        leditPrintreport = True

    End Function

    '---iterateを行なう
    Private Function leditIterate(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_action As String
        Dim ll_cou As Integer
        Dim ll_i As Integer

        ' The section name is taken literally and the count is resolved, so "iterate(Row,$n)" runs
        ' the section Row n times and stops at the first failure.
        ls_action = vpstr_params(0)
        ll_cou = Val(getArgString(vpstr_params(1)))
        For ll_i = 0 To ll_cou - 1
            If Not ldoActionProc(ls_action) Then
                Exit Function
            End If
        Next ll_i
        leditIterate = True

    End Function

    '---loopを行なう
    Private Function leditLoop(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim eofc As Boolean
        Dim lvcls_loop As New z0repToolLoopInfo
        Dim i As Integer
        Dim lvstr_action As String
        Dim lvstr_tablename As String
        Dim lvstr_fieldkey As String
        Dim lvrs_loop As Object
        Dim lvcls_breaks() As z0repToolKeyInfo

        lvstr_tablename = String.Empty
        lvstr_fieldkey = String.Empty
        lvrs_loop = Nothing

        lvstr_action = vpstr_params(0)
        ' Only the key part is used; a field after the dot is ignored here.
        lgetRsKey(lvstr_tablename, lvstr_fieldkey, vpstr_params(1))
        lvcls_loop.strRskey = lvstr_tablename

        lgetRs(lvrs_loop, lvstr_tablename)
        eofc = lvcls_db.isEOF(lvrs_loop)
        ' An empty recordset runs nothing, not even the key-info sections, and succeeds.
        If eofc Then
            leditLoop = True
            Exit Function
        End If

        ' Every parameter after the first two is a break id, listed from outermost to innermost.
        lvcls_loop.lngBreakCount = vplng_paramcount - 2
        If lvcls_loop.lngBreakCount > 0 Then
            ReDim lvcls_breaks(0 To lvcls_loop.lngBreakCount - 1)
            For i = 0 To lvcls_loop.lngBreakCount - 1
                lvcls_breaks(i) = New z0repToolKeyInfo
                lvcls_breaks(i).strId = vpstr_params(2 + i)
                ' Running the key-info section is what fills each break's keys and handlers
                ' through keyvalue and keybreakproc.
                If Not lloopKeyInfo(lvcls_breaks(i)) Then
                    Exit Function
                End If
            Next i
            lvcls_loop.clsBreaks = lvcls_breaks
        End If

        '---push
        lloopPush(lvcls_loop)

        Do While True
            '---break proc
            If Not lloopKeyBreakProcs(lvcls_loop) Then
                Exit Function
            End If
            '---content procs
            If Not ldoActionProc(lvstr_action) Then
                Exit Function
            End If
            ' Moves to the next row after the body; nested loops on other recordsets work on their
            ' own recordsets.
            lvcls_db.moveNext(lvrs_loop)
            eofc = lvcls_db.isEOF(lvrs_loop)
            If eofc Then
                '---break proc
                If Not lloopKeyBreakProcs(lvcls_loop, True) Then
                    Exit Function
                End If
                '---pop
                If Not lloopPop() Then
                    Exit Function
                End If
                Exit Do
            End If
        Loop
        leditLoop = True

    End Function

    '---keyvalueを登録する
    Private Function leditKeyvalue(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim lvstr_key() As String
        Dim i As Integer

        ' Valid only inside a "KeyInfo_<id>" section, while lvcls_activekeybreak is set. The
        ' parameters are kept unresolved so that lloopKeyNewValue can resolve them against each
        ' new row.
        lvcls_activekeybreak.lngKeyCount = vplng_paramcount
        ReDim lvstr_key(0 To lvcls_activekeybreak.lngKeyCount - 1)
        For i = 0 To lvcls_activekeybreak.lngKeyCount - 1
            lvstr_key(i) = vpstr_params(i)
        Next i
        lvcls_activekeybreak.strKeys = lvstr_key
        leditKeyvalue = True

    End Function

    '---keybreakprocを登録する
    Private Function leditKeybreakproc(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        ' First parameter: section run when a new key starts; second: section run when a key ends.
        ' Either may be empty, and ldoActionProc then skips it.
        lvcls_activekeybreak.strSecbegin = vpstr_params(0)
        lvcls_activekeybreak.strSecend = vpstr_params(1)
        leditKeybreakproc = True

    End Function

    '---subroutineを行なう
    Private Function leditSubroutine(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim ls_action As String


        ' Runs the named section once; a failure inside it fails this command too.
        ls_action = vpstr_params(0)
        If Not ldoActionProc(ls_action) Then
            Exit Function
        End If
        leditSubroutine = True

    End Function

    '---actionを行なう
    Private Function leditAction(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim ls_command As String
        Dim ll_pc As Integer
        Dim la_params() As String = Nothing
        Dim i As Integer


        ls_command = vpstr_params(0)
        ' UBound is the last index, so ll_pc counts the parameters after the command name.
        ' Example: "action(cmd,a,b)" passes {"a","b"}, and a bare "action(cmd)" passes Nothing.
        ll_pc = UBound(vpstr_params)
        If ll_pc > 0 Then
            ReDim la_params(ll_pc - 1)
            For i = 0 To ll_pc - 1
                la_params(i) = vpstr_params(1 + i)
            Next i
        End If
        'お客様のオブジェクトを呼出すので既存dispatchのような手抜き方式が使えない
        'そのため常時動的呼出しとする
        lvcls_this.dispatch(Me, ls_command, la_params)
        leditAction = True

    End Function


    '---全コマンドを取得する
    Private Function lgetAllDefines(ByVal vpstr_filename As String, ByVal vpstr_Section As String, _
                                    ByRef rplng_count As Integer, ByRef rpcls_defines() As z0repToolInfo) As Boolean

        Dim ls_cmds() As String = Nothing
        Dim ls_params() As String = Nothing
        Dim i As Short
        Dim j As Integer
        Dim lp_j1 As Short
        Dim lp_j2 As Short
        Dim ls_cmd As String
        Dim la_params() As String = Nothing

        'get all comamnd from ini-file
        If Not lvcls_prop.getSectionAllString( _
            vpstr_Section, _
            rplng_count, _
            ls_cmds, _
            ls_params, _
            vpstr_filename, _
            True _
        ) Then
            lsetError(lvcls_prop.GetLastError)
            Exit Function
        End If
        If rplng_count > 0 Then
            ReDim rpcls_defines(0 To rplng_count - 1)
            For j = 0 To rplng_count - 1
                rpcls_defines(j) = New z0repToolInfo
                rpcls_defines(j).lngParamCount = 0
                ls_cmd = ls_cmds(j)
                ' The command name runs up to the first "(" and the parameters extend to the last
                ' ")", found by the loop below. Example: "putcell(1,2,$x)" gives command "putcell"
                ' with params "1","2","$x".
                lp_j1 = InStr(ls_cmd, "(")
                i = 0
                Do While True
                    lp_j2 = InStr(i + 1, ls_cmd, ")")
                    If lp_j2 < 1 Then
                        Exit Do
                    End If
                    i = lp_j2
                Loop
                If lp_j1 > 0 And i > 0 Then
                    ' Splitting on every comma means a parameter cannot itself contain a comma.
                    lvcls_str.split(Mid(ls_cmd, lp_j1 + 1, i - lp_j1 - 1), ",", la_params)
                    rpcls_defines(j).lngParamCount = UBound(la_params, 1) + 1
                    rpcls_defines(j).strParams = la_params
                    rpcls_defines(j).strCommand = Left(ls_cmd, lp_j1 - 1)
                Else
                    ' Text without brackets becomes a command with 0 parameters, and strParams is
                    ' left unset.
                    rpcls_defines(j).strCommand = ls_cmd
                End If
            Next j
        Else
            ' An empty section yields Nothing with a count of 0, and running it does nothing.
            rpcls_defines = Nothing
        End If

        lgetAllDefines = True
    End Function
    Private Function leditItem(ByVal vpstr_command As String, _
                                ByVal vplng_paramcount As Integer, _
                                ByRef vpstr_params() As String) As Boolean
        ' In debug mode each command is logged as pid, command, parameter count and the raw
        ' parameters, joined by commas.
        If bDebugMode = True Then
            Dim DebugString As String = lvstr_pid & "," & vpstr_command & "," & vplng_paramcount.ToString
            If Not (vpstr_params Is Nothing) Then
                For i As Integer = 0 To vpstr_params.Length - 1
                    DebugString = DebugString & "," & vpstr_params(i)
                Next
            End If
            z0logger.debug(DebugString)
        End If

        ' Command names are matched without regard to case; any handler returning False stops the
        ' command, and most handlers report the error themselves or leave the earlier message in
        ' place.
        Select Case LCase(vpstr_command)
            Case LCase("dbuse")
                If Not leditDbuse(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("dbselect")
                If Not leditDbselect(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("dbprocedure")
                If Not leditDbprocedure(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("initparam")
                If Not leditInitparam(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("filename")
                If Not leditFilename(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("deforgpage")
                If Not leditDeforgpage(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("chgorgpage")
                If Not leditChgorgpage(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("defheadarea")
                If Not leditDefheadarea(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("defbodyarea")
                If Not leditDefbodyarea(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("dstpath")
                If Not leditDstpath(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If

            Case LCase("printerid")
                If Not leditPrinterid(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If

            Case LCase("dstprefix")
                If Not leditDstprefix(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If

            Case LCase("new")
                If Not leditNew(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("addparam")
                If Not leditAddparam(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("setdouble")
                If Not leditSetdouble(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("sum")
                If Not leditSum(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("diff")
                If Not leditDiff(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("div")
                If Not leditDiv(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("realdiv")
                If Not leditRealDiv(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("compare")
                If Not leditCompare(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("multi")
                If Not leditMulti(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("cmp")
                If Not leditCmp(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("concatenate")
                If Not leditConcatenate(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("substring")
                If Not leditSubstring(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("formatstring")
                If Not leditFormatstring(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("case")
                If Not leditCase(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("multiline")
                If Not leditMultiline(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("putcell")
                If Not leditPutcell(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("putformula")
                If Not leditPutformula(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If

            Case LCase("putline")
                If Not leditPutline(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("putheader")
                If Not leditPutheader(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("putfooter")
                If Not leditPutfooter(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("setborder")
                If Not leditSetborder(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("formatspecialrow")
                If Not leditFormatspecialrow(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("formatspecialcol")
                If Not leditFormatspecialcol(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("formatspecialrowrange")
                If Not leditFormatspecialrowrange(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("vpagebreak")
                If Not leditVpagebreak(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("hpagebreak")
                If Not leditHpagebreak(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("pageopen")
                If Not leditPageopen(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("pageclose")
                If Not leditPageclose(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("resetorg")
                If Not leditResetorg(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("printreport")
                If Not leditPrintreport(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("iterate")
                If Not leditIterate(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("loop")
                If Not leditLoop(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("keyvalue")
                If Not leditKeyvalue(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("keybreakproc")
                If Not leditKeybreakproc(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("subroutine")
                If Not leditSubroutine(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("action")
                If Not leditAction(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("mergecells")
                If Not leditMergecells(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("setcellbgcolor")
                If Not leditSetcellBgcolor(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("tempimage")
                If Not leditTempImage(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("putimage")
                If Not leditPutImage(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("showimage")
                If Not leditShowImage(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("putole")
                If Not leditPutOle(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("superfont")
                If Not leditSuperFont(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case LCase("sheetprefix")
                If Not leditSheetprefix(vplng_paramcount, vpstr_params) Then
                    Exit Function
                End If
            Case Else
                ' An unknown command fails the whole section with an error naming it.
                lsetError("コマンド｢" & vpstr_command & "｣は定義されていません。")
                Exit Function
        End Select

        leditItem = True
    End Function
    '---全コマンドを実行する
    Private Function leditAllItems(ByVal vplng_count As Integer, _
                                ByRef vpcls_defines() As z0repToolInfo) As Boolean

        Dim i As Integer

        ' Commands run strictly in order, and the first failure stops the rest of the section and
        ' propagates up through every nested section.
        For i = 0 To vplng_count - 1
            If Not leditItem(vpcls_defines(i).strCommand, _
                                vpcls_defines(i).lngParamCount, _
                                vpcls_defines(i).strParams) Then
                Exit Function
            End If
        Next i
        leditAllItems = True

    End Function

    '---action process
    Private Function ldoActionProc(ByVal vpstr_event As String) As Boolean

        Dim lvlng_count As Integer
        Dim lvcls_defines() As z0repToolInfo = Nothing

        ' An empty section name succeeds without doing anything, so optional handlers can be left
        ' blank.
        If vpstr_event = "" Then
            '---skip
        Else

            ' The Hashtable key is compared with case, so "Main" and "main" are parsed and cached
            ' separately even though they may be the same file section.
            If lvobj_eventMap.ContainsKey(vpstr_event) = True Then
                Dim lvobj_values() As Object = lvobj_eventMap.Item(vpstr_event)
                lvlng_count = CInt(lvobj_values(0))
                lvcls_defines = lvobj_values(1)
            Else
                If Not lgetAllDefines(lvstr_filename, vpstr_event, lvlng_count, lvcls_defines) Then
                    Exit Function
                End If
                ' Stored as {count, defines}; later calls reuse the parsed commands instead of
                ' reading the file again.
                lvobj_eventMap.Add(vpstr_event, New Object() {lvlng_count, lvcls_defines})
            End If

            If Not leditAllItems(lvlng_count, lvcls_defines) Then
                Exit Function
            End If
        End If

        ldoActionProc = True

    End Function

    '---エラーを返す
    Function getLastError() As String

        ' Holds only the most recent message; it is not cleared when later commands succeed.
        getLastError = lvstr_errormessage

    End Function

    '---パラメータを設定する
    Sub setParameters(ByVal vpstr_params As String)

        ' Must be called before doPrint if the script uses initparam.
        lvstr_params = vpstr_params

    End Sub

    '---帳票を作成する
    Function doPrint(ByRef rpobj_this As Object, _
                     Optional ByVal vpstr_startup As String = "Main", _
                     Optional ByVal vpstr_dstpath As String = "", _
                     Optional ByVal vpstr_printerid As String = "") As Boolean

        Dim ls_path As String = String.Empty

        lvcls_this = rpobj_this

        ' Fresh collections for each run; values and recordsets from an earlier doPrint were
        ' released in its cleanup.
        linitVals()
        linitRss()

        lvstr_pid = lvcls_this.getPid()
        If Not lvcls_prop.getString("config",  _
                                    "reptool.dir",  ls_path,  "",  True) Then
            lsetError(lvcls_prop.GetLastError)
            GoTo lbl_end
        End If
        ' The directory and pid are concatenated directly, so the configured reptool.dir must end
        ' with a path separator.
        lvstr_filename = ls_path & lvstr_pid & ".properties"
        If Not lrepInit() Then
            GoTo lbl_end
        End If
        If vpstr_dstpath <> "" Then
            If Not lvcls_rep.setDstPath(lvcls_repinf, vpstr_dstpath) Then
                GoTo lbl_end
            End If
        End If
        If vpstr_printerid <> "" Then
            If Not lvcls_rep.setPrinterId(lvcls_repinf, vpstr_printerid) Then
                GoTo lbl_end
            End If
        End If
        If Not ldoActionProc(vpstr_startup) Then
            GoTo lbl_end
        End If
        doPrint = True

' Reached on success and on every failure path, so the recordsets, connection and report are
' always released before returning.
lbl_end:
        lunloadAllObjects()
        lrepTerm()

        lvcls_this = Nothing

    End Function

    '---レポートオブジェクトを返す
    Sub getRepInfos(ByRef rpobj_cls As Object, ByRef rpobj_info As Object)

        ' Once doPrint has returned, both objects have been released, so this hands back Nothing
        ' unless it is called during a run, for example from a dispatched action.
        On Error Resume Next
        rpobj_cls = lvcls_rep
        rpobj_info = lvcls_repinf
        On Error GoTo 0

    End Sub

    '---帳票枚数を返す
    Function getSheetCount() As Integer
        ' Counts pageopen commands; the total is kept across doPrint calls on the same instance.
        getSheetCount = lvlng_pagecount
    End Function

    '---値を返す
    Sub getValObject(ByRef rpobj_value As Object, ByVal vpstr_key As String)
        On Error Resume Next
        If vpstr_key <> "" Then
            ' A missing key is skipped under On Error and leaves rpobj_value unchanged.
            rpobj_value = lvcol_vals.Item(LCase(vpstr_key))
        End If
        On Error GoTo 0
    End Sub
    Function getValString(ByVal vpstr_key As String) As String
        Dim ls_result As String = String.Empty

        ' A missing or empty key returns ""; stored numbers come back as their string form.
        On Error Resume Next
        If vpstr_key <> "" Then
            ls_result = lvcol_vals.Item(LCase(vpstr_key))
        End If
        On Error GoTo 0
        getValString = ls_result
    End Function
    Function getValNumber(ByVal vpstr_key As String) As Double
        Dim ls_result As String = String.Empty

        On Error Resume Next
        If vpstr_key <> "" Then
            ls_result = lvcol_vals.Item(LCase(vpstr_key))
        End If
        On Error GoTo 0
        ' Val turns a missing value into 0 and parses only the leading number of text.
        getValNumber = Val(ls_result)
    End Function
    Function getArgString(ByVal vpstr_param As String) As String

        Dim ls_key As String = String.Empty
        Dim ls_field As String = String.Empty
        Dim rs As Object = Nothing

        If lgetValKey(ls_key, vpstr_param) Then
            getArgString = getValString(ls_key)
            Exit Function
        End If
        If lgetRsKey(ls_key, ls_field, vpstr_param) Then
            lgetRs(rs, ls_key)
            ' Field access goes through lvcls_db, so "@" references need dbuse to have connected.
            getArgString = lvcls_db.getStringValue(rs, ls_field)
            rs = Nothing
            Exit Function
        End If
        getArgString = vpstr_param

        rs = Nothing

    End Function
    Function getCsvValue(ByVal vpstr_param As String) As String

        ' A trailing "#" marks a numeric column and is removed before resolution. Example: "$qty#"
        ' resolves $qty and formats it with getCsvNumber.
        If Right(vpstr_param, 1) = "#" Then
            getCsvValue = lvcls_str.getCsvNumber(getArgString(Left(vpstr_param, Len(vpstr_param) - 1)), "")
        Else
            getCsvValue = lvcls_str.getCsvString(getArgString(vpstr_param), "")
        End If

    End Function

    '---値を設定する
    Sub setValObject(ByVal vpstr_key As String, ByRef rpobj_value As Object)

        ' Remove-then-Add replaces an existing entry; the error from removing a missing key is
        ' skipped so the first assignment also works.
        If vpstr_key <> "" Then
            On Error Resume Next
            lvcol_vals.Remove(LCase(vpstr_key))
            lvcol_vals.Add(rpobj_value, LCase(vpstr_key))
            On Error GoTo 0
        End If

    End Sub
    Sub setValString(ByVal vpstr_key As String, ByVal vpstr_value As String)

        If vpstr_key <> "" Then
            On Error Resume Next
            lvcol_vals.Remove(LCase(vpstr_key))
            ' Keys are lowercased on every write and read, which makes value names
            ' case-insensitive.
            lvcol_vals.Add(vpstr_value, LCase(vpstr_key))
            On Error GoTo 0
        End If

    End Sub
    Sub setValNumber(ByVal vpstr_key As String, ByVal vpdbl_value As Double)

        If vpstr_key <> "" Then
            On Error Resume Next
            lvcol_vals.Remove(LCase(vpstr_key))
            ' The number is stored as a Double; getValString converts it back to text when a
            ' string is requested.
            lvcol_vals.Add(vpdbl_value, LCase(vpstr_key))
            On Error GoTo 0
        End If

    End Sub
    ''' <summary>
    ''' Returns the bytes exactly as read from the database; tempimage writes this array to the
    ''' image file.
    ''' </summary>
    Function decodeDbBytea(ByVal bData() As Byte) As Byte()
        Try
            Return bData
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    '---sheetprefixを行なう
    Private Function leditSheetprefix(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean

        Dim fc As Boolean
        ' The resolved first parameter is sent as the sheet name prefix.
        fc = lvcls_rep.putCmdSetSheetPrefix(lvcls_repinf, getArgString(vpstr_params(0)))
        If Not fc Then
            Exit Function
        End If
        leditSheetprefix = True

    End Function
#End Region

End Class

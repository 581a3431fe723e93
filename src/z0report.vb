' Builds spreadsheet reports in two phases. First, after initReport, each openDat starts a
' numbered pair of work files: putDatLine and putDatLineArray write CSV rows, the putCmd methods
' write one backspace-separated command per line, and closeDat closes both. Later, doPrint,
' doPrintSet or doPreview start the spreadsheet application through MclsApp and open the PID's
' template workbook. For each data number, lcommandLoop then reads the command file, and
' ldispatchCmd routes each line to an lcmd method that edits the destination sheet. All state
' travels in the ByRef z0repInfo record, and trapped errors are logged and kept for getLastError.
Imports ClosedXML.Excel
Imports System.IO

Partial Class z0report
    ''' <summary>
    ''' lcommandLoop uses this to split command lines on the backspace delimiter, and getDefRange
    ''' uses it to split definition values on commas.
    ''' </summary>
    Private MclsStr As New torrelio.z0string

    ''' <summary>
    ''' Performs every workbook operation; the lcmd methods only parse fields and pass them on with
    ''' rPudtRpt.udtApp, the destination workbook and the current sheet name. Each of its calls is
    ''' tested with If Not, and a False result ends the calling method with False.
    ''' </summary>
    Private MclsApp As New z0xls
    ''' <summary>
    ''' Reads settings: initReport fetches paths and options from the config section with an empty
    ''' file argument, while getDefString and getDefRange pass the PID's def file name instead.
    ''' </summary>
    Private MclsIni As New z0property

    ''' <summary>
    ''' Extension used for template and output names, set by initReport from rptfileext, so the
    ''' filename builders depend on initReport having run on this instance. It belongs to the
    ''' instance, not to rPudtRpt, so one z0report serving two reports uses the extension from the
    ''' most recent initReport.
    ''' </summary>
    Private MstrFileExt As String
    ''' <summary>
    ''' The rptsize setting read in initReport, passed only to sShow when the workbook is displayed.
    ''' </summary>
    Private MstrFileSize As String
    ''' <summary>
    ''' Text of the most recent trapped error, written only by ErrAction and read by getLastError.
    ''' Nothing resets it between calls, so a later successful call leaves the old message in place.
    ''' </summary>
    Private MstrLastError As String

    ' コマンド定義
    Private Const MC_CMDDELIMITER As String = vbBack     '区切りcharは<backspace>
    ''' <summary>
    ''' Each keyword is the first field of a command line: a putCmd method writes it, and
    ''' ldispatchCmd compares it after UCase. Keys must therefore stay upper case, and a new command
    ''' needs a writer, a Case branch and an lcmd method that reads the fields in the same order.
    ''' </summary>
    Private Const MC_CMD_NEWPAGE As String = "NEWPAGE"
    Private Const MC_CMD_PAGENAME As String = "PAGENAME"
    Private Const MC_CMD_IMPORT As String = "IMPORT"
    Private Const MC_CMD_SETSRC As String = "SETSRC"
    Private Const MC_CMD_SETFIRSTPAGENUMBER As String = "SETFIRSTPAGENUMBER"
    Private Const MC_CMD_SETVALUE As String = "SETVALUE"
    Private Const MC_CMD_SETFORMULA As String = "SETFORMULA"
    Private Const MC_CMD_SETBORDER As String = "SETBORDER"
    Private Const MC_CMD_SETHEADER As String = "SETHEADER"
    Private Const MC_CMD_SETFOOTER As String = "SETFOOTER"
    Private Const MC_CMD_VPAGEBREAK As String = "VPAGEBREAK"
    Private Const MC_CMD_HPAGEBREAK As String = "HPAGEBREAK"
    Private Const MC_CMD_FORMATNORMAL As String = "FORMATNORMAL"
    Private Const MC_CMD_FORMATSPECIAL As String = "FORMATSPECIAL"
    Private Const MC_CMD_FORMATSPECIALROW As String = "FORMATSPECIALROW"
    Private Const MC_CMD_FORMATSPECIALCOL As String = "FORMATSPECIALCOL"
    Private Const MC_CMD_SETCELLSFIT As String = "SETCELLSFIT"
    Private Const MC_CMD_SETDSTPREFIX As String = "SETDSTPREFIX"
    Private Const MC_CMD_MERGECELLS As String = "MERGECELLS"
    Private Const MC_CMD_SETBGCOLOR As String = "SETBGCOLOR"
    Private Const MC_CMD_ADDIMAGE As String = "ADDIMAGE"
    Private Const MC_CMD_SHOWIMAGE As String = "SHOWIMAGE"
    Private Const MC_CMD_ADDOLE As String = "ADDOLE"
    Private Const MC_CMD_SUPERFONT As String = "SUPERFONT"
    Private Const MC_CMD_SETSHEETPREFIX As String = "SETSHEETPREFIX"

    ''' <summary>
    ''' Only the ErrorHandler labels call this, so Err.Description is the error just trapped. The
    ''' logged and stored text has the form ERROR,z0report.name,description, where name is the
    ''' string the caller passes.
    ''' </summary>
    Private Sub ErrAction(ByRef rPudtRpt As z0repInfo, ByVal vPstrFuncName As String)
        ' --------------------------------------------------
        ' 機能  : エラー出力兼処置(子関数から呼び出し)
        ' 返り値: なし
        ' 引数  : rPudtRpt  ：レポート情報
        '       : vPstrFuncName：関数名
        ' 備考  : 
        ' --------------------------------------------------
        Dim strErr As String = "ERROR,z0report." & vPstrFuncName _
                             & "," & Err.Description
        ' デバッグ出力
        z0logger.debug(strErr)

        ' 最終エラーメッセージを保持する
        Me.MstrLastError = strErr
    End Sub

    ''' <summary>
    ''' Output names follow prefix_PID_SID_NNNNNNNN.ext, with the data number shifted to start at 1
    ''' and padded to eight digits. Data number 0, PID R1, prefix A and extension xls give
    ''' strPathDst followed by A_R1_SID_00000001.xls. An empty prefix drops both the prefix and its
    ''' underscore. Parts are joined without a separator, so strPathDst must end in one.
    ''' </summary>
    Private Function lgetFilenameDst(ByRef rPudtRpt As z0repInfo, ByVal vPlngDatNo As Integer) As String
        ' --------------------------------------------------
        ' 機能  : 出力ファイル名取得
        ' 返り値: 出力ファイル名
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngDatNo：データ番号
        ' 備考  : 
        ' --------------------------------------------------
        If rPudtRpt.strPrefixDst <> "" Then
            'プレフィックスがある場合は付与する
            Return rPudtRpt.strPathDst + rPudtRpt.strPrefixDst + "_" + rPudtRpt.strPID + "_" + rPudtRpt.strSID + "_" + Format(1 + vPlngDatNo, "00000000") + "." + Me.MstrFileExt
        Else
            Return rPudtRpt.strPathDst + rPudtRpt.strPID + "_" + rPudtRpt.strSID + "_" + Format(1 + vPlngDatNo, "00000000") + "." + Me.MstrFileExt
        End If
    End Function

    ''' <summary>
    ''' There is one template per PID in strPathSrc; for example, PID R1 with extension xls gives
    ''' strPathSrc followed by R1.xls. The name has no SID, so every run of a PID opens the same
    ''' workbook.
    ''' </summary>
    Private Function lgetFilenameSrc(ByRef rPudtRpt As z0repInfo) As String
        ' --------------------------------------------------
        ' 機能  : 元ファイル名取得
        ' 返り値: 元ファイル名
        ' 引数  : rPudtRpt：レポート情報
        ' 備考  : 
        ' --------------------------------------------------
        Return rPudtRpt.strPathSrc + rPudtRpt.strPID + "." + Me.MstrFileExt
    End Function

    ''' <summary>
    ''' The definition file sits next to the template and always uses the extension def, whatever
    ''' MstrFileExt holds.
    ''' </summary>
    Private Function lgetFilenameDef(ByRef rPudtRpt As z0repInfo) As String
        ' --------------------------------------------------
        ' 機能  : 定義ファイル名取得
        ' 返り値: 定義ファイル名
        ' 引数  : rPudtRpt：レポート情報
        ' 備考  : 
        ' --------------------------------------------------
        Return rPudtRpt.strPathSrc + rPudtRpt.strPID + "." + "def"
    End Function

    ''' <summary>
    ''' Builds the data file name for one data number, shaped like the output name but with csv, no
    ''' prefix, and strPathDat as its folder. openDat stores it in strFilenameDat, and lcmdImport
    ''' finds it there later by the same index.
    ''' </summary>
    Private Function lgetFilenameDat(ByRef rPudtRpt As z0repInfo, ByVal vPlngDatNo As Integer) As String
        ' --------------------------------------------------
        ' 機能  : データファイル名取得
        ' 返り値: データファイル名
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngDatNo：データ番号
        ' 備考  : 
        ' --------------------------------------------------
        Return rPudtRpt.strPathDat + rPudtRpt.strPID + "_" + rPudtRpt.strSID + "_" + Format(1 + vPlngDatNo, "00000000") + "." + "csv"
    End Function

    ''' <summary>
    ''' Builds the command file name for one data number, with txt in strPathCmd; it shares its base
    ''' name with the csv of the same number, so the two are paired only by name and index.
    ''' </summary>
    Private Function lgetFilenameCmd(ByRef rPudtRpt As z0repInfo, ByVal vPlngDatNo As Integer) As String
        ' --------------------------------------------------
        ' 機能  : コマンドファイル名取得
        ' 返り値: コマンドファイル名
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngDatNo：データ番号
        ' 備考  : 
        ' --------------------------------------------------
        Return rPudtRpt.strPathCmd + rPudtRpt.strPID + "_" + rPudtRpt.strSID + "_" + Format(1 + vPlngDatNo, "00000000") + "." + "txt"
    End Function

    ''' <summary>
    ''' Starts the application held in rPudtRpt.udtApp, then applies the reference style read from
    ''' rptrefmode; the style is set only after sInit succeeds. A False from either call returns
    ''' False without reaching ErrAction, so nothing is added to MstrLastError in that case.
    ''' </summary>
    Private Function lcmdInitApp(ByRef rPudtRpt As z0repInfo) As Boolean
        ' --------------------------------------------------
        ' 機能  : EXCEL初期化処理
        ' 返り値: 0=正常 1=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler

        ' EXCEL初期化
        If Not Me.MclsApp.sInit(rPudtRpt.udtApp) Then
            ' Exit Function here returns the Boolean default, False; every lcmd method ends this
            ' way when an MclsApp call fails.
            Exit Function
        End If
        If Not Me.MclsApp.sReferenceStyle(rPudtRpt.udtApp, rPudtRpt.intRefMode) Then
            Exit Function
        End If

        Return True
' ErrorHandler resumes here after ErrAction has logged the error, so a trapped error also leaves
' the function returning False.
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdInitApp")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Shows the finished workbook for doPreview, passing the rptsize value and strOutputFormat to
    ''' sShow. doPreview takes this path for every output format except the exact string pdf.
    ''' </summary>
    Private Function lcmdShowApp(ByRef rPudtRpt As z0repInfo) As Boolean
        ' --------------------------------------------------
        ' 機能  : EXCELを顕在化する
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler

        If Not Me.MclsApp.sShow(rPudtRpt.udtApp, Me.MstrFileSize, rPudtRpt.strOutputFormat) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdShowApp")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' vPblnQuit is passed straight to sTerm: doPrint and doPrintSet use the default True, while
    ''' doPreview passes False. Errors are logged and swallowed, so the cleanup paths can call this
    ''' unconditionally.
    ''' </summary>
    Private Sub lcmdTermApp(ByRef rPudtRpt As z0repInfo, Optional ByVal vPblnQuit As Boolean = True)
        ' --------------------------------------------------
        ' 機能  : EXCEL終了処理
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler

        Call Me.MclsApp.sTerm(rPudtRpt.udtApp, vPblnQuit)

ExitHandler:
        Exit Sub
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdTermApp")
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' Opens the template into a local object and copies it to objSrc only after sOpenFile
    ''' succeeds, so a failed open leaves objSrc unchanged. strFilenameSrc is recorded first, so it
    ''' holds the attempted name even when the open fails.
    ''' </summary>
    Private Function lcmdOpenSrc(ByRef rPudtRpt As z0repInfo) As Boolean
        ' --------------------------------------------------
        ' 機能  : 原本ファイルオープン
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 備考  : 
        ' --------------------------------------------------
        Dim objWork As Object = Nothing

        On Error GoTo ErrorHandler

        ' 原本オープン
        rPudtRpt.strFilenameSrc = Me.lgetFilenameSrc(rPudtRpt)
        If Not Me.MclsApp.sOpenFile(rPudtRpt.udtApp, objWork, rPudtRpt.strFilenameSrc) Then
            Exit Function
        End If
        rPudtRpt.objSrc = objWork

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdOpenSrc")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Clears objSrc after closing. A second call, as made by the cleanup paths in the three
    ''' runners, therefore hands Nothing to sCloseFile. Errors are logged but not returned to the
    ''' caller.
    ''' </summary>
    Private Sub lcmdCloseSrc(ByRef rPudtRpt As z0repInfo)
        ' --------------------------------------------------
        ' 機能  : 原本ファイルクローズ
        ' 返り値: なし
        ' 引数  : rPudtRpt：レポート情報
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler

        ' 原本クローズ
        Call Me.MclsApp.sCloseFile(rPudtRpt.udtApp, rPudtRpt.objSrc)
        rPudtRpt.objSrc = Nothing

ExitHandler:
        Exit Sub
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdCloseSrc")
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' A non-empty strPrinterId, set through setPrinterId, selects sPrintFileWithPrinterId;
    ''' otherwise sPrintFile is called with no printer argument. Both act on objDst, so this must
    ''' run before lcmdCloseDst clears it.
    ''' </summary>
    Private Function lcmdPrintDst(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : 出力ファイル印刷
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 備考  : プリンタ設定を利用できるようにする
        ' --------------------------------------------------
        On Error GoTo ErrorHandler

        ' 印刷
        If rPudtRpt.strPrinterId <> "" Then
            If Not Me.MclsApp.sPrintFileWithPrinterId(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPrinterId) Then
                Exit Function
            End If
        Else
            If Not Me.MclsApp.sPrintFile(rPudtRpt.udtApp, rPudtRpt.objDst) Then
                Exit Function
            End If
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdPrintDst")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Resets objDst and blnOpenDst together. blnOpenDst being False is what makes the next NEWPAGE
    ''' create a new workbook with sCopyPageNewFile instead of adding a sheet to the old one.
    ''' </summary>
    Private Sub lcmdCloseDst(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer)
        ' --------------------------------------------------
        ' 機能  : 出力ファイルクローズ
        ' 返り値: なし
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler

        ' 出力クローズ
        Call Me.MclsApp.sCloseFile(rPudtRpt.udtApp, rPudtRpt.objDst)
        rPudtRpt.objDst = Nothing
        rPudtRpt.blnOpenDst = False

ExitHandler:
        Exit Sub
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdCloseDst")
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' Starts a destination sheet copied from the template sheet named in field 1; that name also
    ''' becomes strPageSrc, the source sheet for later FORMAT commands. The previous destination
    ''' name is kept so the copy call receives both the new and the old name.
    ''' </summary>
    Private Function lcmdNewPage(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 改ページ処理
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(改ページの場合、使わない)
        ' 備考  : 
        ' --------------------------------------------------
        Dim objWork As Object = Nothing
        Dim strPageDstOld As String

        On Error GoTo ErrorHandler

        ' シート名、原本シート名を書き換える
        strPageDstOld = rPudtRpt.strPageDst
        ' The sheet name is always the data number plus one, so data number 2 gives sheet 3, and
        ' every NEWPAGE in the same command file gets that same name.
        rPudtRpt.strPageDst = CStr(1 + vPlngPageNo)
        rPudtRpt.strPageSrc = rPstrParam(1)

        ' シートコピー
        ' ファイル存在しない場合は処理を変える
        If rPudtRpt.blnOpenDst Then
            ' 見つかったら追加する
            If Not Me.MclsApp.sCopyPage(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, strPageDstOld, rPudtRpt.objSrc, rPudtRpt.strPageSrc) Then
                Exit Function
            End If
        Else
            ' 見つからない場合は新規作成
            ' openのフラグを設定する
            ' 書式設定する
            If Not Me.MclsApp.sCopyPageNewFile(rPudtRpt.udtApp, objWork, rPudtRpt.strPageDst, rPudtRpt.objSrc, rPudtRpt.strPageSrc) Then
                Exit Function
            End If
            ' Only this branch stores the workbook and sets blnOpenDst, so the first NEWPAGE after
            ' lcmdCloseDst opens a new file and later ones add sheets to it. The reference style
            ' is then applied again, as lcmdInitApp does at start-up.
            rPudtRpt.objDst = objWork
            rPudtRpt.blnOpenDst = True
            If Not Me.MclsApp.sReferenceStyle(rPudtRpt.udtApp, rPudtRpt.intRefMode) Then
                Exit Function
            End If
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdNewPage")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Loads the CSV written for this data number into the current sheet, at the row and column
    ''' given in fields 1 and 2. Here vPlngPageNo does matter: it selects strFilenameDat, and
    ''' lcommandLoop passes the same index it used to choose the command file.
    ''' </summary>
    Private Function lcmdImport(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : インポート実行
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：データ番号
        ' 　　　: rPstrParam：装飾(データ番号指定)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer

        On Error GoTo ErrorHandler

        ' Val reads the leading number and ignores the rest: 5 gives 5, an empty field gives 0,
        ' and 12abc gives 12. The resulting Double is then rounded into the Integer, so 2.5
        ' becomes 2 and 3.5 becomes 4. The other lcmd methods read their numeric fields the same
        ' way.
        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))

        If Not Me.MclsApp.sImport(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, rPudtRpt.strFilenameDat(vPlngPageNo)) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdImport")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Renames the current sheet by putting field 1 in front of its present name: sheet 3 with
    ''' prefix Sales becomes Sales3, and a second call with B gives BSales3. strPageDst is updated
    ''' before sPageName runs, so after a failed rename the record already holds the new name.
    ''' </summary>
    Private Function lcmdPageName(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : PAGENAME コマンド関数
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(接頭詞指定)
        ' 備考  : 
        ' --------------------------------------------------
        Dim strPageDstOld As String

        On Error GoTo ErrorHandler

        ' シート名　書き換える
        Dim strPageDst As String = rPstrParam(1) & rPudtRpt.strPageDst
        strPageDstOld = rPudtRpt.strPageDst
        rPudtRpt.strPageDst = strPageDst

        ' シート名書き換え
        If Not Me.MclsApp.sPageName(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, strPageDstOld) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdPageName")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Changes only strPageSrc, the template sheet that the four FORMAT commands copy from. No
    ''' workbook is touched, and the destination sheet stays the same.
    ''' </summary>
    Private Function lcmdSetSrc(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : コマンドシート名の格納
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(原本シート名を設定する)
        ' 備考  : 
        ' --------------------------------------------------

        On Error GoTo ErrorHandler
        rPudtRpt.strPageSrc = rPstrParam(1)
        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdSetFirstPageNumber")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Sets the starting page number of the current sheet from field 1; an empty or non-numeric
    ''' field becomes 0 through Val.
    ''' </summary>
    Private Function lcmdSetFirstPageNumber(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 初期頁設定
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(初頁番号を設定する)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngValue As Integer

        On Error GoTo ErrorHandler

        lngValue = Val(rPstrParam(1))

        If Not Me.MclsApp.sSetFirstPageNumber(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngValue) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdSetFirstPageNumber")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Writes field 3, with no trimming or conversion here, into the cell at the row in field 1 and
    ''' the column in field 2; how the text is stored is left to sSetValue.
    ''' </summary>
    Private Function lcmdSetValue(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : セル書込み
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置・書込み値)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer
        Dim strValue As String

        On Error GoTo ErrorHandler

        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))
        strValue = rPstrParam(3)

        If Not Me.MclsApp.sSetValue(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, strValue) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdSetValue")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Fields 1 and 2 anchor the picture at a cell, fields 3 to 6 are read as Doubles for the
    ''' offsets and the size, and field 7 is the image path, passed on unchanged. Val accepts only a
    ''' period as the decimal point, so 1.5 gives 1.5 while 1,5 gives 1.
    ''' </summary>
    Private Function lcmdAddImage(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : イメージをセルに貼り付ける
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置・書込み値)
        ' 　　　: int		位置X座標
        ' 　　　: int		位置Y座標
        ' 　　　: int		幅サイズ
        ' 　　　: int		縦サイズ
        ' 　　　: String	イメージファイルパス
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer
        Dim dbl_add_x As Double
        Dim dbl_add_y As Double
        Dim dbl_size_x As Double
        Dim dbl_size_y As Double
        Dim str_imageFilename As String

        On Error GoTo ErrorHandler

        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))
        dbl_add_x = Val(rPstrParam(3))
        dbl_add_y = Val(rPstrParam(4))
        dbl_size_x = Val(rPstrParam(5))
        dbl_size_y = Val(rPstrParam(6))
        str_imageFilename = rPstrParam(7)

        If Not Me.MclsApp.sAddImage(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, _
                lngPosRow, lngPosCol, dbl_add_x, dbl_add_y, dbl_size_x, dbl_size_y, _
                str_imageFilename _
        ) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdAddImage")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Field 1 names the picture and field 2 sets its visibility. Only the exact string 1 shows it;
    ''' anything else, including true, a leading space or an empty field, hides it.
    ''' </summary>
    Private Function lcmdShowImage(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : イメージをセルに貼り付けた図を表示・非表示にする
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置・書込み値)
        ' 　　　: String	対象イメージオブジェクトの名前
        ' 　　　: String	表示(1)・非表示(0)
        ' 備考  : 
        ' --------------------------------------------------
        Dim str_id As String
        Dim str_boolean As String

        On Error GoTo ErrorHandler

        str_id = rPstrParam(1)
        str_boolean = rPstrParam(2)

        If Not Me.MclsApp.sShowImage(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, _
                str_id, _
                "1".Equals(str_boolean) _
        ) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdShowImage")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Uses the same seven fields as ADDIMAGE, but hands sAddOleObject a copy of the file made in
    ''' the work folder rather than the path given.
    ''' </summary>
    Private Function lcmdAddOle(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : Oleオブジェクトをセルに貼り付ける
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置・書込み値)
        ' 　　　: int		位置X座標
        ' 　　　: int		位置Y座標
        ' 　　　: int		幅サイズ
        ' 　　　: int		縦サイズ
        ' 　　　: String	Oleファイルパス
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer
        Dim dbl_add_x As Double
        Dim dbl_add_y As Double
        Dim dbl_size_x As Double
        Dim dbl_size_y As Double
        Dim str_ole_filepath As String
        Dim str_ole_newpath As String

        On Error GoTo ErrorHandler

        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))
        dbl_add_x = Val(rPstrParam(3))
        dbl_add_y = Val(rPstrParam(4))
        dbl_size_x = Val(rPstrParam(5))
        dbl_size_y = Val(rPstrParam(6))
        str_ole_filepath = rPstrParam(7)

        ' 該当するOleオブジェクトを作業フォルダへコピーする
        If Not String.IsNullOrEmpty(str_ole_filepath) Then
            If File.Exists(str_ole_filepath) Then
                ' The copy goes to the work folder with the run's PID_SID_ prefix, so doc.pdf
                ' becomes strPathDat followed by PID_SID_doc.pdf. File.Copy overwrites an existing
                ' file of that name, which happens when two ADDOLE lines of one run use files with
                ' the same name.
                str_ole_newpath = String.Concat(rPudtRpt.strPathDat, rPudtRpt.strPID, "_", rPudtRpt.strSID, "_", Path.GetFileName(str_ole_filepath))
                File.Copy(str_ole_filepath, str_ole_newpath, True)

                If Not Me.MclsApp.sAddOleObject(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, _
                        lngPosRow, lngPosCol, dbl_add_x, dbl_add_y, dbl_size_x, dbl_size_y, _
                        str_ole_newpath _
                ) Then
                    Exit Function
                End If
            End If
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdAddOle")
        Resume ExitHandler
    End Function
    ''' <summary>
    ''' Reads the same three fields as SETVALUE, but passes field 3 to sSetFormula so the cell
    ''' receives a formula rather than a value.
    ''' </summary>
    Private Function lcmdSetFormula(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : セル書込み
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置・書込み値)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer
        Dim strValue As String

        On Error GoTo ErrorHandler

        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))
        strValue = rPstrParam(3)

        If Not Me.MclsApp.sSetFormula(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, strValue) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "lcmdSetFormula")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Reads the same three fields as SETVALUE and passes field 3 to sSuperFont instead of
    ''' sSetValue.
    ''' </summary>
    Private Function lcmdSuperFont(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : セル書込み（上付き下付き文字）
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置・書込み値)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer
        Dim strValue As String

        On Error GoTo ErrorHandler

        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))
        strValue = rPstrParam(3)

        If Not Me.MclsApp.sSuperFont(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, strValue) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "lcmdSuperFont")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Reads no fields: putCmdCellsFit writes only the keyword and a trailing delimiter, and only
    ''' the current sheet name is passed on.
    ''' </summary>
    Private Function lcmdCellsFit(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : セル幅をあわせる
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：なし
        ' 備考  : 
        ' --------------------------------------------------

        On Error GoTo ErrorHandler

        If Not Me.MclsApp.sSetCellsFit(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "lcmdSetFormula")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Reads a rectangle as start and end coordinates in fields 1 to 4, the side letters in field 5
    ''' as text, and the style, weight and colour codes in fields 6 to 8. This is the order
    ''' putCmdSetBorder writes them, and the codes reach sSetBorder unchecked.
    ''' </summary>
    Private Function lcmdSetBorder(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 罫線引き
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(罫線番号)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngStartRow As Integer
        Dim lngStartCol As Integer
        Dim lngEndRow As Integer
        Dim lngEndCol As Integer
        Dim strLine As String
        Dim lngLineStyle As Integer
        Dim lngWeight As Integer
        Dim lngColorIndex As Integer

        On Error GoTo ErrorHandler

        lngStartRow = Val(rPstrParam(1))
        lngStartCol = Val(rPstrParam(2))
        lngEndRow = Val(rPstrParam(3))
        lngEndCol = Val(rPstrParam(4))
        strLine = rPstrParam(5)
        lngLineStyle = Val(rPstrParam(6))
        lngWeight = Val(rPstrParam(7))
        lngColorIndex = Val(rPstrParam(8))

        If Not Me.MclsApp.sSetBorder(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngStartRow, lngStartCol, lngEndRow, lngEndCol, strLine, lngLineStyle, lngWeight, lngColorIndex) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdSetBorder")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Field 1 is the header position number and field 2 the text, the same layout SETFOOTER uses.
    ''' </summary>
    Private Function lcmdSetHeader(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : ヘッダー設定
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置・書込み値)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngPos As Integer
        Dim strValue As String

        On Error GoTo ErrorHandler

        lngPos = Val(rPstrParam(1))
        strValue = rPstrParam(2)

        If Not Me.MclsApp.sSetHeader(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPos, strValue) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdSetHeader")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Works the same way as lcmdSetHeader, but calls sSetFooter.
    ''' </summary>
    Private Function lcmdSetFooter(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : フッター設定
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置・書込み値)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngPos As Integer
        Dim strValue As String

        On Error GoTo ErrorHandler

        lngPos = Val(rPstrParam(1))
        strValue = rPstrParam(2)

        If Not Me.MclsApp.sSetFooter(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPos, strValue) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdSetFooter")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Adds one vertical break at the column number in field 1.
    ''' </summary>
    Private Function lcmdVPageBreak(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 縦改列処理
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置）
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngPos As Integer

        On Error GoTo ErrorHandler

        lngPos = Val(rPstrParam(1))

        If Not Me.MclsApp.sVPageBreak(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPos) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdVPageBreak")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Adds one horizontal break at the row number in field 1; lcmdFormatNormal calls the same
    ''' sHPageBreak once for each block boundary.
    ''' </summary>
    Private Function lcmdHPageBreak(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 横改列処理
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置）
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngPos As Integer

        On Error GoTo ErrorHandler

        lngPos = Val(rPstrParam(1))

        If Not Me.MclsApp.sHPageBreak(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPos) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdHPageBreak")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Repeats a template detail block down the current sheet and puts a row break between blocks.
    ''' Fields 1 and 2 give the template header rows and fields 3 and 4 the template detail rows.
    ''' Only the header's row count is used: destination detail rows start right after the first
    ''' lngHedRowCount rows of the sheet.
    ''' </summary>
    Private Function lcmdFormatNormal(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 書式の複写
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書式コピー範囲)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngDstEndRow As Integer
        Dim lngDstStartRow As Integer
        Dim lngHedRowCount As Integer
        Dim lngMeiRowSize As Integer
        Dim lngHedSrcStartRow As Integer
        Dim lngHedSrcEndRow As Integer
        Dim lngMeiSrcStartRow As Integer
        Dim lngMeiSrcEndRow As Integer
        Dim lngPgbRowSize As Integer
        Dim lngPageCount As Integer
        Dim lngPageNo As Integer

        On Error GoTo ErrorHandler

        lngHedSrcStartRow = Val(rPstrParam(1))
        lngHedSrcEndRow = Val(rPstrParam(2))
        lngMeiSrcStartRow = Val(rPstrParam(3))
        lngMeiSrcEndRow = Val(rPstrParam(4))
        ' Both counts are inclusive: header rows 2 to 4 give 3, and detail rows 5 to 6 give 2.
        lngHedRowCount = lngHedSrcEndRow - lngHedSrcStartRow + 1
        lngMeiRowSize = lngMeiSrcEndRow - lngMeiSrcStartRow + 1
        ' The page count depends on the line count sGetLineCount reports for the sheet at this
        ' point in the command file, so it changes with which commands ran before FORMATNORMAL.
        lngPgbRowSize = Me.MclsApp.sGetLineCount(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst)

        ' 総ページ数の計算
        ' Page count is the number of detail blocks needed, rounded up: Int((rows - header + size
        ' - 1) / size). With 10 rows on the sheet, a 3-row header and a 2-row detail block,
        ' Int((10 - 3 + 1) / 2) = 4. A detail block of size 0 makes the result overflow the
        ' Integer, and the command returns False.
        lngPageCount = Int((lngPgbRowSize - lngHedRowCount + (lngMeiRowSize - 1)) / lngMeiRowSize)

        ' 明細先頭行の計算
        lngDstStartRow = lngHedRowCount + 1
        ' With the numbers of the comment above (header 3, block 2, 4 pages), the format is copied
        ' to rows 4 to 3 + 4 * 2 = 11. If the sheet has fewer lines than the header, Int rounds
        ' toward minus infinity, giving 0 or -1 pages and an end row before the start row.
        lngDstEndRow = lngHedRowCount + lngPageCount * lngMeiRowSize

        ' 書式のコピー
        If Not Me.MclsApp.sCopyFormatRow(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngDstStartRow, lngDstEndRow, rPudtRpt.objSrc, rPudtRpt.strPageSrc, lngMeiSrcStartRow, lngMeiSrcEndRow) Then
            Exit Function
        End If

        ' 横改列挿入
        If (lngPageCount > 1) Then
            ' Breaks go at the first row of each block after the first. With header 3 and block 2,
            ' n = 1, 2 and 3 give rows 6, 8 and 10, and no break is placed before the first block
            ' or after the last.
            For lngPageNo = 1 To lngPageCount - 1
                If Not Me.MclsApp.sHPageBreak(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngHedRowCount + lngMeiRowSize * lngPageNo + 1) Then
                    Exit Function
                End If
            Next lngPageNo
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdFormatNormal")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Copies the formats of any rectangle. Fields 1 to 4 give the destination's start row, start
    ''' column, end row and end column, and fields 5 to 8 give the same for strPageSrc in objSrc.
    ''' The two sizes are not compared here.
    ''' </summary>
    Private Function lcmdFormatSpecial(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 書式の複写
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書式コピー範囲)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngDstStartRow As Integer
        Dim lngDstStartCol As Integer
        Dim lngDstEndRow As Integer
        Dim lngDstEndCol As Integer
        Dim lngSrcStartRow As Integer
        Dim lngSrcStartCol As Integer
        Dim lngSrcEndRow As Integer
        Dim lngSrcEndCol As Integer

        On Error GoTo ErrorHandler

        lngDstStartRow = Val(rPstrParam(1))
        lngDstStartCol = Val(rPstrParam(2))
        lngDstEndRow = Val(rPstrParam(3))
        lngDstEndCol = Val(rPstrParam(4))
        lngSrcStartRow = Val(rPstrParam(5))
        lngSrcStartCol = Val(rPstrParam(6))
        lngSrcEndRow = Val(rPstrParam(7))
        lngSrcEndCol = Val(rPstrParam(8))

        If Not Me.MclsApp.sCopyFormat(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, _
            lngDstStartRow, lngDstStartCol, _
            lngDstEndRow, lngDstEndCol, _
            rPudtRpt.objSrc, rPudtRpt.strPageSrc, _
            lngSrcStartRow, lngSrcStartCol, _
            lngSrcEndRow, lngSrcEndCol _
        ) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdFormatSpecial")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Row-only form of FORMATSPECIAL: fields 1 and 2 are the destination rows and fields 3 and 4
    ''' the template rows, passed to the same sCopyFormatRow that lcmdFormatNormal uses.
    ''' </summary>
    Private Function lcmdFormatSpecialRow(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 書式の複写
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書式コピー範囲)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngDstStartRow As Integer
        Dim lngDstEndRow As Integer
        Dim lngSrcStartRow As Integer
        Dim lngSrcEndRow As Integer

        On Error GoTo ErrorHandler

        lngDstStartRow = Val(rPstrParam(1))
        lngDstEndRow = Val(rPstrParam(2))
        lngSrcStartRow = Val(rPstrParam(3))
        lngSrcEndRow = Val(rPstrParam(4))

        If Not Me.MclsApp.sCopyFormatRow(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, _
            lngDstStartRow, lngDstEndRow, _
            rPudtRpt.objSrc, rPudtRpt.strPageSrc, _
            lngSrcStartRow, lngSrcEndRow _
        ) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdFormatSpecialRow")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Unlike SETBORDER, fields 3 and 4 are a row count and a column count, as putCmdMergeCells
    ''' writes them, not end coordinates.
    ''' </summary>
    Private Function lcmdMergeCells(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : セル結合
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(結合位置・サイズ)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngStartRow As Integer
        Dim lngStartCol As Integer
        Dim lngMergeRowSize As Integer
        Dim lngMergeColSize As Integer

        On Error GoTo ErrorHandler

        lngStartRow = Val(rPstrParam(1))
        lngStartCol = Val(rPstrParam(2))
        lngMergeRowSize = Val(rPstrParam(3))
        lngMergeColSize = Val(rPstrParam(4))

        ' 結合
        If Not Me.MclsApp.sMergeCells(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngStartRow, lngStartCol, lngMergeRowSize, lngMergeColSize) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdMergeCells")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Column-only form of FORMATSPECIAL, with the destination columns in fields 1 and 2 and the
    ''' template columns in fields 3 and 4.
    ''' </summary>
    Private Function lcmdFormatSpecialCol(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 書式の複写
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書式コピー範囲)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngDstStartCol As Integer
        Dim lngDstEndCol As Integer
        Dim lngSrcStartCol As Integer
        Dim lngSrcEndCol As Integer

        On Error GoTo ErrorHandler

        lngDstStartCol = Val(rPstrParam(1))
        lngDstEndCol = Val(rPstrParam(2))
        lngSrcStartCol = Val(rPstrParam(3))
        lngSrcEndCol = Val(rPstrParam(4))

        If Not Me.MclsApp.sCopyFormatCol(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, _
            lngDstStartCol, lngDstEndCol, _
            rPudtRpt.objSrc, rPudtRpt.strPageSrc, _
            lngSrcStartCol, lngSrcEndCol _
        ) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdFormatSpecialCol")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Changes strPrefixDst while the command file is replayed, so it affects only output names
    ''' that lgetFilenameDst builds after this point. An empty field makes those names drop the
    ''' prefix and its underscore.
    ''' </summary>
    Private Function lcmdSetDstPrefix(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : ファイルプレフィックスの設定
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置・書込み値)
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler
        rPudtRpt.strPrefixDst = rPstrParam(1)
        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "lcmdSetDstPrefix")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Routes one parsed command line. Field 0 is the keyword, compared after UCase so that newpage
    ''' also matches, and the whole array is passed on so each lcmd method reads its own fields from
    ''' index 1. A line with too few fields raises an index error inside the handler, which then
    ''' returns False.
    ''' </summary>
    Private Function ldispatchCmd(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : コマンドディスパッチ
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：データページ
        ' 　　　: rPstrParam：キーワード・装飾
        ' 備考  : 
        ' --------------------------------------------------
        Dim blnRet As Boolean

        On Error GoTo ErrorHandler

        Select Case UCase(rPstrParam(0))
            Case MC_CMD_NEWPAGE
                blnRet = Me.lcmdNewPage(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_PAGENAME
                blnRet = Me.lcmdPageName(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_IMPORT
                blnRet = Me.lcmdImport(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETSRC
                blnRet = Me.lcmdSetSrc(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETFIRSTPAGENUMBER
                blnRet = Me.lcmdSetFirstPageNumber(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETVALUE
                blnRet = Me.lcmdSetValue(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETFORMULA
                blnRet = Me.lcmdSetFormula(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETBORDER
                blnRet = Me.lcmdSetBorder(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETHEADER
                blnRet = Me.lcmdSetHeader(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETFOOTER
                blnRet = Me.lcmdSetFooter(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_VPAGEBREAK
                blnRet = Me.lcmdVPageBreak(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_HPAGEBREAK
                blnRet = Me.lcmdHPageBreak(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_FORMATNORMAL
                blnRet = Me.lcmdFormatNormal(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_FORMATSPECIAL
                blnRet = Me.lcmdFormatSpecial(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_FORMATSPECIALROW
                blnRet = Me.lcmdFormatSpecialRow(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_FORMATSPECIALCOL
                blnRet = Me.lcmdFormatSpecialCol(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETCELLSFIT
                blnRet = Me.lcmdCellsFit(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETDSTPREFIX
                blnRet = Me.lcmdSetDstPrefix(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_MERGECELLS
                blnRet = Me.lcmdMergeCells(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETBGCOLOR
                blnRet = Me.lcmdSetBgcolor(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_ADDIMAGE
                blnRet = Me.lcmdAddImage(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SHOWIMAGE
                blnRet = Me.lcmdShowImage(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_ADDOLE
                blnRet = Me.lcmdAddOle(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SUPERFONT
                blnRet = Me.lcmdSuperFont(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETSHEETPREFIX
                blnRet = Me.lcmdSetSheetPrefix(rPudtRpt, vPlngPageNo, rPstrParam)
            ' An unknown keyword raises an error whose text includes the keyword. ErrorHandler
            ' below records it, so it can be read through getLastError.
            Case Else
                Call Err.Raise(65535, "z0report.ldispatchCmd", "未定義のコマンド[" + rPstrParam(0) + "]")
        End Select
        ' blnRet is False when the handler failed, either through an MclsApp False or through an
        ' error it trapped. Any message was already recorded inside that handler.
        If blnRet = False Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "ldispatchCmd")
        Resume ExitHandler
    End Function ' ldispathCmd


    ''' <summary>
    ''' Replays one data number's command file against the open workbooks; rPlngPageNo selects both
    ''' this file and, through lcmdImport, the matching CSV. Reading stops at end of file or at the
    ''' first line that is empty or only spaces, so nothing after such a line runs. The first
    ''' failing command stops the loop with False.
    ''' </summary>
    Private Function lcommandLoop(ByRef rPudtRpt As z0repInfo, ByVal rPlngPageNo As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : コマンドファイルの実行
        ' 返り値: True=正常 False=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: rPlngPageNo：データページ
        ' 備考  : 
        ' --------------------------------------------------
        Dim srRead As StreamReader
        Dim strLine As String
        Dim strItems() As String = Nothing
        On Error GoTo ErrorHandler

        ' コマンドファイルオープン
        srRead = New StreamReader(rPudtRpt.strFilenameCmd(rPlngPageNo), System.Text.Encoding.UTF8)

        ' データ読込
        While srRead.Peek <> -1
            strLine = srRead.ReadLine()
            ' データの終わり（改行だけ）に達した？
            If Trim(strLine) = "" Then
                Exit While
            End If
            ' Fields are split on the backspace character, so a value written by a putCmd method
            ' must not contain a backspace or a line break. Otherwise it would be read as extra
            ' fields or as an extra command line.
            Call Me.MclsStr.split(strLine, MC_CMDDELIMITER, strItems)
            z0logger.debug(rPudtRpt.strPID & ",lcommandLoop:" & String.Join(",", strItems))
            If Not Me.ldispatchCmd(rPudtRpt, rPlngPageNo, strItems) Then
                GoTo ExitHandler
            End If
        End While

        ' コマンドファイルクローズ
        srRead.Close()
        srRead = Nothing

        Return True
ExitHandler:
        ' A failed command or an error still closes the command file.
        If srRead IsNot Nothing Then srRead.Close()
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "lcommandLoop")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Must run before the other methods that use the record. It sets the PID and a SID from the
    ''' current time in yyyyMMddHHmmss form, reads every path and option from the config section,
    ''' and zeroes the data counter that openDat advances and the runners loop over.
    ''' </summary>
    Public Function initReport(ByRef rPudtRpt As z0repInfo, ByVal vPstrPid As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : レポート初期化処理
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPageNo：PID
        ' 備考  : 
        ' --------------------------------------------------
        Dim strWork As String = String.Empty

        On Error GoTo ErrorHandler

        rPudtRpt.strPID = vPstrPid
        ' The SID has one-second resolution and appears in every data, command, output and OLE
        ' copy name of the run. Only runs of one PID started in different seconds therefore get
        ' different file names.
        rPudtRpt.strSID = Format(Now(), "yyyyMMddHHmmss")

        ' 設定ファイルより各種パスを取得
        If Not Me.MclsIni.getString("config", "rptpath", strWork, "") Then
            Exit Function
        End If
        rPudtRpt.strPathDst = strWork

        If Not Me.MclsIni.getString("config", "rptsrcpath", strWork, "") Then
            Exit Function
        End If
        rPudtRpt.strPathSrc = strWork

        If Not Me.MclsIni.getString("config", "rptworkpath", strWork, "") Then
            Exit Function
        End If
        rPudtRpt.strPathDat = strWork

        ' strPathCmd reads the same rptworkpath key as strPathDat, so command files, data files
        ' and OLE copies all share one work folder.
        If Not Me.MclsIni.getString("config", "rptworkpath", strWork, "") Then
            Exit Function
        End If
        rPudtRpt.strPathCmd = strWork

        If Not Me.MclsIni.getString("config", "rptrefmode", strWork, "", False) Then
            Exit Function
        End If
        ' Val followed by CShort: an empty or non-numeric setting gives reference mode 0.
        rPudtRpt.intRefMode = CShort(Val(strWork))

        If Not Me.MclsIni.getString("config", "rptfileext", strWork, "", False) Then
            Exit Function
        End If
        ' An empty rptfileext falls back to xls; the value is stored on the instance rather than
        ' in rPudtRpt.
        If String.IsNullOrEmpty(strWork) Then
            strWork = "xls"
        End If
        Me.MstrFileExt = strWork

        If Not Me.MclsIni.getString("config", "rptsize", strWork, "", False) Then
            Exit Function
        End If
        MstrFileSize = strWork

        ' Starting the counter at zero means the first openDat uses data number 0, whose files end
        ' in 00000001.
        rPudtRpt.intFileDat = 0
        rPudtRpt.objFileCmd = Nothing
        rPudtRpt.lngDatCount = 0

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "initReport")
        Resume ExitHandler
    End Function

    Public Sub termReport(ByRef rPudtRpt As z0repInfo)
        ' --------------------------------------------------
        ' 機能  : レポート終了処理
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPageNo：データページ
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler
ExitHandler:
        Exit Sub
ErrorHandler:
        Call ErrAction(rPudtRpt, "termReport")
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' Overrides the rptpath value. Call it after initReport, which would otherwise overwrite it,
    ''' and end the path with a separator, since names are appended directly.
    ''' </summary>
    Public Function setDstPath(ByRef rPudtRpt As z0repInfo, ByVal vPstrPath As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 出力ファイルパス設定
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPstrPath：出力ファイルパス
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler
        rPudtRpt.strPathDst = vPstrPath
        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "setDstPath")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Any non-empty value routes printing in lcmdPrintDst through sPrintFileWithPrinterId; setting
    ''' an empty string returns to sPrintFile.
    ''' </summary>
    Public Function setPrinterId(ByRef rPudtRpt As z0repInfo, ByVal vPstrPrinterId As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : プリンタID設定
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPstrPrinterId：プリンタID
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler
        rPudtRpt.strPrinterId = vPstrPrinterId
        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "setPrinterId")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Reads one raw value from the PID's def file next to the template, so it needs the strPID and
    ''' strPathSrc that initReport sets. The value comes back unparsed in rPstrValue.
    ''' </summary>
    Public Function getDefString(ByRef rPudtRpt As z0repInfo, ByVal vPstrSec As String, ByVal vPstrKey As String, ByRef rPstrValue As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 定義ファイル読込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : vPstrSec：定義ファイルセクション名
        ' 　　　: vPstrKey：定義ファイルキー
        ' 　　　: rPstrValue：読込非解析文字列
        ' 備考  : 
        ' --------------------------------------------------
        Dim strFilename As String

        On Error GoTo ErrorHandler

        strFilename = Me.lgetFilenameDef(rPudtRpt)
        If Not Me.MclsIni.getString(vPstrSec, vPstrKey, rPstrValue, strFilename) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "getDefString")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Reads a value such as 2,1,10,5 from the def file and returns start row 2, start column 1,
    ''' end row 10 and end column 5. Items after the fourth are ignored. If the split yields fewer
    ''' than four, indexing fails, ErrAction logs it, and the outputs assigned before the failing
    ''' item keep their new values.
    ''' </summary>
    Public Function getDefRange(ByRef rPudtRpt As z0repInfo, ByVal vPstrSec As String, ByVal vPstrKey As String,
                                           ByRef rPlngStartRow As Integer, ByRef rPlngStartCol As Integer,
                                           ByRef rPlngEndRow As Integer, ByRef rPlngEndCol As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : 定義ファイル読込
        ' 返り値: 0=正常 1=続行不可
        ' 引数  : vPstrSec：定義ファイルセクション名
        ' 　　　: vPstrKey：定義ファイルキー
        ' 　　　: rPstrValue：読込非解析文字列
        ' 備考  : 
        ' --------------------------------------------------
        Dim strFilename As String
        Dim strWork As String = String.Empty
        Dim strItems() As String = Nothing

        On Error GoTo ErrorHandler

        strFilename = Me.lgetFilenameDef(rPudtRpt)
        If Not Me.MclsIni.getString(vPstrSec, vPstrKey, strWork, strFilename) Then
            Exit Function
        End If

        ' 分解
        Call Me.MclsStr.split(strWork, ",", strItems)
        rPlngStartRow = Val(strItems(0))
        rPlngStartCol = Val(strItems(1))
        rPlngEndRow = Val(strItems(2))
        rPlngEndCol = Val(strItems(3))

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "getDefRange")
        Resume ExitHandler
    End Function


    ''' <summary>
    ''' Starts the next data number. It builds the csv and txt names, stores them at index
    ''' lngDatCount, opens both files for overwrite, and only then advances lngDatCount. The runners
    ''' loop from 0 to lngDatCount - 1, so each successful openDat adds one replay pass.
    ''' </summary>
    Public Function openDat(ByRef rPudtRpt As z0repInfo) As Boolean
        ' --------------------------------------------------
        ' 機能  : データファイル書込オープン
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPageNo：データページ
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngDatCount As Integer

        On Error GoTo ErrorHandler
        lngDatCount = rPudtRpt.lngDatCount
        rPudtRpt.strFilenameDat(lngDatCount) = Me.lgetFilenameDat(rPudtRpt, lngDatCount)
        rPudtRpt.strFilenameCmd(lngDatCount) = Me.lgetFilenameCmd(rPudtRpt, lngDatCount)
        ' FreeFile returns an unused VB file number, kept in intFileDat for putDatLine and
        ' closeDat. Call closeDat before the next openDat: this overwrites intFileDat and
        ' objFileCmd, and closeDat closes only what they currently hold.
        rPudtRpt.intFileDat = FreeFile()
        ' OpenMode.Output creates the CSV or empties an existing one, and the StreamWriter with
        ' append False does the same for the command file.
        FileOpen(rPudtRpt.intFileDat, rPudtRpt.strFilenameDat(lngDatCount), OpenMode.Output)
        rPudtRpt.objFileCmd = New StreamWriter(rPudtRpt.strFilenameCmd(lngDatCount), False, System.Text.Encoding.UTF8)
        ' If either open raises an error, this increment is skipped, so the next openDat reuses
        ' the same number even though its names are already stored.
        rPudtRpt.lngDatCount = rPudtRpt.lngDatCount + 1

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "openDat")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Closes whichever of the two files is open and clears its handle, so a second call, or a call
    ''' before openDat, does nothing. intFileDat 0 marks the data file as closed because FreeFile
    ''' never returns 0.
    ''' </summary>
    Public Sub closeDat(ByRef rPudtRpt As z0repInfo)
        ' --------------------------------------------------
        ' 機能  : データファイルクローズ
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPageNo：データページ
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler

        If rPudtRpt.intFileDat <> 0 Then
            FileClose(rPudtRpt.intFileDat)
            rPudtRpt.intFileDat = 0
        End If

        If Not rPudtRpt.objFileCmd Is Nothing Then
            rPudtRpt.objFileCmd.Close()
            rPudtRpt.objFileCmd = Nothing
        End If
ExitHandler:
        Exit Sub
ErrorHandler:
        Call ErrAction(rPudtRpt, "closeDat")
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' Writes one CSV row with PrintLine, which adds the line break, to the file opened by the
    ''' latest openDat.
    ''' </summary>
    Public Function putDatLine(ByRef rPudtRpt As z0repInfo, ByVal vPstrLine As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : データファイル書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPstrLine：書込データ
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler
        '改行で終わらないとGetLine時に纏める事にあるため
        'このままだとヘッダ部にレコードがある場合はデータが異なる。
        If String.IsNullOrEmpty(vPstrLine) Then
            ' An empty or Nothing row is written as a lone comma, that is, a row of two empty
            ' fields, so it still takes up its own line in the CSV.
            vPstrLine = ","
        End If
        PrintLine(rPudtRpt.intFileDat, vPstrLine)
        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putDatLine")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Writes each element from LBound to UBound as its own row. Unlike putDatLine, empty elements
    ''' become empty lines, and a zero-length array writes nothing because its UBound is -1.
    ''' </summary>
    Public Function putDatLineArray(ByRef rPudtRpt As z0repInfo, ByRef vPstrLines() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : データファイル書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPstrLine：書込データ
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngStart As Integer
        Dim lngEnd As Integer
        Dim lngIdx As Integer

        On Error GoTo ErrorHandler
        lngStart = LBound(vPstrLines, 1)
        lngEnd = UBound(vPstrLines, 1)
        For lngIdx = lngStart To lngEnd
            PrintLine(rPudtRpt.intFileDat, vPstrLines(lngIdx))
        Next lngIdx
        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putDatLineArray")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Has no error handler, so a Nothing writer (before openDat or after closeDat) raises here.
    ''' The calling putCmd method traps that error and returns False.
    ''' </summary>
    Private Sub cmdPrintLine(ByVal sw As StreamWriter, ByVal sValue As String)
        ' --------------------------------------------------
        ' 機能  : コマンドファイル書込
        ' 返り値: なし
        ' 引数  : sw：コマンドファイル
        ' 　　　: sValue：書込データ
        ' 備考  : 
        ' --------------------------------------------------
        sw.WriteLine(sValue)
    End Sub

    ''' <summary>
    ''' vPstrPage names the template sheet to copy. At replay, lcmdNewPage names the copy after the
    ''' data number, so this value never becomes the output sheet name.
    ''' </summary>
    Public Function putCmdNewPage(ByRef rPudtRpt As z0repInfo, ByVal vPstrPage As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : NEWPAGEコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPstrPage：出力シート名
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_NEWPAGE
        strCmd = strCmd + MC_CMDDELIMITER + vPstrPage
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdNewPage")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' vPstrPage is a prefix: lcmdPageName puts it in front of the sheet's current name rather than
    ''' replacing it.
    ''' </summary>
    Public Function putCmdPageName(ByRef rPudtRpt As z0repInfo, ByVal vPstrPage As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : PAGENAMEコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPstrPage：out Page
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_PAGENAME
        strCmd = strCmd + MC_CMDDELIMITER + vPstrPage
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdPageName")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Only the position is written. At replay, the CSV imported is the one belonging to the data
    ''' number whose command file contains this line.
    ''' </summary>
    Public Function putCmdImport(ByRef rPudtRpt As z0repInfo, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : IMPORTコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPosRow，vPlngPosCol：出力位置Row,Col
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_IMPORT
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosCol
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdImport")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Switches the template sheet used by later FORMAT commands without starting a new destination
    ''' sheet.
    ''' </summary>
    Public Function putCmdSetSrc(ByRef rPudtRpt As z0repInfo, ByVal vPstrPage As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : SETSRCコマンド送信
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPstrPage：原本シート名
        ' 備考  : 最後にシート名を戻すときに必要なシーンがある。
        ' --------------------------------------------------
        Dim strCmd As String


        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SETSRC
        strCmd = strCmd + MC_CMDDELIMITER + vPstrPage

        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdSetSrc")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' The number is written as plain digits, and lcmdSetFirstPageNumber reads it back with Val.
    ''' </summary>
    Public Function putCmdSetFirstPageNumber(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : SETFIRSTPAGENUMBERコマンド送信
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPageNo：初頁番号
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String


        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SETFIRSTPAGENUMBER
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPageNo

        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdSetFirstPageNumber")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' The field order (row, column, value) matches what lcmdSetValue reads. The value comes last
    ''' and may hold any text except a backspace or a line break.
    ''' </summary>
    Public Function putCmdSetValue(ByRef rPudtRpt As z0repInfo, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal vPstrValue As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : SETVALUEコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPosRow，vPlngPosCol：書込位置行・列
        ' 　　　: vPstrValue：書込文字列
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SETVALUE
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosCol
        strCmd = strCmd + MC_CMDDELIMITER + vPstrValue
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdSetValue")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Writes SETBGCOLOR, which lcmdSetBgcolor replays in the same row, column, value order; the
    ''' value stays text all the way to sSetBgcolor.
    ''' </summary>
    Public Function putCmdSetcellBgcolor(ByRef rPudtRpt As z0repInfo, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal vPstrValue As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : putCmdSetcellBgcolor コマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPosRow，vPlngPosCol：書込位置行・列
        ' 　　　: vPstrValue：書込文字列
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SETBGCOLOR
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosCol
        strCmd = strCmd + MC_CMDDELIMITER + vPstrValue
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdSetcellBgcolor")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Same layout as putCmdSetValue; a line break inside the formula would split the command at
    ''' replay.
    ''' </summary>
    Public Function putCmdSetFormula(ByRef rPudtRpt As z0repInfo, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal vPstrValue As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : SETFORMULAコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPosRow，vPlngPosCol：書込位置行・列
        ' 　　　: vPstrValue：書込文字列
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SETFORMULA
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosCol
        strCmd = strCmd + MC_CMDDELIMITER + vPstrValue
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdSetFormula")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Same layout as putCmdSetValue, replayed through sSuperFont.
    ''' </summary>
    Public Function putCmdSuperFont(ByRef rPudtRpt As z0repInfo, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal vPstrValue As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : SUPERFONTコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPosRow，vPlngPosCol：書込位置行・列
        ' 　　　: vPstrValue：書込文字列
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SUPERFONT
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosCol
        strCmd = strCmd + MC_CMDDELIMITER + vPstrValue
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdSuperFont")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' The trailing delimiter gives the line an empty second field, which lcmdCellsFit never reads.
    ''' </summary>
    Public Function putCmdCellsFit(ByRef rPudtRpt As z0repInfo) As Boolean
        ' --------------------------------------------------
        ' 機能  : SETCELLSFITコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: なし
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SETCELLSFIT
        strCmd = strCmd + MC_CMDDELIMITER
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)
        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdCellsFit")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Writes eight fields in the order lcmdSetBorder reads them: four coordinates, the side
    ''' letters as text, then style, weight and colour numbers.
    ''' </summary>
    Public Function putCmdSetBorder(ByRef rPudtRpt As z0repInfo, ByVal vPlngStartRow As Integer, ByVal vPlngStartCol As Integer, ByVal vPlngEndRow As Integer, ByVal vPlngEndCol As Integer, ByVal vPstrLines As String, ByVal vPlngLineStyle As Integer, ByVal vPlngWeight As Integer, ByVal vPlngColorIndex As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : SETBORDERコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: 罫線設定書込
        'vPstrLines         罫線位置             string          上:t 下:b 左:l 右:r 内縦:v 内横:h 外枠:o
        'vPlngLineStyle     罫線種類             string  現在32:線なし 6:二重線 9:斜め罫線 1:実線 2:破線 4:一点鎖線
        'vPlngWeight        罫線幅               string          極細:1 細:2 太:3 極太:4
        'vPlngColorIndex    罫線色               string          自動:0 黒:1 白:2 赤:3 緑:4
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SETBORDER
        strCmd = strCmd & MC_CMDDELIMITER & vPlngStartRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngStartCol
        strCmd = strCmd & MC_CMDDELIMITER & vPlngEndRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngEndCol
        strCmd = strCmd + MC_CMDDELIMITER + vPstrLines
        strCmd = strCmd & MC_CMDDELIMITER & vPlngLineStyle
        strCmd = strCmd & MC_CMDDELIMITER & vPlngWeight
        strCmd = strCmd & MC_CMDDELIMITER & vPlngColorIndex
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdSetBorder")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Writes the position number before the text, the order lcmdSetHeader reads them.
    ''' </summary>
    Public Function putCmdSetHeader(ByRef rPudtRpt As z0repInfo, ByVal vPlngPos As Integer, ByVal vPstrValue As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : SETHEADERコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPos: 書込位置
        ' 　　　: vPstrValue：書込文字列
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SETHEADER
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPos
        strCmd = strCmd + MC_CMDDELIMITER + vPstrValue
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdSetHeader")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Same layout as putCmdSetHeader, replayed through lcmdSetFooter.
    ''' </summary>
    Public Function putCmdSetFooter(ByRef rPudtRpt As z0repInfo, ByVal vPlngPos As Integer, ByVal vPstrValue As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : SETFOOTERコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPos : 書込位置
        ' 　　　: vPstrValue：書込文字列
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SETFOOTER
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPos
        strCmd = strCmd + MC_CMDDELIMITER + vPstrValue
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdSetFooter")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' The column is written as plain digits and read back by lcmdVPageBreak.
    ''' </summary>
    Public Function putCmdVPageBreak(ByRef rPudtRpt As z0repInfo, ByVal vPlngPosCol As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : VPAGEBREAKコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPosCol：改列位置
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_VPAGEBREAK
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosCol
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdVPageBreak")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' The row is written as plain digits and read back by lcmdHPageBreak.
    ''' </summary>
    Public Function putCmdHPageBreak(ByRef rPudtRpt As z0repInfo, ByVal vPlngPosRow As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : HPAGEBREAKコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPosRow：改列位置
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_HPAGEBREAK
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosRow
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdHPageBreak")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Writes only the template header and detail row ranges. The page count and break rows are
    ''' worked out at replay, from the destination sheet as it is at that point.
    ''' </summary>
    Public Function putCmdFormatNormal(ByRef rPudtRpt As z0repInfo, ByVal vPlngHedStartRow As Integer, ByVal vPlngHedEndRow As Integer,
                                       ByVal vPlngMeiStartRow As Integer, ByVal vPlngMeiEndRow As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : FORMATNORMALコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngHedStartRow：ヘッダ 開始行
        ' 　　　: vPlngHedEndRow：ヘッダ 終端行
        ' 　　　: vPlngMeiStartRow：明細 開始行
        ' 　　　: vPlngMeiEndRow：明細 終端行
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_FORMATNORMAL
        strCmd = strCmd & MC_CMDDELIMITER & vPlngHedStartRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngHedEndRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngMeiStartRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngMeiEndRow
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdFormatNormal")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Destination rectangle first, then template rectangle, each as start row, start column, end
    ''' row and end column.
    ''' </summary>
    Public Function putCmdFormatSpecial(ByRef rPudtRpt As z0repInfo, ByVal vPlngDstStartRow As Integer, ByVal vPlngDstStartCol As Integer,
                                        ByVal vPlngDstEndRow As Integer, ByVal vPlngDstEndCol As Integer,
                                        ByVal vPlngSrcStartRow As Integer, ByVal vPlngSrcStartCol As Integer,
                                        ByVal vPlngSrcEndRow As Integer, ByVal vPlngSrcEndCol As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : FORMATSPECIALコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngDstStartRow：書式コピー範囲 出力開始行
        ' 　　　: vPlngDstStartCol：書式コピー範囲 出力開始列
        ' 　　　: vPlngDstEndRow：書式コピー範囲 出力終端行
        ' 　　　: vPlngDstEndCol：書式コピー範囲 出力終端列
        ' 　　　: vPlngSrcStartRow：書式コピー範囲 原本開始行
        ' 　　　: vPlngSrcStartCol：書式コピー範囲 原本開始列
        ' 　　　: vPlngSrcEndRow：書式コピー範囲 原本終端行
        ' 　　　: vPlngSrcEndCol：書式コピー範囲 原本終端列
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_FORMATSPECIAL
        strCmd = strCmd & MC_CMDDELIMITER & vPlngDstStartRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngDstStartCol
        strCmd = strCmd & MC_CMDDELIMITER & vPlngDstEndRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngDstEndCol
        strCmd = strCmd & MC_CMDDELIMITER & vPlngSrcStartRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngSrcStartCol
        strCmd = strCmd & MC_CMDDELIMITER & vPlngSrcEndRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngSrcEndCol
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdFormatSpecial")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Destination rows first, then template rows, as lcmdFormatSpecialRow reads them.
    ''' </summary>
    Public Function putCmdFormatSpecialRow(ByRef rPudtRpt As z0repInfo, ByVal vPlngDstStartRow As Integer, ByVal vPlngDstEndRow As Integer,
                                        ByVal vPlngSrcStartRow As Integer, ByVal vPlngSrcEndRow As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : FORMATSPECIALROWコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngDstStartRow：書式コピー範囲 出力開始行
        ' 　　　: vPlngDstEndRow：書式コピー範囲 出力終端行
        ' 　　　: vPlngSrcStartRow：書式コピー範囲 原本開始行
        ' 　　　: vPlngSrcEndRow：書式コピー範囲 原本終端行
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_FORMATSPECIALROW
        strCmd = strCmd & MC_CMDDELIMITER & vPlngDstStartRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngDstEndRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngSrcStartRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngSrcEndRow
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdFormatSpecialRow")
        Resume ExitHandler
    End Function

    ' --------------------------------------------------
    ' 機能  : MERGECELLSコマンド書込
    ' 返り値: 0=正常 8=続行不可
    ' 引数  : rPudtrpt：レポート情報
    ' 　　　: vPlngStartRow：マージ開始位置（行）
    ' 　　　: vPlngStartCol：マージ開始位置（列）
    ' 　　　: vPlngMergeRowSize: マージ行数
    ' 　　　: vPlngMergeColSize: マージ列数
    ' 備考  : 
    ' --------------------------------------------------
    Public Function putCmdMergeCells(ByRef rPudtRpt As z0repInfo, ByVal vPlngStartRow As Integer, ByVal vPlngStartCol As Integer, ByVal vPlngMergeRowSize As Integer, ByVal vPlngMergeColSize As Integer) As Boolean
        ' Writes start row, start column, row count and column count, the order lcmdMergeCells
        ' reads them.
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_MERGECELLS
        strCmd = strCmd & MC_CMDDELIMITER & vPlngStartRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngStartCol
        strCmd = strCmd & MC_CMDDELIMITER & vPlngMergeRowSize
        strCmd = strCmd & MC_CMDDELIMITER & vPlngMergeColSize
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdMergeCells")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Destination columns first, then template columns, as lcmdFormatSpecialCol reads them.
    ''' </summary>
    Public Function putCmdFormatSpecialCol(ByRef rPudtRpt As z0repInfo, ByVal vPlngDstStartCol As Integer,
                                        ByVal vPlngDstEndCol As Integer, ByVal vPlngSrcStartCol As Integer, ByVal vPlngSrcEndCol As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : FORMATSPECIALCOLコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngDstStartCol：書式コピー範囲 出力開始列
        ' 　　　: vPlngDstEndCol：書式コピー範囲 出力終端列
        ' 　　　: vPlngSrcStartCol：書式コピー範囲 原本開始列
        ' 　　　: vPlngSrcEndCol：書式コピー範囲 原本終端列
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_FORMATSPECIALCOL
        strCmd = strCmd & MC_CMDDELIMITER & vPlngDstStartCol
        strCmd = strCmd & MC_CMDDELIMITER & vPlngDstEndCol
        strCmd = strCmd & MC_CMDDELIMITER & vPlngSrcStartCol
        strCmd = strCmd & MC_CMDDELIMITER & vPlngSrcEndCol
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdFormatSpecialCol")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Produces one workbook per data number within one application session and one open template.
    ''' For each index it initialises a destination, replays that command file, saves, prints when
    ''' blnOutput is True, and closes. The first failing step jumps to the cleanup below, and the
    ''' remaining data numbers are not processed.
    ''' </summary>
    Public Function doPrint(ByRef rPudtRpt As z0repInfo, Optional ByVal blnOutput As Boolean = True) As Boolean
        ' --------------------------------------------------
        ' 機能  : 帳票作成実行
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: blnOutput：出力の要否
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngIdx As Integer

        On Error GoTo ErrorHandler

        ' アプリケーション起動
        If Not Me.lcmdInitApp(rPudtRpt) Then
            GoTo ExitHandler
        End If

        ' 原本オープン
        If Not Me.lcmdOpenSrc(rPudtRpt) Then
            GoTo ExitHandler
        End If

        ' 出力ファイルごとの繰り返し
        For lngIdx = 0 To (rPudtRpt.lngDatCount - 1)
            If Not Me.lcmdInitDst(rPudtRpt, lngIdx) Then        ' 出力初期化
                GoTo ExitHandler
            End If
            If Not Me.lcommandLoop(rPudtRpt, lngIdx) Then       ' コマンド実行
                GoTo ExitHandler
            End If
            If Not Me.lcmdSaveDst(rPudtRpt, lngIdx) Then        ' 出力保存
                GoTo ExitHandler
            End If
            If blnOutput Then
                If Not Me.lcmdPrintDst(rPudtRpt, lngIdx) Then   ' 出力印刷
                    GoTo ExitHandler
                End If
            End If
            ' Closing here also resets blnOpenDst, so the next data number's NEWPAGE starts a new
            ' workbook.
            Call Me.lcmdCloseDst(rPudtRpt, lngIdx)              ' 出力クローズ
        Next

        ' 原本クローズ
        Call Me.lcmdCloseSrc(rPudtRpt)

        ' アプリケーション終了
        Call Me.lcmdTermApp(rPudtRpt)

        Return True
ExitHandler:
        ' A failed step still closes the workbooks and ends the application.
        Call Me.lcmdCloseDst(rPudtRpt, lngIdx)
        Call Me.lcmdCloseSrc(rPudtRpt)
        Call Me.lcmdTermApp(rPudtRpt)
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "doPrint")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Gathers all data numbers into one workbook: the destination is initialised once with index
    ''' 0, and every command file is replayed into it in order. It is then saved and printed once,
    ''' with no blnOutput switch. Sheets from different data numbers stay distinct because
    ''' lcmdNewPage names each one after its data number plus one.
    ''' </summary>
    Public Function doPrintSet(ByRef rPudtRpt As z0repInfo) As Boolean
        ' --------------------------------------------------
        ' 機能  : 帳票作成実行
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngIdx As Integer

        On Error GoTo ErrorHandler

        ' アプリケーション起動
        If Not Me.lcmdInitApp(rPudtRpt) Then
            GoTo ExitHandler
        End If

        ' 原本オープン
        If Not Me.lcmdOpenSrc(rPudtRpt) Then
            GoTo ExitHandler
        End If

        ' 出力初期化
        If Not Me.lcmdInitDst(rPudtRpt, 0) Then
            GoTo ExitHandler
        End If

        ' 出力ファイルごとの繰り返し
        For lngIdx = 0 To (rPudtRpt.lngDatCount - 1)
            If Not Me.lcommandLoop(rPudtRpt, lngIdx) Then       ' コマンド実行
                GoTo ExitHandler
            End If
        Next

        ' 出力保存
        If Not Me.lcmdSaveDst(rPudtRpt, 0) Then
            GoTo ExitHandler
        End If

        ' 出力印刷
        If Not Me.lcmdPrintDst(rPudtRpt, 0) Then
            GoTo ExitHandler
        End If

        ' 出力クローズ
        Call Me.lcmdCloseDst(rPudtRpt, 0)

        ' 原本クローズ
        Call Me.lcmdCloseSrc(rPudtRpt)

        ' アプリケーション終了
        Call Me.lcmdTermApp(rPudtRpt)

        Return True
ExitHandler:
        ' A failed step still closes the workbooks and ends the application.
        Call Me.lcmdCloseDst(rPudtRpt, 0)
        Call Me.lcmdCloseSrc(rPudtRpt)
        Call Me.lcmdTermApp(rPudtRpt)
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "doPrintSet")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Builds the combined workbook like doPrintSet, but instead of printing it either shows the
    ''' result (blnOutput True) or closes it (blnOutput False). The template is closed before the
    ''' display step, and every path ends the application with vPblnQuit False.
    ''' </summary>
    Public Function doPreview(ByRef rPudtRpt As z0repInfo, Optional ByVal blnOutput As Boolean = True) As Boolean
        ' --------------------------------------------------
        ' 機能  : 帳票プレビュー実行
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: blnOutput：出力の要否
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngIdx As Integer

        On Error GoTo ErrorHandler

        ' アプリケーション起動
        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdInitApp()")
        If Not Me.lcmdInitApp(rPudtRpt) Then
            GoTo ExitHandler
        End If

        ' 原本オープン
        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdOpenSrc()")
        If Not Me.lcmdOpenSrc(rPudtRpt) Then
            GoTo ExitHandler
        End If

        ' 出力初期化

        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdInitDst(" & (0).ToString() & ")")
        If Not Me.lcmdInitDst(rPudtRpt, 0) Then
            GoTo ExitHandler
        End If

        ' 出力ファイルごとの繰り返し
        For lngIdx = 0 To (rPudtRpt.lngDatCount - 1)
            z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcommandLoop(" & lngIdx.ToString() & ")")
            If Not Me.lcommandLoop(rPudtRpt, lngIdx) Then       ' コマンド実行
                GoTo ExitHandler
            End If
        Next

        ' 出力保存
        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdSaveDst(" & (0).ToString() & ")")
        If Not Me.lcmdSaveDst(rPudtRpt, 0) Then
            GoTo ExitHandler
        End If

        ' When blnOutput is True, this method does not close the destination on success; it stays
        ' open through the display step.
        If Not blnOutput Then
            ' 出力クローズ
            z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdCloseDst(" & (0).ToString() & ")")
            Call Me.lcmdCloseDst(rPudtRpt, 0)
        End If

        ' 原本クローズ
        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdCloseSrc()")
        Call Me.lcmdCloseSrc(rPudtRpt)

        If blnOutput Then
            ' アプリケーション表示
            z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdShowApp()")
            ' The comparison is exact and case-sensitive: only pdf goes to lcmdShowPdf, while PDF
            ' or any other value goes to lcmdShowApp.
            If "pdf".Equals(rPudtRpt.strOutputFormat) Then
                If Not Me.lcmdShowPdf(rPudtRpt, 0) Then
                    GoTo ExitHandler
                End If
            Else
                If Not Me.lcmdShowApp(rPudtRpt) Then
                    GoTo ExitHandler
                End If
            End If

        End If

        ' アプリケーション終了
        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdTermApp()")
        Call Me.lcmdTermApp(rPudtRpt, False)

        ' Assigning the function name instead of using Return lets execution fall through into
        ' ExitHandler. There, the cleanup is skipped on success, and the final log line runs on
        ' both paths.
        doPreview = True
ExitHandler:
        ' A failed step still closes the workbooks and ends the application.
        If Not doPreview Then
            Call Me.lcmdCloseDst(rPudtRpt, 0)
            Call Me.lcmdCloseSrc(rPudtRpt)
            Call Me.lcmdTermApp(rPudtRpt, False)
        End If
        z0logger.debug(rPudtRpt.strPID & ",doPreview() = " & doPreview.ToString())
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "doPreview")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' The prefix takes effect at replay, when lcmdSetDstPrefix stores it in strPrefixDst, not when
    ''' this line is written.
    ''' </summary>
    Public Function putCmdSetDstPrefix(ByRef rPudtRpt As z0repInfo, ByVal vPstrPrefixDst As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : SETDSTPREFIXコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPstrPrefixDst：出力ファイル接頭辞
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SETDSTPREFIX
        strCmd = strCmd + MC_CMDDELIMITER + vPstrPrefixDst
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdSetDstPrefix")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Reads the same row, column, value layout as SETVALUE and passes field 3 as text, so its
    ''' format is whatever sSetBgcolor accepts.
    ''' </summary>
    Private Function lcmdSetBgcolor(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : セルの背景色設定
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(書込み位置・書込み値)
        ' 備考  : 
        ' --------------------------------------------------
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer
        Dim strValue As String

        On Error GoTo ErrorHandler

        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))
        strValue = rPstrParam(3)

        If Not Me.MclsApp.sSetBgcolor(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, strValue) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "lcmdSetBgcolor")
        Resume ExitHandler
    End Function

    Public Function setFilename(ByVal rPudtRpt As z0repInfo, ByVal vPstrFileName As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : 元ファイル名を設定する
        ' 引数  : rPudtRpt：レポート情報
        ' 引数  : vPstrFileName：元ファイル名
        ' 備考  : 追加
        ' --------------------------------------------------
        On Error GoTo ErrorHandler

        rPudtRpt.strFilename = vPstrFileName
        Return True

ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "setFilename")
        Resume ExitHandler

    End Function ' setFilename
    ''' <summary>
    ''' Writes the seven fields lcmdAddImage reads: anchor row and column, x and y offsets, width
    ''' and height, and the image path last.
    ''' </summary>
    Public Function putCmdAddImage(ByRef rPudtRpt As z0repInfo, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal dbl_add_x As Double, ByVal dbl_add_y As Double, ByVal dbl_size_x As Double, ByVal dbl_size_y As Double, ByVal str_imageFilename As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : CmdAddImageコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPosRow，vPlngPosCol：書込位置行・列
        ' 　　　: dbl_add_x, dbl_add_y：位置座標
        ' 　　　: dbl_size_x, dbl_size_y：サイズ
        ' 　　　: str_imageFilename：イメージファイルパス
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_ADDIMAGE
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosCol
        strCmd = strCmd & MC_CMDDELIMITER & dbl_add_x
        strCmd = strCmd & MC_CMDDELIMITER & dbl_add_y
        strCmd = strCmd & MC_CMDDELIMITER & dbl_size_x
        strCmd = strCmd & MC_CMDDELIMITER & dbl_size_y
        strCmd = strCmd + MC_CMDDELIMITER + str_imageFilename
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdAddImage")
        Resume ExitHandler
    End Function
    ''' <summary>
    ''' vPstrFlg must be exactly 1 for lcmdShowImage to show the picture at replay; any other text
    ''' hides it.
    ''' </summary>
    Public Function putCmdShowImage(ByRef rPudtRpt As z0repInfo, ByVal vPstrId As String, ByVal vPstrFlg As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : CmdShowImageコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: String str_id,
        ' 　　　: String str_boolean
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SHOWIMAGE
        strCmd = strCmd + MC_CMDDELIMITER + vPstrId
        strCmd = strCmd + MC_CMDDELIMITER + vPstrFlg
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdAddImage")
        Resume ExitHandler
    End Function
    ''' <summary>
    ''' Only the path is written here. The existence check and the copy into the work folder happen
    ''' at replay in lcmdAddOle, so the file must still exist when the report is built.
    ''' </summary>
    Public Function putCmdAddOle(ByRef rPudtRpt As z0repInfo, ByVal vPlngPosRow As Integer, ByVal vPlngPosCol As Integer, ByVal dbl_add_x As Double, ByVal dbl_add_y As Double, ByVal dbl_size_x As Double, ByVal dbl_size_y As Double, ByVal str_imageFilename As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : CmdAddOleコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPlngPosRow，vPlngPosCol：書込位置行・列
        ' 　　　: dbl_add_x, dbl_add_y：位置座標
        ' 　　　: dbl_size_x, dbl_size_y：サイズ
        ' 　　　: str_imageFilename：Oleファイルパス
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_ADDOLE
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosRow
        strCmd = strCmd & MC_CMDDELIMITER & vPlngPosCol
        strCmd = strCmd & MC_CMDDELIMITER & dbl_add_x
        strCmd = strCmd & MC_CMDDELIMITER & dbl_add_y
        strCmd = strCmd & MC_CMDDELIMITER & dbl_size_x
        strCmd = strCmd & MC_CMDDELIMITER & dbl_size_y
        strCmd = strCmd + MC_CMDDELIMITER + str_imageFilename
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdAddOle")
        Resume ExitHandler
    End Function
    ''' <summary>
    ''' Replayed by lcmdSetSheetPrefix, which hands the line to lcmdPageName, so the result matches
    ''' putCmdPageName.
    ''' </summary>
    Public Function putCmdSetSheetPrefix(ByRef rPudtRpt As z0repInfo, ByVal vPstrPrefixSheet As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : SETSHEETPREFIXコマンド書込
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtrpt：レポート情報
        ' 　　　: vPstrPrefixSheet：出力シート接頭辞
        ' 備考  : 
        ' --------------------------------------------------
        Dim strCmd As String

        On Error GoTo ErrorHandler

        strCmd = MC_CMD_SETSHEETPREFIX
        strCmd = strCmd + MC_CMDDELIMITER + vPstrPrefixSheet
        Me.cmdPrintLine(rPudtRpt.objFileCmd, strCmd)

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "putCmdSetSheetPrefix")
        Resume ExitHandler
    End Function
    ''' <summary>
    ''' Passes the same fields to lcmdPageName. A failure there is logged under that method's name
    ''' and only comes back here as False.
    ''' </summary>
    Private Function lcmdSetSheetPrefix(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' --------------------------------------------------
        ' 機能  : SETSHEETPREFIX コマンド関数
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：１(依存しない)
        ' 　　　: rPstrParam：装飾(接頭詞指定)
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler
        ' lcmdPageNameと同一機能なので
        ' 仕様変更時リスクを避けるため移譲する
        If Not Me.lcmdPageName(rPudtRpt, vPlngPageNo, rPstrParam) Then
            Exit Function
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "lcmdSetSheetPrefix")
        Resume ExitHandler
    End Function
    ''' <summary>
    ''' Opens the PDF for data number vPlngPageNo in the program Windows associates with its
    ''' extension. The name is taken from rPudtRpt(vPlngPageNo), with each .xlsx replaced by .pdf
    ''' case-sensitively: R1_00000001.xlsx becomes R1_00000001.pdf, and a name without .xlsx stays
    ''' unchanged.
    ''' </summary>
    Private Function lcmdShowPdf(ByRef rPudtRpt As z0repInfo, ByVal vPlngPageNo As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : PDFを表示する
        ' 返り値: 0=正常 8=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngPageNo：データ番号
        ' 備考  : 
        ' --------------------------------------------------
        On Error GoTo ErrorHandler

        ' 出力ファイル名からPDFファイル名を求める
        Dim strFileName As String = rPudtRpt(vPlngPageNo).Replace(".xlsx", ".pdf")

        '関連アプリのパス取得
        Dim sb As New System.Text.StringBuilder(1024)
        ' FindExecutable, the Windows shell function, writes the associated program's path into
        ' sb, which is given a 1024-character buffer. The file name is then passed in quotes so a
        ' path with spaces arrives as one argument.
        FindExecutable(strFileName, Nothing, sb)

        'デフォルトのアプリケーションで開く
        System.Diagnostics.Process.Start(sb.ToString(), """" & strFileName & """")

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdShowPdf")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Returns the message ErrAction stored last, or Nothing if no error has been trapped on this
    ''' instance. A False caused by an MclsApp call without an exception leaves it unchanged.
    ''' </summary>
    Public Function getLastError() As String
        Return Me.MstrLastError
    End Function
End Class

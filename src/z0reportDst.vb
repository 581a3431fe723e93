Partial Class z0report
    Private Function lcmdInitDst(ByRef rPudtRpt As z0repInfo, ByVal vPlngDatNo As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : 出力初期化
        ' 返り値: True=正常 False=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngDatNo：データ番号
        ' 備考  : 出力ファイルは開かない。最初のNEWPAGEが原本から新規作成する
        ' --------------------------------------------------
        On Error GoTo ErrorHandler

        rPudtRpt.objDst = Nothing
        rPudtRpt.blnOpenDst = False

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdInitDst")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' The name is &lt;path&gt;&lt;filename&gt;.&lt;ext&gt; when the filename command set one, else
    ''' lgetFilenameDst's, made now so that a replayed SETDSTPREFIX counts. It is kept as
    ''' strFilenameDst of the data index. For the output format "pdf" the PDF is written next to it.
    ''' </summary>
    Private Function lcmdSaveDst(ByRef rPudtRpt As z0repInfo, ByVal vPlngDatNo As Integer) As Boolean
        ' --------------------------------------------------
        ' 機能  : 出力ファイル保存
        ' 返り値: True=正常 False=続行不可
        ' 引数  : rPudtRpt：レポート情報
        ' 　　　: vPlngDatNo：データ番号
        ' 備考  : 
        ' --------------------------------------------------
        Dim strFilename As String

        On Error GoTo ErrorHandler

        If rPudtRpt.strFilename <> "" Then
            strFilename = rPudtRpt.strPathDst + rPudtRpt.strFilename + "." + Me.MstrFileExt
        Else
            strFilename = Me.lgetFilenameDst(rPudtRpt, vPlngDatNo)
        End If
        rPudtRpt.strFilenameDst(vPlngDatNo) = strFilename

        If Not Me.MclsApp.sSaveFile(rPudtRpt.udtApp, rPudtRpt.objDst, strFilename) Then
            Exit Function
        End If
        If "pdf".Equals(rPudtRpt.strOutputFormat) Then
            If Not Me.MclsApp.sExportPdf(rPudtRpt.udtApp, rPudtRpt.objDst, strFilename.Replace(".xlsx", ".pdf")) Then
                Exit Function
            End If
        End If

        Return True
ExitHandler:
        Exit Function
ErrorHandler:
        Call ErrAction(rPudtRpt, "CmdSaveDst")
        Resume ExitHandler
    End Function
End Class

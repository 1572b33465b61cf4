' Exports one company's master tables and unsent sales detail from Oracle into tab-separated
' Shift-JIS text files, sends them with WinSCP, then marks the exported sales as sent and stores
' processed dates in one SNAME parameter row. fncVAL_Execute drives every step: for each selected
' section a Get* function builds a SELECT string, fncSQL_DataTable_EXEC loads its result into the
' shared mDBTable, and CreateCsv writes that same table to a fixed file name, so each load must be
' written out before the next query replaces it. The caller fills the public fields first,
' including an already open connection in mcnnMate, the company code, the mode, the section
' switches, the directories and the WinSCP settings. After a successful upload, UPDATE statements
' built by UpdateUrtz_ValSendFlag and the two UpdateSNAME functions run through fncsql_write_Exec,
' and the local files are then moved into a monthly BackUp folder.
Option Explicit On
' System.Data.OracleClient 非推奨のため、Oracle.DataAccess.Clientに変更

Imports System.IO
Imports Oracle.DataAccess.Client
Imports clsCommDB
Imports Microsoft.VisualBasic.FileIO
Imports System.Text

''' <summary>
''' The public fields form the interface of the class: the caller sets them and then calls
''' fncVAL_Execute, which in batch mode overwrites mintChk, mintFlg, mintTenpo and both date fields
''' itself.
''' </summary>
Public Class mclsVAL
    '----------------------------------------------------------------
    'メンバー変数
    '----------------------------------------------------------------

    Public mcnnMate As New OracleConnection
    ''' <summary>
    ''' Holds the transaction of the most recent fncsql_write_Exec call; each call replaces it with
    ''' a new one begun on mcnnMate, which must already be open.
    ''' </summary>
    Public mtrnOracle As OracleTransaction
    ''' <summary>
    ''' In the shown code this object is used only for writing log lines, both progress messages and
    ''' the SQL text of failed statements.
    ''' </summary>
    Public mobjcommDB As New clsCommDB.mclsCommDB
    ''' <summary>
    ''' Company code; it is concatenated as a number into the WHERE clause or join of every query
    ''' and update, so all reads and writes are limited to this one company.
    ''' </summary>
    Public mintKaisya As Integer

    Public mlngSub As Long
    ''' <summary>
    ''' Only the value BATCH ("1") selects batch behaviour; any other string, including ONLINE and
    ''' Nothing, takes the online branches that read the screen criteria arrays.
    ''' </summary>
    Public mstrProcMode As String    '処理モード

    '----VAL----
    Public mintChk() As Integer         'チェックボックス
    ''' <summary>
    ''' Online date ranges as yyyyMMdd numbers, read in pairs: indexes 0 and 1 for products by
    ''' update date, 2 and 3 for customers by update date, 4 and 5 for the sales date range. Batch
    ''' mode never reads it.
    ''' </summary>
    Public mlngDate() As Long           'テーブル区分項目抽出条件
    ''' <summary>
    ''' Online code ranges: indexes 0 and 1 bound the product code, 2 and 3 the customer code; they
    ''' are used when the matching mintBtn entry is not 1.
    ''' </summary>
    Public mlngCd() As Long             '商品・顧客・会員コード
    ''' <summary>
    ''' Online filter choice: mintBtn(0) = 1 filters products by update date, otherwise by code, and
    ''' mintBtn(2) does the same for customers. fncVAL_Execute, GetSyohin, GetKmf and ChkKmf each
    ''' read these entries, so they must not change during a run.
    ''' </summary>
    Public mintBtn() As Integer         '商品抽出条件ラジオ
    ''' <summary>
    ''' Store codes for the online sales export; String.Join turns them into the IN list of GetUrtz
    ''' and UpdateUrtz_ValSendFlag, so at least one element is needed for valid SQL. Batch mode
    ''' resets it to one element and its SQL ignores the list.
    ''' </summary>
    Public mintTenpo() As Integer         '店舗選択
    ''' <summary>
    ''' Upload switch: only when it is 1 are the files sent, the flags and SNAME updated and the
    ''' files moved to backup; any other value leaves the written files in mstrLocalDir. Batch mode
    ''' forces 1.
    ''' </summary>
    Public mintFlg As Integer

    ''' <summary>
    ''' Path of the WinSCP program started by UploadFile; it runs as a console process and only its
    ''' exit code decides success.
    ''' </summary>
    Public mstrWinSCP_Path As String
    ''' <summary>
    ''' Working directory of the WinSCP process, so relative script and log names resolve from here.
    ''' </summary>
    Public mstrWorkDir As String
    ''' <summary>
    ''' First of the values after /parameter, followed by the remote directory, the local directory
    ''' and the *.txt mask; the script receives them by position.
    ''' </summary>
    Public mstrWinSCPAcct As String
    ''' <summary>
    ''' Remote target directory, passed as the second script parameter and also written to the log
    ''' before the upload.
    ''' </summary>
    Public mstrRemoteDir As String
    ''' <summary>
    ''' Local folder where every export file is written, from which the *.txt files are uploaded,
    ''' and under which BackUp\yyyyMM is created for the moved files.
    ''' </summary>
    Public mstrLocalDir As String
    ''' <summary>
    ''' Script file for WinSCP, passed with /script=.
    ''' </summary>
    Public mstrScr_Nm As String
    ''' <summary>
    ''' Log file for WinSCP, passed with /log= and named in this program's log when the exit code is
    ''' not zero.
    ''' </summary>
    Public mstrLogFilNm As String
    Public mstrScrPg_Nm As String
    Public mstrPassPhrase As String

    ''' <summary>
    ''' Last processed date for products and customers as an integer yyyyMMdd. fncVAL_Execute
    ''' advances it by one day on entry and, in batch mode, uses it as the lower bound of the
    ''' KOSDATE range.
    ''' </summary>
    Public mintS_DateBfr As Integer

    ''' <summary>
    ''' Works like mintS_DateBfr but for the sales export: after the one-day advance it becomes the
    ''' lower S_DATE bound in batch mode.
    ''' </summary>
    Public mintS_DateBfr2 As Integer

    Public mintBackUpSpan As Integer

    ''' <summary>
    ''' Comma separated DKUBN codes inserted unquoted into an IN list of GetUrtz; that subquery is
    ''' always part of the statement, so the list needs at least one value even when mintUriageKbn
    ''' is 0.
    ''' </summary>
    Public mstrDataKbn As String

    Public mstrNkubn1 As String     'チェックサム区分
    Public mstrNkubn2 As String     '値引区分

    ''' <summary>
    ''' 0 takes each slip's amount from DATA3 of its DKUBN 0 rows; any other value takes DATA1
    ''' summed over the DKUBN codes in mstrDataKbn.
    ''' </summary>
    Public mintUriageKbn As Integer     '売上区分（上代換算）

    ''' <summary>
    ''' Each of these ten names, when not blank after Trim, is written into GetKmf as a KMF column
    ''' (A.&lt;name&gt;) for COL43 to COL52 in order; a blank one gives an empty column. They are
    ''' read with .Trim(), so none may be Nothing when the customer section runs.
    ''' </summary>
    Public mstrZoku101 As String    'KMF 属性1（SEIEKI_NO）
    Public mstrZoku102 As String    'KMF 属性2（BNAME）
    Public mstrZoku103 As String    'KMF 属性3（BCODE）
    Public mstrZoku104 As String    'KMF 属性4（POSTNO）
    Public mstrZoku105 As String    'KMF 属性5（SEIBETU）
    Public mstrZoku106 As String    'KMF 属性6（BIRTHDAY）
    Public mstrZoku107 As String    'KMF 属性7（REPOT）
    Public mstrZoku108 As String    'KMF 属性8（ITAKU_CD）
    Public mstrZoku109 As String    'KMF 属性9（NENREI）
    Public mstrZoku110 As String    'KMF 属性10（KBN）

    Private mobjVAL_UploadDt As DataTable
    Private mobjTenpoDt As DataTable

    ''' <summary>
    ''' Single result buffer shared by every query: fncSQL_DataTable_EXEC fills it, CreateCsv reads
    ''' it, and fncVAL_Execute resets it before returning.
    ''' </summary>
    Public mDBTable As New DataTable

    ''' <summary>
    ''' One command object reused for every read and write; each call overwrites its CommandText and
    ''' Connection before executing.
    ''' </summary>
    Private mcmdMate As New OracleCommand
    ''' <summary>
    ''' Reader from the latest ExecuteReader call; DataTable.Load consumes it into mDBTable.
    ''' </summary>
    Private mdrdMate As OracleDataReader

    ''' <summary>
    ''' Program id passed to the error log together with the failing SQL text.
    ''' </summary>
    Private Const mstrPGMID As String = "clsVAL"

    Private Const ONLINE As String = "0"    'オンライン起動
    ''' <summary>
    ''' Compared with mstrProcMode throughout; ONLINE is declared but the code only ever tests for
    ''' BATCH.
    ''' </summary>
    Private Const BATCH As String = "1"     'バッチ起動

    ''' <summary>
    ''' Together with SW_P_S1 and the company code, identifies the single SNAME row written by
    ''' UpdateSNAME and UpdateSNAME2.
    ''' </summary>
    Public Const SW_P_M998 As Integer = 998     'PARAMETERテーブル SW_P_M(主キー値)
    Public Const SW_P_S1 As Integer = 1          'PARAMETERテーブル SW_P_A(CSV出力より発生した増減理由)

    ''' <summary>
    ''' MAIN value of the district name entries in SNAME; used by GetSname and by the SNAME join in
    ''' GetKmf. Declared without As, so its type comes from the integer literal.
    ''' </summary>
    Public Const CHIKU = 90    'その他名(地区)

    '----------------------------------------------------------------
    '機能      :    VAL処理呼出 関数
    '返り値    :　　True = 正常終了,False = 異常終了
    '機能　　　:
    '
    '備考      :
    '             :
    '
    '----------------------------------------------------------------
    Public Function fncVAL_Execute() As Boolean

        ' Result of the latest query or write; every section reuses it, so it must be tested right
        ' after each call.
        Dim blnRet As Boolean = False
        ' Set by any failed query or database write; the remaining sections still run, and at the
        ' end it turns the return value to False. A failed file write alone does not set it.
        Dim blnErr As Boolean = False
        ' Set when the sales query or its file fails; it stops the SENDFLAG and VALUE2 updates, so
        ' those store-days stay unsent and are exported again next time.
        Dim blnUriageErr As Boolean = False    '売上データ 取得・ファイル作成失敗

        ' Stays False unless the Try block reaches its end with blnErr still False.
        Dim blnReturn As Boolean = False
        ' Counts the main section files actually written; zero skips the whole upload and backup
        ' block. The customer error file is not counted.
        Dim intDataCnt As Integer
        ' These two hold either dates or codes, depending on the section and the filter choice,
        ' and each section that uses them assigns both again.
        Dim lngProcDateF As Long    'FROM日付
        Dim lngProcDateT As Long    'TO日付
        ' Business date as yyyyMMdd, which moves to the new day only at noon; it is the upper
        ' bound of every batch range and the value written to SNAME VALUE1.
        Dim lngSysDate As Long
        Dim strChkNm As String
        Dim strBackUpFile As String
        Dim strBackUpDir As String
        Dim strDate As String
        ' The *.txt mask, set inside the upload block and reused there by the backup loop.
        Dim strFileArry As String()

        Dim dteDate As Date

        '1.開始------------------------------------------------------

        Try
            ' Batch runs select all eleven sections (indexes 0 to 10) and force the upload.
            If (mstrProcMode = BATCH) Then
                ' ALL
                mintChk = {1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1}
                mintFlg = 1

            End If

            'データ事Vシフト用
            strDate = mintS_DateBfr
            ' Cleared to 0 before parsing, so a stored value that is not a valid 8-digit date
            ' leaves the lower bound at 0 instead of the old value; for example 0 has one
            ' character and stays 0.
            mintS_DateBfr = Nothing

            ' Only an 8-character value can be yyyyMMdd; shorter or negative numbers skip the
            ' advance.
            If strDate.Length = 8 Then
                ' Inserts slashes so IsDate and the implicit Date conversion read the digits as
                ' year, month and day.
                strDate = strDate.Substring(0, 4) & "/" & strDate.Substring(4, 2) & "/" & strDate.Substring(6, 2)
                ' Rejects digit strings that are not real dates, such as month 13 or day 32,
                ' leaving the field at 0.
                If IsDate(strDate) Then
                    dteDate = strDate
                    ' AddDays rolls over month and year ends; the formatted string is converted
                    ' back to Integer on assignment. The result is the first day not yet
                    ' processed.
                    mintS_DateBfr = Format(dteDate.AddDays(+1), "yyyyMMdd")
                End If
            End If

            strDate = mintS_DateBfr2
            ' Same parse and one-day advance for the sales start date; an invalid value leaves it
            ' at 0.
            mintS_DateBfr2 = Nothing

            If strDate.Length = 8 Then
                strDate = strDate.Substring(0, 4) & "/" & strDate.Substring(4, 2) & "/" & strDate.Substring(6, 2)
                If IsDate(strDate) Then
                    dteDate = strDate
                    mintS_DateBfr2 = Format(dteDate.AddDays(+1), "yyyyMMdd")
                End If
            End If

            'システム日付の取得
            'システム日付(A営業日切替1200)以外
            If CInt(Format(Now, "HHmm")) < 1200 Then
                ' Before 12:00 the business day is still the previous day: at 09:30 the HHmm text
                ' is 0930, CInt gives 930, 930 < 1200, so yesterday's date is used.
                lngSysDate = CInt(Format(Now.AddDays(-1), "yyyyMMdd"))
            Else
                ' From 12:00 onward the calendar date of the run is used.
                lngSysDate = CInt(Format(Now, "yyyyMMdd"))
            End If

            '2 店舗

            If (mintChk(0) = 1) Then
                ' Every master section has the same shape: query, check for rows, write the file,
                ' count it. A query failure sets blnErr; an empty result writes nothing and is not
                ' an error.
                mobjcommDB.psbログ出力("clsVAL , 店舗マスタ：データ取得")
                ' CreateCsv below reads mDBTable, so it must run before the next section's query
                ' replaces the table.
                blnRet = fncSQL_DataTable_EXEC(GetTenpo())

                If blnRet = True Then
                    If 0 < mDBTable.Rows.Count Then
                        mobjcommDB.psbログ出力("clsVAL , 店舗マスタ：ファイル作成")
                        ' Fixed file name per section; CreateCsv opens it with FileMode.Create, so
                        ' an existing file of that name is overwritten.
                        If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "tenpo.txt")) Then
                            intDataCnt = intDataCnt + 1
                        Else
                            ' A file write failure is only logged: it does not set blnErr, and the
                            ' run can still return True.
                            mobjcommDB.psbログ出力("clsVAL , 店舗マスタ：ファイル作成 失敗")
                        End If
                    End If

                Else
                    mobjcommDB.psbログ出力("clsVAL , 店舗マスタ：データ取得 失敗")
                    blnErr = True
                End If
            End If

            '3 部門（M_大分類）
            If (mintChk(1) = 1) Then
                mobjcommDB.psbログ出力("clsVAL , 部門(M_大分類)マスタ：データ取得")
                ' The section labelled 部門(M_大分類) reads the DBNRI table through GetDBunri.
                blnRet = fncSQL_DataTable_EXEC(GetDBunri())

                If blnRet = True Then
                    If 0 < mDBTable.Rows.Count Then
                        mobjcommDB.psbログ出力("clsVAL , 部門(M_大分類)マスタ：ファイル作成")
                        If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "bumon.txt")) Then
                            intDataCnt = intDataCnt + 1
                        Else
                            mobjcommDB.psbログ出力("clsVAL , 部門(M_大分類)マスタ：ファイル作成 失敗")
                        End If
                    End If

                Else
                    mobjcommDB.psbログ出力("clsVAL , 部門(M_大分類)マスタ：データ取得 失敗")
                    blnErr = True
                End If
            End If

            '4 大分類（M_分類）
            If (mintChk(2) = 1) Then
                mobjcommDB.psbログ出力("clsVAL , 大分類(M_分類)マスタ：データ取得")
                ' The section labelled 大分類(M_分類) reads the BUNRI table through GetBunri.
                blnRet = fncSQL_DataTable_EXEC(GetBunri())

                If blnRet = True Then
                    If 0 < mDBTable.Rows.Count Then
                        mobjcommDB.psbログ出力("clsVAL , 大分類(M_分類)マスタ：ファイル作成")
                        If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "daibunrui.txt")) Then
                            intDataCnt = intDataCnt + 1
                        Else
                            mobjcommDB.psbログ出力("clsVAL , 大分類(M_分類)マスタ：ファイル作成 失敗")
                        End If
                    End If

                Else
                    mobjcommDB.psbログ出力("clsVAL , 大分類(M_分類)マスタ：データ取得 失敗")
                    blnErr = True
                End If
            End If

            '5 中分類（M_部門）
            If (mintChk(3) = 1) Then

                mobjcommDB.psbログ出力("clsVAL , 中分類(M_部門)マスタ：データ取得")
                ' The section labelled 中分類(M_部門) reads the BUMON table through GetBumon.
                blnRet = fncSQL_DataTable_EXEC(GetBumon())

                If blnRet = True Then
                    If 0 < mDBTable.Rows.Count Then
                        mobjcommDB.psbログ出力("clsVAL , 中分類(M_部門)マスタ：ファイル作成")
                        If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "chuubunrui.txt")) Then
                            intDataCnt = intDataCnt + 1
                        Else
                            mobjcommDB.psbログ出力("clsVAL , 中分類(M_部門)マスタ：ファイル作成 失敗")
                        End If
                    End If

                Else
                    mobjcommDB.psbログ出力("clsVAL , 中分類(M_部門)マスタ：データ取得 失敗")
                    blnErr = True
                End If
            End If

            '6 特売（M_企画）
            If (mintChk(4) = 1) Then

                mobjcommDB.psbログ出力("clsVAL , 特売(M_企画)マスタ：データ取得")
                ' Promotion headers from TOKNM, one line per store and promotion code.
                blnRet = fncSQL_DataTable_EXEC(GetToknm())

                If blnRet = True Then
                    If 0 < mDBTable.Rows.Count Then
                        mobjcommDB.psbログ出力("clsVAL , 特売(M_企画)マスタ：ファイル作成")
                        If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "kikaku.txt")) Then
                            intDataCnt = intDataCnt + 1
                        Else
                            mobjcommDB.psbログ出力("clsVAL , 特売(M_企画)マスタ：ファイル作成 失敗")
                        End If
                    End If

                Else
                    mobjcommDB.psbログ出力("clsVAL , 特売(M_企画)マスタ：データ取得 失敗")
                    blnErr = True
                End If
            End If

            '7 仕入先

            If (mintChk(5) = 1) Then

                mobjcommDB.psbログ出力("clsVAL , 仕入先マスタ：データ取得")
                ' Supplier master from SIIRE, written to shiiresaki.txt.
                blnRet = fncSQL_DataTable_EXEC(GetSiire())

                If blnRet = True Then
                    If 0 < mDBTable.Rows.Count Then
                        mobjcommDB.psbログ出力("clsVAL , 仕入先マスタ：ファイル作成")
                        If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "shiiresaki.txt")) Then
                            intDataCnt = intDataCnt + 1
                        Else
                            mobjcommDB.psbログ出力("clsVAL , 仕入先マスタ：ファイル作成 失敗")
                        End If
                    End If

                Else
                    mobjcommDB.psbログ出力("clsVAL , 仕入先マスタ：データ取得 失敗")
                    blnErr = True
                End If
            End If

            '8 メーカー

            If (mintChk(6) = 1) Then
                mobjcommDB.psbログ出力("clsVAL , メーカーマスタ：データ取得")
                ' Maker master from MAKER, written to maker.txt.
                blnRet = fncSQL_DataTable_EXEC(GetMaker())

                If blnRet = True Then
                    If 0 < mDBTable.Rows.Count Then
                        mobjcommDB.psbログ出力("clsVAL , メーカーマスタ：ファイル作成")
                        If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "maker.txt")) Then
                            intDataCnt = intDataCnt + 1
                        Else
                            mobjcommDB.psbログ出力("clsVAL , メーカーマスタ：ファイル作成 失敗")
                        End If
                    End If

                Else
                    mobjcommDB.psbログ出力("clsVAL , メーカーマスタ：データ取得 失敗")
                    blnErr = True
                End If
            End If

            'その他名

            If (mintChk(7) = 1) Then
                mobjcommDB.psbログ出力("clsVAL , その他名(M_地区)マスタ：データ取得")
                ' District names from SNAME where MAIN equals CHIKU; the customer file looks up
                ' the same rows for its district column.
                blnRet = fncSQL_DataTable_EXEC(GetSname())

                If blnRet = True Then
                    If 0 < mDBTable.Rows.Count Then
                        mobjcommDB.psbログ出力("clsVAL , その他名(M_地区)マスタ：ファイル作成")
                        If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "chiku.txt")) Then
                            intDataCnt = intDataCnt + 1
                        Else
                            mobjcommDB.psbログ出力("clsVAL , その他名(M_地区)マスタ：ファイル作成 失敗")
                        End If
                    End If

                Else
                    mobjcommDB.psbログ出力("clsVAL , その他名(M_地区)マスタ：データ取得 失敗")
                    blnErr = True
                End If
            End If

            '9 商品マスタ

            If (mintChk(8) = 1) Then
                'ファイル出力
                strChkNm = "更新日 :"

                ' Batch products: rows changed from the day after the last processed date up to
                ' the business date.
                If (mstrProcMode = BATCH) Then
                    lngProcDateF = mintS_DateBfr
                    lngProcDateT = lngSysDate
                Else
                    ' Online products: the radio choice picks an update-date range or a
                    ' product-code range; both go into the same From/To variables and GetSyohin
                    ' decides which column they filter.
                    If mintBtn(0) = 1 Then
                        strChkNm = "rdbUpdDate2"
                        lngProcDateF = mlngDate(0)
                        lngProcDateT = mlngDate(1)
                    Else
                        strChkNm = "rdbSCd"
                        lngProcDateF = mlngCd(0)
                        lngProcDateT = mlngCd(1)
                    End If
                End If

                ' Logs one value when both bounds are equal, otherwise the range: From 100 and To
                ' 100 log "100", From 100 and To 200 log "100～200".
                mobjcommDB.psbログ出力("clsVAL , 商品マスタ抽出条件 " & strChkNm & "：" & CStr(IIf(lngProcDateF = lngProcDateT, lngProcDateF, lngProcDateF & "～" & lngProcDateT)))
                mobjcommDB.psbログ出力("clsVAL , 商品マスタ：データ取得")

                ' The Long bounds are converted to decimal text for the String parameters and
                ' concatenated into the SQL.
                blnRet = fncSQL_DataTable_EXEC(GetSyohin(lngProcDateF, lngProcDateT))

                If blnRet = True Then
                    If 0 < mDBTable.Rows.Count Then
                        mobjcommDB.psbログ出力("clsVAL , 商品マスタ：ファイル作成")
                        If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "plu.txt")) Then
                            intDataCnt = intDataCnt + 1
                        Else
                            mobjcommDB.psbログ出力("clsVAL , 商品マスタ：ファイル作成 失敗")
                        End If
                    End If

                Else
                    mobjcommDB.psbログ出力("clsVAL , 商品マスタ：データ取得 失敗")
                    blnErr = True
                End If

            End If

            '10 顧客マスタ

            If (mintChk(9) = 1) Then
                'ファイル出力
                strChkNm = "更新日 :"

                If (mstrProcMode = BATCH) Then
                    ' Batch customers use the same bounds as batch products.
                    lngProcDateF = mintS_DateBfr
                    lngProcDateT = lngSysDate
                Else

                    ' mintBtn(2) is the customer filter choice, and GetKmf and ChkKmf read the
                    ' same entry to build their WHERE clause.
                    If mintBtn(2) = 1 Then
                        strChkNm = "rdbUpdDate"
                        lngProcDateF = mlngDate(2)
                        lngProcDateT = mlngDate(3)
                    Else
                        strChkNm = "rdbCCd"
                        lngProcDateF = mlngCd(2)
                        lngProcDateT = mlngCd(3)
                    End If
                End If

                mobjcommDB.psbログ出力("clsVAL , 顧客マスタ抽出条件 " & strChkNm & "：" & CStr(IIf(lngProcDateF = lngProcDateT, lngProcDateF, lngProcDateF & "～" & lngProcDateT)))
                mobjcommDB.psbログ出力("clsVAL , 顧客マスタ：データ取得")

                ' The customer rows and the error rows below use the same bounds, so the error
                ' file covers the same customers as kokyaku.txt.
                blnRet = fncSQL_DataTable_EXEC(GetKmf(lngProcDateF, lngProcDateT))

                If blnRet = True Then
                    If 0 < mDBTable.Rows.Count Then
                        ' The error check runs only after kokyaku.txt has been written; when the
                        ' customer query returns no rows, no error file is made either.
                        If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "kokyaku.txt")) Then
                            intDataCnt = intDataCnt + 1

                            'TYMD,NYUKAI の8以外のデータを抽出
                            blnRet = fncSQL_DataTable_EXEC(ChkKmf(lngProcDateF, lngProcDateT))

                            If blnRet = True Then
                                If 0 < mDBTable.Rows.Count Then
                                    ' Written without an extension so the *.txt upload mask skips
                                    ' it; it is renamed to kokyakuerr.txt only after the upload
                                    ' and then moved to backup. A write failure here is only
                                    ' logged.
                                    If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "kokyakuerr")) Then
                                    Else
                                        mobjcommDB.psbログ出力("clsVAL , 顧客マスタ：エラーファイル作成 失敗")

                                    End If
                                End If
                            Else
                                mobjcommDB.psbログ出力("clsVAL , 顧客マスタ：エラーデータ取得 失敗")
                                ' A failed error query sets blnErr even though kokyaku.txt was
                                ' already written and will still be sent.
                                blnErr = True
                            End If
                        Else
                            mobjcommDB.psbログ出力("clsVAL , 顧客マスタ：ファイル作成 失敗")
                        End If
                    End If

                Else
                    mobjcommDB.psbログ出力("clsVAL , 顧客マスタ：データ取得 失敗")
                    blnErr = True
                End If
            End If


            '11 取引履歴取得・ファイル出力

            If (mintChk(10) = 1) Then
                If (mstrProcMode = BATCH) Then
                    ' Batch sales ignore the store list; the one-element array only keeps
                    ' String.Join valid.
                    ReDim mintTenpo(0)
                    ' Batch sales start from their own advanced date and end at the business date.
                    lngProcDateF = mintS_DateBfr2
                    lngProcDateT = lngSysDate
                Else
                    ' Online sales use the screen date range together with the stores in
                    ' mintTenpo.
                    lngProcDateF = mlngDate(4)
                    lngProcDateT = mlngDate(5)
                End If

                mobjcommDB.psbログ出力("clsVAL , 売上データ抽出条件 " & CStr(IIf(lngProcDateF = lngProcDateT, lngProcDateF, lngProcDateF & "～" & lngProcDateT)))
                mobjcommDB.psbログ出力("clsVAL , 売上データ：データ取得")

                ' String.Join of {1, 2, 5} gives "1,2,5" for the IN list.
                blnRet = fncSQL_DataTable_EXEC(GetUrtz(String.Join(",", mintTenpo), lngProcDateF, lngProcDateT))

                If blnRet = True Then
                    If 0 < mDBTable.Rows.Count Then
                        mobjcommDB.psbログ出力("clsVAL , 売上データ：ファイル作成")
                        If CreateCsv(My.Computer.FileSystem.CombinePath(mstrLocalDir, "uriagemeisai.txt")) Then
                            intDataCnt = intDataCnt + 1
                        Else
                            mobjcommDB.psbログ出力("clsVAL , 売上データ：ファイル作成 失敗")
                            ' A write failure blocks the send flag update but does not set blnErr.
                            blnUriageErr = True
                        End If
                    End If
                Else
                    mobjcommDB.psbログ出力("clsVAL , 売上データ：データ取得 失敗")
                    blnErr = True
                    blnUriageErr = True
                End If
            End If

            '対象ファイルが1件以上の場合、以下の処理を行う
            If intDataCnt > 0 Then
                ' Without mintFlg = 1 the files stay in mstrLocalDir: there is no upload, no flag
                ' or SNAME update and no backup.
                If (mintFlg = 1) Then
                    'ファイル送信 local → remote
                    mobjcommDB.psbログ出力("clsVAL , 対象ファイル：" & mstrLocalDir)
                    ' Set here and reused by the backup loop below, which also runs only inside
                    ' this block.
                    strFileArry = New String() {"*.txt"}

                    ' This loop only logs names; it lists every top-level .txt file in the folder,
                    ' which can include files this run did not write.
                    For Each strFile As String In My.Computer.FileSystem.GetFiles(mstrLocalDir, FileIO.SearchOption.SearchTopLevelOnly, strFileArry)

                        Dim fInfo As System.IO.FileInfo
                        fInfo = My.Computer.FileSystem.GetFileInfo(strFile)
                        mobjcommDB.psbログ出力("clsVAL , ファイル名：" & fInfo.Name)
                    Next

                    mobjcommDB.psbログ出力("clsVAL , ファイル送信 Local→Remote：" & mstrLocalDir & "→" & mstrRemoteDir)

                    ' UploadFile waits for WinSCP to exit and returns True only for exit code 0.
                    If UploadFile() Then
                        mobjcommDB.psbログ出力("clsVAL , ファイル送信：成功")

                        ' The range is rebuilt with exactly the rules used for the export above,
                        ' so that the same store-days are marked as sent. Nothing is marked when
                        ' the sales query or its file failed.
                        If mintChk(10) = 1 And Not blnUriageErr Then
                            If (mstrProcMode = BATCH) Then
                                ReDim mintTenpo(0)
                                lngProcDateF = mintS_DateBfr2
                                lngProcDateT = lngSysDate
                            Else
                                lngProcDateF = mlngDate(4)
                                lngProcDateT = mlngDate(5)
                            End If

                            '送信フラグ更新
                            mobjcommDB.psbログ出力("clsVAL , 売上合計TR：送信フラグ 更新")

                            ' This runs only after a successful upload, so a failed upload leaves
                            ' SENDFLAG at 0 for the next run. It also runs when the sales query
                            ' returned no rows and no file was made.
                            If Not fncsql_write_Exec(UpdateUrtz_ValSendFlag(String.Join(",", mintTenpo), lngProcDateF, lngProcDateT)) Then
                                ' A failed flag update sets blnErr, but the VALUE2 update below
                                ' still runs.
                                mobjcommDB.psbログ出力("clsVAL , 売上合計TR：送信フラグ 更新失敗")
                                blnErr = True
                            End If

                            ' Stores the end of the sales range in SNAME VALUE2; it runs even when
                            ' the flag update failed, and in online mode as well.
                            If Not fncsql_write_Exec(Me.UpdateSNAME2(lngProcDateT.ToString())) Then
                                mobjcommDB.psbログ出力("clsVAL , SNAME：M:998 S:1 更新失敗")
                                blnErr = True
                            End If

                        End If


                        ' Only batch runs with products or customers selected record the business
                        ' date in VALUE1; online runs leave VALUE1 unchanged.
                        If mintChk(8) = 1 Or mintChk(9) = 1 Then
                            If (mstrProcMode = BATCH) Then
                                lngProcDateT = lngSysDate

                                'ジョブ管理　処理実行区分 更新
                                mobjcommDB.psbログ出力("clsVAL , SNAME：M:998 S:1 更新")

                                ' A failure here only sets blnErr; files are still backed up
                                ' below.
                                If Not fncsql_write_Exec(UpdateSNAME(lngSysDate.ToString())) Then
                                    mobjcommDB.psbログ出力("clsVAL , SNAME：M:998 S:1 更新失敗")
                                    blnErr = True
                                End If
                            End If
                        End If

                    Else
                        ' An upload failure skips every database update, so the sales stay unsent;
                        ' the files are still moved to backup below.
                        mobjcommDB.psbログ出力("clsVAL , ファイル送信：失敗")
                        blnErr = True

                    End If

                    ' Renamed after the upload, so the error file is kept in the backup but never
                    ' sent. If a kokyakuerr.txt already exists, RenameFile throws and the outer
                    ' Catch returns False before the backup step.
                    If My.Computer.FileSystem.FileExists(My.Computer.FileSystem.CombinePath(mstrLocalDir, "kokyakuerr")) Then
                        My.Computer.FileSystem.RenameFile(My.Computer.FileSystem.CombinePath(mstrLocalDir, "kokyakuerr"), "kokyakuerr.txt")
                    End If
                    mobjcommDB.psbログ出力("clsVAL , 対象ファイルをBackUpディレクトリへ移動")
                    ' The backup folder is BackUp\yyyyMM under the local folder, one per month of
                    ' the run time.
                    strBackUpDir = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CombinePath(mstrLocalDir, "BackUp"), Now.ToString("yyyyMM"))
                    mobjcommDB.psbログ出力("clsVAL , BackUpディレクトリ " & strBackUpDir)

                    ' Created on the first run of each month; later runs reuse it.
                    If Not My.Computer.FileSystem.DirectoryExists(strBackUpDir) Then
                        My.Computer.FileSystem.CreateDirectory(strBackUpDir)
                    End If

                    For Each strFile As String In My.Computer.FileSystem.GetFiles(mstrLocalDir, FileIO.SearchOption.SearchTopLevelOnly, strFileArry)

                        Dim fInfo As System.IO.FileInfo
                        fInfo = My.Computer.FileSystem.GetFileInfo(strFile)
                        ' Prefixing the run time keeps names unique across runs: plu.txt moved at
                        ' 10:15:30 gets a name of the form yyyyMMdd101530_plu.txt.
                        strBackUpFile = Now.ToString("yyyyMMddHHmmss") & "_" & fInfo.Name
                        ' MoveFile removes the file from mstrLocalDir, so the next run's *.txt
                        ' mask no longer finds it.
                        My.Computer.FileSystem.MoveFile(strFile, My.Computer.FileSystem.CombinePath(strBackUpDir, strBackUpFile))

                        mobjcommDB.psbログ出力("clsVAL , BackUpファイル " & strBackUpFile)
                    Next

                    mobjcommDB.psbログ出力("clsVAL , VAL連携処理:End")

                End If
            Else


                ' Nothing is uploaded and no database value changes; blnErr still decides the
                ' return value.
                mobjcommDB.psbログ出力("clsVAL , 該当データなし")

            End If

            ' Any query or write failure from any section ends here, even when files were sent.
            If blnErr = True Then
                mobjcommDB.psbログ出力("clsVAL , 異常終了")
            Else

                blnReturn = True

            End If

        Catch objException As Exception
            '例外が発生した時の処理
            mobjcommDB.psbログ出力("clsVAL , clsVAL_Upload,Execute Exception発生:" & objException.Message)
            ' Any exception ends the run with False; updates already committed by
            ' fncsql_write_Exec stay committed.
            blnReturn = False
        End Try

        '使用資源解放
        If mDBTable Is Nothing = False Then
            ' Reset removes rows and columns, so no result is kept between calls.
            mDBTable.Reset()
        End If

        Return blnReturn

    End Function

    ''----------------------------------------------------------------
    ''機能      :店舗
    ''返り値    :取得SQL文
    ''機能　　　:
    ''引数      :
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function GetTenpo() As String

        ' Starts as Nothing; VB's += on a String treats Nothing as an empty string, so the first
        ' append works.
        Dim strSQL As String = Nothing

        strSQL += " SELECT" & vbCrLf
        ' CreateCsv looks columns up by the names COL01, COL02 and so on in order, so every query
        ' here must alias its columns with consecutive two-digit names starting at COL01.
        strSQL += "         CD AS COL01" & vbCrLf
        strSQL += "        ,NVL(NM , ' ')  AS COL02" & vbCrLf
        ' The store name is written twice, in COL02 and COL03.
        strSQL += "        ,NVL(NM , ' ')  AS COL03" & vbCrLf
        strSQL += "        ,0 AS COL04" & vbCrLf
        strSQL += "        ,0 AS COL05" & vbCrLf
        strSQL += "        ,0 AS COL06" & vbCrLf
        ' Running number 1, 2, 3 ... in store code order, matching the ORDER BY below.
        strSQL += "        ,ROW_NUMBER() OVER (ORDER BY CD) AS COL07" & vbCrLf
        strSQL += "        ,0 AS COL08" & vbCrLf
        strSQL += " FROM    TENPO" & vbCrLf

        ' The company code is inserted as a number literal.
        strSQL += " WHERE  KAISYA = " & mintKaisya

        strSQL += " ORDER BY CD"

        Return strSQL

    End Function

    ''----------------------------------------------------------------
    ''機能      :商品
    ''返り値    :取得SQL文
    ''機能　　　:
    ''引数      :
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function GetSyohin(fromText As String, toText As String) As String

        Dim strSQL As String = Nothing

        ' The outer select formats 31 columns from subquery A, which unions real product rows with
        ' one pseudo product per department.
        strSQL += " SELECT" & vbCrLf
        ' The JAN column is always 0 in this file.
        strSQL += "         0 AS COL01" & vbCrLf                                         'JANコード
        ' The same product code fills COL02 and COL03.
        strSQL += "        ,NVL(A.CD  ,0) AS COL02" & vbCrLf                             'インスの商品コード
        strSQL += "        ,NVL(A.CD  ,0) AS COL03" & vbCrLf                             '店の商品コード
        ' TRANSLATE swaps each ASCII apostrophe for the full-width one; A.NM was already converted
        ' in the subquery, so repeating it changes nothing.
        strSQL += "        ,TRANSLATE(NVL(A.NM , ' '), '''', '’') AS COL04" & vbCrLf     '商品名漢字
        strSQL += "        ,A.MAKER AS COL05" & vbCrLf                                   '自社コード
        strSQL += "        ,TRANSLATE(NVL(A.MAKER_NM , ' '), '''', '’') AS COL06" & vbCrLf                                  '自社名
        strSQL += "        ,'' AS COL07" & vbCrLf                                       'ベンダーコード
        strSQL += "        ,NVL(A.BUMON  ,0) AS COL08" & vbCrLf                          '部門コード
        ' One department value is used for both COL08 and COL09.
        strSQL += "        ,NVL(A.BUMON  ,0) AS COL09" & vbCrLf                          '大分類コード
        strSQL += "        ,NVL(A.CLASS  ,0) AS COL10" & vbCrLf                          '中分類コード
        strSQL += "        ,NVL(A.DKINS  ,0) AS COL11" & vbCrLf                          '価格1
        strSQL += "        ,NVL(A.UKINS  ,0) AS COL12" & vbCrLf                          '価格2
        strSQL += "        ,NVL(A.SIIRE1  ,0) AS COL13" & vbCrLf                         '仕入先コード
        strSQL += "        ,''  AS COL14" & vbCrLf                                      'メーカーコード
        strSQL += "        ,'' AS COL15" & vbCrLf                                       '棚番1
        strSQL += "        ,'' AS COL16" & vbCrLf                                       '棚番2
        strSQL += "        ,'' AS COL17" & vbCrLf                                       'カード区分
        ' Constant 1 for every row.
        strSQL += "        ,1 AS COL18" & vbCrLf                                       'PLU区分=1・外貨保存=0
        strSQL += "        ,NVL(A.REPOT  ,0) AS COL19" & vbCrLf                         '本部コード
        strSQL += "        ,'' AS COL20" & vbCrLf                                       '特売名称
        strSQL += "        ,'' AS COL21" & vbCrLf                                       '特売開始日
        strSQL += "        ,'' AS COL22" & vbCrLf                                       '特売終了日
        strSQL += "        ,'' AS COL23" & vbCrLf                                       'ポイント加算額
        strSQL += "        ,'' AS COL24" & vbCrLf                                       'ポイント利用額
        strSQL += "        ,'' AS COL25" & vbCrLf                                       '商品提供者
        strSQL += "        ,'' AS COL26" & vbCrLf                                       '商品発信日
        strSQL += "        ,'' AS COL27" & vbCrLf                                       '発信事業所コード
        strSQL += "        ,'' AS COL28" & vbCrLf                                       'レシート印字
        strSQL += "        ,'' AS COL29" & vbCrLf                                       'ポイント有無
        strSQL += "        ,'' AS COL30" & vbCrLf                                       '明細発生禁止フラグ
        ' DELDATE was already collapsed to 0 or 1 in the subquery, so COL31 is only ever 0 or 1.
        strSQL += "        ,NVL(A.DELDATE, 0) AS COL31" & vbCrLf                        '削除フラグ
        strSQL += " FROM" & vbCrLf


        strSQL += "(" & vbCrLf
        strSQL += " SELECT" & vbCrLf
        strSQL += "         NVL(C.CD  ,0) AS CD" & vbCrLf
        strSQL += "        ,TRANSLATE(NVL(C.NM , ' '), '''', '’') AS NM" & vbCrLf
        strSQL += "        ,C.MAKER AS MAKER" & vbCrLf
        strSQL += "        ,TRANSLATE(NVL(D.NM , ' '), '''', '’') AS MAKER_NM" & vbCrLf
        strSQL += "        ,NVL(E.BUMON  ,0) AS BUMON" & vbCrLf
        strSQL += "        ,NVL(C.DKINS  ,0) AS DKINS" & vbCrLf
        strSQL += "        ,NVL(C.UKINS  ,0) AS UKINS" & vbCrLf
        strSQL += "        ,NVL(C.SIIRE1  ,0) AS SIIRE1" & vbCrLf
        strSQL += "        ,NVL(C.CLASS  ,0) AS CLASS" & vbCrLf
        strSQL += "        ,NVL(C.REPOT  ,0) AS REPOT" & vbCrLf
        ' DELDATE 0 or NULL gives 0; any other value gives 1.
        strSQL += "        ,CASE WHEN NVL(C.DELDATE, 0) = 0 THEN 0" & vbCrLf
        strSQL += "                                         ELSE 1" & vbCrLf
        strSQL += "         END AS DELDATE" & vbCrLf
        strSQL += " FROM" & vbCrLf
        strSQL += "(" & vbCrLf
        ' Subquery E: one row per company and product code, whatever number of stores hold it;
        ' MIN(D.CD) picks the lowest store code holding the product and MAX(B.BUMON) the highest
        ' department value among its rows.
        strSQL += " SELECT" & vbCrLf
        strSQL += "         NVL(B.KAISYA,  0)   AS KAISYA" & vbCrLf
        strSQL += "        ,NVL(MIN(D.CD) ,0)   AS TENPO" & vbCrLf
        strSQL += "        ,NVL(B.CD      ,0)   AS CD" & vbCrLf
        strSQL += "        ,NVL(MAX(B.BUMON) ,0)   AS BUMON" & vbCrLf
        strSQL += " FROM    SYOHN B" & vbCrLf
        ' The INNER JOIN drops product rows whose store code has no TENPO row.
        strSQL += "INNER JOIN TENPO D" & vbCrLf
        strSQL += " ON     (D.CD  = B.TENPO)" & vbCrLf

        strSQL += " WHERE   B.KAISYA = " & mintKaisya

        ' Batch always filters the update date with BETWEEN.
        If (mstrProcMode = BATCH) Then
            strSQL += " AND B.KOSDATE BETWEEN " & fromText & " AND " & toText & vbCrLf
        Else
            ' Online: mintBtn(0) chooses update date or product code; equal bounds use "=", which
            ' matches the same rows as BETWEEN with equal ends.
            If mintBtn(0) = 1 Then
                If fromText = toText Then
                    strSQL += " AND B.KOSDATE = " & fromText & vbCrLf
                Else
                    strSQL += " AND B.KOSDATE BETWEEN " & fromText & " AND " & toText & vbCrLf
                End If
            Else
                If fromText = toText Then
                    strSQL += " AND B.CD = " & fromText & vbCrLf
                Else
                    strSQL += " AND B.CD BETWEEN " & fromText & " AND " & toText & vbCrLf
                End If
            End If
        End If

        ' Grouping by company and code is what makes E hold one row per product.
        strSQL += "GROUP BY B.KAISYA, B.CD" & vbCrLf
        strSQL += ") E" & vbCrLf


        ' Rejoins SYOHN on the chosen lowest store to take that store's name, prices, supplier and
        ' other fields; the LEFT join keeps the code even without a match.
        strSQL += "LEFT OUTER JOIN SYOHN C" & vbCrLf
        strSQL += " ON     (C.KAISYA = E.KAISYA" & vbCrLf
        strSQL += " AND     C.TENPO = E.TENPO" & vbCrLf
        strSQL += " AND     C.CD = E.CD)" & vbCrLf

        ' LEFT join, so a product without a MAKER row still appears with a blank maker name.
        strSQL += "LEFT OUTER JOIN MAKER D" & vbCrLf
        strSQL += " ON     (C.KAISYA = D.KAISYA" & vbCrLf
        strSQL += " AND     C.MAKER = D.CD)" & vbCrLf

        ' Department pseudo rows are appended with no date or code filter, so every plu.txt
        ' includes all departments of the company.
        strSQL += "UNION ALL" & vbCrLf
        strSQL += " SELECT" & vbCrLf
        ' Pseudo product code: department 12 gives 9990000000000 + 120 = 9990000000120.
        strSQL += "         9990000000000 + F.CD * 10 AS CD" & vbCrLf
        ' The name is "部門_" followed by the department name.
        strSQL += "        ,CONCAT('部門_', NVL(F.NM, ' '))   AS NM" & vbCrLf
        strSQL += "        ,0   AS MAKER" & vbCrLf
        strSQL += "        ,' '  AS MAKER_NM" & vbCrLf
        ' The unqualified CD here is the department code of BUMON F.
        strSQL += "        ,CD  AS BUMON" & vbCrLf
        strSQL += "        ,0 AS DKINS" & vbCrLf
        strSQL += "        ,0 AS UKINS" & vbCrLf
        strSQL += "        ,0 AS SIIRE1" & vbCrLf
        strSQL += "        ,0 AS CLASS" & vbCrLf
        strSQL += "        ,0 AS REPOT" & vbCrLf
        strSQL += "        ,0 AS DELDATE" & vbCrLf
        strSQL += " FROM    BUMON F" & vbCrLf

        strSQL += " WHERE   KAISYA = " & mintKaisya

        strSQL += ") A" & vbCrLf
        ' Both parts of the union are sorted together by the final code.
        strSQL += "ORDER BY A.CD"

        Return strSQL

    End Function

    ''----------------------------------------------------------------
    ''機能      :特売・企画
    ''返り値    :取得SQL文
    ''機能　　　:
    ''引数      :
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function GetToknm() As String

        Dim strSQL As String = Nothing

        strSQL += " SELECT" & vbCrLf
        strSQL += "         TENPO AS COL01" & vbCrLf
        strSQL += "        ,CD AS COL02" & vbCrLf
        ' Constant 1 for every promotion row.
        strSQL += "        ,1 AS COL03" & vbCrLf
        strSQL += "        ,NVL(NM , ' ') AS COL04" & vbCrLf
        ' Oracle treats a SUBSTR start of 0 as 1, so the first four characters are the year and an
        ' 8-character yyyyMMdd value becomes yyyy-MM-dd; a shorter value gives a malformed string
        ' rather than an error.
        strSQL += "        ,SUBSTR(STRDATE, 0, 4) || '-' || SUBSTR(STRDATE, 5, 2) || '-'  || SUBSTR(STRDATE, 7, 2) AS COL05" & vbCrLf
        strSQL += "        ,SUBSTR(ENDDATE, 0, 4) || '-' || SUBSTR(ENDDATE, 5, 2) || '-'  || SUBSTR(ENDDATE, 7, 2) AS COL06" & vbCrLf
        strSQL += " FROM    TOKNM" & vbCrLf

        strSQL += " WHERE  KAISYA = " & mintKaisya

        ' Sorted by store first, then promotion code.
        strSQL += " ORDER BY TENPO, CD" & vbCrLf

        Return strSQL
    End Function

    ''----------------------------------------------------------------
    ''機能      :部門
    ''返り値    :取得SQL文
    ''機能　　　:
    ''        　　:
    ''引数      :
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function GetBumon() As String

        Dim strSQL As String = Nothing

        strSQL += " SELECT " & vbCrLf
        ' The classification files share one layout: code, GRUP, name, an empty column and a
        ' running number in code order.
        strSQL += "         CD AS COL01" & vbCrLf
        strSQL += "        ,GRUP AS COL02" & vbCrLf
        strSQL += "        ,NVL(NM , ' ') AS COL03" & vbCrLf
        strSQL += "        ,'' AS COL04" & vbCrLf
        strSQL += "        ,ROW_NUMBER() OVER (ORDER BY CD) AS COL05" & vbCrLf
        strSQL += " FROM    BUMON" & vbCrLf


        strSQL += " WHERE  KAISYA = " & mintKaisya

        strSQL += " ORDER BY CD"

        Return strSQL
    End Function

    ''----------------------------------------------------------------
    ''機能      :大分類
    ''返り値    :取得SQL文
    ''機能　　　:
    ''        　　:
    ''引数      :
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function GetBunri() As String

        Dim strSQL As String = Nothing

        strSQL += " SELECT" & vbCrLf
        ' Same layout as GetBumon, read from BUNRI.
        strSQL += "         CD AS COL01" & vbCrLf
        strSQL += "        ,GRUP AS COL02" & vbCrLf
        strSQL += "        ,NVL(NM , ' ') AS COL03" & vbCrLf
        strSQL += "        ,'' AS COL04" & vbCrLf
        strSQL += "        ,ROW_NUMBER() OVER (ORDER BY CD) AS COL05" & vbCrLf
        strSQL += " FROM    BUNRI" & vbCrLf
        strSQL += " WHERE  KAISYA = " & mintKaisya
        strSQL += " ORDER BY CD"

        Return strSQL

    End Function

    ''----------------------------------------------------------------
    ''機能      :部門(M_大分類)
    ''返り値    :取得SQL文
    ''機能　　　:
    ''        　　:
    ''引数      :
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function GetDBunri() As String

        Dim strSQL As String = Nothing

        strSQL += " SELECT " & vbCrLf
        strSQL += "         CD AS COL01" & vbCrLf
        ' COL02 is fixed at 0 here, where GetBumon and GetBunri output GRUP.
        strSQL += "        ,0 AS COL02" & vbCrLf
        strSQL += "        ,NVL(NM , ' ') AS COL03" & vbCrLf
        strSQL += "        ,'' AS COL04" & vbCrLf
        strSQL += "        ,ROW_NUMBER() OVER (ORDER BY CD) AS COL05" & vbCrLf
        strSQL += " FROM    DBNRI" & vbCrLf


        strSQL += " WHERE  KAISYA = " & mintKaisya

        strSQL += " ORDER BY CD" & vbCrLf

        Return strSQL
    End Function

    ''----------------------------------------------------------------
    ''機能      :仕入先
    ''返り値    :取得SQL文
    ''機能　　　:
    ''        　　:
    ''引数      :
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function GetSiire() As String

        Dim strSQL As String = Nothing

        strSQL += " SELECT " & vbCrLf
        strSQL += "         CD AS COL01" & vbCrLf
        strSQL += "        ,NVL(NM, ' ') AS COL02" & vbCrLf
        ' KANA has no NVL; a NULL reaches CreateCsv as DBNull and is written as an empty field.
        strSQL += "        ,KANA AS COL03" & vbCrLf
        strSQL += "        ,0 AS COL04" & vbCrLf
        strSQL += "        ,0 AS COL05" & vbCrLf
        strSQL += "        ,0 AS COL06" & vbCrLf
        strSQL += "        ,0 AS COL07" & vbCrLf
        strSQL += " FROM    SIIRE" & vbCrLf

        strSQL += " WHERE  KAISYA = " & mintKaisya

        strSQL += " ORDER BY CD" & vbCrLf

        Return strSQL
    End Function

    ''----------------------------------------------------------------
    ''機能      :メーカー
    ''返り値    :取得SQL文
    ''機能　　　:
    ''        　　:
    ''引数      :
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function GetMaker() As String

        Dim strSQL As String = Nothing

        strSQL += " SELECT " & vbCrLf
        ' Same seven-column layout as the supplier file, read from MAKER.
        strSQL += "         CD AS COL01" & vbCrLf
        strSQL += "        ,NVL(NM, ' ') AS COL02" & vbCrLf
        strSQL += "        ,KANA AS COL03" & vbCrLf
        strSQL += "        ,0 AS COL04" & vbCrLf
        strSQL += "        ,0 AS COL05" & vbCrLf
        strSQL += "        ,0 AS COL06" & vbCrLf
        strSQL += "        ,0 AS COL07" & vbCrLf
        strSQL += " FROM    MAKER" & vbCrLf

        strSQL += " WHERE  KAISYA = " & mintKaisya

        strSQL += " ORDER BY CD" & vbCrLf

        Return strSQL
    End Function

    ''----------------------------------------------------------------
    ''機能      :その他名 地区
    ''返り値    :取得SQL文
    ''機能　　　:
    ''        　　:
    ''引数      :
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Public Function GetSname() As String

        Dim strSQL As String = Nothing

        strSQL += " SELECT " & vbCrLf
        ' SUB, name and VALUE1 of each district entry of the company.
        strSQL += "         SUB AS COL01" & vbCrLf
        strSQL += "        ,NVL(NM, ' ') AS COL02" & vbCrLf
        strSQL += "        ,VALUE1 AS COL03" & vbCrLf
        strSQL += "        ,0 AS COL04" & vbCrLf
        strSQL += "        ,0 AS COL05" & vbCrLf
        strSQL += " FROM    SNAME" & vbCrLf
        strSQL += " WHERE KAISYA = " & mintKaisya & vbCrLf
        strSQL += " AND   MAIN = " & CHIKU & vbCrLf
        strSQL += " ORDER BY MAIN" & vbCrLf

        Return strSQL
    End Function

    ''----------------------------------------------------------------
    ''機能      :顧客 生年月日
    ''返り値    :取得SQL文
    ''機能　　　:
    ''引数      :対象年月
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function ChkKmf(fromText As String, toText As String) As String
        Dim strSQL As String = Nothing

        ' NM has no NVL, so a NULL name gives an empty field.
        strSQL += " SELECT CD AS COL01, NM AS COL02" & vbCrLf
        ' Only the bad value is shown: a value with exactly 8 characters is blanked, anything else
        ' is output as text.
        strSQL += "     ,CASE WHEN LENGTH(TYMD) = 8 THEN ''" & vbCrLf
        strSQL += "          ELSE TO_CHAR(TYMD)" & vbCrLf
        strSQL += "     END AS COL03" & vbCrLf
        strSQL += "     ,CASE WHEN LENGTH(NYUKAI) = 8 THEN ''" & vbCrLf
        strSQL += "          ELSE TO_CHAR(NYUKAI)" & vbCrLf
        strSQL += "     END AS COL04" & vbCrLf
        strSQL += " FROM KMF" & vbCrLf
        ' LENGTH on a number measures its decimal text; 0 has length 1 and NULL gives NULL, so
        ' empty values are not reported, while a value of 2 to 7 digits is.
        strSQL += " WHERE ((LENGTH(TYMD)   > 1 AND LENGTH(TYMD) < 8)" & vbCrLf
        strSQL += " OR    (LENGTH(NYUKAI) > 1 AND LENGTH(NYUKAI) < 8)) " & vbCrLf
        strSQL += " AND KAISYA = " & mintKaisya & vbCrLf


        ' The column choice mirrors GetKmf so both files cover the same customers.
        If (mstrProcMode = BATCH) Then
            strSQL += " AND KOSDATE"
        Else
            If mintBtn(2) = 1 Then
                '更新日
                strSQL += " AND KOSDATE"
            Else
                'コード
                strSQL += " AND CD"
            End If
        End If

        ' BETWEEN is used even for equal bounds, which then matches that single value.
        strSQL += " BETWEEN " & fromText & " AND " & toText & vbCrLf

        Return strSQL
    End Function

    ''----------------------------------------------------------------
    '機能      :顧客
    '返り値    :取得SQL文
    '機能　　　:
    '引数      :対象年月
    '備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function GetKmf(fromText As String, toText As String) As String

        Dim strSQL As String = Nothing

        strSQL += " SELECT" & vbCrLf
        ' The date comes from the database server's SYSDATE, not from the local clock used for
        ' lngSysDate.
        strSQL += "         TO_CHAR(SYSDATE, 'YYYY') || '-' || TO_CHAR(SYSDATE, 'MM') || '-' || TO_CHAR(SYSDATE, 'DD') AS COL01" & vbCrLf
        strSQL += "        ,A.CD AS COL02" & vbCrLf
        ' A constant literal written unchanged into every row.
        strSQL += "        ,'11111111111111111111111111111111111111111111111111111111111111111111111111111111111' AS COL03" & vbCrLf
        ' Apostrophes become full-width and tabs become spaces; a tab left in a value would split
        ' it into two fields of the tab-separated file.
        strSQL += "        ,TRANSLATE(TRANSLATE(NVL(A.NM , ' '), '''', '’'),CHR(9), ' ') AS COL04" & vbCrLf
        strSQL += "        ,TRANSLATE(TRANSLATE(NVL(A.KANA , ' '), '''', '’'),CHR(9), ' ') AS COL05" & vbCrLf
        ' Sex codes 1 and 2 are swapped; any other value, including NULL, becomes 3.
        strSQL += "        ,CASE A.SEX WHEN 1 THEN 2" & vbCrLf
        strSQL += "                    WHEN 2 THEN 1" & vbCrLf
        strSQL += "                           ELSE 3" & vbCrLf
        strSQL += "         END AS COL06" & vbCrLf
        ' A birthday of seven digits or fewer, or NULL, gives ''; an 8-digit value is parsed as
        ' yyyyMMdd and output as yyyy-MM-dd. An 8-digit value that is not a real date makes
        ' TO_DATE fail, which fails the whole query and sets blnErr.
        strSQL += "        ,CASE WHEN NVL(A.TYMD, 0) = 0 OR NVL(A.TYMD, 0) < 9999999 THEN '' " & vbCrLf
        strSQL += "              ELSE TO_CHAR(TO_DATE(A.TYMD,'YYYYMMDD'),'YYYY-MM-DD')" & vbCrLf
        strSQL += "         END AS COL07" & vbCrLf
        ' Hyphens are removed from the postal code.
        strSQL += "        ,REPLACE(A.ZIPCD, '-', '') AS COL08" & vbCrLf
        strSQL += "        ,0 AS COL09" & vbCrLf                                         '地区1
        ' VALUE1 of the district row matching A.CHIKU; NULL, written as an empty field, when no
        ' SNAME row matches.
        strSQL += "        ,B.VALUE1 AS COL10" & vbCrLf                                         '地区2
        strSQL += "        ,TRANSLATE(TRANSLATE(A.ADDR1, '''', '’'),CHR(9), ' ') AS COL11" & vbCrLf
        strSQL += "        ,TRANSLATE(TRANSLATE(A.ADDR2, '''', '’'),CHR(9), ' ') AS COL12" & vbCrLf
        strSQL += "        ,TRANSLATE(TRANSLATE(A.ADDR3, '''', '’'),CHR(9), ' ') AS COL13" & vbCrLf
        strSQL += "        ,A.TEL AS COL14" & vbCrLf
        strSQL += "        ,A.KEITAI AS COL15" & vbCrLf
        strSQL += "        ,'' AS COL16" & vbCrLf
        strSQL += "        ,1 AS COL17" & vbCrLf
        strSQL += "        ,2 AS COL18" & vbCrLf
        strSQL += "        ,0 AS COL19" & vbCrLf
        strSQL += "        ,A.FAX AS COL20" & vbCrLf
        ' Commas become periods and tabs spaces, then SUBSTRB keeps the first 50 bytes in the
        ' database character set, so a multibyte character counts as more than one.
        strSQL += "        ,SUBSTRB(TRANSLATE(TRANSLATE(A.MAIL, ',', '.'),CHR(9),' '), 0, 50) AS COL21" & vbCrLf
        strSQL += "        ,SUBSTRB(TRANSLATE(TRANSLATE(A.MAIL1, ',', '.'),CHR(9),' '), 0, 50) AS COL22" & vbCrLf
        strSQL += "        ,'' AS COL23" & vbCrLf
        strSQL += "        ,1 AS COL24" & vbCrLf                                         'ポイントカード区分・ポイントを適応・適応しない
        strSQL += "        ,2 AS COL25" & vbCrLf                                         'ばら区分 - 単品, 2-まとめ扱い
        strSQL += "        ,0 AS COL26" & vbCrLf                                         'メールマガジン配信区分0-送受信（携帯もOKの意味）、 1-受信のみ（携帯はNGの意味）
        strSQL += "        ,A.TENPO AS COL27" & vbCrLf
        strSQL += "        ,A.TANTO AS COL28" & vbCrLf
        ' COL29 and COL30 both carry the join date and are blank whenever the birthday is short or
        ' missing, even when NYUKAI itself is valid.
        strSQL += "        ,CASE WHEN NVL(A.TYMD, 0) < 9999999 THEN ''" & vbCrLf
        strSQL += "         ELSE" & vbCrLf
        strSQL += "                 CASE WHEN NVL(A.NYUKAI, 0) = 0 OR NVL(A.NYUKAI, 0) < 9999999 THEN ''" & vbCrLf
        strSQL += "                       ELSE TO_CHAR(TO_DATE(A.NYUKAI,'YYYYMMDD'),'YYYY-MM-DD') END" & vbCrLf
        strSQL += "         END AS COL29" & vbCrLf
        strSQL += "        ,CASE WHEN NVL(A.TYMD, 0) < 9999999 THEN ''" & vbCrLf
        strSQL += "         ELSE" & vbCrLf
        strSQL += "                 CASE WHEN NVL(A.NYUKAI, 0) = 0 OR NVL(A.NYUKAI, 0) < 9999999 THEN ''" & vbCrLf
        strSQL += "                       ELSE TO_CHAR(TO_DATE(A.NYUKAI,'YYYYMMDD'),'YYYY-MM-DD') END" & vbCrLf
        strSQL += "         END AS COL30" & vbCrLf
        ' COL31 is UDATE under the same birthday condition.
        strSQL += "        ,CASE WHEN NVL(A.TYMD, 0) < 9999999 THEN ''" & vbCrLf
        strSQL += "         ELSE" & vbCrLf
        strSQL += "                 CASE WHEN NVL(A.UDATE, 0) = 0 OR NVL(A.UDATE, 0) < 9999999 THEN ''" & vbCrLf
        strSQL += "                       ELSE TO_CHAR(TO_DATE(A.UDATE,'YYYYMMDD'),'YYYY-MM-DD') END" & vbCrLf
        strSQL += "         END AS COL31" & vbCrLf
        strSQL += "        ,0 AS COL32" & vbCrLf
        ' DMFLG 0 or NULL gives 1; any other value gives 0.
        strSQL += "        ,CASE NVL(A.DMFLG, 0) WHEN 0 THEN 1" & vbCrLf
        strSQL += "                                     ELSE 0" & vbCrLf
        strSQL += "         END AS COL33" & vbCrLf
        strSQL += "        ,0 AS COL34" & vbCrLf                                         '拡張項目1～10
        strSQL += "        ,0 AS COL35" & vbCrLf
        strSQL += "        ,0 AS COL36" & vbCrLf
        strSQL += "        ,0 AS COL37" & vbCrLf
        strSQL += "        ,0 AS COL38" & vbCrLf
        strSQL += "        ,0 AS COL39" & vbCrLf
        strSQL += "        ,0 AS COL40" & vbCrLf
        strSQL += "        ,0 AS COL41" & vbCrLf
        strSQL += "        ,1 AS COL42" & vbCrLf

        ' The configured name is pasted in as a column of KMF A, so it must be a real KMF column
        ' or the whole query fails.
        If mstrZoku101.Trim() <> "" Then
            strSQL += "        ,A." & mstrZoku101.Trim() & " AS COL43" & vbCrLf
        Else
            strSQL += "        ,'' AS COL43" & vbCrLf
        End If
        If mstrZoku102.Trim() <> "" Then
            strSQL += "        ,A." & mstrZoku102.Trim() & " AS COL44" & vbCrLf
        Else
            strSQL += "        ,'' AS COL44" & vbCrLf
        End If
        If mstrZoku103.Trim() <> "" Then
            strSQL += "        ,A." & mstrZoku103.Trim() & " AS COL45" & vbCrLf
        Else
            strSQL += "        ,'' AS COL45" & vbCrLf
        End If
        If mstrZoku104.Trim() <> "" Then
            strSQL += "        ,A." & mstrZoku104.Trim() & " AS COL46" & vbCrLf
        Else
            strSQL += "        ,'' AS COL46" & vbCrLf
        End If
        If mstrZoku105.Trim() <> "" Then
            strSQL += "        ,A." & mstrZoku105.Trim() & " AS COL47" & vbCrLf
        Else
            strSQL += "        ,'' AS COL47" & vbCrLf
        End If
        If mstrZoku106.Trim() <> "" Then
            strSQL += "        ,A." & mstrZoku106.Trim() & " AS COL48" & vbCrLf
        Else
            strSQL += "        ,'' AS COL48" & vbCrLf
        End If
        If mstrZoku107.Trim() <> "" Then
            strSQL += "        ,A." & mstrZoku107.Trim() & " AS COL49" & vbCrLf
        Else
            strSQL += "        ,'' AS COL49" & vbCrLf
        End If
        If mstrZoku108.Trim() <> "" Then
            strSQL += "        ,A." & mstrZoku108.Trim() & " AS COL50" & vbCrLf
        Else
            strSQL += "        ,'' AS COL50" & vbCrLf
        End If
        If mstrZoku109.Trim() <> "" Then
            strSQL += "        ,A." & mstrZoku109.Trim() & " AS COL51" & vbCrLf
        Else
            strSQL += "        ,'' AS COL51" & vbCrLf
        End If
        If mstrZoku110.Trim() <> "" Then
            strSQL += "        ,A." & mstrZoku110.Trim() & " AS COL52" & vbCrLf
        Else
            strSQL += "        ,'' AS COL52" & vbCrLf
        End If
        strSQL += "        ,'' AS COL53" & vbCrLf
        strSQL += "        ,'' AS COL54" & vbCrLf
        strSQL += "        ,'' AS COL55" & vbCrLf
        strSQL += "        ,'' AS COL56" & vbCrLf
        strSQL += "        ,'' AS COL57" & vbCrLf
        strSQL += "        ,0 AS COL58" & vbCrLf                                         '拡張項目(数字)1～10
        strSQL += "        ,0 AS COL59" & vbCrLf
        strSQL += "        ,0 AS COL60" & vbCrLf
        strSQL += "        ,0 AS COL61" & vbCrLf
        strSQL += "        ,0 AS COL62" & vbCrLf
        strSQL += "        ,0 AS COL63" & vbCrLf
        strSQL += "        ,0 AS COL64" & vbCrLf
        strSQL += "        ,0 AS COL65" & vbCrLf
        strSQL += "        ,0 AS COL66" & vbCrLf
        strSQL += "        ,0 AS COL67" & vbCrLf
        strSQL += "        ,0 AS COL68" & vbCrLf
        strSQL += "        ,0 AS COL69" & vbCrLf
        strSQL += "        ,0 AS COL70" & vbCrLf
        strSQL += "        ,0 AS COL71" & vbCrLf
        strSQL += "        ,0 AS COL72" & vbCrLf
        strSQL += "        ,0 AS COL73" & vbCrLf
        strSQL += "        ,0 AS COL74" & vbCrLf
        strSQL += "        ,0 AS COL75" & vbCrLf
        strSQL += "        ,0 AS COL76" & vbCrLf
        strSQL += "        ,0 AS COL77" & vbCrLf
        strSQL += "        ,0 AS COL78" & vbCrLf
        strSQL += "        ,0 AS COL79" & vbCrLf
        strSQL += "        ,0 AS COL80" & vbCrLf
        strSQL += "        ,0 AS COL81" & vbCrLf
        strSQL += "        ,0 AS COL82" & vbCrLf
        strSQL += "        ,A.POINT AS COL83" & vbCrLf
        ' PDATE is only checked for 0 or NULL; any other value goes through TO_DATE as yyyyMMdd.
        strSQL += "        ,CASE WHEN NVL(A.PDATE, 0) = 0 THEN ''" & vbCrLf
        strSQL += "              ELSE TO_CHAR(TO_DATE(A.PDATE,'YYYYMMDD'),'YYYY-MM-DD')" & vbCrLf
        strSQL += "         END AS COL84" & vbCrLf
        strSQL += "        ,'' AS COL85" & vbCrLf
        strSQL += "        ,1 AS COL86" & vbCrLf
        strSQL += " FROM KMF A" & vbCrLf

        '--地区のSELECT
        strSQL += "　    LEFT OUTER JOIN SNAME B" & vbCrLf
        ' The district join matches SNAME rows of this company with MAIN = CHIKU and SUB equal to
        ' the customer's CHIKU.
        strSQL += "      ON     (B.KAISYA = " & mintKaisya & vbCrLf
        strSQL += "         AND  B.MAIN = " & CHIKU & vbCrLf
        strSQL += "         AND  B.SUB = A.CHIKU)" & vbCrLf

        ' Batch filters the KOSDATE range; online uses update date or code as chosen by
        ' mintBtn(2).
        If (mstrProcMode = BATCH) Then

            strSQL += " WHERE A.KOSDATE BETWEEN " & fromText & " AND " & toText & vbCrLf
        Else
            If mintBtn(2) = 1 Then

                '更新日
                If fromText = toText Then
                    strSQL += " WHERE A.KOSDATE = " & fromText & vbCrLf
                Else
                    strSQL += " WHERE A.KOSDATE BETWEEN " & fromText & " AND " & toText & vbCrLf
                End If
            Else
                'コード
                If fromText = toText Then
                    strSQL += " WHERE A.CD = " & fromText & vbCrLf
                Else
                    strSQL += " WHERE A.CD BETWEEN " & fromText & " AND " & toText & vbCrLf
                End If
            End If
        End If

        ' Appended with AND after the WHERE built above, so every branch must have started the
        ' WHERE clause.
        strSQL += " AND A.KAISYA = " & mintKaisya & vbCrLf

        strSQL += " ORDER BY A.CD"

        Return strSQL
    End Function

    ''----------------------------------------------------------------
    ''機能      :取引
    ''返り値    :取得SQL文
    ''機能　　　:
    ''        　　:
    ''引数      :
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function GetUrtz(tenpoCd As String, dateFrom As String, dateTo As String) As String

        Dim strSQL As String = Nothing

        ' Output rows come from A, which unions one header row per slip (GYO 0, JAN 0) from URTZT
        ' with its item rows (GYO 1..n) from URTZM; the final ORDER BY places each header before
        ' its items.
        strSQL += "	SELECT " & vbCrLf
        ' A start of 0 is treated as 1, so yyyyMMdd becomes yyyy-MM-dd; COL23 repeats the same
        ' value.
        strSQL += "	        SUBSTR(A.S_DATE, 0, 4) || '-' || SUBSTR(A.S_DATE, 5, 2) || '-'  || SUBSTR(A.S_DATE, 7, 2) AS COL01 " & vbCrLf
        strSQL += "	       ,A.TENPO AS COL02 " & vbCrLf
        strSQL += "	       ,A.KYAKU AS COL03 " & vbCrLf
        strSQL += "	       ,A.UTIME AS COL04 " & vbCrLf
        strSQL += "	       ,A.REGNO AS COL05 " & vbCrLf
        strSQL += "	       ,A.DENP AS COL06 " & vbCrLf
        strSQL += "	       ,A.GYO AS COL07 " & vbCrLf
        strSQL += "	       ,A.KYKSU AS COL08 " & vbCrLf
        strSQL += "	       ,A.JAN AS COL09 " & vbCrLf
        ' NVL turns a slip without matching sums into 0 in the file.
        strSQL += "	       ,NVL(A.URKEI, 0) AS COL10 " & vbCrLf
        strSQL += "	       ,NVL(A.KOSU, 0) AS COL11 " & vbCrLf
        strSQL += "	       ,NVL(A.DKEI, 0) AS COL12 " & vbCrLf
        strSQL += "	       ,NVL(A.NEBK, 0) AS COL13 " & vbCrLf
        strSQL += "	       ,A.TOKUBAI AS COL14 " & vbCrLf
        strSQL += "	       ,0 AS COL15 " & vbCrLf
        strSQL += "	       ,0 AS COL16 " & vbCrLf
        strSQL += "	       ,NVL(A.ADD_POINT, 0) AS COL17 " & vbCrLf
        strSQL += "	       ,0 AS COL18 " & vbCrLf
        strSQL += "	       ,0 AS COL19 " & vbCrLf
        strSQL += "	       ,NVL(A.END_POINT, 0) AS COL20 " & vbCrLf
        strSQL += "	       ,0 AS COL21 " & vbCrLf
        strSQL += "	       ,0 AS COL22 " & vbCrLf
        strSQL += "	       ,SUBSTR(A.S_DATE, 0, 4) || '-' || SUBSTR(A.S_DATE, 5, 2) || '-'  || SUBSTR(A.S_DATE, 7, 2) AS COL23 " & vbCrLf
        strSQL += "	       ,A.BUMON_INPUT AS COL24 " & vbCrLf
        strSQL += "	       ,A.BUMON AS COL25 " & vbCrLf
        strSQL += "	       ,A.CLASS AS COL26 " & vbCrLf
        strSQL += "	       ,A.DKIN AS COL27 " & vbCrLf
        strSQL += "	       ,A.UKIN AS COL28 " & vbCrLf
        strSQL += "	       ,0 AS COL29 " & vbCrLf
        strSQL += "	       ,0 AS COL30 " & vbCrLf
        strSQL += "	       ,0 AS COL31 " & vbCrLf
        strSQL += "	       ,'' AS COL32 " & vbCrLf
        strSQL += "	       ,'' AS COL33 " & vbCrLf
        strSQL += "	       ,''  AS COL34 " & vbCrLf
        strSQL += "	FROM  " & vbCrLf
        strSQL += "	        ( " & vbCrLf
        strSQL += "	        SELECT " & vbCrLf
        ' Header part of the union: one row per slip key of B.
        strSQL += "	                B.KAISYA " & vbCrLf
        strSQL += "	               ,B.S_DATE AS S_DATE " & vbCrLf
        strSQL += "	               ,B.TENPO " & vbCrLf
        strSQL += "	               ,B.KYAKU " & vbCrLf
        strSQL += "	               ,B.UTIME " & vbCrLf
        strSQL += "	               ,B.REGNO " & vbCrLf
        strSQL += "	               ,B.DENP " & vbCrLf
        ' Header rows get line number 0, which sorts before every item line.
        strSQL += "	               ,0 AS GYO " & vbCrLf
        ' KUBN 1 gives customer count +1; KUBN 2 gives -1.
        strSQL += "	               ,CASE B.KUBN WHEN 1 THEN 1 " & vbCrLf
        strSQL += "	                                   ELSE -1 " & vbCrLf
        strSQL += "	                END KYKSU " & vbCrLf
        ' JAN 0 on header rows.
        strSQL += "	               ,0 AS JAN " & vbCrLf
        ' The URKEI source is chosen by mintUriageKbn.
        If mintUriageKbn = 0 Then
            '上代
            strSQL += "	               ,G.DATA3 AS URKEI " & vbCrLf
        Else
            '下代
            strSQL += "	               ,E.DATA1 AS URKEI " & vbCrLf
        End If
        ' KOSU and NEBK come from the DKUBN 0 sums in G.
        strSQL += "	               ,G.DATA2 AS KOSU " & vbCrLf
        ' DKEI is the slip's item cost total from I.
        strSQL += "	               ,I.DKEI  AS DKEI " & vbCrLf
        strSQL += "	               ,G.DATA4 AS NEBK " & vbCrLf
        strSQL += "	               ,0 AS TOKUBAI " & vbCrLf
        ' Points come from the DKUBN 28 sums in H; NULL when the slip has none, turned into 0 by
        ' NVL in the outer select.
        strSQL += "	               ,H.ADD_POINT AS ADD_POINT " & vbCrLf
        strSQL += "	               ,H.END_POINT AS END_POINT " & vbCrLf
        ' Item-only fields are 0 on header rows.
        strSQL += "	               ,0 AS BUMON_INPUT " & vbCrLf
        strSQL += "	               ,0 AS BUMON " & vbCrLf
        strSQL += "	               ,0 AS CLASS " & vbCrLf
        strSQL += "	               ,0 AS DKIN " & vbCrLf
        strSQL += "	               ,0 AS UKIN " & vbCrLf
        ' B: distinct slip keys of URTZT for the selected store-days, excluding rows with DELDATE
        ' set.
        strSQL += "	        FROM    ( " & vbCrLf
        strSQL += "         SELECT " & vbCrLf
        strSQL += "	                B.KAISYA " & vbCrLf
        strSQL += "                ,B.S_DATE " & vbCrLf
        strSQL += "                ,B.TENPO " & vbCrLf
        strSQL += "                ,B.REGNO " & vbCrLf
        strSQL += "                ,B.KUBN " & vbCrLf
        strSQL += "                ,B.KYAKU " & vbCrLf
        strSQL += "                ,B.UTIME " & vbCrLf
        strSQL += "                ,B.DENP " & vbCrLf
        strSQL += "                ,B.DDATE " & vbCrLf
        strSQL += "         FROM    URTZT B  " & vbCrLf
        ' F1: the store-days that still have at least one unsent row.
        strSQL += " 		        INNER JOIN	(		" & vbCrLf
        strSQL += " 		        			" & vbCrLf
        strSQL += " 		                SELECT  DISTINCT			" & vbCrLf
        strSQL += " 		                        B.KAISYA			" & vbCrLf
        strSQL += " 		                       ,B.S_DATE			" & vbCrLf
        strSQL += " 		                       ,B.TENPO			" & vbCrLf
        strSQL += " 		                FROM    URTZT B			" & vbCrLf

        ' Batch: every store, with only the S_DATE range.
        If (mstrProcMode = BATCH) Then
            strSQL += "	                                 WHERE   B.S_DATE BETWEEN " & dateFrom & " AND " & dateTo & vbCrLf
        Else
            ' Online: the store list from mintTenpo plus the date condition.
            strSQL += " 		                WHERE   B.TENPO IN (" & tenpoCd & ")" & vbCrLf

            If dateFrom = dateTo Then
                strSQL += "	                    AND     B.S_DATE = 	" & dateFrom & vbCrLf
            Else
                strSQL += "	                    AND     B.S_DATE BETWEEN " & dateFrom & " AND " & dateTo & vbCrLf
            End If

        End If

        ' The unit of export is the company, store and day. A store-day with at least one unsent
        ' row brings in all of its non-deleted slips, and UpdateUrtz_ValSendFlag marks the whole
        ' store-day the same way.
        strSQL += " 		                AND   B.SENDFLAG = 0			" & vbCrLf
        strSQL += " 		                AND   B.KAISYA = " & mintKaisya & vbCrLf
        strSQL += "	                            	) F1 			" & vbCrLf
        strSQL += "		                            ON     (B.KAISYA = F1.KAISYA 			" & vbCrLf
        strSQL += "		                            AND     B.TENPO = F1.TENPO 			" & vbCrLf
        strSQL += "		                            AND     B.S_DATE = F1.S_DATE) 			" & vbCrLf

        ' This filter applies to the URTZT rows joined to F1, not to F1 itself.
        strSQL += "			                WHERE     B.DELDATE = 0 " & vbCrLf
        ' Grouping by all key columns yields one row per slip key.
        strSQL += "			                GROUP BY B.KAISYA, B.S_DATE, B.TENPO, B.REGNO, B.KUBN, B.KYAKU, B.UTIME, B.DENP, B.DDATE " & vbCrLf
        strSQL += "	                ) B      " & vbCrLf
        ' E: signed DATA1 per slip key over the DKUBN codes in mstrDataKbn; it has no date filter
        ' and is narrowed only through the join to B.
        strSQL += "	                LEFT OUTER JOIN  " & vbCrLf
        strSQL += "	                        ( " & vbCrLf
        strSQL += "	                      SELECT " & vbCrLf
        strSQL += "	                              F.KAISYA " & vbCrLf
        strSQL += "	                             ,F.S_DATE " & vbCrLf
        strSQL += "	                             ,F.TENPO " & vbCrLf
        strSQL += "	                             ,F.REGNO " & vbCrLf
        strSQL += "	                             ,F.KUBN " & vbCrLf
        strSQL += "	                             ,F.KYAKU " & vbCrLf
        strSQL += "	                             ,F.UTIME " & vbCrLf
        strSQL += "	                             ,F.DENP " & vbCrLf
        strSQL += "	                             ,F.DDATE " & vbCrLf
        ' KUBN 1 adds DATA1 and KUBN 2 subtracts it: a KUBN 2 slip with DATA1 300 gives -300.
        strSQL += "	                             ,SUM(CASE F.KUBN WHEN 1 THEN F.DATA1 " & vbCrLf
        strSQL += "	                                                     ELSE F.DATA1 * -1 " & vbCrLf
        strSQL += "	                                  END) AS DATA1 " & vbCrLf
        strSQL += "	                      FROM    URTZT F  " & vbCrLf
        strSQL += "		                          INNER JOIN TENPO G 			" & vbCrLf
        strSQL += "		                          ON     (F.KAISYA = G.KAISYA 			" & vbCrLf
        strSQL += "		                          AND     F.TENPO = G.CD) 			" & vbCrLf

        strSQL += "	                      WHERE   F.DKUBN IN (" & mstrDataKbn & ")" & vbCrLf

        strSQL += "	                      AND   F.KUBN IN (1, 2) " & vbCrLf
        strSQL += "	                      GROUP BY F.KAISYA, F.S_DATE, F.TENPO, F.REGNO, F.KUBN, F.KYAKU, F.UTIME, F.DENP, F.DDATE " & vbCrLf
        strSQL += "	                      ) E " & vbCrLf
        ' Joined on all nine key columns, so each header picks up only its own slip's sums.
        strSQL += "	                ON     (B.KAISYA = E.KAISYA " & vbCrLf
        strSQL += "	                AND     B.S_DATE = E.S_DATE " & vbCrLf
        strSQL += "	                AND     B.TENPO = E.TENPO " & vbCrLf
        strSQL += "	                AND     B.REGNO = E.REGNO " & vbCrLf
        strSQL += "	                AND     B.KUBN = E.KUBN " & vbCrLf
        strSQL += "	                AND     B.KYAKU = E.KYAKU " & vbCrLf
        strSQL += "	                AND     B.UTIME = E.UTIME " & vbCrLf
        strSQL += "	                AND     B.DDATE = E.DDATE " & vbCrLf
        strSQL += "	                AND     B.DENP = E.DENP) " & vbCrLf
        ' G: signed sums of DATA2, DATA3 and DATA4 from DKUBN 0 rows per slip key.
        strSQL += "	                LEFT OUTER JOIN  " & vbCrLf
        strSQL += "	                        ( " & vbCrLf
        strSQL += "	                      SELECT " & vbCrLf
        strSQL += "	                              F.KAISYA " & vbCrLf
        strSQL += "	                             ,F.S_DATE " & vbCrLf
        strSQL += "	                             ,F.TENPO " & vbCrLf
        strSQL += "	                             ,F.REGNO " & vbCrLf
        strSQL += "	                             ,F.KUBN " & vbCrLf
        strSQL += "	                             ,F.KYAKU " & vbCrLf
        strSQL += "	                             ,F.UTIME " & vbCrLf
        strSQL += "	                             ,F.DENP " & vbCrLf
        strSQL += "	                             ,F.DDATE " & vbCrLf
        strSQL += "	                             ,SUM(CASE F.KUBN WHEN 1 THEN F.DATA2 " & vbCrLf
        strSQL += "	                                                     ELSE F.DATA2 * -1 " & vbCrLf
        strSQL += "	                                  END) AS DATA2 " & vbCrLf
        strSQL += "	                             ,SUM(CASE F.KUBN WHEN 1 THEN F.DATA3 " & vbCrLf
        strSQL += "	                                                     ELSE F.DATA3 * -1 " & vbCrLf
        strSQL += "	                                  END) AS DATA3 " & vbCrLf
        strSQL += "	                             ,SUM(CASE F.KUBN WHEN 1 THEN F.DATA4 " & vbCrLf
        strSQL += "	                                                     ELSE F.DATA4 * -1 " & vbCrLf
        strSQL += "	                                  END) AS DATA4 " & vbCrLf
        strSQL += "	                      FROM    URTZT F  " & vbCrLf
        strSQL += "	                          INNER JOIN TENPO G " & vbCrLf
        strSQL += "	                          ON     (F.KAISYA = G.KAISYA " & vbCrLf
        strSQL += "	                          AND     F.TENPO = G.CD) " & vbCrLf
        strSQL += "	                      WHERE   F.DKUBN IN ( 0 ) " & vbCrLf
        strSQL += "	                      AND   F.KUBN IN (1, 2) " & vbCrLf
        strSQL += "	                      GROUP BY F.KAISYA, F.S_DATE, F.TENPO, F.REGNO, F.KUBN, F.KYAKU, F.UTIME, F.DENP, F.DDATE " & vbCrLf
        strSQL += "	                      ) G " & vbCrLf
        strSQL += "	                ON     (B.KAISYA = G.KAISYA " & vbCrLf
        strSQL += "	                AND     B.S_DATE = G.S_DATE " & vbCrLf
        strSQL += "	                AND     B.TENPO = G.TENPO " & vbCrLf
        strSQL += "	                AND     B.REGNO = G.REGNO " & vbCrLf
        strSQL += "	                AND     B.KUBN = G.KUBN " & vbCrLf
        strSQL += "	                AND     B.KYAKU = G.KYAKU " & vbCrLf
        strSQL += "	                AND     B.UTIME = G.UTIME " & vbCrLf
        strSQL += "	                AND     B.DDATE = G.DDATE " & vbCrLf
        strSQL += "	                AND     B.DENP = G.DENP) " & vbCrLf
        ' H: unsigned sums of DATA2 and DATA5 from DKUBN 28 rows, output as added and used points.
        strSQL += "	                LEFT OUTER JOIN  " & vbCrLf
        strSQL += "	                        ( " & vbCrLf
        strSQL += "	                      SELECT " & vbCrLf
        strSQL += "	                              F.KAISYA " & vbCrLf
        strSQL += "	                             ,F.S_DATE " & vbCrLf
        strSQL += "	                             ,F.TENPO " & vbCrLf
        strSQL += "	                             ,F.REGNO " & vbCrLf
        strSQL += "	                             ,F.KUBN " & vbCrLf
        strSQL += "	                             ,F.KYAKU " & vbCrLf
        strSQL += "	                             ,F.UTIME " & vbCrLf
        strSQL += "	                             ,F.DENP " & vbCrLf
        strSQL += "	                             ,F.DDATE " & vbCrLf
        strSQL += "	                             ,SUM(F.DATA2) AS ADD_POINT " & vbCrLf
        strSQL += "	                             ,SUM(F.DATA5) AS END_POINT " & vbCrLf
        strSQL += "	                      FROM    URTZT F  " & vbCrLf
        strSQL += "	                          INNER JOIN TENPO G " & vbCrLf
        strSQL += "	                          ON     (F.KAISYA = G.KAISYA " & vbCrLf
        strSQL += "	                          AND     F.TENPO = G.CD) " & vbCrLf
        strSQL += "	                      WHERE   F.DKUBN IN ( 28 ) " & vbCrLf
        strSQL += "	                      AND   F.KUBN IN (1, 2) " & vbCrLf
        strSQL += "	                      GROUP BY F.KAISYA, F.S_DATE, F.TENPO, F.REGNO, F.KUBN, F.KYAKU, F.UTIME, F.DENP, F.DDATE " & vbCrLf
        strSQL += "	                      ) H " & vbCrLf
        strSQL += "	                ON     (B.KAISYA = H.KAISYA " & vbCrLf
        strSQL += "	                AND     B.S_DATE = H.S_DATE " & vbCrLf
        strSQL += "	                AND     B.TENPO = H.TENPO " & vbCrLf
        strSQL += "	                AND     B.REGNO = H.REGNO " & vbCrLf
        strSQL += "	                AND     B.KUBN = H.KUBN " & vbCrLf
        strSQL += "	                AND     B.KYAKU = H.KYAKU " & vbCrLf
        strSQL += "	                AND     B.UTIME = H.UTIME " & vbCrLf
        strSQL += "	                AND     B.DDATE = H.DDATE " & vbCrLf
        strSQL += "	                AND     B.DENP = H.DENP) " & vbCrLf
        ' These appended strings have no vbCrLf; their leading spaces keep the SQL tokens apart.
        strSQL += "                 LEFT OUTER JOIN  "
        strSQL += "                       ( "
        strSQL += "                       SELECT "
        strSQL += "                               D.KAISYA "
        strSQL += "                              ,D.S_DATE AS S_DATE "
        strSQL += "                              ,D.TENPO "
        strSQL += "                              ,D.REGNO "
        strSQL += "                              ,D.KUBN "
        strSQL += "                              ,D.KYAKU "
        strSQL += "                              ,D.DENP "
        strSQL += "                              ,D.DDATE "
        ' Items with PACKFLAG 1 add 0 to DKEI; other items add DKEI signed by KUBN.
        strSQL += "                              ,SUM(CASE D.PACKFLAG WHEN 1 THEN 0 "
        strSQL += "                                                  ELSE "
        strSQL += "                                 CASE D.KUBN WHEN 1 THEN D.DKEI "
        strSQL += "                                                  ELSE D.DKEI * -1 "
        strSQL += "                                 END "
        strSQL += "                               END) AS DKEI "
        strSQL += "                       FROM    URTZM D "
        strSQL += "                           INNER JOIN TENPO E "
        strSQL += "                           ON     (D.KAISYA = E.KAISYA "
        strSQL += "                           AND     D.TENPO = E.CD) "
        strSQL += "                       GROUP BY D.KAISYA, D.S_DATE, D.TENPO, D.REGNO, D.KUBN, D.KYAKU, D.DENP, D.DDATE "
        strSQL += "                       ) I      "
        strSQL += "                 ON     (B.KAISYA = I.KAISYA "
        strSQL += "                 AND     B.S_DATE = I.S_DATE "
        strSQL += "                 AND     B.TENPO = I.TENPO "
        strSQL += "                 AND     B.REGNO = I.REGNO "
        strSQL += "                 AND     B.KUBN = I.KUBN "
        strSQL += "                 AND     B.KYAKU = I.KYAKU "
        strSQL += "                 AND     B.DDATE = I.DDATE "
        strSQL += "                 AND     B.DENP = I.DENP) "
        ' Header rows are limited to KUBN 1 and 2.
        strSQL += "	        WHERE   B.KUBN IN (1, 2) " & vbCrLf
        ' Item part of the union.
        strSQL += "	        UNION ALL " & vbCrLf
        strSQL += "	        SELECT " & vbCrLf
        strSQL += "	                D.KAISYA " & vbCrLf
        strSQL += "	               ,D.S_DATE AS S_DATE " & vbCrLf
        strSQL += "	               ,D.TENPO " & vbCrLf
        strSQL += "	               ,D.KYAKU " & vbCrLf
        strSQL += "	               ,D.UTIME " & vbCrLf
        strSQL += "	               ,D.REGNO " & vbCrLf
        strSQL += "	               ,D.DENP " & vbCrLf
        ' Renumbers items 1, 2, 3 ... per date, store, register and slip in the order of the
        ' stored GYO, so exported line numbers have no gaps.
        strSQL += "	               ,ROW_NUMBER() OVER (PARTITION BY D.S_DATE, D.TENPO, D.REGNO, D.DENP ORDER BY D.S_DATE, D.TENPO, D.REGNO, D.DENP,　D.GYO) AS GYO " & vbCrLf
        strSQL += "	               ,0 AS KYKSU " & vbCrLf
        ' A JAN of zero or below is replaced by the fixed code 9990000999990.
        strSQL += "	               ,CASE WHEN D.JAN > 0 THEN D.JAN " & vbCrLf
        strSQL += "	                                    ELSE 9990000999990 " & vbCrLf
        strSQL += "	                END AS JAN " & vbCrLf
        ' A PACKFLAG 1 item gets URKEI 0, KOSU 1, DKEI 0 and NEBK 0, so its values add nothing to
        ' the amounts; other items take values signed by KUBN.
        strSQL += "	               ,CASE D.PACKFLAG WHEN 1 THEN 0 " & vbCrLf
        strSQL += "	                               ELSE " & vbCrLf
        strSQL += "	                CASE D.KUBN WHEN 1 THEN D.URKEI " & vbCrLf
        strSQL += "	                                   ELSE D.URKEI * -1 " & vbCrLf
        strSQL += "	                END " & vbCrLf
        strSQL += "	                END AS URKEI " & vbCrLf
        strSQL += "	               ,CASE D.PACKFLAG WHEN 1 THEN 1 " & vbCrLf
        strSQL += "	                               ELSE " & vbCrLf
        strSQL += "	                CASE D.KUBN WHEN 1 THEN D.KOSU " & vbCrLf
        strSQL += "	                                   ELSE D.KOSU * -1 " & vbCrLf
        strSQL += "	                END " & vbCrLf
        strSQL += "	                END AS KOSU " & vbCrLf
        strSQL += "	               ,CASE D.PACKFLAG WHEN 1 THEN 0 " & vbCrLf
        strSQL += "	                               ELSE " & vbCrLf
        strSQL += "	                CASE D.KUBN WHEN 1 THEN D.DKEI " & vbCrLf
        strSQL += "	                                   ELSE D.DKEI * -1 " & vbCrLf
        strSQL += "	                END " & vbCrLf
        strSQL += "	                END AS DKEI " & vbCrLf
        strSQL += "	               ,CASE D.PACKFLAG WHEN 1 THEN 0 " & vbCrLf
        strSQL += "	                               ELSE " & vbCrLf
        ' The discount sign is the reverse of the amounts: a KUBN 1 item with NEBK 50 gives -50, a
        ' KUBN 2 item gives +50.
        strSQL += "	                CASE D.KUBN WHEN 1 THEN D.NEBK * -1 " & vbCrLf
        strSQL += "	                                   ELSE D.NEBK " & vbCrLf
        strSQL += "	                END " & vbCrLf
        strSQL += "	                END AS NEBK " & vbCrLf
        ' Any nonzero TOKUBAI becomes 1.
        strSQL += "	               ,CASE D.TOKUBAI WHEN 0 THEN 0 " & vbCrLf
        strSQL += "	                                      ELSE 1 " & vbCrLf
        strSQL += "	                END AS TOKUBAI " & vbCrLf
        strSQL += "	               ,0 AS ADD_POINT " & vbCrLf
        strSQL += "	               ,0 AS END_POINT " & vbCrLf
        ' BUMON_INPUT is 1 only when JAN is exactly 0; a negative JAN gives 0 here although its
        ' JAN is replaced above.
        strSQL += "	               ,CASE D.JAN WHEN 0 THEN 1 " & vbCrLf
        strSQL += "	                                  ELSE 0  " & vbCrLf
        strSQL += "	                END AS BUMON_INPUT " & vbCrLf
        strSQL += "	               ,D.BUMON AS BUMON " & vbCrLf
        strSQL += "	               ,D.CLASS AS CLASS " & vbCrLf
        strSQL += "	               ,D.DKIN AS DKIN " & vbCrLf
        strSQL += "	               ,D.UKIN AS UKIN " & vbCrLf
        ' Item rows are kept only for store-days in D1, stores present in TENPO and slips present
        ' in H (URTZT with DELDATE 0), so items of deleted slips are dropped.
        strSQL += "	        FROM    URTZM D " & vbCrLf
        strSQL += "			        INNER JOIN	( 	" & vbCrLf
        strSQL += "			         " & vbCrLf
        strSQL += "			                SELECT  DISTINCT " & vbCrLf
        strSQL += " 		                        B.KAISYA " & vbCrLf
        strSQL += "			                       ,B.S_DATE " & vbCrLf
        strSQL += "			                       ,B.TENPO " & vbCrLf
        strSQL += "			                FROM    URTZT B " & vbCrLf
        strSQL += "			         " & vbCrLf

        If (mstrProcMode = BATCH) Then
            strSQL += "	                                 WHERE   B.S_DATE BETWEEN " & dateFrom & " AND " & dateTo & vbCrLf
        Else
            strSQL += "			                WHERE   B.TENPO IN (" & tenpoCd & ")" & vbCrLf

            If dateFrom = dateTo Then
                strSQL += "	                                 AND     B.S_DATE = 	" & dateFrom & vbCrLf
            Else
                strSQL += "	                                 AND     B.S_DATE BETWEEN " & dateFrom & " AND " & dateTo & vbCrLf
            End If
        End If

        ' Same unsent store-day selection as F1, so headers and items cover the same store-days.
        strSQL += "                                      AND   B.SENDFLAG = 0 " & vbCrLf
        strSQL += " 		                             AND   B.KAISYA = " & mintKaisya & vbCrLf
        strSQL += "			         " & vbCrLf
        strSQL += "			          ) D1 " & vbCrLf
        strSQL += "		            ON     (D.KAISYA = D1.KAISYA 			" & vbCrLf
        strSQL += "			        AND     D.TENPO = D1.TENPO " & vbCrLf
        strSQL += "			        AND     D.S_DATE = D1.S_DATE) " & vbCrLf
        strSQL += "			        INNER JOIN TENPO E " & vbCrLf
        strSQL += "			        ON     (D.KAISYA = E.KAISYA " & vbCrLf
        strSQL += "			        AND     D.TENPO = E.CD) " & vbCrLf
        ' H: URTZT slip keys with DELDATE 0, used here only as a filter.
        strSQL += "			        INNER JOIN  " & vbCrLf
        strSQL += "	                   ( SELECT " & vbCrLf
        strSQL += "	                            B.KAISYA " & vbCrLf
        strSQL += "	                           ,B.S_DATE " & vbCrLf
        strSQL += "	                           ,B.TENPO " & vbCrLf
        strSQL += "	                           ,B.REGNO " & vbCrLf
        strSQL += "	                           ,B.KUBN " & vbCrLf
        strSQL += "	                           ,B.KYAKU " & vbCrLf
        strSQL += "	                           ,B.UTIME " & vbCrLf
        strSQL += "	                           ,B.DENP " & vbCrLf
        strSQL += "	                           ,B.DDATE " & vbCrLf
        strSQL += "	                    FROM    URTZT B  " & vbCrLf
        strSQL += "	                    WHERE  B.DELDATE = 0 " & vbCrLf
        strSQL += "	                    GROUP BY B.KAISYA, B.S_DATE, B.TENPO, B.REGNO, B.KUBN, B.KYAKU, B.UTIME, B.DENP, B.DDATE " & vbCrLf
        strSQL += "	                   ) H      " & vbCrLf
        strSQL += "			        ON     (D.KAISYA = H.KAISYA " & vbCrLf
        strSQL += "			        AND     D.S_DATE = H.S_DATE " & vbCrLf
        strSQL += "			        AND     D.TENPO = H.TENPO " & vbCrLf
        strSQL += "			        AND     D.REGNO = H.REGNO " & vbCrLf
        strSQL += "			        AND     D.KUBN = H.KUBN " & vbCrLf
        strSQL += "	                AND     D.KYAKU = H.KYAKU " & vbCrLf
        strSQL += "	                AND     D.DDATE = H.DDATE " & vbCrLf
        strSQL += "			        AND     D.DENP = H.DENP) " & vbCrLf
        strSQL += "	        WHERE   D.KUBN IN (1, 2) " & vbCrLf
        strSQL += "	        ) A " & vbCrLf
        ' GYO last in the sort key puts the header (0) before its items (1..n) within a slip.
        strSQL += "	ORDER BY A.KAISYA, A.S_DATE, A.TENPO, A.KYAKU, A.UTIME, A.REGNO, A.DENP, A.GYO " & vbCrLf

        Return strSQL

    End Function

    ''----------------------------------------------------------------
    ''機能      :SNAMEテーブル MAIN=998-SUB=1 PROC_KIJYUN_DATE 処理実行区分 更新用
    ''返り値    :更新SQL文
    ''機能　　　:
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function UpdateSNAME(procDate As String) As String
        Dim strSQL As String = Nothing

        strSQL += " UPDATE SNAME " & vbCrLf
        ' procDate is concatenated without quotes, so VALUE1 receives a number such as the
        ' yyyyMMdd business date.
        strSQL += "   SET  VALUE1 = " & procDate & vbCrLf
        ' Time stamps come from the local clock at the moment the SQL is built.
        strSQL += "       ,KOSDATE = " & Now().ToString("yyyyMMdd") & vbCrLf
        strSQL += "       ,KOSTIME = " & Now().ToString("HHmmss") & vbCrLf

        ' If no SNAME row has this key, the UPDATE changes nothing and fncsql_write_Exec still
        ' reports success.
        strSQL += " WHERE  KAISYA = " & mintKaisya
        strSQL += " AND    MAIN = " & SW_P_M998 & vbCrLf
        strSQL += " AND    SUB = " & SW_P_S1

        Return strSQL
    End Function

    ''' <summary>
    ''' Writes the same row and time stamps as UpdateSNAME, but sets VALUE2; fncVAL_Execute passes
    ''' the end of the sales range.
    ''' </summary>
    Private Function UpdateSNAME2(procDate As String) As String
        Dim strSQL As String = Nothing

        strSQL += " UPDATE SNAME " & vbCrLf
        strSQL += "   SET  VALUE2 = " & procDate & vbCrLf
        strSQL += "       ,KOSDATE = " & Now().ToString("yyyyMMdd") & vbCrLf
        strSQL += "       ,KOSTIME = " & Now().ToString("HHmmss") & vbCrLf

        strSQL += " WHERE  KAISYA = " & mintKaisya
        strSQL += " AND    MAIN = " & SW_P_M998 & vbCrLf
        strSQL += " AND    SUB = " & SW_P_S1

        Return strSQL
    End Function

    ''----------------------------------------------------------------
    ''機能      :URTZT 送信フラグ 更新
    ''返り値    :更新SQL文
    ''機能　　　:
    ''備考      :
    ''          :

    ''----------------------------------------------------------------
    Private Function UpdateUrtz_ValSendFlag(tenpoCd As String, dateFrom As String, dateTo As String) As String

        Dim strSQL As String = Nothing

        ' Every row of each store-day of the company that has an unsent row in the range is set to
        ' 1, including rows with DELDATE set.
        strSQL += " UPDATE URTZT A" & vbCrLf
        strSQL += "   SET  A.SENDFLAG = 1" & vbCrLf

        ' EXISTS ties each row to its store and date; because B.KAISYA is fixed, A.KAISYA =
        ' B.KAISYA limits the update to this company.
        strSQL += " WHERE  EXISTS " & vbCrLf
        strSQL += "(SELECT 'X'" & vbCrLf
        strSQL += " FROM    URTZT B" & vbCrLf
        strSQL += " WHERE   A.S_DATE = B.S_DATE" & vbCrLf
        strSQL += " AND     A.TENPO = B.TENPO" & vbCrLf
        strSQL += " AND     A.KAISYA = B.KAISYA" & vbCrLf
        strSQL += " AND     B.KAISYA = " & mintKaisya & vbCrLf
        ' Only store-days that still had an unsent row qualify; a store-day whose rows are all
        ' sent is left unchanged.
        strSQL += " AND     B.SENDFLAG = 0" & vbCrLf

        ' Batch does not filter stores, matching GetUrtz.
        If (mstrProcMode = BATCH) Then
        Else
            strSQL += " AND     B.TENPO IN (" & tenpoCd & ")" & vbCrLf
        End If

        ' Equal bounds use "=", covering the same days as the BETWEEN used by GetUrtz in batch.
        If dateFrom = dateTo Then
            strSQL += "    AND     B.S_DATE = " & dateFrom & vbCrLf
        Else
            strSQL += "    AND     B.S_DATE BETWEEN " & dateFrom & " AND " & dateTo & vbCrLf
        End If
        strSQL += ")"

        Return strSQL
    End Function

    '----------------------------------------------------------------
    '機能      :csvファイル作成
    '返り値    :True = 正常終了,False = 異常終了
    '機能　　　:取得データをcsvファイル形式で作成する
    '
    '備考      :
    '             :
    '
    '----------------------------------------------------------------
    Private Function CreateCsv(filePath As String) As Boolean
        Dim blnRet As Boolean

        Try
            Dim fs As Stream

            Dim csvarray() As String
            ' list collects the finished lines; list2 holds one row's fields and is cleared after
            ' each row.
            Dim list As New ArrayList
            Dim list2 As New ArrayList

            Dim r As DataRow

            For Each r In mDBTable.Rows
                'ArrayList(list)にレコードを追加しておく。
                'データ部
                For i As Integer = 1 To mDBTable.Columns.Count
                    ' DBNull.ToString gives "", so NULL values become empty fields; numbers are
                    ' formatted with the current culture.
                    list2.Add(r("COL" & i.ToString("00")).ToString)
                Next i

                'ファイルは、文字列をタブで連結して作成する
                csvarray = DirectCast(list2.ToArray(GetType(String)), String())
                ' Fields are joined with tabs and are neither quoted nor escaped, which is why
                ' tabs are replaced in SQL, as GetKmf does.
                list.Add(String.Join(vbTab, csvarray))
                list2.Clear()
            Next

            'ArrayList(list)をString配列に変換する。
            Dim texts() As String = DirectCast(list.ToArray(GetType(String)), String())
            'ArrayList(list)は不要なのでクリア。
            list.Clear()
            '出力先のファイル名指定
            '出力したいファイルをFileStreamオブジェクトとして開く
            fs = System.IO.File.Open(filePath, System.IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
            'ファイル出力(Shift_JIS）
            '出力文字コードを指定する
            'StreamWriterオブジェクトを作成する
            Using objWrite As New StreamWriter(fs, Encoding.GetEncoding("Shift-JIS"))

                'すぐに書き込まれるようにする
                objWrite.AutoFlush = True

                'ファイルに書き込む
                objWrite.WriteLine(String.Join(vbCrLf, texts))

            End Using

            ' Reached only after the writer is disposed, which flushes and closes the file; the
            ' lines were joined with CRLF and WriteLine added a final one.
            blnRet = True

        Catch objException As Exception
            '例外が発生した時の処理
            blnRet = False
            ' Logs the message and the target path; the caller only logs again and carries on.
            mobjcommDB.psbログ出力("clsVAL , clsVAL_Upload,UploadFile Exception発生:" & objException.Message & ":log=" & filePath)
        End Try

        Return blnRet

    End Function

    '----------------------------------------------------------------
    '機能      :ファイル送信(Local → Remote)
    '返り値    :True = 正常終了,False = 異常終了
    '機能　　　:作成されたcsvファイルを送信する
    '
    '備考      :
    '             :
    '
    '----------------------------------------------------------------
    Private Function UploadFile() As Boolean

        Try

            Dim intExitCode As Integer

            Using objProcess As New System.Diagnostics.Process()

                'コマンドを指定する
                objProcess.StartInfo.FileName = mstrWinSCP_Path 'WinSCP.comのパス
                ' The values after /parameter are passed unquoted and separated by single spaces,
                ' so none of them may contain a space.
                objProcess.StartInfo.WorkingDirectory = mstrWorkDir
                'コマンドに渡す引数を指定する
                objProcess.StartInfo.Arguments =
                "/console" & Space(1) &
                "/script=" & mstrScr_Nm & Space(1) &
                "/parameter " & mstrWinSCPAcct & Space(1) & mstrRemoteDir & Space(1) & mstrLocalDir & Space(1) & "*.txt" & Space(1) &
                "/log=" & mstrLogFilNm

                'コマンドプロンプトを表示しないようにする
                objProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                '起動
                objProcess.Start()
                '終了を待つ
                objProcess.WaitForExit()
                ' WaitForExit has no timeout, so the run blocks until WinSCP ends; the exit code
                ' is read before Close because Close releases the process information.
                intExitCode = objProcess.ExitCode

                'プロセスを閉じる
                objProcess.Close()
                objProcess.Dispose()

            End Using

            ' A nonzero exit code counts as failure; the details are in the WinSCP log named here.
            If intExitCode <> 0 Then
                mobjcommDB.psbログ出力("clsVAL , clsVAL_Upload,UploadFile Exception発生:log=" & mstrLogFilNm)
                Return False
            End If

            Return True

        Catch objException As Exception
            '例外が発生した時の処理
            mobjcommDB.psbログ出力("clsVAL , clsVAL_Upload,UploadFile Exception発生:" & objException.Message)
            Return False
        End Try

    End Function

    '----------------------------------------------------------------
    '機能      :select_sql発行
    '返り値    :true=正常終了(0件でもtrue),false=異常終了
    '機能　　　:
    '　　　　　:strSQLで取得したデータをmDBTableに格納する
    '           :
    '引数      :strSQL：select文
    '備考      :
    '       

    Public Function fncSQL_DataTable_EXEC(strSQL As String) As Boolean


        Try
            '-----------------------------------------------------
            ' SQL文の設定
            '-----------------------------------------------------
            With mcmdMate
                .CommandText = strSQL
                ' The connection must already be open; otherwise ExecuteReader throws and this
                ' returns False.
                .Connection = mcnnMate
            End With
            '-----------------------------------------------------
            ' SQL文の実行
            '-----------------------------------------------------
            mdrdMate = mcmdMate.ExecuteReader
            '-----------------------------------------------------
            '取得データの格納
            '-----------------------------------------------------
            mDBTable.Reset()
            ' Reset first drops the rows and columns of the previous query; without it Load would
            ' merge the new columns into the old schema and CreateCsv would count stale columns.
            mDBTable.Load(mdrdMate, LoadOption.OverwriteChanges)
            ' Zero rows still return True; callers test Rows.Count separately.
            Return True
        Catch ex As Exception
            ' Only the SQL text is logged; after a failure mDBTable keeps whatever it held when
            ' the exception occurred, and callers do not read it after False.
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Return False
        End Try

    End Function

    '----------------------------------------------------------------
    '機能      :sql発行
    '返り値    :True = 正常終了,False = 異常終了
    '機能　　　:２．ログ出力
    '           :
    '引数      :strSQL：insert, update, delete文
    '備考      :

    Private Function fncsql_write_Exec(strSQL As String) As Boolean
        'OracleTranを作成
        mtrnOracle = mcnnMate.BeginTransaction()
        ' BeginTransaction runs before the Try, so a closed connection throws to the caller
        ' instead of returning False.
        ' Each statement gets its own transaction and is committed at once. The send-flag update
        ' and the two SNAME updates therefore succeed or fail independently, and a later failure
        ' does not undo an earlier commit.
        Try

            '-----------------------------------------------------
            ' SQL文の設定
            '-----------------------------------------------------
            With mcmdMate
                ' The statement is plain SQL text, not a procedure name.
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            '-----------------------------------------------------
            ' SQL文の実行
            '-----------------------------------------------------
            mcmdMate.Transaction = mtrnOracle
            ' The affected row count is ignored, so an UPDATE matching no rows still counts as
            ' success.
            mcmdMate.ExecuteNonQuery()
            ' Committed immediately after the single statement.
            mtrnOracle.Commit()

            Return True

        Catch ex As Exception
            ' Rollback undoes the failed statement; if Rollback itself throws, the exception goes
            ' to the caller.
            mtrnOracle.Rollback()
            ' Logs the SQL text of the failed statement under mstrPGMID.
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Return False
        End Try

    End Function


End Class

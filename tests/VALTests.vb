' Runs mclsVAL as a caller does, joined to clsCommDB and the stand-ins in stubs/. The tests share
' the database of stubs/start.sh, so they run one at a time, each putting in the rows it needs.
Public Class VALTests
    Implements IDisposable

    ''' <summary>
    ''' When the VAL_DB environment variable is set, it replaces the default connection string.
    ''' </summary>
    Private ReadOnly mstrConn As String = If(Environment.GetEnvironmentVariable("VAL_DB"), "Server=127.0.0.1;Port=3306;Database=val;User ID=val;Password=val")
    Private ReadOnly mcnn As New MySqlConnection(mstrConn)
    ''' <summary>
    ''' A new GUID folder for each test instance keeps one test's output files apart from another's;
    ''' the remote folder sits beside it with a _remote suffix.
    ''' </summary>
    Private ReadOnly mstrLocal As String = Path.Combine(Path.GetTempPath(), "valtest", Guid.NewGuid().ToString("N"))
    Private ReadOnly mstrRemote As String = mstrLocal & "_remote"
    Private ReadOnly mstrLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", Now.ToString("yyyyMMdd") & ".log")
    ''' <summary>
    ''' The line count of the shared daily log is taken before the run, so NewLogLines returns only
    ''' the lines this test added.
    ''' </summary>
    Private ReadOnly mintLogLines As Integer = If(File.Exists(mstrLog), File.ReadAllLines(mstrLog).Length, 0)
    Private ReadOnly mobjVAL As New clsVAL.mclsVAL

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts with every listed table
    ''' emptied, new folders, and last-run dates of 20200101.
    ''' </summary>
    Public Sub New()
        mcnn.Open()
        For Each strTable In {"TENPO", "DBNRI", "BUNRI", "BUMON", "TOKNM", "SIIRE", "MAKER", "SNAME", "SYOHN", "KMF", "URTZT", "URTZM"}
            Exec("DELETE FROM " & strTable)
        Next
        Directory.CreateDirectory(mstrLocal)
        Directory.CreateDirectory(mstrRemote)

        ' Each array is sized to the highest index the tests use: mintChk(0..10) turns sections
        ' on, mlngDate(0..1) and (4..5) are product and sales date ranges, mlngCd(0..1) and (2..3)
        ' are product and customer code ranges.
        With mobjVAL
            .mcnnMate.ConnectionString = mstrConn
            .mcnnMate.Open()
            .mintKaisya = 1
            ' Mode "0" takes the dates and codes from these arrays; the batch test switches to
            ' "1", which reads the stored dates instead.
            .mstrProcMode = "0"
            .mintChk = New Integer(10) {}
            .mlngDate = New Long(5) {}
            .mlngCd = New Long(3) {}
            .mintBtn = New Integer(2) {}
            ' Only store 10 is exported; the sales test relies on store 20 being left out.
            .mintTenpo = {10}
            .mstrLocalDir = mstrLocal
            .mstrRemoteDir = mstrRemote
            .mstrWorkDir = mstrLocal
            ' Four levels up from the test build folder is the project folder, whose stubs/winscp
            ' is run for the upload.
            .mstrWinSCP_Path = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "winscp"))
            .mstrWinSCPAcct = "val"
            .mstrScr_Nm = "upload.scr"
            .mstrLogFilNm = mstrLocal & ".winscp.log"
            .mstrDataKbn = "1"
            .mstrZoku101 = "SEIEKI_NO"
            ' An empty attribute name is accepted; FailingQuery sets mstrZoku110 to a missing
            ' column and expects it in the SQL as A.NO_SUCH_COLUMN AS COL52.
            .mstrZoku102 = ""
            .mstrZoku103 = ""
            .mstrZoku104 = ""
            .mstrZoku105 = ""
            .mstrZoku106 = ""
            .mstrZoku107 = ""
            .mstrZoku108 = ""
            .mstrZoku109 = ""
            .mstrZoku110 = ""
        End With
        ' The row of last-run dates that Program.vb reads; the upload tests expect VALUE2 to
        ' change only when sales are sent.
        Insert("SNAME", "KAISYA, MAIN, SUB, VALUE1, VALUE2", 1, 998, 1, 20200101, 20200101)
    End Sub

    ''' <summary>
    ''' Both folder deletions are recursive, so they also remove the BackUp subfolder; database rows
    ''' stay until the next constructor clears them.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mobjVAL.mcnnMate.Close()
        mcnn.Dispose()
        Directory.Delete(mstrLocal, True)
        Directory.Delete(mstrRemote, True)
        File.Delete(mobjVAL.mstrLogFilNm)
    End Sub

    Private Function Exec(strSQL As String, ParamArray values() As Object) As Object
        Using cmd As New MySqlCommand(strSQL, mcnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Sub Insert(strTable As String, strColumns As String, ParamArray values() As Object)
        ' Only the values are parameters; table and column names are pasted into the text. Three
        ' values give VALUES (@p0,@p1,@p2), so the column and value counts must match.
        Exec("INSERT INTO " & strTable & " (" & strColumns & ") VALUES (" & String.Join(",", values.Select(Function(v, i) "@p" & i)) & ")", values)
    End Sub

    Private Sub Check(ParamArray sections() As Integer)
        For Each i In sections
            ' Index 0 gives tenpo.txt, 8 plu.txt, 9 kokyaku.txt, 10 uriagemeisai.txt, and 1 to 7
            ' the other master files.
            mobjVAL.mintChk(i) = 1
        Next
    End Sub

    Private Function Lines(strFile As String) As String()
        Dim strText As String = Encoding.GetEncoding("Shift-JIS").GetString(File.ReadAllBytes(Path.Combine(mstrLocal, strFile)))
        ' Trailing line breaks are trimmed first, so the file's final newline adds no empty
        ' element; CRLF and LF both split.
        Return strText.TrimEnd(ControlChars.Cr, ControlChars.Lf).Split({vbCrLf, vbLf}, StringSplitOptions.None)
    End Function

    Private Function Fields(strLine As String, ParamArray columns() As Integer) As String
        Dim strFields() As String = strLine.Split(ControlChars.Tab)
        ' Columns are 1-based: Fields(l, 2, 31) joins the 2nd and 31st tab-separated fields with
        ' "|", and a column past the end throws.
        Return String.Join("|", columns.Select(Function(c) strFields(c - 1)))
    End Function

    Private Function SendFlag(lngDate As Long, intTenpo As Integer) As Object
        ' MIN over every header row of the store-day, so 1 means all were marked sent; with no
        ' rows it returns DBNull.
        Return Exec("SELECT MIN(SENDFLAG) FROM URTZT WHERE S_DATE = @p0 AND TENPO = @p1", lngDate, intTenpo)
    End Function

    ' One slip of one header row (DKUBN 0) and one line.
    Private Sub Slip(lngDate As Long, intTenpo As Integer, intDenp As Integer, intKubn As Integer, intSent As Integer)
        ' Header DATA2 1 and DATA3 500; the line has JAN 4902, DKEI 300 and NEBK 20. intSent goes
        ' to SENDFLAG.
        Insert("URTZT", "KAISYA, S_DATE, TENPO, REGNO, KUBN, KYAKU, UTIME, DENP, DDATE, DKUBN, DATA1, DATA2, DATA3, DATA4, DATA5, DELDATE, SENDFLAG",
               1, lngDate, intTenpo, 1, intKubn, 100, 100000, intDenp, lngDate, 0, 500, 1, 500, 0, 0, 0, intSent)
        Insert("URTZM", "KAISYA, S_DATE, TENPO, REGNO, KUBN, KYAKU, UTIME, DENP, DDATE, GYO, JAN, URKEI, KOSU, DKEI, NEBK, PACKFLAG, TOKUBAI",
               1, lngDate, intTenpo, 1, intKubn, 100, 100000, intDenp, lngDate, 1, 4902, 500, 1, 300, 20, 0, 0)
    End Sub

    Private Function NewLogLines() As String()
        Return File.ReadAllLines(mstrLog).Skip(mintLogLines).ToArray()
    End Function

    Private Shared Function Ymd(dteDate As Date) As Long
        ' 1 December 2026 gives 20261201, the form stored in S_DATE and KOSDATE.
        Return CLng(dteDate.ToString("yyyyMMdd"))
    End Function

    Private Shared Function FileNames(strDir As String) As String()
        ' Sorted by name, so a test can compare arrays in a fixed order.
        Return Directory.GetFiles(strDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    ' The archived names without their timestamp prefix.
    Private Function BackUpFiles() As String()
        ' Looks in BackUp\yyyyMM for the current month and drops a leading 14 digits and
        ' underscore, so 20261201093000_tenpo.txt becomes tenpo.txt.
        Return FileNames(Path.Combine(mstrLocal, "BackUp", Now.ToString("yyyyMM"))).Select(Function(f) System.Text.RegularExpressions.Regex.Replace(f, "^\d{14}_", "")).OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub MastersWriteOneFileEachForTheCompany()
        ' Company 2 is inserted first and its codes are larger (store 20, maker 16), so any
        ' company-2 row in the output would show; only company-1 values are expected.
        For intKaisya As Integer = 2 To 1 Step -1
            Insert("TENPO", "KAISYA, CD, NM", intKaisya, 10 * intKaisya, "本店")
            Insert("DBNRI", "KAISYA, CD, NM", intKaisya, intKaisya, "食品")
            Insert("BUNRI", "KAISYA, CD, GRUP, NM", intKaisya, 11 * intKaisya, 1, "菓子")
            Insert("BUMON", "KAISYA, CD, GRUP, NM", intKaisya, 12 * intKaisya, 11, "ガム")
            Insert("TOKNM", "KAISYA, TENPO, CD, NM, STRDATE, ENDDATE", intKaisya, 10, 5 * intKaisya, "歳末", 20261201, 20261231)
            Insert("SIIRE", "KAISYA, CD, NM", intKaisya, 7 * intKaisya, "問屋")
            Insert("MAKER", "KAISYA, CD, NM, KANA", intKaisya, 8 * intKaisya, "製造", "セイゾウ")
            Insert("SNAME", "KAISYA, MAIN, SUB, NM, VALUE1", intKaisya, 90, 3 * intKaisya, "北区", 5)
        Next
        Check(0, 1, 2, 3, 4, 5, 6, 7)

        Assert.True(mobjVAL.fncVAL_Execute())

        ' The store name appears twice, as the 2nd and 3rd fields.
        Assert.Equal({"10" & vbTab & "本店" & vbTab & "本店" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "1" & vbTab & "0"}, Lines("tenpo.txt"))
        Assert.Equal({"1" & vbTab & "0" & vbTab & "食品" & vbTab & vbTab & "1"}, Lines("bumon.txt"))
        Assert.Equal({"11" & vbTab & "1" & vbTab & "菓子" & vbTab & vbTab & "1"}, Lines("daibunrui.txt"))
        Assert.Equal({"12" & vbTab & "11" & vbTab & "ガム" & vbTab & vbTab & "1"}, Lines("chuubunrui.txt"))
        ' Dates stored as 20261201 and 20261231 are expected as 2026-12-01 and 2026-12-31.
        Assert.Equal({"10" & vbTab & "5" & vbTab & "1" & vbTab & "歳末" & vbTab & "2026-12-01" & vbTab & "2026-12-31"}, Lines("kikaku.txt"))
        Assert.Equal({"7" & vbTab & "問屋" & vbTab & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0"}, Lines("shiiresaki.txt"))
        Assert.Equal({"8" & vbTab & "製造" & vbTab & "セイゾウ" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0"}, Lines("maker.txt"))
        Assert.Equal({"3" & vbTab & "北区" & vbTab & "5" & vbTab & "0" & vbTab & "0"}, Lines("chiku.txt"))
    End Sub

    <Fact>
    Public Sub ProductsByUpdateDateAndByCodeWithDepartmentPseudoProducts()
        Insert("TENPO", "KAISYA, CD, NM", 1, 10, "A")
        Insert("TENPO", "KAISYA, CD, NM", 1, 20, "B")
        Insert("BUMON", "KAISYA, CD, NM", 1, 12, "ガム")
        Insert("MAKER", "KAISYA, CD, NM", 1, 5, "製造")
        ' Product 4901 exists in stores 20 and 10 with different names, BUMON and CLASS values, so
        ' the expected line shows which store each field comes from.
        Insert("SYOHN", "KAISYA, TENPO, CD, NM, MAKER, BUMON, CLASS, DKINS, UKINS, SIIRE1, DELDATE, KOSDATE", 1, 20, 4901, "Other", 5, 14, 4, 90, 140, 8, 0, 20261201)
        Insert("SYOHN", "KAISYA, TENPO, CD, NM, MAKER, BUMON, CLASS, DKINS, UKINS, SIIRE1, DELDATE, KOSDATE", 1, 10, 4901, "Tea's", 5, 12, 3, 100, 150, 7, 0, 20261201)
        ' KOSDATE 20261101 falls outside the date range set below, so 4902 appears only in the
        ' second run, by code.
        Insert("SYOHN", "KAISYA, TENPO, CD, NM, MAKER, BUMON, DELDATE, KOSDATE", 1, 10, 4902, "Old", 5, 12, 20261130, 20261101)
        Insert("SYOHN", "KAISYA, TENPO, CD, NM, KOSDATE", 2, 10, 4903, "Other company", 20261201)
        Check(8)
        ' mintBtn(0) 1 picks products by KOSDATE within mlngDate(0..1); 0 picks them by code
        ' within mlngCd(0..1).
        mobjVAL.mintBtn(0) = 1
        mobjVAL.mlngDate(0) = 20261125
        mobjVAL.mlngDate(1) = 20261205

        Assert.True(mobjVAL.fncVAL_Execute())
        ' The lowest store's fields, the highest department across stores, the name's apostrophe made full-width.
        Assert.Equal({"4901|Tea’s|5|製造|14|14|3|100|150|7|0", "9990000000120|部門_ガム|0| |12|12|0|0|0|0|0"},
                     Lines("plu.txt").Select(Function(l) Fields(l, 2, 4, 5, 6, 8, 9, 10, 11, 12, 13, 31)))

        ' The code range 4902..4902 picks the row the date range missed; its column 31 is 1
        ' (DELDATE set), where 4901 with DELDATE 0 gave 0.
        mobjVAL.mintBtn(0) = 0
        mobjVAL.mlngCd(0) = 4902
        mobjVAL.mlngCd(1) = 4902
        Assert.True(mobjVAL.fncVAL_Execute())
        Assert.Equal({"4902|1", "9990000000120|0"}, Lines("plu.txt").Select(Function(l) Fields(l, 2, 31)))
    End Sub

    <Fact>
    Public Sub CustomersWithTheErrorListOfShortDates()
        Insert("SNAME", "KAISYA, MAIN, SUB, NM, VALUE1", 1, 90, 3, "北区", 5)
        ' The expected line below shows each conversion: the tab in the name becomes a space, SEX
        ' 1 gives 2 (2 gives 1, 0 gives 3), the ZIPCD hyphen is dropped, CHIKU 3 becomes that
        ' area's VALUE1 5, and the comma in MAIL becomes a period.
        Insert("KMF", "KAISYA, CD, NM, SEX, TYMD, NYUKAI, UDATE, CHIKU, ZIPCD, MAIL, DMFLG, SEIEKI_NO, KOSDATE",
               1, 100, "山田" & vbTab & "花子", 1, 19900215, 20200101, 20261201, 3, "060-0001", "a,b@example.jp", 0, "S-1", 20261201)
        Insert("KMF", "KAISYA, CD, NM, SEX, TYMD, NYUKAI, KOSDATE", 1, 101, "Short", 2, 1990, 20200101, 20261201)
        Insert("KMF", "KAISYA, CD, NM, TYMD, NYUKAI, KOSDATE", 1, 102, "Blank", 0, 2020, 20261201)
        Insert("KMF", "KAISYA, CD, NM, TYMD, KOSDATE", 2, 103, "Other company", 19900101, 20261201)
        Check(9)
        ' With codes 100 to 103, company 2's customer 103 is still left out.
        mobjVAL.mlngCd(2) = 100
        mobjVAL.mlngCd(3) = 103

        Assert.True(mobjVAL.fncVAL_Execute())

        Assert.Equal({"100|山田 花子|2|1990-02-15|0600001|5|a.b@example.jp|2020-01-01|2020-01-01|2026-12-01|1|S-1",
                      "101|Short|1||||||||1|",
                      "102|Blank|3||||||||1|"},
                     Lines("kokyaku.txt").Select(Function(l) Fields(l, 2, 4, 6, 7, 8, 10, 21, 29, 30, 31, 33, 43)))
        ' Birth or join dates of 2 to 7 characters; a full date is blanked.
        Assert.Equal({"101" & vbTab & "Short" & vbTab & "1990" & vbTab, "102" & vbTab & "Blank" & vbTab & "0" & vbTab & "2020"}, Lines("kokyakuerr").OrderBy(Function(l) l))

        ' An eight-digit birth date that is no real date fails the customer query.
        Exec("UPDATE KMF SET TYMD = 19901332 WHERE CD = 100")
        ' The failure is reported as False rather than an exception, as with FailingQuery's bad
        ' column.
        Assert.False(mobjVAL.fncVAL_Execute())
    End Sub

    <Fact>
    Public Sub SalesHeadersAndLinesOfTheChosenUnsentStoreDays()
        Insert("TENPO", "KAISYA, CD", 1, 10)
        Insert("TENPO", "KAISYA, CD", 1, 20)
        ' Slip 1: a sale with a discounted line and a PACKFLAG line; its header sums come from URTZT.
        Insert("URTZT", "KAISYA, S_DATE, TENPO, REGNO, KUBN, KYAKU, UTIME, DENP, DDATE, DKUBN, DATA1, DATA2, DATA3, DATA4, DELDATE, SENDFLAG",
               1, 20261201, 10, 1, 1, 100, 100000, 1, 20261201, 0, 0, 3, 1000, 30, 0, 0)
        ' Slip 1's DKUBN 1 row, holding 800 in DATA1; the first run still takes the header amount
        ' 1000 from the DKUBN 0 row's DATA3.
        Insert("URTZT", "KAISYA, S_DATE, TENPO, REGNO, KUBN, KYAKU, UTIME, DENP, DDATE, DKUBN, DATA1, DELDATE, SENDFLAG",
               1, 20261201, 10, 1, 1, 100, 100000, 1, 20261201, 1, 800, 0, 0)
        ' GYO 5 and 9 are expected renumbered 1 and 2, after the header's 0.
        Insert("URTZM", "KAISYA, S_DATE, TENPO, REGNO, KUBN, KYAKU, UTIME, DENP, DDATE, GYO, JAN, URKEI, KOSU, DKEI, NEBK, PACKFLAG, TOKUBAI",
               1, 20261201, 10, 1, 1, 100, 100000, 1, 20261201, 5, 4901, 600, 2, 400, 30, 0, 0)
        ' This PACKFLAG 1 line with JAN 0 is expected as code 9990000999990, with amount and cost
        ' 0, quantity 1 and BUMON_INPUT 1.
        Insert("URTZM", "KAISYA, S_DATE, TENPO, REGNO, KUBN, KYAKU, UTIME, DENP, DDATE, GYO, JAN, URKEI, KOSU, DKEI, NEBK, PACKFLAG, TOKUBAI",
               1, 20261201, 10, 1, 1, 100, 100000, 1, 20261201, 9, 0, 400, 1, 200, 0, 1, 0)
        ' Slip 2: a KUBN 2 slip, whose amounts turn negative and whose discount turns positive.
        Slip(20261201, 10, 2, 2, 0)
        Slip(20261201, 20, 3, 1, 0)     ' a store left out by the store list
        Slip(20261202, 10, 4, 1, 1)     ' a store-day already sent
        Check(10)
        ' Sales date range 20261201 to 20261202: slip 4 falls inside it but is already sent, so it
        ' must not appear.
        mobjVAL.mlngDate(4) = 20261201
        mobjVAL.mlngDate(5) = 20261202

        Assert.True(mobjVAL.fncVAL_Execute())
        ' Store, slip, GYO, KYKSU, JAN, amount, quantity, cost, discount, BUMON_INPUT.
        Assert.Equal({"10|1|0|1|0|1000|3|400|30|0",
                      "10|1|1|0|4901|600|2|400|-30|0",
                      "10|1|2|0|9990000999990|0|1|0|0|1",
                      "10|2|0|-1|0|-500|-1|-300|0|0",
                      "10|2|1|0|4902|-500|-1|-300|20|0"},
                     Lines("uriagemeisai.txt").Select(Function(l) Fields(l, 2, 6, 7, 8, 9, 10, 11, 12, 13, 24)))

        ' Any other mintUriageKbn takes the header amount from the DKUBN codes in mstrDataKbn.
        mobjVAL.mintUriageKbn = 1
        ' The header takes DATA1 summed over DKUBN 0 and 1: 0 + 800 = 800 for slip 1, and slip 2's
        ' 500 becomes -500 because it is KUBN 2.
        mobjVAL.mstrDataKbn = "0,1"
        Assert.True(mobjVAL.fncVAL_Execute())
        Assert.Equal({"1|800", "2|-500"}, Lines("uriagemeisai.txt").Where(Function(l) Fields(l, 7) = "0").Select(Function(l) Fields(l, 6, 10)))
    End Sub

    <Fact>
    Public Sub UploadMarksTheSentSalesAndArchivesTheFiles()
        Insert("KMF", "KAISYA, CD, NM, TYMD, KOSDATE", 1, 101, "Short", 1990, 20261201)
        Insert("TENPO", "KAISYA, CD", 1, 10)
        Slip(20261201, 10, 1, 1, 0)
        Slip(20261203, 10, 2, 1, 0)
        Check(9, 10)
        mobjVAL.mlngCd(2) = 101
        mobjVAL.mlngCd(3) = 101
        mobjVAL.mlngDate(4) = 20261201
        mobjVAL.mlngDate(5) = 20261202
        ' mintFlg 1 uploads the files; without it, as in OnlineRun, they stay in the local folder.
        mobjVAL.mintFlg = 1

        Assert.True(mobjVAL.fncVAL_Execute())

        ' The error list kokyakuerr.txt is archived but not uploaded.
        Assert.Equal({"kokyaku.txt", "uriagemeisai.txt"}, FileNames(mstrRemote))
        Assert.Equal(1D, SendFlag(20261201, 10))
        Assert.Equal(0D, SendFlag(20261203, 10))
        ' VALUE2 becomes the range end 20261202, not the last slip date, and the slip of 20261203
        ' outside the range stays unsent.
        Assert.Equal(20261202D, Exec("SELECT VALUE2 FROM SNAME WHERE MAIN = 998"))
        Assert.Equal(20200101D, Exec("SELECT VALUE1 FROM SNAME WHERE MAIN = 998"))
        ' GetFiles counts only files, so the BackUp subfolder does not count against the empty
        ' local folder.
        Assert.Empty(Directory.GetFiles(mstrLocal))
        Assert.Equal({"kokyaku.txt", "kokyakuerr.txt", "uriagemeisai.txt"}, BackUpFiles())

        ' A failed sales query marks nothing, though another section's file is uploaded.
        mobjVAL.mintChk(9) = 0
        Check(0)
        mobjVAL.mlngDate(4) = 20261203
        mobjVAL.mlngDate(5) = 20261203
        ' An empty mstrDataKbn is expected to fail the sales query, even with mintUriageKbn 0.
        mobjVAL.mstrDataKbn = ""
        Assert.False(mobjVAL.fncVAL_Execute())
        ' The remote folder still holds the first run's files; only tenpo.txt is new.
        Assert.Equal({"kokyaku.txt", "tenpo.txt", "uriagemeisai.txt"}, FileNames(mstrRemote))
        Assert.Equal(0D, SendFlag(20261203, 10))
        Assert.Equal(20261202D, Exec("SELECT VALUE2 FROM SNAME WHERE MAIN = 998"))
    End Sub

    <Fact>
    Public Sub FailedUploadLeavesTheSalesUnsentAndStillArchives()
        Insert("TENPO", "KAISYA, CD", 1, 10)
        Slip(20261201, 10, 1, 1, 0)
        Check(0, 10)
        mobjVAL.mlngDate(4) = 20261201
        mobjVAL.mlngDate(5) = 20261201
        mobjVAL.mintFlg = 1
        ' A missing remote folder makes the upload fail, so nothing is marked sent and VALUE2
        ' stays at 20200101.
        mobjVAL.mstrRemoteDir = mstrRemote & "_missing"

        Assert.False(mobjVAL.fncVAL_Execute())

        Assert.Equal(0D, SendFlag(20261201, 10))
        Assert.Equal(20200101D, Exec("SELECT VALUE2 FROM SNAME WHERE MAIN = 998"))
        Assert.Equal({"tenpo.txt", "uriagemeisai.txt"}, BackUpFiles())
    End Sub

    <Fact>
    Public Sub BatchRunTakesTheDaysAfterTheStoredDatesUpToTheBusinessDate()
        ' The test expects the batch run's business date to be yesterday before noon and today
        ' from noon on.
        Dim dteBusiness As Date = If(Now.Hour < 12, Today.AddDays(-1), Today)
        Insert("TENPO", "KAISYA, CD", 1, 10)
        Exec("UPDATE SNAME SET VALUE1 = @p0, VALUE2 = @p0 WHERE MAIN = 998", Ymd(dteBusiness.AddDays(-3)))
        ' KOSDATE exactly on the stored date is excluded, and a day after the business date is
        ' excluded too, so only 4902 is expected.
        Insert("SYOHN", "KAISYA, TENPO, CD, NM, KOSDATE", 1, 10, 4901, "Stored day", Ymd(dteBusiness.AddDays(-3)))
        Insert("SYOHN", "KAISYA, TENPO, CD, NM, KOSDATE", 1, 10, 4902, "New", Ymd(dteBusiness.AddDays(-2)))
        Insert("SYOHN", "KAISYA, TENPO, CD, NM, KOSDATE", 1, 10, 4903, "Tomorrow", Ymd(dteBusiness.AddDays(1)))
        Slip(Ymd(dteBusiness.AddDays(-3)), 10, 1, 1, 0)
        Slip(Ymd(dteBusiness), 10, 2, 1, 0)
        Slip(Ymd(dteBusiness.AddDays(1)), 10, 3, 1, 0)
        ' A company-2 header of the business date must stay unsent.
        Insert("URTZT", "KAISYA, S_DATE, TENPO, DKUBN, DELDATE, SENDFLAG", 2, Ymd(dteBusiness), 20, 0, 0, 0)     ' another company's
        ' The caller hands in the stored dates; the batch run moves them one day on.
        mobjVAL.mstrProcMode = "1"
        mobjVAL.mintS_DateBfr = Ymd(dteBusiness.AddDays(-3))
        mobjVAL.mintS_DateBfr2 = Ymd(dteBusiness.AddDays(-3))

        ' No Check call and no mintFlg: in batch mode the run is expected to choose products,
        ' stores and sales itself and to upload them.
        Assert.True(mobjVAL.fncVAL_Execute())

        Assert.Equal({"plu.txt", "tenpo.txt", "uriagemeisai.txt"}, FileNames(mstrRemote))
        Assert.Equal({"4902"}, File.ReadAllLines(Path.Combine(mstrRemote, "plu.txt")).Select(Function(l) Fields(l, 2)))
        Assert.Equal({"2"}, File.ReadAllLines(Path.Combine(mstrRemote, "uriagemeisai.txt")).Select(Function(l) Fields(l, 6)).Distinct())
        Assert.Equal(0D, SendFlag(Ymd(dteBusiness.AddDays(-3)), 10))
        Assert.Equal(1D, SendFlag(Ymd(dteBusiness), 10))
        Assert.Equal(0D, SendFlag(Ymd(dteBusiness.AddDays(1)), 10))
        Assert.Equal(0D, SendFlag(Ymd(dteBusiness), 20))
        ' Both stored dates are expected to move to the business date.
        Assert.Equal(CDec(Ymd(dteBusiness)), Exec("SELECT VALUE1 FROM SNAME WHERE MAIN = 998"))
        Assert.Equal(CDec(Ymd(dteBusiness)), Exec("SELECT VALUE2 FROM SNAME WHERE MAIN = 998"))
    End Sub

    <Fact>
    Public Sub OnlineRunWithoutUploadLeavesTheFilesInTheLocalFolder()
        Insert("TENPO", "KAISYA, CD", 1, 10)
        Slip(20261201, 10, 1, 1, 0)
        Check(0, 10)
        mobjVAL.mlngDate(4) = 20261201
        mobjVAL.mlngDate(5) = 20261201

        ' Without mintFlg the run still returns True; no file is uploaded or archived, and
        ' SENDFLAG stays 0.
        Assert.True(mobjVAL.fncVAL_Execute())

        Assert.Equal({"tenpo.txt", "uriagemeisai.txt"}, FileNames(mstrLocal))
        Assert.Empty(Directory.GetFiles(mstrRemote))
        Assert.Equal(0D, SendFlag(20261201, 10))
    End Sub

    <Fact>
    Public Sub FailingQueryReturnsFalseWhileTheOtherSectionsWriteTheirFiles()
        Insert("TENPO", "KAISYA, CD", 1, 10)
        Insert("KMF", "KAISYA, CD, NM", 1, 100, "Customer")
        Check(0, 9)
        ' mlngCd(2) stays 0, so the range 0 to 999 takes in customer 100.
        mobjVAL.mlngCd(3) = 999
        mobjVAL.mstrZoku110 = "NO_SUCH_COLUMN"

        Assert.False(mobjVAL.fncVAL_Execute())

        ' Store output comes first and is unaffected by the customer section's failure.
        Assert.Equal({"tenpo.txt"}, FileNames(mstrLocal))
        ' The error line holds the SQL text, which shows the failing column under its COL52 alias.
        Assert.Contains(NewLogLines(), Function(l) l.Contains("ERR clsVAL") AndAlso l.Contains("A.NO_SUCH_COLUMN AS COL52"))
    End Sub

    <Fact>
    Public Sub SelectIsTrueOnZeroRowsAndFalseOnAFailure()
        ' Zero rows still count as success; only a failing statement gives False.
        Assert.True(mobjVAL.fncSQL_DataTable_EXEC("SELECT CD FROM TENPO"))
        Assert.Empty(mobjVAL.mDBTable.Rows)
        Assert.False(mobjVAL.fncSQL_DataTable_EXEC("SELECT CD FROM NO_SUCH_TABLE"))
    End Sub

    <Fact>
    Public Sub EachStepLeavesItsLineInTheLog()
        Insert("TENPO", "KAISYA, CD", 1, 10)
        Check(0)
        mobjVAL.mintFlg = 1

        Assert.True(mobjVAL.fncVAL_Execute())

        ' Each line is cut after " clsVAL , ", whose 10 characters are the +10, leaving the step
        ' text.
        Dim strSteps() As String = NewLogLines().Select(Function(l) l.Substring(l.IndexOf(" clsVAL , ") + 10)).ToArray()
        ' The first four steps come in order: store query, file write, then the folder and name of
        ' the file.
        Assert.Equal({"店舗マスタ：データ取得", "店舗マスタ：ファイル作成", "対象ファイル：" & mstrLocal, "ファイル名：tenpo.txt"}, strSteps.Take(4))
        Assert.Contains("ファイル送信：成功", strSteps)
        Assert.Contains("VAL連携処理:End", strSteps)
    End Sub

End Class

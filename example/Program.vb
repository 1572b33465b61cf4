' A caller's part in a batch run: example.exe CONNECTION LOCALDIR REMOTEDIR WINSCP
Module Program
    Sub Main(args As String())
        Dim objVAL As New clsVAL.mclsVAL

        ' args(0) goes to the connection unchanged, and args(1) below serves as the local folder,
        ' the work folder and the folder of winscp.log.
        objVAL.mcnnMate.ConnectionString = args(0)
        objVAL.mcnnMate.Open()
        objVAL.mintKaisya = 1
        objVAL.mstrProcMode = "1"

        ' The last run's dates: VALUE1 for masters and customers, VALUE2 for sales.
        objVAL.fncSQL_DataTable_EXEC("SELECT NVL(VALUE1, 0) AS VALUE1, NVL(VALUE2, 0) AS VALUE2 FROM SNAME WHERE KAISYA = 1 AND MAIN = 998 AND SUB = 1")
        ' With no SNAME row, both last-run dates keep their defaults; NVL makes a stored null read
        ' as 0.
        If objVAL.mDBTable.Rows.Count > 0 Then
            objVAL.mintS_DateBfr = objVAL.mDBTable.Rows(0)("VALUE1")
            objVAL.mintS_DateBfr2 = objVAL.mDBTable.Rows(0)("VALUE2")
        End If

        objVAL.mstrLocalDir = args(1)
        objVAL.mstrRemoteDir = args(2)
        objVAL.mstrWinSCP_Path = args(3)
        objVAL.mstrWorkDir = args(1)
        objVAL.mstrWinSCPAcct = "val"
        objVAL.mstrScr_Nm = "upload.scr"
        objVAL.mstrLogFilNm = Path.Combine(args(1), "winscp.log")
        ' Header amounts are taken from DKUBN 1 rows only when mintUriageKbn is not 0; with 0, as
        ' set below, the tests expect the DKUBN 0 row's DATA3 to be used.
        objVAL.mstrDataKbn = "1"
        objVAL.mintUriageKbn = 0
        objVAL.mstrZoku101 = "SEIEKI_NO"
        objVAL.mstrZoku102 = "BNAME"
        objVAL.mstrZoku103 = "BCODE"
        objVAL.mstrZoku104 = "POSTNO"
        objVAL.mstrZoku105 = "SEIBETU"
        objVAL.mstrZoku106 = "BIRTHDAY"
        objVAL.mstrZoku107 = "REPOT"
        objVAL.mstrZoku108 = "ITAKU_CD"
        objVAL.mstrZoku109 = "NENREI"
        objVAL.mstrZoku110 = "KBN"

        ' Prints the run's Boolean result; the tests expect False when any section's query or the
        ' upload fails.
        Console.WriteLine(objVAL.fncVAL_Execute())
        objVAL.mcnnMate.Close()
    End Sub
End Module

''' <summary>
''' Common routines shared by the export classes: the processing log. Each call appends one
''' timestamped line to Log\yyyyMMdd.log beside the running program.
''' </summary>
Public Class mclsCommDB

    '----------------------------------------------------------------
    '機能      :ログ出力
    '引数      :strMsg：出力メッセージ
    '----------------------------------------------------------------
    Public Sub psbログ出力(strMsg As String)
        Dim strDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")

        Directory.CreateDirectory(strDir)
        File.AppendAllText(Path.Combine(strDir, Now.ToString("yyyyMMdd") & ".log"), Now.ToString("yyyy/MM/dd HH:mm:ss") & " " & strMsg & vbCrLf)
    End Sub

    '----------------------------------------------------------------
    '機能      :エラーログ出力
    '引数      :strPGMID：プログラムID, strSQL：SQL文, objException：例外(Nothing可)
    '----------------------------------------------------------------
    Public Sub psbログ出力ERR(strPGMID As String, strSQL As String, objException As Exception)
        Dim strMsg As String = "ERR " & strPGMID & " SQL:" & strSQL.Replace(vbCrLf, " ")

        If objException IsNot Nothing Then
            strMsg += " Exception:" & objException.Message
        End If
        psbログ出力(strMsg)
    End Sub

End Class

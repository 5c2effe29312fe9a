Option Strict Off
Option Explicit On

''' <summary>
''' The system's common DB helper: the system date and the day's log file.
''' </summary>
Public Class mclsCommDB

    Public mintSYSDATE As Integer           'システム日付(yyyyMMdd)
    Public mintSYSDATE_Time As Integer      'システム時刻(HHmmss)

    Public Sub pfcGetSysdate()
        Dim dtmNow As DateTime = Now
        mintSYSDATE = Format(dtmNow, "yyyyMMdd")
        mintSYSDATE_Time = Format(dtmNow, "HHmmss")
    End Sub

    ''' <summary>
    ''' Appends one time-stamped line to the day's file in the LOG folder beside the program.
    ''' </summary>
    Public Sub psbログ出力(ByVal strMessage As String)
        Dim strFolder As String = IO.Path.Combine(AppContext.BaseDirectory, "LOG")
        IO.Directory.CreateDirectory(strFolder)
        IO.File.AppendAllText(IO.Path.Combine(strFolder, Format(Now, "yyyyMMdd") & ".log"),
                              Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & strMessage & vbCrLf)
    End Sub

    ''' <summary>
    ''' Logs a failure and shows it to the operator on standard error.
    ''' </summary>
    Public Sub psbログ出力ERR(ByVal strPGMID As String, ByVal strSQL As String, ByVal objExcept As Exception)
        psbログ出力ERR_LOG(strPGMID, strSQL, objExcept)
        Console.Error.WriteLine(strPGMID & " ERROR: " & strSQL & " " & objExcept?.Message)
    End Sub

    ''' <summary>
    ''' Logs a failure to the log file only, for automatic runs.
    ''' </summary>
    Public Sub psbログ出力ERR_LOG(ByVal strPGMID As String, ByVal strSQL As String, ByVal objExcept As Exception)
        psbログ出力(strPGMID & " ERROR: " & strSQL & " " & objExcept?.Message)
    End Sub

End Class

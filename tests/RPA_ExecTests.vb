Imports System.IO
Imports Xunit

''' <summary>
''' Tests MagicCMD's script runner: most tests pass script lines to RPA_Exec.Do_Something in-process
''' and compare what the stub RPA writes to standard output, and one runs MagicCMD.exe under mono as
''' a child process. Each test points Mono's local event log at its own temporary folder and then
''' reads the log entry files back to check the entry type and message.
''' </summary>
Public Class RPA_ExecTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own fresh log folder and
    ''' sees only its own entries.
    ''' </summary>
    Private ReadOnly LogDir As String = Path.Combine(Path.GetTempPath(), "MagicCMD.Tests." & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' Set before any logging, and inherited by the mono child process, so every event log
        ' write lands under LogDir.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & LogDir)
    End Sub

    Private Function LogEntries() As String()
        Dim folder As String = Path.Combine(LogDir, "Application")
        ' No folder means nothing was logged, so an empty array is returned and Assert.Single
        ' fails.
        If Not Directory.Exists(folder) Then Return New String() {}
        Return Directory.GetFiles(folder, "*.log").Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ' Runs the script text through RPA_Exec.Do_Something and returns what it wrote to standard output.
    Private Function Run(ByVal ParamArray lines() As String) As String
        Dim out As New StringWriter()
        Dim stdout As TextWriter = Console.Out
        Console.SetOut(out)
        Try
            RPA_Exec.Do_Something(String.Join(vbCrLf, lines))
        Finally
            ' Restoring in Finally keeps later tests writing to the real console even if
            ' Do_Something throws.
            Console.SetOut(stdout)
        End Try
        Return out.ToString().Replace(vbCrLf, vbLf)
    End Function

    <Fact>
    Public Sub Program_RunsScriptFileAndLogsSuccess()
        Dim script As String = Path.Combine(LogDir, "start.txt")
        Directory.CreateDirectory(LogDir)
        File.WriteAllText(script, "DIM i As Integer" & vbCrLf & "FOR i = 1 TO 2" & vbCrLf & "KEY(VK_0 + i)" & vbCrLf & "NEXT" & vbCrLf)
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MagicCMD.exe") & """ """ & script & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Using p As Process = Process.Start(psi)
            ' Reading the pipe to the end before WaitForExit keeps a full output buffer from
            ' stalling the child.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' KEY(VK_0 + i) for i = 1 and 2 prints 49 and 50.
            Assert.Equal("KEY 49" & vbLf & "KEY 50" & vbLf, output.Replace(vbCrLf, vbLf))
        End Using
        Dim entry As String = Assert.Single(LogEntries())
        ' Entry type 4 is Information, and 1 is Error.
        Assert.Contains("EntryType: 4", entry)
        Assert.Contains("MagicCMD 処理が正常終了しました。" & vbCrLf & script, entry)
    End Sub

    <Fact>
    Public Sub SPChar_Replace_ReplacesMarkersOutsideQuotes()
        ' Quoted text keeps its marker, the lowercase marker is still replaced, and the bare "<"
        ' in (1 < 2) is kept.
        Assert.Equal("x = ""a<#TAB>b"" &  Chr(34)  &  vbTab  &  vbCrLf  & (1 < 2)",
                     RPA_Exec.SPChar_Replace("x = ""a<#TAB>b"" & <#DBL> & <#tab> & <#CRLF> & (1 < 2)"))
        ' An opening quote with no closing quote is dropped.
        Assert.Equal("x = a", RPA_Exec.SPChar_Replace("x = ""a"))
    End Sub

    <Fact>
    Public Sub Do_Something_RunsEveryStatement()
        Dim output As String = Run(
            "PUBLIC total As Integer",
            "CONST LIMIT As Integer = 4",
            "DIM i As Integer",
            "REM loops",
            "FOR i = 1 TO 10",
            "IF i = 2",
            "CONT",
            "ELSE",
            "LET total = total + i",
            "FI",
            "IF i = LIMIT",
            "BREAK",
            "FI",
            "NEXT",
            "KEY(total)",
            "WHILE total > 6",
            "LET total = total - 1",
            "WEND",
            "REPEAT",
            "LET total = total * 2",
            "UNTIL total > 20",
            "KEY(total)",
            "TRY",
            "LET i = 1 \ (i - i)",
            "KEY(1)",
            "EXCEPT",
            "KEY(2)",
            "ENDTRY",
            ".WAIT(1)",
            ".KEY(3)",
            "QUIT True",
            "KEY(4)")
        ' Trace: the loop adds 1, 3 and 4 (2 is skipped) and breaks at 4, giving 8. WHILE lowers
        ' it to 6 and REPEAT doubles it to 12, then 24. With i = 4, the TRY divides by zero, so
        ' only KEY(2) runs. QUIT stops before KEY(4).
        Assert.Equal("KEY 8" & vbLf & "KEY 24" & vbLf & "KEY 2" & vbLf & "KEY 3" & vbLf, output)
    End Sub

    <Fact>
    Public Sub Do_Something_LogsUnknownCommandAndCompileErrorAndRunsNothing()
        ' The compile error is on the last line, which has no line break after it. The unused
        ' variable only gives a warning, which is not logged.
        Dim output As String = Run("DIM unused As Integer", "KEY(1)", "JUMP 2", "LET x = 3")
        Assert.Equal("", output)
        Dim entry As String = Assert.Single(LogEntries()).Replace(vbCrLf, vbLf)
        Assert.Contains("EntryType: 1", entry)
        ' Nothing ran, yet both the unknown command and the compile error are reported in a single
        ' entry.
        Assert.Contains("エラー発生行：3" & vbLf & "エラーコード：RPASYSTEM99", entry)
        Assert.Contains("エラー発生行：4" & vbLf & "エラーコード：BC30451", entry)
        Assert.DoesNotContain("BC42024", entry)
    End Sub

    <Fact>
    Public Sub Do_Something_LogsRuntimeErrorAsError()
        ' i is 0, so the division throws after KEY(1), and KEY(2) never runs.
        Dim output As String = Run("DIM i As Integer", "KEY(1)", "LET i = 1 \ i", "KEY(2)")
        Assert.Equal("KEY 1" & vbLf, output)
        Dim entry As String = Assert.Single(LogEntries())
        Assert.Contains("EntryType: 1", entry)
        Assert.Contains("MagicCMD 処理が異常終了しました。", entry)
    End Sub

End Class

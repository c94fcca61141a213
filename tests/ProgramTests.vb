' Runs the built MRTGIntegrator.exe under Mono, as a user would, each run in its own temporary
' working directory so that the saved data file and the event log stay apart.
Public Class ProgramTests

  ' 00:10:00 on 2026-12-01 UTC, so that the entry 600 s older is the first second of the month.
  Private Const newest As Long = 1796083800

  Private ReadOnly workDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

  ' A log of count entries 300 s apart from newestTime down, averaging 100, 200, ... in and 10, 20, ... out.
  Private Sub WriteLog(newestTime As Long, count As Integer)
    Dim text As String = newestTime & " 123456 654321" & vbLf
    For k As Integer = 0 To count - 1
      text &= String.Join(" ", newestTime - 300 * k, 100 * (k + 1), 10 * (k + 1), 200 * (k + 1), 20 * (k + 1)) & vbLf
    Next
    File.WriteAllText(Path.Combine(workDir, "router.log"), text)
  End Sub

  Private Function Run(arguments As String, ByRef exitCode As Integer) As String
    Dim info As New ProcessStartInfo("mono", """" & GetType(Utility).Assembly.Location & """ " & arguments)
    info.WorkingDirectory = workDir
    info.UseShellExecute = False
    info.RedirectStandardOutput = True
    info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(workDir, "eventlog")
    Using program As Process = Process.Start(info)
      Dim output As String = program.StandardOutput.ReadToEnd()
      program.WaitForExit()
      exitCode = program.ExitCode
      Return output.Replace(vbCr, "")
    End Using
  End Function

  <Fact>
  Public Sub PlainRunIntegratesTheLogAndTheSavedFileCarriesTotalsToAGrownLog()
    Dim exitCode As Integer
    WriteLog(newest, 5)
    Dim output As String = Run("router.log", exitCode)
    Assert.Equal(0, exitCode)
    Assert.Contains("router.log", output)
    Assert.Contains("Bytes in: 300000" & vbLf & "Bytes out: 30000" & vbLf & "Bytes total: 330000" & vbLf, output)

    ' One entry more: only its 300 new seconds at 100 in and 10 out are added.
    WriteLog(newest + 300, 6)
    Assert.Contains("Bytes in: 330000" & vbLf & "Bytes out: 33000" & vbLf & "Bytes total: 363000" & vbLf, Run("router.log", exitCode))
    Assert.Equal("330000" & vbLf & "33000" & vbLf & "363000" & vbLf, Run("/q router.log", exitCode))
  End Sub

  <Fact>
  Public Sub QuietPrintsOnlyTheThreeTotals()
    Dim exitCode As Integer
    WriteLog(newest, 5)
    Assert.Equal("300000" & vbLf & "30000" & vbLf & "330000" & vbLf, Run("/q router.log", exitCode))
  End Sub

  <Fact>
  Public Sub MonthBoundaryRestartsTheTotalsAtTheFirstSecondOfTheMonth()
    Dim exitCode As Integer
    WriteLog(newest, 5)
    Assert.Equal("90000" & vbLf & "9000" & vbLf & "99000" & vbLf, Run("/q /m router.log", exitCode))

    ' Totals saved up to a time in November are dropped, not carried into December.
    File.WriteAllText(Path.Combine(workDir, "MRTGIntegratorSavedData.txt"), (newest - 1200) & " 5 5 5")
    Assert.Equal("90000" & vbLf & "9000" & vbLf & "99000" & vbLf, Run("/m /q router.log", exitCode))
  End Sub

  <Fact>
  Public Sub NoArgumentsPrintsTheUsage()
    Dim exitCode As Integer
    Assert.StartsWith("Usage: MRTGIntegrator.exe [/q] [/m]", Run("", exitCode))
    Assert.Equal(0, exitCode)
  End Sub

  <Fact>
  Public Sub MissingLogFailsQuietlyAndWritesTheEventLog()
    Dim exitCode As Integer
    Assert.Equal("", Run("/q missing.log", exitCode))
    Assert.Equal(1, exitCode)
    Dim entries() As String = Directory.GetFiles(Path.Combine(workDir, "eventlog"), "*", SearchOption.AllDirectories)
    Assert.Contains(entries, Function(entry) File.ReadAllText(entry).Contains("missing.log"))
  End Sub

End Class

' Turns the average in and out rates of an MRTG log into byte counts and keeps running totals
' across runs. Main reads the command line and parses the log into the data array. It then loads
' the earlier totals and their cut-off time, integrates only entries newer than that time, prints
' the results and writes the newest log time with the new totals for the next run. All state lives
' in module fields shared by these steps, so Main runs them once, top to bottom.
' ConditionalWriteline decides what reaches the console, and ReportError also writes to the event
' log and sets a failing exit code.
Imports System.DateTime
Imports System.Environment
Imports System.IO
Imports System.Security.Permissions

Module Main

    Private foundString As String = String.Empty

    ''' <summary>
    ''' len counts the parsed log entries and is the next free column of data; pos is the 1-based
    ''' search position handed to FindString.
    ''' </summary>
    Private len, pos As Integer
    Private i, j As Integer

    Private quiet As Boolean = False
    Private monthBoundary As Boolean = False
    Private logFileName As String = String.Empty
    Private logFileContents As String = String.Empty
    Private parameter As String = String.Empty
    ''' <summary>
    ''' The name is relative, so the saved totals are read and written in the process's current
    ''' directory.
    ''' </summary>
    Private Const saveDataFN As String = "MRTGIntegratorSavedData.txt"
    Private savedData As String = String.Empty
    Private needNewSavedFile As Boolean = False

    ''' <summary>
    ''' Picks which text ends with a newline: Verbose only after the normal text, Quiet only after
    ''' the quiet-mode text, Both after either, Neither after none.
    ''' </summary>
    Private Enum retMask
        Neither
        Quiet
        Verbose
        Both
    End Enum

    ''' <summary>
    ''' Row 0 holds Unix time, rows 1 and 2 the average in and out rates, and row 3 the seconds each
    ''' entry covers; columns are entries newest first, at most 3001 of them.
    ''' </summary>
    Private data(3, 3000) As Long
    ''' <summary>
    ''' Running totals in bytes: in, out and their sum, in the order they are saved.
    ''' </summary>
    Private integratedData(2) As Long

    Private currentDT, savedDT As DateTime
    ''' <summary>
    ''' Unix seconds from which integration starts; entries at or before it add nothing.
    ''' </summary>
    Private savedDTSecs As Int64

    Private tempStr As String = String.Empty
    Private tempData(6) As String

    ' ------------------------------------------------------------------------------------------------------------
    ' Main
    ' Integrate the rates in an MRTG log into byte totals that the saved data file carries between runs
    ' ------------------------------------------------------------------------------------------------------------
    Public Sub Main()

      ' Index 0 is the program path, so arguments start at 1; any argument that is not a switch
      ' becomes the log name, and the last one wins.
      For i = 1 To GetCommandLineArgs().GetUpperBound(0)
        parameter = GetCommandLineArgs()(i)
        Select Case parameter.ToLower
          Case "/q"
            quiet = True
          Case "/m"
            monthBoundary = True
          Case Else
            logFileName = parameter
        End Select
      Next

      If logFileName = String.Empty Then
        PrintHelp()
        Exit Sub
      End If

      logFileContents = Utility.GetFileContents(logFileName, tempStr)
      If logFileContents = String.Empty Then
        ReportError("Could not read log file " & logFileName & ": " & tempStr)
        Exit Sub
      End If
      ' The extra newline lets FindString find the end of a last line that has none, so that line
      ' is not dropped.
      logFileContents &= vbLf

      ' The first line holds the current counters and is skipped; each later line is time avgIn avgOut
      ' maxIn maxOut, newest first. FindString leaves pos on a line's last character, so the next call
      ' starts at the newline that ends it.
      pos = 1
      Do
        Utility.FindString(logFileContents, vbLf, vbLf, pos, foundString)
        ' Parsing stops at a blank line, at the end of the text, or when the array is full at 3001
        ' entries.
        If foundString.Trim = String.Empty Or len > data.GetUpperBound(1) Then Exit Do
        ' Trim also drops the carriage return of a Windows line end; only the first three fields,
        ' the time and the two averages, are kept.
        tempData = foundString.Trim.Split(" "c)
        For j = 0 To 2
          data(j, len) = CLng(tempData(j))
        Next
        len += 1
      Loop
      ' The newest entry's time ends the reported period.
      currentDT = DateTimeOffset.FromUnixTimeSeconds(data(0, 0)).UtcDateTime

      ' The saved line is savedDTSecs then the three totals; without it integration starts at the log's
      ' oldest entry.
      savedData = Utility.GetFileContents(saveDataFN)
      needNewSavedFile = (savedData = String.Empty)
      If needNewSavedFile Then
        savedDTSecs = data(0, len - 1)
      Else
        tempData = savedData.Trim.Split(" "c)
        savedDTSecs = CLng(tempData(0))
        For j = 0 To 2
          integratedData(j) = CLng(tempData(j + 1))
        Next
      End If
      savedDT = DateTimeOffset.FromUnixTimeSeconds(savedDTSecs).UtcDateTime

      ' With /m the totals restart at the first of the current UTC month whenever no saved file
      ' exists or the saved time lies in another month; the year is compared too, so the same
      ' month a year later still resets.
      If monthBoundary And (needNewSavedFile Or savedDT.Month <> currentDT.Month Or savedDT.Year <> currentDT.Year) Then
        Array.Clear(integratedData, 0, integratedData.Length)
        savedDT = New DateTime(currentDT.Year, currentDT.Month, 1)
        savedDTSecs = New DateTimeOffset(savedDT, TimeSpan.Zero).ToUnixTimeSeconds()
      End If

      ' Each entry's rates hold back to its older neighbour's time, cut at the start; row 3 keeps
      ' those seconds. The oldest stored entry has no neighbour and adds nothing.
      For i = 0 To len - 2
        ' With entries at 1000, 700 and 400 seconds and a cut-off of 800, entry 0 covers 1000 -
        ' max(700, 800) = 200 seconds and entry 1 is skipped, so only 200 seconds of the newest
        ' rates are added.
        If data(0, i) > savedDTSecs Then
          data(3, i) = data(0, i) - Math.Max(data(0, i + 1), savedDTSecs)
          integratedData(0) += data(1, i) * data(3, i)
          integratedData(1) += data(2, i) * data(3, i)
          ' The total is integrated from the summed rates rather than added up from the other two
          ' totals, so it carries its own saved value.
          integratedData(2) += (data(1, i) + data(2, i)) * data(3, i)
        End If
      Next

      ConditionalWriteline("Log file: " & logFileName, String.Empty, retMask.Verbose)
      ConditionalWriteline("Period: " & savedDT.ToString("yyyy-MM-dd HH:mm:ss") & " to " & currentDT.ToString("yyyy-MM-dd HH:mm:ss") & " UTC", String.Empty, retMask.Verbose)
      ' In quiet mode only the bare numbers appear, one per line, because retMask.Both ends the
      ' quiet text with a newline.
      ConditionalWriteline("Bytes in: " & integratedData(0), integratedData(0).ToString, retMask.Both)
      ConditionalWriteline("Bytes out: " & integratedData(1), integratedData(1).ToString, retMask.Both)
      ConditionalWriteline("Bytes total: " & integratedData(2), integratedData(2).ToString, retMask.Both)

      ' Saving the newest log time rather than savedDTSecs means the next run counts only entries
      ' logged after this one.
      If Not Utility.SaveTextToFile(String.Join(" ", data(0, 0), integratedData(0), integratedData(1), integratedData(2)), saveDataFN, tempStr) Then
        ReportError("Could not write saved data file " & saveDataFN & ": " & tempStr)
      End If

    End Sub

    ' ------------------------------------------------------------------------------------------------------------
    ' ReportError
    ' Print an error outside quiet mode, write it to the event log and fail the exit code
    ' ------------------------------------------------------------------------------------------------------------
    Private Sub ReportError(Message As String)

      ' In quiet mode nothing is printed, and the result of the event log write is ignored, so
      ' ExitCode carries the failure.
      ConditionalWriteline(Message, String.Empty, retMask.Verbose)
      Utility.WriteToEventLog(Message, "MRTGIntegrator", EventLogEntryType.Error)
      ExitCode = 1

    End Sub

    ' ------------------------------------------------------------------------------------------------------------
    ' PrintHelp
    ' Print the help text to the console
    ' ------------------------------------------------------------------------------------------------------------
    Public Sub PrintHelp()

      ConditionalWriteline("Usage: MRTGIntegrator.exe [/q] [/m] <Pathname of log file to integrate>", String.Empty, retMask.Verbose)
      ConditionalWriteline(String.Empty, String.Empty, retMask.Verbose)

    End Sub

    ' ------------------------------------------------------------------------------------------------------------
    ' ConditionalWriteline
    ' Write to console, conditionally based on quiet flag or not
    ' ------------------------------------------------------------------------------------------------------------
    Private Sub ConditionalWriteline(Verbose As String, IfQuiet As String, ReturnMask As retMask)

      ' Outside quiet mode the Verbose text is always printed; in quiet mode an empty IfQuiet
      ' suppresses the whole line, newline included.
      If Not quiet Then
        Console.Write(Verbose)
        If ReturnMask = retMask.Both Or ReturnMask = retMask.Verbose Then Console.WriteLine()
      Else
        If IfQuiet <> String.Empty Then
          Console.Write(IfQuiet)
          If ReturnMask = retMask.Both Or ReturnMask = retMask.Quiet Then Console.WriteLine()
        End If
      End If

    End Sub

End Module

Namespace My.Resources

  <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
   Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
   Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
  Friend Module Resources

    Private resourceMan As Global.System.Resources.ResourceManager

    Private resourceCulture As Global.System.Globalization.CultureInfo

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
      Get
        ' The manager is built on first use and then reused for every later call.
        If Object.ReferenceEquals(resourceMan, Nothing) Then
          Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("MRTGIntegrator.Resources", GetType(Resources).Assembly)
          resourceMan = temp
        End If
        Return resourceMan
      End Get
    End Property

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Property Culture() As Global.System.Globalization.CultureInfo
      Get
        Return resourceCulture
      End Get
      Set(ByVal value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
      End Set
    End Property
  End Module
End Namespace

Namespace My

  Partial Friend Class MyApplication
  End Class

  <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced), _
   Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0")> _
  Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Synchronized wraps the single shared instance so that its settings can be used from several
    ''' threads.
    ''' </summary>
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
      Get
        Return defaultInstance
      End Get
    End Property
  End Class
End Namespace

Namespace My
 
  <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
   Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
  Friend Module MySettingsProperty
    
    <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
    Friend ReadOnly Property Settings() As Global.MRTGIntegrator.My.MySettings
      Get
        Return Global.MRTGIntegrator.My.MySettings.Default
      End Get
    End Property
  End Module
End Namespace

Imports System.IO

Public Class Utility

  ' ------------------------------------------------------------------------------------------------------------
  '
  '     NAME:  WriteToEventLog
  '
  '     PURPOSE:   Write entries to Windows system event log.  To remove entries from the log, go to:
  '                Start -> All Programs -> Administrative Tools -> Event Viewer
  '                then Event Viewer (Local) -> Applications then right click
  '                each entry you want to remove and select Delete.
  '
  '                The following serve as the defaults.  The "source" is your application name.  It
  '                just has to be somethign that identifies your application in the log entry.  It
  '                can also be the path to the file that generated the event.  More below on that
  '                topic.  The log can be Application, System, or Security.  If you make your own log,
  '                then the creation of it requires it not exist first.  As with event source, the
  '                log can be a path to where the log can be found.
  '
  '                The "source" can also be a path to where the file or application that generated the
  '                event lies.  For example, suppose you have files residing in a directory such as
  '                C:\MyApps.  The source, then, can be "C:\MyApps\Myprog.exe".  If that source name
  '                does not exist then the Write Entry function will attempt to create it.
  '
  '                Errors will be written with a red X, warnings with an exclamation mark, and info
  '                with a white balloon with blue "i" (while not shown here, this text is contained
  '                in a balloon with a black background) which is also the default.
  '
  '     CALLED BY:  Any.
  '
  '     PARAMETERS:  Entry (String)
  '
  '                  The entry text.  It appears in the EventLog.
  '                  AppName (String)
  '
  '                  The name of the event source - either generic or path to file/app generating
  '                                    the event; defaults to VB.NET Application.  Does not
  '                                    appear in EventLog.
  '                  EventType (System.Diagnostics.EventLogEntryType)
  '
  '                  The type of event - error, warning, or info; defaults to info.
  '                                    Refer to Purpose above for specifics.  Does not appear in EventLog.
  '
  '                  EventID (Integer)
  '
  '                  A custom ID you can assign to the event.  It appears in the EventLog.
  '                  LogName (String)
  '
  '                  The name of the Windows event log; defaults to Application.  Does not appear
  '                                    in EventLog.
  '
  '     RETURNS:  True or False - True if event write succeeded, False if not.
  ' ------------------------------------------------------------------------------------------------------------
  Public Shared Function WriteToEventLog( _
                          ByVal Entry As String, _
                          Optional ByVal AppName As String = "VB.NET Application", _
                          Optional ByVal EventType As EventLogEntryType = EventLogEntryType.Information, _
                          Optional ByVal EventID As Integer = 0, _
                          Optional ByVal LogName As String = "Application" _
          ) As Boolean

    Dim Log As EventLog = New EventLog

    ' Register the App as an Event Source
    Try
      'check if source exists and create it if not
      If Not EventLog.SourceExists(AppName) Then
        'create event source
        EventLog.CreateEventSource(AppName, LogName)
      End If
      'write entry to log
      Log.Source = AppName
      ' WriteEntry goes to the log the source is registered to. A source created above is tied to
      ' LogName, but an existing source keeps its own log, so LogName then has no effect.
      Log.WriteEntry(Entry, EventType, EventID)
      Return True
    Catch Excep As Exception
      ' Any failure, such as lacking the rights to look up or register a source, is reported only
      ' as False, and the exception text is dropped.
      Return False
    End Try

  End Function

  ' ------------------------------------------------------------------------------------------------------------
  '
  '     NAME:  GetFileContents
  '
  '     PURPOSE:   Reads the contents of a file and returns those to the caller
  '
  '     CALLED BY:  Any
  '
  '     PARAMETERS:  FullPath (String)
  '
  '                  Full path to file
  '
  '     RETURNS:  File contents (String)
  '                If possible, the file contents.  If not, "" by Catch block, with the error
  '                message in ErrInfo.
  ' ------------------------------------------------------------------------------------------------------------
  Public Shared Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As String

    Dim strContents As String = ""

    Try
      Using objReader As New StreamReader(FullPath)
        strContents = objReader.ReadToEnd()
      End Using
      Return strContents
    Catch Excep As Exception
      ErrInfo = Excep.Message
      ' An empty file also returns an empty string; only ErrInfo tells the two apart, and only if
      ' the caller passed a variable for it.
      Return ""
    End Try

  End Function

  ' ------------------------------------------------------------------------------------------------------------
  '
  '     NAME:  SaveTextToFile
  '
  '     PURPOSE:   Writes a string out to a file
  '
  '     CALLED BY:  Any
  '
  '     PARAMETERS:  LogString (String)
  '
  '                  String to be saved to file
  '                  FullPath (String)
  '
  '                  Full path to saved file
  '                  ErrInfo (String)
  '
  '                  Empty string
  '
  '     RETURNS:  True - Save succeeded (Boolean)
  '                Self-explanatory
  '                False - Did not succeed (Boolean)
  '                Self-explanatory
  ' ------------------------------------------------------------------------------------------------------------
  Public Shared Function SaveTextToFile(ByVal strData As String, ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As Boolean

    Dim Success As Boolean = False

    Try
      ' Creates the file or overwrites it completely; nothing is appended.
      Using sw As New StreamWriter(FullPath)
        sw.Write(strData)
      End Using
      Success = True
      Return Success
    Catch Excep As Exception
      ErrInfo = Excep.Message
      ' The caller learns of the failure through this False result, and of its cause through ErrInfo.
      Return Success
    End Try

  End Function

  ' ------------------------------------------------------------------------------------------------------------
  '
  '     NAME:  Synchronize
  '
  '     PURPOSE:   Synchronize two directories, source and destination, by copying the content of the
  '                former to the latter.
  '
  '     CALLED BY:  Any
  '
  '     PARAMETERS:  SourceDir (String)
  '
  '                  Directory where content is copied from
  '                  DestDir (String)
  '
  '                  Directory where content is copied to
  '                  TopLevel (Boolean)
  '
  '                  Used for recursive calls to control extra SynchonizeDelete
  '
  '     RETURNS:  Passed parameter variables
  ' ------------------------------------------------------------------------------------------------------------
  Public Shared Sub Synchronize(ByVal sourceDir As String, ByVal destDir As String, ByVal topLevel As Boolean)

    ' The trailing separator lets plain concatenation build child paths. Without it, C:\Dst plus
    ' Logs would become C:\DstLogs.
    If Not sourceDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then sourceDir += System.IO.Path.DirectorySeparatorChar
    If Not destDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then destDir += System.IO.Path.DirectorySeparatorChar

    'Process the List of sub directories
    Dim directoryEntries() As String = System.IO.Directory.GetDirectories(sourceDir)

    For count As Integer = 0 To directoryEntries.GetUpperBound(0)
      'directories are recursively called
      Dim index As Integer = directoryEntries(count).LastIndexOf(System.IO.Path.DirectorySeparatorChar)
      Dim dir As String = _
        directoryEntries(count).Substring( _
          index + 1, _
          directoryEntries(count).Length - (index + 1) _
        )

      ' CreateDirectory does nothing if the directory already exists, so a rerun does not fail
      ' here.
      System.IO.Directory.CreateDirectory(destDir + dir)
      ' Recursive calls pass False so the delete pass runs once, from the top level, and walks the
      ' tree itself.
      Synchronize(directoryEntries(count), destDir + dir, False)

    Next

    'Process the list of files found in the directory.
    Dim fileEntries() As String = System.IO.Directory.GetFiles(sourceDir)

    For count As Integer = 0 To fileEntries.GetUpperBound(0)
      Dim index As Integer = fileEntries(count).LastIndexOf(System.IO.Path.DirectorySeparatorChar)
      Dim filename As String = _
        fileEntries(count).Substring( _
          index + 1, _
          fileEntries(count).Length - (index + 1) _
      )
      Dim fiSrc As New System.IO.FileInfo(fileEntries(count))
      Dim fiDest As New System.IO.FileInfo(destDir + filename)
      'copy file if dest file not existing or size or timestamp different
      If Not fiDest.Exists Then
        System.IO.File.Copy(fileEntries(count), destDir + filename, True)
      Else
        'need to check type of file - date is different for different file system, some has seconds
        'and some does not. This introduces an error in the time that avoid comparing the date.
        'If the file is not present we always copy it. When the file is present there is the risk
        'it is reported older when it is newer, but there is two compensation mechanism present
        'first we wait for somehow 5 sec to copy the file and not only 1 sec as diff
        'second we check also the size, so if equal or less and only if not clearly older then we
        'avoid the copy
        If (Math.Abs(DateDiff("s", fiSrc.LastWriteTimeUtc, fiDest.LastWriteTimeUtc)) > 5 _
          Or fiSrc.Length <> fiDest.Length) Then
          ' Copied when the timestamps are more than 5 seconds apart in either direction or the
          ' sizes differ, so a destination newer than the source is overwritten too. Example: 3
          ' seconds apart with equal sizes means no copy, while 6 seconds apart always copies.
          System.IO.File.Copy(fileEntries(count), destDir + filename, True)
        End If
      End If
      fiSrc = Nothing
      fiDest = Nothing
    Next


    ' Runs after all copying and only at the outermost call; it removes destination entries that
    ' have no counterpart in the source.
    If topLevel Then
      SynchronizeDelete(sourceDir, destDir, True)
    End If

  End Sub

  ' ------------------------------------------------------------------------------------------------------------
  '
  '     NAME:  SynchronizeDelete
  '
  '     PURPOSE:   Deletes a file or directory in the location to be synchronized with the source that
  '                no longer exists in the source
  '
  '     CALLED BY:  Any
  '
  '     PARAMETERS:  SourceDir (String)
  '
  '                  Directory to be synchronized with
  '                  DestDir (String)
  '
  '                  Directory to be synchronized
  '                  TopLevel (Boolean)
  '
  '                  Used in recursive calls
  '
  '     RETURNS:  Variables as passed
  ' ------------------------------------------------------------------------------------------------------------
  Public Shared Sub SynchronizeDelete(ByVal sourceDir As String, ByVal destDir As String, ByVal topLevel As Boolean)

    If Not sourceDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then sourceDir += System.IO.Path.DirectorySeparatorChar
    If Not destDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then destDir += System.IO.Path.DirectorySeparatorChar

    Dim directoryEntries As String()

    'Process the list of sub directories
    directoryEntries = System.IO.Directory.GetDirectories(destDir)
    Dim count As Integer = 0

    For count = 0 To directoryEntries.GetUpperBound(0)
      Dim index As Integer = directoryEntries(count).LastIndexOf(System.IO.Path.DirectorySeparatorChar)
      Dim dir As String = _
        directoryEntries(count).Substring( _
          index + 1, _
          directoryEntries(count).Length - (index + 1) _
        )
      Dim dirInfo As New System.IO.DirectoryInfo(sourceDir + dir)
      If (dirInfo.Exists) Then
        ' A matching directory is walked further so that its own extra entries get removed.
        SynchronizeDelete(sourceDir + dir, directoryEntries(count), False)
      Else
        dirInfo = New System.IO.DirectoryInfo(directoryEntries(count))
        ' A destination directory missing from the source is deleted together with everything
        ' under it.
        dirInfo.Delete(True)
      End If
    Next

    'Process the list of files found in the directory.
    Dim fileEntries() As String = System.IO.Directory.GetFiles(destDir)
    For count = 0 To fileEntries.GetUpperBound(0)
      Dim index As Integer = fileEntries(count).LastIndexOf(System.IO.Path.DirectorySeparatorChar)
      Dim filename As String = _
        fileEntries(count).Substring( _
          index + 1, _
          fileEntries(count).Length - (index + 1) _
      )
      Dim fiDest As New System.IO.FileInfo(fileEntries(count))
      Dim fiSrc As New System.IO.FileInfo(sourceDir + filename)
      If Not fiSrc.Exists Then
        ' FileInfo.Delete fails on a read-only file, so that attribute is cleared first.
        fiDest.Attributes = fiDest.Attributes And Not FileAttributes.ReadOnly
        fiDest.Delete()
      End If
      fiSrc = Nothing
      fiDest = Nothing
    Next

  End Sub

  ' ------------------------------------------------------------------------------------------------------------
  '
  '     NAME:  FindString
  '
  '     PURPOSE:   Perform an interstring search
  '
  '     CALLED BY: Any
  '
  '     PARAMETERS:  Source (String)
  '
  '                  Where the search occurs
  '                  SearchStringStart (String)
  '                  SearchStringEnd (String)
  '                  InitialPos (Integer)
  '                  FoundString (String)
  '
  '     RETURNS:  Variables as passed
  ' ------------------------------------------------------------------------------------------------------------
  Public Shared Sub FindString(ByVal Source As String, ByVal SearchStringStart As String, ByVal SearchStringEnd As String, ByRef InitialPos As Integer, ByRef FoundString As String)

    ' Cleared first so every early exit leaves an empty result. A match between adjacent markers
    ' also yields empty, so empty alone does not mean not found.
    FoundString = String.Empty
    Dim StartSearchPos As Integer = InitialPos
    ' InStr positions are 1-based and 0 means not found; InitialPos must be at least 1, or InStr
    ' throws.
    Dim StartPos As Integer = InStr(StartSearchPos, Source, SearchStringStart, CompareMethod.Binary)

    Dim StartLen As Integer

    ' Nothing compares as 0 for an Integer, so this tests for no match.
    If StartPos = Nothing Then
      GoTo BackOut
    End If

    ' This is the 1-based position of the start marker's last character, which is also the 0-based
    ' index of the first character after it, as Substring expects.
    StartLen = StartPos + SearchStringStart.Length - 1
    Dim EndPos As Integer = InStr(StartLen + 1, Source, SearchStringEnd, CompareMethod.Binary)

    If EndPos = Nothing Then
      GoTo BackOut
    End If

    Dim EndLen As Integer = EndPos - 1
    ' InitialPos is left on the found text's last character (1-based), so a following call resumes
    ' from there; when nothing matches, InitialPos keeps its old value. Example: Source a<x>b with
    ' markers < and > gives StartPos 2, StartLen 2, EndPos 4, EndLen 3, FoundString x and
    ' InitialPos 3.
    InitialPos = EndLen
    FoundString = Source.Substring(StartLen, EndLen - StartLen)

BackOut:
    Exit Sub

  End Sub

  ' ------------------------------------------------------------------------------------------------------------
  '
  '     NAME:  InStrReplace
  '
  '     PURPOSE:   Replace first instance of a string with another in a larger string
  '
  '     CALLED BY: Any
  '
  '     PARAMETERS:  Source (String)
  '
  '                  Where the string replacement occurs
  '                  Find (String)
  '
  '                  String to be replaced
  '                  Replace (String)
  '
  '                  New string that replaces old
  '
  '     RETURNS:  Altered Source variable, or the original string if not found
  ' ------------------------------------------------------------------------------------------------------------

  Public Shared Function InStrReplace(ByVal source As String, ByVal find As String, ByVal replace As String) As String

    ' Contains and the Binary InStr are both case-sensitive ordinal searches, so they agree on
    ' whether and where the match is. Only the first occurrence is replaced.
    If source.Contains(find) Then
      Return (source.Substring(0, InStr(source, find, CompareMethod.Binary) - 1) & replace & source.Substring((InStr(source, find, CompareMethod.Binary) - 1 + find.Length)))
    Else
      Return source
    End If

  End Function

End Class

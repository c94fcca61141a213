''' <summary>
''' Exercises the Utility helpers for folder synchronizing, saving and reading text, and string
''' searching, calling them directly inside a fresh temporary directory that each test instance
''' creates for itself.
''' </summary>
Public Class UtilityTests

  Private ReadOnly workDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

  <Fact>
  Public Sub SynchronizeCopiesNewAndChangedFilesAndDeletesWhatTheSourceLacks()
    Dim source As String = Path.Combine(workDir, "src")
    Dim dest As String = Path.Combine(workDir, "dst")
    Directory.CreateDirectory(Path.Combine(source, "sub"))
    Directory.CreateDirectory(Path.Combine(dest, "gone"))
    File.WriteAllText(Path.Combine(source, "f1.txt"), "new text")
    File.WriteAllText(Path.Combine(source, "sub", "f2.txt"), "two")
    File.WriteAllText(Path.Combine(dest, "f1.txt"), "old")
    File.WriteAllText(Path.Combine(dest, "extra.txt"), "extra")

    ' Afterwards dest must hold source's newer f1.txt and sub/f2.txt, and lose extra.txt and the
    ' gone folder, which source lacks.
    Utility.Synchronize(source, dest, True)

    Assert.Equal("new text", File.ReadAllText(Path.Combine(dest, "f1.txt")))
    Assert.Equal("two", File.ReadAllText(Path.Combine(dest, "sub", "f2.txt")))
    Assert.False(File.Exists(Path.Combine(dest, "extra.txt")))
    Assert.False(Directory.Exists(Path.Combine(dest, "gone")))
  End Sub

  <Fact>
  Public Sub SavedTextReadsBackAndAMissingFileReadsAsEmptyWithTheErrorAndAFailedSaveGivesItsError()
    Dim file As String = Path.Combine(workDir, "saved.txt")
    Assert.True(Utility.SaveTextToFile("line one" & vbLf & "line two", file))
    Assert.Equal("line one" & vbLf & "line two", Utility.GetFileContents(file))

    Dim errInfo As String = ""
    ' A missing file reads as empty text, and errInfo is filled with a message naming the file.
    Assert.Equal("", Utility.GetFileContents(Path.Combine(workDir, "missing.txt"), errInfo))
    Assert.Contains("missing.txt", errInfo)

    errInfo = ""
    Assert.False(Utility.SaveTextToFile("text", Path.Combine(workDir, "no-dir", "saved.txt"), errInfo))
    Assert.Contains("no-dir", errInfo)
  End Sub

  <Fact>
  Public Sub FindStringStepsThroughMatchesAndInStrReplaceReplacesOnlyTheFirst()
    ' pos carries between calls so each search resumes after the last match, giving "x", then
    ' "yz", then an empty string once no "<" is left.
    Dim pos As Integer = 1
    Dim found As String = ""
    Utility.FindString("a<x>b<yz>c", "<", ">", pos, found)
    Assert.Equal("x", found)
    Utility.FindString("a<x>b<yz>c", "<", ">", pos, found)
    Assert.Equal("yz", found)
    Utility.FindString("a<x>b<yz>c", "<", ">", pos, found)
    Assert.Equal("", found)

    ' Only the first "-" changes.
    Assert.Equal("a+b-c", Utility.InStrReplace("a-b-c", "-", "+"))
    Assert.Equal("abc", Utility.InStrReplace("abc", "-", "+"))
  End Sub

End Class

Imports System.IO
Imports Xunit

Public Class InstallFilesTests
  Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "WhosOnUpdateInstallTests")

  ''' <summary>
  ''' xUnit makes a new instance per test, so each test starts with the folder emptied and
  ''' recreated.
  ''' </summary>
  Public Sub New()
    If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    Directory.CreateDirectory(Folder)
  End Sub

  <Fact>
  Public Sub KillFileDeletesAnEmptyFile()
    Dim NewsFeed As String = Path.Combine(Folder, "newsfeed.json")
    File.WriteAllText(NewsFeed, "")
    ' KillFile reports True for the deletion of an empty file.
    Assert.True(KillFile(NewsFeed))
    Assert.False(File.Exists(NewsFeed))
  End Sub

  <Fact>
  Public Sub CopyFilesCopiesSubfoldersOverExistingFiles()
    Dim Source As String = Path.Combine(Folder, "Source"), Target As String = Path.Combine(Folder, "Target")
    Directory.CreateDirectory(Path.Combine(Source, "chat"))
    Directory.CreateDirectory(Target)
    File.WriteAllText(Path.Combine(Source, "WhosOnServer.exe"), "new")
    File.WriteAllText(Path.Combine(Source, "chat", "index.html"), "new")
    File.WriteAllText(Path.Combine(Target, "WhosOnServer.exe"), "old")
    ' The target already holds an older WhosOnServer.exe, so this checks both overwriting and that
    ' the chat subfolder is created and filled.
    Assert.True(CopyFiles(Source, Target))
    Assert.Equal("new", File.ReadAllText(Path.Combine(Target, "WhosOnServer.exe")))
    Assert.Equal("new", File.ReadAllText(Path.Combine(Target, "chat", "index.html")))
  End Sub

  ''' <summary>
  ''' No assertion: the test passes when StartProgram throws nothing for a program missing from the
  ''' folder.
  ''' </summary>
  <Fact>
  Public Sub StartProgramDoesNothingInAFolderWithoutPrograms()
    ' The folder is named in the program's form, ending in "\".
    StartProgram("WhosOnClient.exe", $"{Folder}\")
  End Sub
End Class

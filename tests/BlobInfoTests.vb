Imports System.IO
Imports Xunit

Public Class BlobInfoTests
  ''' <summary>
  ''' xUnit builds a new instance for each test, so every test first points the shared UpdatesPath
  ''' at a temporary folder; LocalPath and BackupPath append names straight after its trailing
  ''' separator.
  ''' </summary>
  Public Sub New()
    UpdatesPath = Path.Combine(Path.GetTempPath(), "WhosOnUpdateTests") & Path.DirectorySeparatorChar
    Directory.CreateDirectory(UpdatesPath)
  End Sub

  <Fact>
  Public Sub ServerCheckOffersTheHighestServerZipOfTheListing()
    ' Only the four names starting "WO_" pass the filter below; 10.10.0 beats 10.9.5 only when
    ' versions compare as numbers rather than text, and 9.100.100 loses on its first part.
    Dim Names As String() = {"WO_10.9.5.zip", "WO_10.10.0.zip", "WOClient_11.0.0.zip", "WOPreRelease_10.11.0.zip", "WO_9.100.100.zip", "WO_10.2.1.zip"}
    Dim Listing As New Chilkat.Xml
    Listing.LoadXml($"<?xml version=""1.0"" encoding=""utf-8""?><EnumerationResults><Blobs>{String.Concat(Names.Select(Function(n) $"<Blob><Name>{n}</Name><Properties><Content-Length>1</Content-Length></Properties></Blob>"))}</Blobs></EnumerationResults>")

    ' As CheckUpdates reads the listing and keeps the newest, with the pre-release switch off.
    Dim UpdateWithBlob As clsBlobInfo = Nothing
    Dim sb As New Chilkat.StringBuilder
    Do While Listing.NextInTraversal2(sb)
      ' TagPath ends in "|Name" only for each Blob's Name element, so Content is then a blob name.
      If Listing.TagPath.EndsWith("|Name") AndAlso Listing.Content.StartsWith("WO_") Then
        Dim CloudBlob As New clsBlobInfo(Listing.Content)
        ' UpdateWithBlob(CloudBlob) is IsOlderThan, so the kept blob is replaced only by one with
        ' a higher version.
        If CloudBlob.IsUpdate AndAlso (UpdateWithBlob Is Nothing OrElse UpdateWithBlob(CloudBlob)) Then UpdateWithBlob = CloudBlob
      End If
    Loop

    Assert.Equal("10.10.0", UpdateWithBlob.Version)
    Dim Installed As New clsBlobInfo("") With {.Version = "10.9.5"}
    Assert.True(Installed(UpdateWithBlob))
  End Sub

  <Fact>
  Public Sub InstalledVersionIsOlderOnlyWhenLowerOrMissing()
    Dim Update As New clsBlobInfo("WO_10.2.1.zip")
    Dim NotInstalled As New clsBlobInfo("")
    Dim SameVersion As New clsBlobInfo("") With {.Version = "10.2.1"}
    ' "" is not a version, so it is older than any update; an equal version is not older, and
    ' nothing is older than an unreadable one.
    Assert.True(NotInstalled(Update))
    Assert.False(SameVersion(Update))
    Assert.False(Update(NotInstalled))
  End Sub

  <Fact>
  Public Sub NamesReadTheirVersion()
    Dim Client As New clsBlobInfo("WOClient_10.2.1.zip")
    Dim PreRelease As New clsBlobInfo("WOClientPreRelease_10.3.0.zip")
    Assert.True(Client.IsUpdate)
    Assert.Equal("10.2.1", Client.VersionText)
    Assert.Equal("10.3.0", PreRelease.Version)
    Assert.Equal("10.3.0 (Pre-Release)", PreRelease.VersionText)
    ' "Readme" does not read as a version number, so this zip is no update.
    Assert.False(New clsBlobInfo("WO_Readme.zip").IsUpdate)
  End Sub

  <Fact>
  Public Sub DownloadedZipGivesItsFileDate()
    Dim Blob As New clsBlobInfo("WO_10.4.0.zip")
    Dim Modified As New DateTime(2026, 3, 4, 5, 6, 7)
    File.WriteAllText(Blob.LocalPath, "zip")
    File.SetLastWriteTime(Blob.LocalPath, Modified)
    Try
      ' With the zip present at LocalPath, FileDate comes from the local file rather than the
      ' update container.
      Assert.Equal(Modified, Blob.FileDate)
    Finally
      File.Delete(Blob.LocalPath)
    End Try
  End Sub

  <Fact>
  Public Sub ReinstallFindsTheBackupAsTheSameUpdate()
    Dim Installed As New clsBlobInfo("WOPreRelease_10.3.0.zip")
    ' The backup name keeps the text between the first and second "_", so it reads as the same
    ' version, and "PreRelease" keeps the same VersionText.
    Dim BackupName As String = NameFromPath(Installed.BackupPath)
    Dim Reinstall As New clsBlobInfo(BackupName)
    Assert.True(BackupName Like "WO*.zip")
    Assert.Equal(Installed.BackupPath, Reinstall.LocalPath)
    Assert.Equal(Installed.VersionText, Reinstall.VersionText)
    Assert.Equal("WO_10.2.1_Backup.zip", NameFromPath("C:\ProgramData\WhosOn\Updates\WO_10.2.1_Backup.zip"))
  End Sub
End Class

Imports Xunit

Public Class SettingsTests
  ''' <summary>
  ''' clsRegistry writes under HKEY_LOCAL_MACHINE, so these tests need the rights to write there.
  ''' </summary>
  Private ReadOnly Settings As New clsRegistry

  Private Shared Sub RemoveValue(Key As String, Name As String)
    Using Opened As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Key, True)
      ' OpenSubKey gives Nothing for a missing key, which ?. skips, and DeleteValue with False
      ' ignores a missing value, so cleanup does not throw for either.
      Opened?.DeleteValue(Name, False)
    End Using
  End Sub

  <Fact>
  Public Sub SettingWrittenReadsBackAndMissingOneGivesItsDefault()
    Try
      Settings("TestRootPath") = "C:\WhosOn"
      Settings("TestTheme") = "3"
      Assert.Equal("C:\WhosOn", Settings("TestRootPath", "none"))
      ' The value is stored as the text "3" and read back as the number 3.
      Assert.Equal(3, Settings.IntegerValue("TestTheme"))
      Assert.Equal("false", Settings("TestMissing", "false"))
      Assert.Equal(0, Settings.IntegerValue("TestMissing"))
    Finally
      ' Removing the test values in Finally leaves the app key as it was even when an assertion
      ' fails.
      RemoveValue("SOFTWARE\WhosOn", "TestRootPath")
      RemoveValue("SOFTWARE\WhosOn", "TestTheme")
    End Try
  End Sub

  <Fact>
  Public Sub LicenceValueLandsInTheLicenceKey()
    Try
      Settings.LicenceStringValue("TestUD", "") = "encrypted"
      Assert.Equal("encrypted", GetRegistry({"SOFTWARE", "LICENSES", "123-198920-19925"}, "TestUD", ""))
      ' The app key has no such value, so the lookup there falls back to its default of "".
      Assert.Equal("", Settings("TestUD"))
    Finally
      RemoveValue("SOFTWARE\LICENSES\123-198920-19925", "TestUD")
    End Try
  End Sub

  <Fact>
  Public Sub PreReleaseSwitchReadsTrueInAnyCase()
    Assert.True(BoolFromString("True"))
    Assert.False(BoolFromString("false"))
  End Sub

  <Fact>
  Public Sub RootPathGetsOneTrailingBackslashButEmptyStaysEmpty()
    Assert.Equal("", "".AppendBackSlashIfMissing)
    Assert.Equal("C:\WhosOn\", "C:\WhosOn".AppendBackSlashIfMissing)
    Assert.Equal("C:\WhosOn\", "C:\WhosOn\".AppendBackSlashIfMissing)
  End Sub
End Class

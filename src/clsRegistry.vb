''' <summary>
''' The app's settings in HKEY_LOCAL_MACHINE\SOFTWARE\WhosOn, and the licence values in the licence
''' key that MainWindow.LoadAppName opens. A missing value reads as its default; a write creates
''' the key when it is missing.
''' </summary>
Public Class clsRegistry
  Private ReadOnly AppKeyParts As String() = {"SOFTWARE", "WhosOn"}
  Private ReadOnly LicenceKeyParts As String() = {"SOFTWARE", "LICENSES", "123-198920-19925"}

  Default Public Property Item(Name As String, Optional [Default] As String = "") As String
    Get
      Return GetRegistry(AppKeyParts, Name, [Default])
    End Get
    Set(value As String)
      SetValue(AppKeyParts, Name, value)
    End Set
  End Property

  Public ReadOnly Property IntegerValue(Name As String) As Integer
    Get
      Return GetRegistry(AppKeyParts, Name, 0)
    End Get
  End Property

  Public Property LicenceStringValue(Name As String, [Default] As String) As String
    Get
      Return GetRegistry(LicenceKeyParts, Name, [Default])
    End Get
    Set(value As String)
      SetValue(LicenceKeyParts, Name, value)
    End Set
  End Property

  Private Sub SetValue(RegKeyParts As String(), Name As String, Value As String)
    Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(String.Join("\", RegKeyParts))
      Key.SetValue(Name, Value)
    End Using
  End Sub
End Class

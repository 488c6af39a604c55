''' <summary>
''' One update zip: a name from the update container's listing ("WO_10.2.1.zip",
''' "WOClientPreRelease_10.3.0.zip"), a zip's file name in the Updates folder, or "" for the
''' installed version, whose Version and FileDate MainWindow sets itself.
''' </summary>
Public Class clsBlobInfo
  Private Const ContainerUrl As String = "https://updates.storage.example/whoson10updates/"
  Private mFileDate As DateTime

  Public Sub New(Name As String)
    Me.Name = Name
    ' The text after the first "_" up to ".zip" or the next "_": "WO_10.2.1_Backup.zip" gives 10.2.1.
    If Name.Contains("_") Then Version = Name.Substring(Name.IndexOf("_") + 1).Split({"_", ".zip"}, StringSplitOptions.None)(0)
  End Sub

  Public ReadOnly Property Name As String
  Public Property Version As String = ""
  Public Property IsLatest As Boolean
  Public Property CanRollback As Boolean

  Public ReadOnly Property VersionText As String
    Get
      Return If(Name.Contains("PreRelease"), $"{Version} (Pre-Release)", Version)
    End Get
  End Property

  Public ReadOnly Property IsUpdate As Boolean
    Get
      Return Name.EndsWith(".zip") AndAlso System.Version.TryParse(Version, Nothing)
    End Get
  End Property

  ''' <summary>
  ''' Unless set, the date of the zip at LocalPath when it is there, else the Last-Modified date of
  ''' its address in the update container (Date.MinValue when that cannot be read).
  ''' </summary>
  Public Property FileDate As DateTime
    Get
      If mFileDate = Date.MinValue AndAlso Name.Length > 0 Then
        mFileDate = GetFileDate(If(IO.File.Exists(LocalPath), LocalPath, $"{ContainerUrl}{Name}"))
      End If
      Return mFileDate
    End Get
    Set(value As DateTime)
      mFileDate = value
    End Set
  End Property

  ''' <summary>
  ''' True when Other's Version is the higher version number. A Version that does not read as one,
  ''' such as "" for a component that is not installed, is older than any that does.
  ''' </summary>
  Default Public ReadOnly Property IsOlderThan(Other As clsBlobInfo) As Boolean
    Get
      Dim Mine As Version = Nothing, Theirs As Version = Nothing
      If Not System.Version.TryParse(Other.Version, Theirs) Then Return False
      Return Not System.Version.TryParse(Version, Mine) OrElse Mine < Theirs
    End Get
  End Property

  Public ReadOnly Property LocalPath As String
    Get
      Return $"{UpdatesPath}{Name}"
    End Get
  End Property

  ''' <summary>A copy in the Updates folder that still matches WO*.zip and reads back to the same Version.</summary>
  Public ReadOnly Property BackupPath As String
    Get
      Return $"{UpdatesPath}{IO.Path.GetFileNameWithoutExtension(Name)}_Backup.zip"
    End Get
  End Property

  Public ReadOnly Property LogFileName As String
    Get
      Return $"{AppDataPath}{IO.Path.GetFileNameWithoutExtension(Name)}.log"
    End Get
  End Property
End Class

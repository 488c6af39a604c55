' Stand-in for the Chilkat library's Zip class, its entries and its events, built on
' System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

Public Class Zip
  Private Archive As ZipArchive

  Public Property TempDir As String = ""
  Public Property IgnoreAccessDenied As Boolean
  ''' <summary>
  ''' Only a failure sets this text in this stub, and a later success leaves the old text in place;
  ''' Chilkat rewrites LastErrorText on every method call.
  ''' </summary>
  Public Property LastErrorText As String = ""

  Public Event OnPercentDone As EventHandler(Of PercentDoneEventArgs)
  Public Event OnFileUnzipped As EventHandler(Of FileUnzippedEventArgs)
  Public Event OnSkippedForUnzip As EventHandler(Of ToBeUnzippedEventArgs)

  Public Function OpenZip(ZipPath As String) As Boolean
    Try
      CloseZip()
      Archive = ZipFile.OpenRead(ZipPath)
      Return True
    Catch ex As Exception
      LastErrorText = $"Failed to open {ZipPath}{vbCrLf}{ex.Message}"
      Return False
    End Try
  End Function

  Public ReadOnly Property NumEntries As Integer
    Get
      Return If(Archive Is Nothing, 0, Archive.Entries.Count)
    End Get
  End Property

  ''' <summary>
  ''' An index outside the entries, or a call before a successful OpenZip, throws here, unlike
  ''' Chilkat, which returns Nothing when it cannot get the entry.
  ''' </summary>
  Public Function GetEntryByIndex(Index As Integer) As ZipEntry
    Dim Entry As ZipArchiveEntry = Archive.Entries(Index)
    Return New ZipEntry With {.FileName = Entry.FullName, .IsDirectory = Entry.FullName.EndsWith("/")}
  End Function

  Public Sub CloseZip()
    If Archive IsNot Nothing Then Archive.Dispose()
    Archive = Nothing
  End Sub

  ''' <summary>
  ''' Writes every file of the opened zip under Folder, overwriting and making folders. Gives the
  ''' number of files written, or -1 with LastErrorText set.
  ''' </summary>
  Public Function Unzip(Folder As String) As Integer
    If Archive Is Nothing Then Return -1
    Dim Written As Integer = 0
    For Index As Integer = 0 To Archive.Entries.Count - 1
      Dim Entry As ZipArchiveEntry = Archive.Entries(Index)
      Dim Target As String = Path.Combine(Folder, Entry.FullName.Replace("/"c, Path.DirectorySeparatorChar))
      Try
        Directory.CreateDirectory(Path.GetDirectoryName(Target))
        If Not Entry.FullName.EndsWith("/") Then
          Entry.ExtractToFile(Target, True)
          Written += 1
          RaiseEvent OnFileUnzipped(Me, New FileUnzippedEventArgs With {.FileName = Entry.FullName})
        End If
      Catch ex As Exception When IgnoreAccessDenied AndAlso (TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IOException)
        RaiseEvent OnSkippedForUnzip(Me, New ToBeUnzippedEventArgs With {.FileName = Entry.FullName})
      Catch ex As Exception
        LastErrorText = $"Failed to unzip {Entry.FullName}{vbCrLf}to {Target}{vbCrLf}{ex.Message}"
        Return -1
      End Try
      Dim Progress As New PercentDoneEventArgs With {.PercentDone = (Index + 1) * 100 \ Archive.Entries.Count}
      RaiseEvent OnPercentDone(Me, Progress)
      If Progress.Abort Then
        LastErrorText = $"Unzip aborted at {Progress.PercentDone}%"
        Return -1
      End If
    Next
    Return Written
  End Function
End Class

Public Class ZipEntry
  ''' <summary>0: an entry read from the opened zip.</summary>
  Public Property EntryType As Integer
  Public Property IsDirectory As Boolean
  ''' <summary>The path inside the zip, with "/".</summary>
  Public Property FileName As String
End Class

Public Class PercentDoneEventArgs
  Inherits EventArgs
  Public Property PercentDone As Integer
  ''' <summary>Set by a handler to stop the unzip.</summary>
  Public Property Abort As Boolean
End Class

Public Class FileUnzippedEventArgs
  Inherits EventArgs
  Public Property FileName As String
End Class

Public Class ToBeUnzippedEventArgs
  Inherits EventArgs
  Public Property FileName As String
End Class

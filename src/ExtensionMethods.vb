Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Collections.Specialized
Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports System.Threading
Public Module ExtensionMethods

  ''' <summary>
  ''' Overwritten by ValueExists with the latest key listing on each call.
  ''' </summary>
  Private oRegistry As New List(Of String)

#Region "Files"
  ''' <summary>
  ''' True only for an existing file of at least one byte, so an empty file counts as missing; any
  ''' exception, such as denied access, gives False instead of throwing.
  ''' </summary>
  Public Function CheckFileExists(ByVal FileName As String) As Boolean
    Try
      If File.Exists(FileName) Then
        Dim fi As New IO.FileInfo(FileName)
        If fi.Length > 0 Then
          Return True
        Else
          Return False
        End If
      Else
        Return False
      End If
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' No date is compared here: SearchDirectory is read as a full file path, and its folder is
  ''' searched with SearchPattern for files with the same name. For example, "C:\a\x.log" with
  ''' "*.log" returns every x.log under C:\a. Errors give an empty list.
  ''' </summary>
  Public Function GetFilesOlderList(ByVal SearchDirectory As String, ByVal SearchPattern As String, Optional ByVal RecurseDirectories As Boolean = True) As List(Of String)
    Dim f As List(Of String)
    Try
      Dim fi As New IO.FileInfo(SearchDirectory)
      f = (From x In New IO.DirectoryInfo(fi.DirectoryName).GetFiles(SearchPattern, If(RecurseDirectories, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly))
           Where x.Name = fi.Name).Select(Function(x) x.FullName).ToList()
    Catch ex As Exception
      f = New List(Of String)
    End Try
    Return f
  End Function

  ''' <summary>
  ''' Any exception from DirectoryExists, such as one from a malformed path, becomes False.
  ''' </summary>
  Public Function CheckDirectoryExists(ByVal Directory As String) As Boolean
    Try
      Return DirectoryExists(Directory)
    Catch
      Return False
    End Try
  End Function
  ''' <summary>
  ''' CreateDirectory swallows its own errors, so a failed creation goes unreported here.
  ''' </summary>
  Public Sub CheckDirectoryExistsOrCreate(ByVal Directory As String)
    If Not CheckDirectoryExists(Directory) Then CreateDirectory(Directory)
  End Sub

  ''' <summary>
  ''' Rights are granted to User only when this call creates the directory; an existing directory
  ''' keeps its permissions. A failed creation still surfaces as False, because the access-rule step
  ''' then finds no directory to open and throws.
  ''' </summary>
  Public Function CheckDirectoryExistsOrCreate(ByVal Directory As String, ByVal User As String, ByVal Rights As FileSystemRights) As Boolean
    Try
      If Not CheckDirectoryExists(Directory) Then
        CreateDirectory(Directory)
        CheckDirectoryRights(Directory, User, Rights)
      End If
      Return True
    Catch
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Text that is not valid Base64 raises a FormatException to the caller.
  ''' </summary>
  Public Function Base64Decode(ByVal Content As String) As Byte()
    Return Convert.FromBase64String(Content)
  End Function

  Public Function DirectoryExists(ByVal DirectoryName As String) As Boolean
    ' Does Directory Exist
    Dim di As IO.DirectoryInfo = New System.IO.DirectoryInfo(DirectoryName)
    ' False for a missing path and also for a path that names a file; only a malformed path
    ' throws, in the constructor above.
    Return di.Exists
  End Function

  ''' <summary>
  ''' Copies every file under the source, recursively, to the same relative place under the
  ''' destination, overwriting existing files and creating subfolders as needed. Returns False if
  ''' any single copy failed or the source could not be listed.
  ''' </summary>
  Public Function CopyFiles(ByVal SourceDirectory As String, ByVal DestinationDirectory As String) As Boolean
    Try
      Dim Result As Boolean = True
      CheckDirectoryExistsOrCreate(DestinationDirectory)
      For Each newPath As String In System.IO.Directory.GetFiles(SourceDirectory, "*.*", System.IO.SearchOption.AllDirectories)
        Try
          ' With source "C:\src" and destination "D:\dst", "C:\src\a\b.txt" maps to
          ' "D:\dst\a\b.txt", so the source must be spelled exactly as GetFiles reports it.
          Dim TargetPath As String = newPath.Replace(SourceDirectory, DestinationDirectory)
          CheckDirectoryExistsOrCreate(IO.Path.GetDirectoryName(TargetPath))
          File.Copy(newPath, TargetPath, True)
        Catch
          ' One failed file clears the result and, after a two-second pause, the loop continues
          ' with the rest.
          Result = False
          Threading.Thread.Sleep(2000)
        End Try
      Next
      Return Result
    Catch
      Return False
    End Try
  End Function

  Public Sub DeleteFiles(ByVal SrcFilesFolder As String)
    ' --------------------------------------------------------------------------------
    ' Description: Removes all Files from Source Folder
    ' Call:        DeleteFiles("c:\path\srcFolder")
    ' --------------------------------------------------------------------------------
    Try
      ' Does Directory Exist
      If CheckDirectoryExists(SrcFilesFolder) Then
        ' Delete All Files
        Dim oFile As String
        ' Only files directly in the folder are deleted; subfolders stay, and the first failing
        ' delete ends the loop silently.
        For Each oFile In Directory.GetFiles(SrcFilesFolder)
          If File.Exists(oFile) Then File.Delete(oFile)
        Next
      End If
    Catch
    End Try
  End Sub

  Public Function DatePathFromPath(ByVal FilePath As String) As String
    ' Returns the file's last modification time as text in year-month-day order, using 24-hour
    ' time with seconds.
    Return Format(FileDateTime(FilePath), "yyyy-MM-dd HH:mm:ss")
  End Function

  Public Sub DeleteFile(ByVal FullFileName As String)
    Try
      ' Failures such as a locked file are ignored; KillFile reports the outcome instead.
      If File.Exists(FullFileName) Then File.Delete(FullFileName)
    Catch

    End Try
  End Sub

  ''' <summary>
  ''' True when the file is absent afterwards, including a path that never existed; False on any
  ''' exception.
  ''' </summary>
  Public Function KillFile(ByVal FullFileName As String) As Boolean
    Try
      If IO.File.Exists(FullFileName) Then
        IO.File.Delete(FullFileName)
      End If
      Return Not IO.File.Exists(FullFileName)
    Catch ex As Exception
      Return False
    End Try
  End Function

#End Region

#Region "Directories"
  ''' <summary>
  ''' Empty names are skipped, and every error is caught, including a Nothing name, so the folder
  ''' may still be missing on return.
  ''' </summary>
  Public Sub CreateDirectory(ByVal DirectoryName As String)
    Try
      If DirectoryName.Length > 0 Then
        If Not DirectoryExists(DirectoryName) Then
          System.IO.Directory.CreateDirectory(DirectoryName)
        End If
      End If
    Catch

    End Try
  End Sub

  Public Sub CheckDirectoryExistsOrCreate(ByVal Directory As String, ByVal User As String)
    CheckDirectoryExistsOrCreate(Directory, User, FileSystemRights.FullControl Or FileSystemRights.Read Or FileSystemRights.Write)
  End Sub


  ''' <summary>
  ''' Appends an Allow rule to the directory's current access list, keeping existing rules;
  ''' exceptions, such as an unknown account, reach the caller.
  ''' </summary>
  Public Sub CheckDirectoryRights(ByVal Directory As String, ByVal User As String, ByVal Rights As FileSystemRights)
    Dim ds As New System.IO.DirectoryInfo(Directory)
    Dim AC As DirectorySecurity = ds.GetAccessControl
    Dim rule As New FileSystemAccessRule(User, Rights, AccessControlType.Allow)
    AC.AddAccessRule(rule)
    ds.SetAccessControl(AC)
  End Sub

  ''' <summary>
  ''' The text is split at the last backslash into a folder and a mask: "C:\temp\*.txt" searches
  ''' C:\temp for "*.txt". With no backslash, Left gets a negative length and throws, which gives an
  ''' empty list like any other error.
  ''' </summary>
  Public Function GetDirectoryToList(ByVal Directory As String,
                                     ByVal RecurseDirectories As Boolean) As List(Of String)

    ' --------------------------------------------------------------------------------
    ' Description: Get List of Files from Directory
    ' --------------------------------------------------------------------------------

    Dim FilesList As List(Of String)

    Try

      Dim di As New IO.DirectoryInfo(Left(Directory, Directory.LastIndexOf("\")))

      FilesList = (From x In di.GetFiles(Directory.Substring(Directory.LastIndexOf("\") + 1), If(RecurseDirectories,
                                                                                               IO.SearchOption.AllDirectories,
                                                                                               IO.SearchOption.TopDirectoryOnly))
                   ).Select(Function(x) x.FullName).ToList()
    Catch

      FilesList = New List(Of String)
    End Try
    Return FilesList
  End Function

  ''' <summary>
  ''' Keeps files written at or after From. Text containing a dot is split at the last backslash;
  ''' otherwise the whole text is the folder, while the mask is still the part after the last
  ''' backslash.
  ''' </summary>
  Public Function GetDirectoryToList(ByVal Directory As String, ByVal RecurseDirectories As Boolean, ByVal [From] As Date) As List(Of String)
    ' --------------------------------------------------------------------------------
    ' Get Files in directory newer than a date time
    ' Usage         GetDirectoryToList("c:\temp\*.txt", True, Now)
    ' --------------------------------------------------------------------------------
    Dim FilesList As List(Of String)
    Try
      Dim di As IO.DirectoryInfo
      If Directory.Contains(".") Then
        di = New IO.DirectoryInfo(Directory.Substring(0, Directory.LastIndexOf("\")))
      Else
        di = New IO.DirectoryInfo(Directory)
      End If
      FilesList = (From x In di.GetFiles(Directory.Substring(Directory.LastIndexOf("\") + 1), If(RecurseDirectories, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly))
                   Where (x.LastWriteTime >= [From])
                   ).Select(Function(x) x.FullName).ToList()
    Catch
      FilesList = New List(Of String)
    End Try
    Return FilesList
  End Function

  Public Function GetDirectoryOlderList(ByVal SearchDirectory As String, ByVal SearchPattern As String, ByVal RecurseDirectories As Boolean, ByVal [From] As DateTime) As List(Of String)
    ' --------------------------------------------------------------------------------
    ' Get Files in directory older than a date time
    ' Added {ByVal From As DateTime} to end of parameter list
    ' --------------------------------------------------------------------------------
    Dim FilesList As List(Of String)
    Try
      ' A file written exactly at From is excluded, so this method and the date overload of
      ' GetDirectoryToList never both return the same file.
      FilesList = (From x In New IO.DirectoryInfo(SearchDirectory).GetFiles(SearchPattern, If(RecurseDirectories, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly))
                   Where x.LastWriteTime < [From]
                   ).Select(Function(x) x.FullName).ToList()
    Catch ex As Exception
      FilesList = New List(Of String)
    End Try
    Return FilesList
  End Function
#End Region

#Region "Networking"

  Public Function URLEncode(ByVal Url As String) As String
    Dim value As String = ""
    Dim args As NameValueCollection
    ' Mid counts from 1 while IndexOf counts from 0, so adding 2 starts right after the "?".
    If Url.IndexOf("?") > 0 Then value = Mid(Url, Url.IndexOf("?") + 2)
    If value.Length > 0 Then
      args = HttpUtility.ParseQueryString(value)
      value = ""
      ' ParseQueryString merges repeated keys into one comma-joined value, so "a=1&a=2" becomes
      ' "a=1%2c2&".
      For Each key As String In args.Keys
        value += HttpUtility.UrlEncode(key) & "=" & HttpUtility.UrlEncode(args(key)) & "&"
      Next
      Return Url.Substring(0, Url.IndexOf("?")) & "?" & value
    End If
    Return Url
  End Function


#End Region

#Region "Scripts"
  ''' <summary>
  ''' Runs the script through the shell with the "runas" verb, which requests elevation, in a hidden
  ''' window. It returns without waiting for the script to finish, and a missing file is skipped
  ''' silently.
  ''' </summary>
  Public Sub ExecuteCMD(ByVal CMDFileName As String)
    ' ----------------------------------------------------------------------------
    ' Execute CMD file
    ' ----------------------------------------------------------------------------
    ' Check CMD File Exists
    Dim Process As System.Diagnostics.Process = New System.Diagnostics.Process

    If Not IO.File.Exists(CMDFileName) Then Exit Sub
    With Process.StartInfo
      ' Run As Admin
      .UseShellExecute = True
      .Verb = "runas"
      ' Set CMD File Run In Hidden Window
      .WindowStyle = ProcessWindowStyle.Hidden

      ' Add Call To Execute CMD File
      .FileName = CMDFileName
      ' Run CMD File
      Process.Start()

    End With
    Process.Dispose()
  End Sub

  ''' <summary>
  ''' Overwrites any existing file; when the folder part does not exist, nothing is written and no
  ''' error is raised.
  ''' </summary>
  Public Sub CreateCMDFromList(ByVal CMDFileName As String,
                               ByVal AddLines() As String)

    ' Check Path
    If Not IO.Directory.Exists(CMDFileName.Substring(0, CMDFileName.LastIndexOf("\"))) Then
      Exit Sub
    End If
    'Create StreamWriter To CMD File, Append Lines, Close
    IO.File.WriteAllLines(CMDFileName, AddLines)

  End Sub

#End Region

#Region "Registry"

  ''' <summary>
  ''' Check Registry Key Parts Starting From HKEY_LOCAL_MACHINE
  ''' </summary>
  ''' <param name="RegKeyParts"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function CheckRegistry(ByVal RegKeyParts As String()) As Boolean
    ' Opens one subkey per element under HKEY_LOCAL_MACHINE, so {"SOFTWARE","App"} means
    ' HKLM\SOFTWARE\App; an empty array returns True.
    Dim localKey As RegistryKey = Registry.LocalMachine
    ' New HKEY_LOCAL_MACHINE (OUR_PASSED_APP_PATH) ' SOFTWARE/WhosOn
    For Each Key As String In RegKeyParts
      localKey = localKey.OpenSubKey(Key)
      If localKey Is Nothing Then Return False
    Next
    Return True
  End Function

  Public Function CheckRegistrySetting(ByVal RegKeyParts As String(), ByVal ValueName As String, ByVal Expected As String) As Boolean
    Dim Result As Boolean = False
    If CheckRegistry(RegKeyParts) Then
      ' The match ignores case, and an absent value reads as "", so an Expected of "" matches a
      ' missing value when the key exists.
      If Expected.ToUpperInvariant = GetRegistry(RegKeyParts, ValueName, "").ToUpperInvariant Then
        Result = True
      End If
    End If
    Return Result
  End Function

  ''' <summary>
  ''' Looks for an entry starting with the name plus "=", ignoring case, so "Port" does not match
  ''' "PortNumber=80"; a missing key gives False.
  ''' </summary>
  Public Function ValueExists(ByVal RegKeyParts As String(), ByVal ValueName As String) As Boolean
    ' ----------------------------------------------------------------------------
    ' GetRegistryAll() Command To Get Registry Into Array Variable
    ' ----------------------------------------------------------------------------
    oRegistry = GetRegistryAll(RegKeyParts)

    ' ----------------------------------------------------------------------------
    ' Verify Value Exists In Registry Entries Array
    ' ----------------------------------------------------------------------------
    If oRegistry.Exists(Function(part) part.ToUpperInvariant.StartsWith(ValueName.ToUpperInvariant & "=")) Then Return True

    ' ----------------------------------------------------------------------------
    ' Return No Value
    ' ----------------------------------------------------------------------------
    Return False
  End Function
  ''' <summary>
  ''' The caller owns the returned read-only key and must close it; Nothing means some part of the
  ''' path is missing.
  ''' </summary>
  Public Function OpenRegKey(ByVal RegKeyParts As String()) As RegistryKey
    Dim localKey As RegistryKey = Registry.LocalMachine
    ' New HKEY_LOCAL_MACHINE (OUR_PASSED_APP_PATH) ' SOFTWARE/WhosOn
    For Each Key As String In RegKeyParts
      localKey = localKey.OpenSubKey(Key)
      If localKey Is Nothing Then
        Return Nothing
      End If
    Next
    Return localKey
  End Function

  Public Function GetRegistry(ByVal RegKeyParts As String(), ByVal ValueName As String, ByVal [Default] As String) As String
    Dim localKey As RegistryKey = Registry.LocalMachine
    ' New HKEY_LOCAL_MACHINE (OUR_PASSED_APP_PATH) ' SOFTWARE/WhosOn Or X64 SOFTWARE/WOW6432NODE
    For Each Key As String In RegKeyParts
      localKey = localKey.OpenSubKey(Key)
      If localKey Is Nothing Then Return [Default]
    Next

    ' A missing value gives Default, and other value types are converted to text by CType.
    Dim Result As String = CType(localKey.GetValue(ValueName, [Default]), String)
    Try
      localKey.Close()
    Catch
    End Try
    Return Result

  End Function

  Public Function GetRegistry(ByVal RegKeyParts As String(), ByVal ValueName As String, ByVal [Default] As Integer) As Integer
    Dim localKey As RegistryKey = Registry.LocalMachine
    ' New HKEY_LOCAL_MACHINE (OUR_PASSED_APP_PATH) ' SOFTWARE/WhosOn Or X64 SOFTWARE/WOW6432NODE
    For Each Key As String In RegKeyParts
      localKey = localKey.OpenSubKey(Key)
      If localKey Is Nothing Then Return [Default]
    Next

    ' A non-numeric stored string makes CInt throw here, and nothing catches it.
    Dim Result As Integer = CInt(localKey.GetValue(ValueName, [Default]))
    Try
      localKey.Close()
    Catch
    End Try
    Return Result

  End Function

  ''' <summary>
  ''' Retrieves All Registry Values Stored in Key Into a List(Of String)
  ''' </summary>
  ''' <param name="RegKeyParts"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetRegistryAll(ByVal RegKeyParts As String()) As List(Of String)
    Dim RegList As New List(Of String)
    Dim localKey As RegistryKey = Registry.LocalMachine
    For Each Key As String In RegKeyParts
      localKey = localKey.OpenSubKey(Key)
      If localKey Is Nothing Then Return RegList

    Next
    For Each RegName As String In localKey.GetValueNames
      ' The key's unnamed default value appears as "=Value", and an array value shows its type
      ' name because ToString is used.
      RegList.Add(String.Concat(RegName, "=", localKey.GetValue(RegName, "").ToString))
    Next
    Try
      localKey.Close()
    Catch
    End Try
    Return RegList
  End Function

  Public Sub DeleteRegistry(ByVal RegKeyParts As String(), ByVal ValueName As String, ByVal DefaultValue As String)
  End Sub

  Public Sub DeleteRegistry(ByVal RegKeyParts As String())
  End Sub
#End Region

#Region "VB.Net"
  ''' <summary>
  ''' ExeDirectory needs a trailing backslash because names are appended to it directly. Only the
  ''' presence of some .exe, or else some .bat, is checked, not ExeName itself; without any .exe the
  ''' name is handed to CMD.exe with /C.
  ''' </summary>
  Public Sub StartProgram(ByVal ExeName As String, ByVal ExeDirectory As String)

    Dim blnExe As Boolean = True
    Dim oFileList As List(Of String) = GetDirectoryToList(ExeDirectory & "*.exe", False)
    If oFileList.Count = 0 Then
      oFileList = GetDirectoryToList(ExeDirectory & "*.bat", False)
      blnExe = False
    End If
    If oFileList.Count = 0 Then Exit Sub

    If blnExe Then
      Process.Start(ExeDirectory & ExeName)
    Else

      Process.Start("CMD.exe", "/C" & ExeDirectory & ExeName)


    End If

  End Sub

  Public Sub StartAction(ByVal FullName As String)

    If CheckFileExists(FullName) Then
      Process.Start(FullName)
    End If

  End Sub

  ''' <summary>
  ''' True gives -1 and False gives 0, the same numbers VB uses. Because the name is bracketed, this
  ''' function is reached only as [CInt]; a plain CInt call stays the built-in conversion.
  ''' </summary>
  Public Function [CInt](ByRef oValue As Boolean) As Integer
    Return If(oValue = True, -1, 0)
  End Function

#End Region

#Region "String"

  ''' <summary>Adds "\" to a non-empty text that does not end in one; "" stays "".</summary>
  <Runtime.CompilerServices.Extension>
  Public Function AppendBackSlashIfMissing(Value As String) As String
    If Value.Length = 0 OrElse Value.EndsWith("\") Then Return Value
    Return $"{Value}\"
  End Function

  ''' <summary>
  '''   Check if string is number ( 23.983 )
  ''' </summary>
  ''' <param name="sString"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RegExIsNumberDecimal(ByVal sString As String) As Boolean
    ' A digit must come first or right after a leading dot, so "23.983", ".5" and "23." pass,
    ' while "", ".", "-1" and "1e3" fail.
    Return (System.Text.RegularExpressions.Regex.IsMatch(sString, "^(?=\.?[0-9])[0-9]*(?:\.[0-9]*)?$"))
  End Function

  Public Function IsJson(ByVal TestString As String) As Boolean
    Try
      Dim o As New Chilkat.JsonObject
      If o.Load(TestString) Then
        Return True
      Else
        Return False
      End If

    Catch ex As Exception
    End Try
    Return False
  End Function
#End Region

#Region "Date/Time"
  ''' <summary>
  ''' Format Long Human Date and Time 20 January 2020
  ''' </summary>
  ''' <param name="dDateTime"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function DateTimeLong(ByVal dDateTime As DateTime) As String
    ' Faster Than Format(Date)
    Static Year, Month, Day As String
    ' Static locals are overwritten on every call, so nothing carries over between calls. Day 5 of
    ' month 3 gives "5 March" followed by the year, with no zero-padding.
    Year = dDateTime.Year.ToString
    Month = MonthFromNumber(dDateTime.Month)
    Day = dDateTime.Day.ToString

    Return Day & " " & Month & " " & Year
  End Function

  Public Function MonthFromNumber(ByVal Month As Integer) As String
    '============================================================================================================
    ' Function: Month From Number
    ' Usage: MonthFromNumber(10) = "October"
    '       MonthFromNumber(MonthNumber) As String
    ' Output: As Month String or Empty String if Number is Not Matched
    '============================================================================================================
    Select Case Month
      Case 1 : Return "January"
      Case 2 : Return "February"
      Case 3 : Return "March"
      Case 4 : Return "April"
      Case 5 : Return "May"
      Case 6 : Return "June"
      Case 7 : Return "July"
      Case 8 : Return "August"
      Case 9 : Return "September"
      Case 10 : Return "October"
      Case 11 : Return "November"
      Case 12 : Return "December"
    End Select
    ' Any number outside 1 to 12 gives ""; the names are English whatever the current culture.
    Return ""
  End Function

  Public Function GetDate(ByVal InDate As String) As DateTime
    Dim oDateTime As DateTime
    ' Parses with the current culture; unparsable text returns the current time, which cannot be
    ' told apart from a real result.
    If DateTime.TryParse(InDate, oDateTime) Then
      Return oDateTime
    Else
      Return Date.Now
    End If
  End Function

#End Region

#Region "Version Info"
  Public Function GetFileVersion(ByVal FileName As String) As String
    Try
      Dim oVersionInfo As FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(FileName)
      Return $"{oVersionInfo.FileMajorPart}.{oVersionInfo.FileMinorPart}.{oVersionInfo.FileBuildPart}"
    Catch
      Return "0.0.0"
    End Try
  End Function

  Public Function GetFileDate(ByVal FileName As String) As DateTime
    Try
      ' The check is case-insensitive and also matches "https"; for these the server's
      ' Last-Modified header is returned. Any failure gives Date.MinValue.
      If FileName.ToLowerInvariant.StartsWith("http") Then
        Dim Request As HttpWebRequest = DirectCast(WebRequest.Create(FileName), HttpWebRequest)
        Dim Response As HttpWebResponse = DirectCast(Request.GetResponse, HttpWebResponse)
        Response.Close()
        Return Response.LastModified
      Else
        Return IO.File.GetLastWriteTime(FileName)
      End If
    Catch
      Return Date.MinValue
    End Try
  End Function

#End Region

  ''' <summary>
  ''' Reduces the number of unreadable lines in string into the relevant lines for easier viewing
  ''' </summary>
  ''' <param name="CkErrorText"></param>
  ''' <returns></returns>
  Public Function ExtractChilkatError(ByVal CkErrorText As String) As String
    If CkErrorText.Length > 0 Then
      Dim lines As String() = CkErrorText.Split(vbCrLf)
      ' Keeps at most the first four lines of the error text.
      Return Join(lines.Take(4).ToArray, vbCrLf)
    End If
    Return ""
  End Function

End Module

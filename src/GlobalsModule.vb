Partial Module GlobalsModule
  Public Const TimeFormatMilitary As String = "HH:mm:ss"
  Public Const DateTimeTodayFormat As String = "HH:mm ddMMM"
  Public Const DateTimeTodayFormatYear As String = "HH:mm ddMMMyyyy"
  Public UpdatesPath As String
  Public AppDataPath As String

  ''' <summary>"true", "1" or "yes", in any case, give True; anything else False.</summary>
  Public Function BoolFromString(Value As String) As Boolean
    Select Case LCase(Value)
      Case "true", "1", "yes"
        Return True
    End Select
    Return False
  End Function

  ''' <summary>The date in the text, or Date.MinValue when it holds none.</summary>
  Public Function DateFromString(Value As String) As DateTime
    Dim Result As DateTime
    If DateTime.TryParse(Value, Result) Then Return Result
    Return Date.MinValue
  End Function

  Public Function DateStringSQLFormat(Value As DateTime) As String
    Return Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
  End Function

  ''' <summary>The Base64 text of clsEncryptor.EncryptString, which DecryptString turns back.</summary>
  Public Function EncryptStringToBase64(Value As String) As String
    Return New clsEncryptor().EncryptString(Value)
  End Function

  ''' <summary>The file name after the last "\" or "/".</summary>
  Public Function NameFromPath(Path As String) As String
    Return Path.Substring(Path.LastIndexOfAny({"\"c, "/"c}) + 1)
  End Function
End Module

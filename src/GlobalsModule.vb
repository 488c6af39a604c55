Partial Module GlobalsModule
  Public Const TimeFormatMilitary As String = "HH:mm:ss"
  Public Const DateTimeTodayFormat As String = "HH:mm ddMMM"
  Public Const DateTimeTodayFormatYear As String = "HH:mm ddMMMyyyy"
  Public UpdatesPath As String
  Public AppDataPath As String
End Module

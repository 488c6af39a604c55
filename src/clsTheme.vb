''' <summary>
''' Puts a theme's background and text brushes into the application's resources under the system
''' window brush keys, from which the default Window style, and through it the window's text,
''' take their colours.
''' </summary>
Public Class clsTheme
  Public ReadOnly Property RedBrush As Brush = Brushes.Red

  Public Sub SetLightTheme()
    SetTheme(Colors.White, Colors.Black)
  End Sub

  Public Sub SetDarkTheme()
    SetTheme(Color.FromRgb(&H2D, &H2D, &H30), Colors.White)
  End Sub

  Public Sub SetBlueTheme()
    SetTheme(Color.FromRgb(&H1E, &H4E, &H8C), Colors.White)
  End Sub

  Public Sub SetWindows11LightTheme()
    SetTheme(Color.FromRgb(&HF3, &HF3, &HF3), Color.FromRgb(&H1B, &H1B, &H1B))
  End Sub

  Public Sub SetWindows11DarkTheme()
    SetTheme(Color.FromRgb(&H20, &H20, &H20), Color.FromRgb(&HF3, &HF3, &HF3))
  End Sub

  Private Sub SetTheme(Background As Color, Text As Color)
    Application.Current.Resources(Windows.SystemColors.WindowBrushKey) = New SolidColorBrush(Background)
    Application.Current.Resources(Windows.SystemColors.WindowTextBrushKey) = New SolidColorBrush(Text)
  End Sub
End Class

Imports Xunit

Public Class SupportCheckTests
  <Fact>
  Public Sub ExpiryTextWithNoDateReadsAsExpired()
    ' Text that is not a date gives a date before today, so an unreadable expiry counts as
    ' expired.
    Assert.True(DateFromString("unknown") < Today)
    Assert.Equal(New DateTime(2027, 1, 31), DateFromString("2027-01-31"))
  End Sub

  <Fact>
  Public Sub StoredExpiryDateDecryptsBack()
    Dim Stored As String = EncryptStringToBase64(DateStringSQLFormat(New DateTime(2027, 1, 31)))
    Assert.Equal("2027-01-31", New clsEncryptor().DecryptString(Stored))
  End Sub

  <Fact>
  Public Sub SupportAnswerIsJsonOnlyWhenAnObject()
    Assert.True(IsJson("{""expires"":""2027-01-31""}"))
    Assert.False(IsJson("Expires 2027-01-31"))
  End Sub

  <Fact>
  Public Sub QueryValuesAreEncodedOnce()
    ' A space becomes "+", "@" becomes "%40", the already encoded "%26" is left alone and "&" is
    ' appended; text without a query comes back unchanged.
    Assert.Equal("https://x.example/list?name=a+b%26c&mail=me%40x.example&", URLEncode("https://x.example/list?name=a b%26c&mail=me@x.example"))
    Assert.Equal("me@x.example", URLEncode("me@x.example"))
  End Sub
End Class

' Stand-in for the Chilkat library's Global class. It is a licence check: it always refuses.
Public Class [Global]
  Public ReadOnly Property UnlockStatus As Integer = 0

  Public Function UnlockBundle(UnlockCode As String) As Boolean
    Return False
  End Function
End Class

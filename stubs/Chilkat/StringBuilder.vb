' Stand-in for the Chilkat library's StringBuilder class: here it only holds the place of an
' Xml traversal (Xml.NextInTraversal2).
Public Class StringBuilder
  Friend Place As Integer
End Class

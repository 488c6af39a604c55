' Stand-in for the Chilkat library's Xml class, built on System.Xml.
Public Class Xml
  Private Elements As System.Xml.XmlNodeList
  Private Current As System.Xml.XmlElement

  Public Function LoadXml(Text As String) As Boolean
    Try
      Dim Document As New System.Xml.XmlDocument
      Document.LoadXml(Text)
      Elements = Document.SelectNodes("//*")
      Current = Document.DocumentElement
      Return True
    Catch
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Moves this object to the next element of the document, depth first, starting after the root;
  ''' False once all are visited.
  ''' </summary>
  Public Function NextInTraversal2(Position As StringBuilder) As Boolean
    If Elements Is Nothing OrElse Position.Place + 1 >= Elements.Count Then Return False
    Position.Place += 1
    Current = CType(Elements(Position.Place), System.Xml.XmlElement)
    Return True
  End Function

  ''' <summary>The tag names from the root down to this element, joined with "|".</summary>
  Public ReadOnly Property TagPath As String
    Get
      Dim Path As String = Current.Name
      Dim Parent As System.Xml.XmlNode = Current.ParentNode
      Do While TypeOf Parent Is System.Xml.XmlElement
        Path = $"{Parent.Name}|{Path}"
        Parent = Parent.ParentNode
      Loop
      Return Path
    End Get
  End Property

  Public ReadOnly Property Content As String
    Get
      Return Current.InnerText
    End Get
  End Property
End Class

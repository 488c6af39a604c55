' Stand-in for the Chilkat library's JsonObject class, built on the framework's JSON reader.
Imports System.Web.Script.Serialization

Public Class JsonObject
  ''' <summary>True when the text is a JSON object.</summary>
  Public Function Load(Text As String) As Boolean
    Try
      Return TypeOf New JavaScriptSerializer().DeserializeObject(Text) Is Dictionary(Of String, Object)
    Catch
      Return False
    End Try
  End Function
End Class

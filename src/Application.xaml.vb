''' <summary>
''' Declares the application class; it adds no members of its own.
''' </summary>
Class Application

End Class

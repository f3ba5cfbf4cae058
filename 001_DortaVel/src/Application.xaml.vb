''' <summary>
''' Declares the Application class, which adds no members or behavior of its own.
''' </summary>
Class Application

End Class

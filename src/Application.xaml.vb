''' <summary>
''' Application class with no members of its own; it adds no behavior here.
''' </summary>
Class Application

End Class

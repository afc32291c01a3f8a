''' <summary>
''' Application class with an empty body that adds no behaviour of its own.
''' </summary>
Class Application

End Class

''' <summary>
''' Declares a public class that adds no fields, methods or handlers.
''' </summary>
Public Class AboutWindow1

End Class

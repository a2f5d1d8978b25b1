''' <summary>
''' Carries a list of W_Error items, serialized as JSON error response bodies.
''' </summary>
Public Class Exceptions
    Property Errors As List(Of W_Error)
End Class

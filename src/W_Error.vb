''' <summary>
''' Holds one error's code and message inside an Exceptions list.
''' </summary>
Public Class W_Error
    Property Code As String
    Property Message As String
End Class

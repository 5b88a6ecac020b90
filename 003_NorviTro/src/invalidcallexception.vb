''' <summary>
''' Exception carrying a message and, optionally, the exception that caused it.
''' </summary>
Public Class InvalidCallException : Inherits Exception
    Friend Sub New(ByVal message As String, ByVal original As Exception)
        MyBase.New(message, original)
    End Sub
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

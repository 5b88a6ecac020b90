''' <summary>
''' Exception thrown when network policy forbids an action, as MultiChat does.
''' </summary>
Public Class NotAllowedException : Inherits Exception
    Friend Sub New(ByVal message As String, ByVal original As Exception)
        MyBase.New(message, original)
    End Sub
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Inside NorviTro this name hides System.InvalidOperationException; qualify it to mean the system
''' type.
''' </summary>
Public Class InvalidOperationException : Inherits Exception
    Friend Sub New(ByVal message As String, ByVal original As Exception)
        MyBase.New(message, original)
    End Sub
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

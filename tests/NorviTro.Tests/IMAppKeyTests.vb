Imports Xunit

Public Class IMAppKeyTests
    <Fact>
    Public Sub AKeyTheCheckRefusesRaisesInvalidKey()
        Dim app As New NorviTro.IMApp()
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() app.Key = New String("A"c, 32))
        Assert.Equal(CInt(NorviTro.IMErrorCode.IMErrorCode_InvalidKey), Err.Number)
        Assert.Equal("Your product key is invalid", ex.Message)
    End Sub

    <Fact>
    Public Sub ConnectBeforeServerAddressThrowsInvalidCall()
        Dim app As New NorviTro.IMApp()
        Assert.Throws(Of NorviTro.InvalidCallException)(Sub() app.Connect("ana", "secret"))
    End Sub
End Class

Imports ChatServer
Imports Xunit

''' <summary>The public-network steps that run without the COM connector: policy and account checks.</summary>
Public Class PublicNetworkTests
    <Fact>
    Public Sub PublicNetworkConnectIsRefusedByPolicyOrByADisabledAccount()
        Using chat As New Chat
            chat.Server.AddUser("ann", "pw")
            chat.Server.SetFunc("ann", ImServer.DefaultFunc And Not 8192)
            Dim ann = chat.Connect("ann")
            Assert.ThrowsAny(Of Exception)(Function() ann.App.PublicNetworkConnect(IMNetworkType.IMNetworkTypeMSN, IMUserStatus.IMUserStatusOnline))
            Assert.Equal(CInt(IMErrorCode.IMErrorCode_NetworkPolicy), Err.Number)
            ann.App.ConnectedUserProfile.SetPublicNetworkAccount(IMNetworkType.IMNetworkTypeJabber, "ann", "secret", False)
            Assert.ThrowsAny(Of Exception)(Function() ann.App.PublicNetworkConnect(IMNetworkType.IMNetworkTypeJabber, IMUserStatus.IMUserStatusOnline))
            Assert.Equal(CInt(IMErrorCode.IMErrorCode_NetworkNotEnabled), Err.Number)
            Assert.False(ann.App.PublicNetworkConnect(IMNetworkType.IMNetworkTypeAll, IMUserStatus.IMUserStatusOnline))
        End Using
    End Sub

    <Fact>
    Public Sub RemovingAPublicAccountRemovesItAndItsEnabledFlagOnTheServer()
        Using chat As New Chat
            Dim ann = chat.Connect("ann")
            Dim profile = ann.App.ConnectedUserProfile
            profile.SetPublicNetworkAccount(IMNetworkType.IMNetworkTypeYHO, "ann", "secret", True)
            Chat.Until(Function() chat.Server.GetSetting("ann", "YHOENABL") IsNot Nothing, "the account")
            Dim user As String = "", password As String = "", enabled As Boolean, auth As Boolean
            Assert.True(profile.GetPublicNetworkAccount(IMNetworkType.IMNetworkTypeYHO, user, password, enabled, auth))
            Assert.Equal({"ann", "secret"}, {user, password})
            Assert.True(enabled)
            Assert.True(profile.RemovePublicNetworkAccount(IMNetworkType.IMNetworkTypeYHO))
            Chat.Until(Function() chat.Server.GetSetting("ann", "YHOENABL") Is Nothing AndAlso chat.Server.GetSetting("ann", "YHO") Is Nothing, "the removal")
            Assert.False(profile.RemovePublicNetworkAccount(IMNetworkType.IMNetworkTypeYHO))
        End Using
    End Sub
End Class

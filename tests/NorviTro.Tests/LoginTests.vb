Imports Xunit

Public Class LoginTests
    <Fact>
    Public Sub LoginFillsSettingsProfileAndContactListThenConnects()
        Using chat As New Chat
            chat.Connect("bob")
            Dim alice = chat.Connect("alice")
            Chat.AddToList(alice, "bob", "Friends")
            alice.App.AddContact("5551234", IMNetworkType.IMNetworkTypeSMS, "Friends")
            chat.Server.AddFederatedUser("zoe@other.example")
            alice.App.AddContact("zoe@other.example", IMNetworkType.IMNetworkTypeFederate)
            alice.WaitFor("ContactReceivedToMyContacts", 2)

            Dim counted As Integer = -1
            Dim app As New IMApp
            AddHandler app.ContactListCompleted, Sub() counted = app.MyContacts.Count
            Dim again As New Client(app)
            chat.Login(app, "alice", "pw")
            again.WaitFor("Connected")
            Chat.Until(Function() counted = 3, "MyContacts read in ContactListCompleted")
            Dim names = again.Events.Select(Function(e) e.Key).ToList
            Assert.True(names.IndexOf("GroupReceived") < names.IndexOf("ContactListCompleted"))
            Assert.Equal("Friends", again.Seen("GroupReceived")(0)(0))
            Assert.Contains("bob", again.Seen("ContactReceivedToMyContacts").Select(Function(c) CType(c(0), IMContact).Username))
            Assert.All(again.Seen("ContactReceivedToGroup"), Sub(c) Assert.Equal("Friends", c(1)))
            Assert.Equal("alice", app.ConnectedUserProfile.Username)
            Assert.NotNull(app.Settings.Item("FUNC"))
            Assert.Equal(3, app.MyContacts.Count)
            Assert.NotNull(app.MyContacts.Item("5551234", IMNetworkType.IMNetworkTypeSMS))
            Assert.NotNull(app.MyContacts.Item("zoe@other.example", IMNetworkType.IMNetworkTypeFederate))
            Assert.Equal(IMContactStatus.IMContactStatusOnline, app.MyContacts.Item("bob").Status)
            Assert.Equal(1, app.AllGroups.Count)
            Assert.True(app.MyContacts.Item("bob").InGroup("Friends"))
        End Using
    End Sub
End Class

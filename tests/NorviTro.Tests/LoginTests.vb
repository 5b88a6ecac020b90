Imports Xunit

Public Class LoginTests
    <Fact>
    Public Sub LoginFillsSettingsProfileAndContactListThenConnects()
        Using chat As New Chat
            Dim bob = chat.Connect("bob")
            Dim alice = chat.Connect("alice")
            alice.App.AddGroup("Friends")
            alice.WaitFor("GroupReceived")
            alice.App.AddContact("bob", IMNetworkType.IMNetworkTypePrivate, "Friends")
            alice.WaitFor("AddContactSuccessful")

            Dim again As New Client(New IMApp)
            chat.Login(again.App, "alice", "pw")
            again.WaitFor("Connected")
            Dim names = again.Events.Select(Function(e) e.Key).ToList

            Assert.True(names.IndexOf("GroupReceived") < names.IndexOf("ContactListCompleted"))
            Assert.True(names.IndexOf("ContactListCompleted") < names.IndexOf("Connected"))
            Assert.Equal("Friends", again.Seen("GroupReceived")(0)(0))
            Assert.Equal("bob", CType(again.Seen("ContactReceivedToMyContacts")(0)(0), IMContact).Username)
            Assert.Equal("Friends", again.Seen("ContactReceivedToGroup")(0)(1))
            Dim app = again.App
            Assert.Equal("alice", app.ConnectedUserProfile.Username)
            Assert.NotNull(app.Settings.Item("FUNC"))
            Assert.Equal(1, app.MyContacts.Count)
            Assert.Equal(IMContactStatus.IMContactStatusOnline, app.MyContacts.Item("bob").Status)
            Assert.Equal(1, app.AllGroups.Count)
            Assert.True(app.MyContacts.Item("bob").InGroup("Friends"))
        End Using
    End Sub
End Class

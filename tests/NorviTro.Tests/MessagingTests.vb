Imports Xunit

''' <summary>Between users on the chat server: messages, data, typing, search, adding, authorizing, removing, notices.</summary>
Public Class MessagingTests
    <Fact>
    Public Sub MessagesArriveLiveOrStoredWithAcknowledgements()
        Using chat As New Chat
            Dim ann As Client = Nothing, bob As Client = Nothing
            Dim toBob = chat.Friends(ann, bob)
            toBob.SendMessage("hello € there")
            Dim got = bob.WaitFor("MessageReceived")
            Assert.Equal("ann", CType(got(0), IMContact).Username)
            Assert.Equal("hello € there", got(1))
            Assert.False(CBool(got(2)))
            ann.WaitFor("MessageAckReceived")
            Dim wide As New String("€"c, 10000)
            toBob.SendMessage(wide)
            Assert.Equal(wide, bob.WaitFor("MessageReceived", 2)(1))
            Dim toAnn = bob.App.MyContacts.Item("ann")
            bob.App.SetStatus(IMUserStatus.IMUserStatusOffline)
            Chat.Until(Function() toBob.Status = IMContactStatus.IMContactStatusOffline, "bob offline")
            Assert.ThrowsAny(Of Exception)(Sub() toAnn.SendMessage("unsent"))
            Assert.Equal(CInt(IMErrorCode.IMErrorCode_NotConnected), Err.Number)
            Assert.ThrowsAny(Of Exception)(Sub() toAnn.SendData("unsent", 1))
            toBob.SendMessage("while you were away")
            ann.WaitFor("MessageAckReceived", 3)
            Dim again = chat.Connect("bob")
            got = again.WaitFor("MessageReceived")
            Assert.Equal("while you were away", got(1))
            Assert.True(CBool(got(2)))
        End Using
    End Sub

    <Fact>
    Public Sub WhatAnUnknownSenderSendsIsParkedUntilItsUserInfoArrives()
        Using chat As New Chat
            Dim bob = chat.Connect("bob")
            Dim carol = chat.Connect("carol")
            carol.App.SearchContacts("bob")
            carol.WaitFor("SearchCompleted")
            Dim toBob = carol.App.SearchResultContacts.Item("bob")
            toBob.SendMessage("first")
            toBob.SendMessage("second")
            toBob.SendData("mood", "curious")
            bob.WaitFor("DataReceived")
            Assert.Equal({"first", "second"}, bob.Seen("MessageReceived").Select(Function(m) CStr(m(1))).ToArray)
            Assert.Equal("carol", CType(bob.Seen("MessageReceived")(0)(0), IMContact).Username)
            Assert.Equal("curious", bob.Seen("DataReceived")(0)(2))
        End Using
    End Sub

    <Fact>
    Public Sub DataArrivesByContactAndByUsername()
        Using chat As New Chat
            Dim ann As Client = Nothing, bob As Client = Nothing
            Dim toBob = chat.Friends(ann, bob)
            toBob.SendData("count", 42)
            Dim got = bob.WaitFor("DataReceived")
            Assert.Equal("count", got(1))
            Assert.Equal(42, got(2))
            ann.App.GetInternalObject.SendDataInternal("bob", "mood", "calm")
            Assert.Equal("calm", bob.WaitFor("DataReceived", 2)(2))
        End Using
    End Sub

    <Fact>
    Public Sub TypingIsRaisedOnlyWhenItChanges()
        Using chat As New Chat
            Dim ann As Client = Nothing, bob As Client = Nothing
            Dim toBob = chat.Friends(ann, bob)
            toBob.SendIsTyping(True)
            toBob.SendIsTyping(True)
            toBob.SendIsTyping(False)
            toBob.SendMessage("done")
            bob.WaitFor("MessageReceived")
            Assert.Equal({True, False}, bob.Seen("IsTypingReceived").Select(Function(t) CBool(t(1))).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub SearchesFillTheResultsOrCompleteEmpty()
        Using chat As New Chat
            chat.Connect("bobby")
            Dim ann = chat.Connect("ann")
            ann.App.SearchContacts("bob")
            ann.WaitFor("SearchCompleted")
            Assert.Equal("bobby", ann.App.SearchResultContacts.Item("bobby").Username)
            ann.App.SearchContactsAdvanced(Username:="nobody")
            ann.WaitFor("SearchCompleted", 2)
            Assert.Equal(0, ann.App.SearchResultContacts.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AddingAsksForAuthorizationWhichGrantsOrRefuses()
        Using chat As New Chat
            Dim dave = chat.Connect("dave")
            dave.App.ConnectedUserProfile.RequireAuthorization = True
            Dim ann = chat.Connect("ann")
            ann.App.AddContact("dave", IMNetworkType.IMNetworkTypePrivate)
            CType(dave.WaitFor("AuthorizationRequestReceived")(0), IMContact).AuthorizationRequestAccept()
            Assert.Equal("dave", CType(ann.WaitFor("AddContactSuccessful")(0), IMContact).Username)
            Assert.True(ann.App.MyContacts.Item("dave").InGroup(""))
            Chat.Until(Function() ann.App.MyContacts.Item("dave").Status = IMContactStatus.IMContactStatusOnline, "dave's status")
            Dim eve = chat.Connect("eve")
            eve.App.ConnectedUserProfile.RequireAuthorization = True
            ann.App.AddContact("eve", IMNetworkType.IMNetworkTypePrivate)
            CType(eve.WaitFor("AuthorizationRequestReceived")(0), IMContact).AuthorizationRequestDeny()
            Assert.Equal(IMErrorCode.IMErrorCode_AddContactDenied, ann.WaitFor("AddContactFailed")(1))
        End Using
    End Sub

    <Fact>
    Public Sub AddingAnUnknownUserOrOneAlreadyInTheListFails()
        Using chat As New Chat
            chat.Connect("bob")
            Dim ann = chat.Connect("ann")
            Chat.AddToList(ann, "bob")
            ann.App.AddContact("ghost", IMNetworkType.IMNetworkTypePrivate, "Friends")
            Assert.Equal(IMErrorCode.IMErrorCode_UserDoesNotExist, ann.WaitFor("AddContactFailed")(1))
            Assert.ThrowsAny(Of Exception)(Sub() ann.App.AddContact("bob", IMNetworkType.IMNetworkTypePrivate, "Friends"))
            Assert.Equal(CInt(IMErrorCode.IMErrorCode_ContactAlreadyInMyList), Err.Number)
        End Using
    End Sub

    <Fact>
    Public Sub RemovingTakesTheContactOutOnBothSides()
        Using chat As New Chat
            Dim ann As Client = Nothing, bob As Client = Nothing
            chat.Friends(ann, bob)
            Dim toAnn = bob.App.MyContacts.Item("ann")
            toAnn.RemoveFromHisContacts()
            Assert.Equal("bob", CType(ann.WaitFor("ContactRemovedFromHisContacts")(0), IMContact).Username)
            Assert.Equal("bob", CType(ann.WaitFor("ContactRemovedFromMyContacts")(0), IMContact).Username)
            Assert.Null(ann.App.MyContacts.Item("bob"))
            Chat.Until(Function() Not chat.Server.IsInList("ann", "bob"), "bob gone on the server")
            toAnn.RemoveContact()
            Assert.Equal("ann", CType(bob.WaitFor("ContactRemovedFromMyContacts")(0), IMContact).Username)
            Assert.Equal("bob", CType(ann.WaitFor("ContactRemovedFromHisContacts", 2)(0), IMContact).Username)
        End Using
    End Sub

    <Fact>
    Public Sub ServerNoticesManagerAnswersInternalCommandsAndInformationUpdatesReachTheHost()
        Using chat As New Chat
            Dim ann As Client = Nothing, bob As Client = Nothing
            chat.Friends(ann, bob)
            chat.Server.ServerMessage("ann", "Maintenance", "at noon")
            Assert.Equal({"Maintenance", "at noon"}, ann.WaitFor("ServerMessage"))
            ann.App.GetInternalObject.RegisterCommandHandler(3000)
            ann.App.GetInternalObject.SendCommand(3000, {1, 2, 3})
            Dim cmd = ann.WaitFor("InternalCommandReceived")
            Assert.Equal(3000S, cmd(0))
            Assert.Equal(New Byte() {1, 2, 3}, cmd(1))
            bob.App.ConnectedUserProfile.FirstName = "Robert"
            bob.App.ConnectedUserProfile.Save()
            Assert.Equal("Robert", CType(ann.WaitFor("ContactInformationUpdated")(0), IMContact).FirstName)
            chat.Server.ManagerAuthorization("bob", True, "ann")
            chat.Server.ServerMessage("bob", "after", "the answer")
            bob.WaitFor("ServerMessage")
            Assert.Empty(bob.Seen("ManagerAuthorizationResponse"))
            chat.Server.SetFunc("ann", ChatServer.ImServer.DefaultFunc Or 536870912)
            Dim managed = chat.Connect("ann")
            chat.Server.ManagerAuthorization("ann", False, "bob;carol")
            Assert.Equal({False, "bob;carol"}, managed.WaitFor("ManagerAuthorizationResponse"))
        End Using
    End Sub
End Class

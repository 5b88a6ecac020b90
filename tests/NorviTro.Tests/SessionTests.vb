Imports ChatServer
Imports SolmeVik
Imports Xunit

''' <summary>From login to Connected and what a session keeps: refusals, losses, status, settings, profile, groups.</summary>
Public Class SessionTests
    <Fact>
    Public Sub EachLoginRefusalReachesConnectionFailedWithItsReason()
        Using chat As New Chat
            chat.Server.AddUser("ann", "pw")
            chat.Server.AddUser("nofunc", "pw")
            chat.Server.SetFunc("nofunc", ImServer.DefaultFunc And Not 32)
            Dim cases = {({"ann", "wrong", "4"}), ({"ann", "pw", "1"}), ({"newbie", "", "1"}), ({"ann", "pw", "9"}), ({"ann", "", "2"})}
            For Each c In cases
                Dim client As New Client(New IMApp)
                chat.Login(client.App, c(0), c(1), Chat.Reg(CByte(c(2)), "", "1.00"))
                Dim failed = client.WaitFor("ConnectionFailed")
                Assert.Equal(IMErrorCode.IMErrorCode_ServerRefused, failed(0))
                Assert.NotEqual("", failed(1))
            Next
            chat.Server.DeferLoginsSeconds = 30
            Dim deferred As New Client(New IMApp)
            chat.Login(deferred.App, "ann", "pw")
            Assert.Equal({CObj(IMErrorCode.IMErrorCode_DeferredRetry), "30"}, deferred.WaitFor("ConnectionFailed"))
            chat.Server.DeferLoginsSeconds = 0
            Dim refused As New Client(New IMApp)
            chat.Login(refused.App, "nofunc", "pw")
            Assert.Equal(IMErrorCode.IMErrorCode_ServerRefused, refused.WaitFor("ConnectionFailed")(0))
            Assert.Empty(refused.Seen("Connected"))
            Assert.Empty(refused.Seen("ContactListCompleted"))
            ' ConnectionFailed is raised before the refusal disconnects, so the status turns Offline just after it.
            Chat.Until(Function() refused.App.GetStatus = IMUserStatus.IMUserStatusOffline, "Offline after the refusal")
        End Using
    End Sub

    <Fact>
    Public Sub TheServerDroppingTheSessionRaisesConnectionLost()
        Using chat As New Chat
            chat.Server.ReconnectWindow = TimeSpan.Zero
            Dim ann = chat.Connect("ann")
            chat.Server.Drop(chat.Server.GetUserId("ann"))
            Chat.Until(Function() ann.Seen("ConnectionLost").Count > 0, "ConnectionLost", 30)
            Assert.Equal(IMErrorCode.IMErrorCode_Other, ann.Seen("ConnectionLost")(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub ASecondLoginOfTheSameUserEndsTheFirstAsDuplicated()
        Using chat As New Chat
            Dim first = chat.Connect("ann")
            Dim second = chat.Connect("ann")
            Assert.Equal(IMErrorCode.IMErrorCode_DuplicatedLogin, first.WaitFor("ConnectionLost")(0))
            Assert.Empty(second.Seen("ConnectionLost"))
        End Using
    End Sub

    <Fact>
    Public Sub RegisteringCreatesTheUserWhoReachesConnected()
        Using chat As New Chat
            Dim buf(500) As Byte
            Dim p As New PacketUtil(buf)
            p.addByte(1)
            For Each s In {"Ann", "Lee", "ann", "Masculino", "ann@example.org"}
                p.addString(s)
            Next
            p.addDate(#1/1/2000#)
            p.addInt(0)
            p.addInt(215)
            p.addByte(0)
            p.addString("")
            ReDim Preserve buf(p.getCursor - 1)
            Dim ann As New Client(New IMApp)
            chat.Login(ann.App, "ann", "pw", buf)
            ann.WaitFor("Connected")
            Assert.Equal("Ann", ann.App.ConnectedUserProfile.FirstName)
            Assert.Equal("ann@example.org", chat.Server.GetEmail("ann"))
        End Using
    End Sub

    <Fact>
    Public Sub ForgotPasswordEndsInOkOrFailed()
        Using chat As New Chat
            Dim pending = GetType(IMApp).GetField("bEsperandoForgot", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim ok As New Client(New IMApp)
            pending.SetValue(ok.App, True)
            chat.Login(ok.App, "ann", "", Chat.Reg(2, ""))
            ok.WaitFor("ForgotPasswordOk")
            Dim failed As New Client(New IMApp)
            pending.SetValue(failed.App, True)
            chat.Server.Stop()
            chat.Login(failed.App, "ann", "", Chat.Reg(2, ""))
            failed.WaitFor("ForgotPasswordFailed")
        End Using
    End Sub

    <Fact>
    Public Sub StatusReachesTheContactsAndOfflineLogsOut()
        Using chat As New Chat
            Dim ann = chat.Connect("ann")
            Dim bob = chat.Connect("bob")
            Chat.AddToList(bob, "ann")
            ann.App.SetStatus(IMUserStatus.IMUserStatusBusy)
            ann.App.ConnectedUserProfile.StatusText = "at lunch"
            Chat.Until(Function() bob.Seen("StatusChanged").Any(Function(e) e(1).Equals(IMContactStatus.IMContactStatusBusy) AndAlso e(2).Equals("at lunch")), "busy at lunch")
            Assert.Equal(IMUserStatus.IMUserStatusBusy, ann.App.GetStatus)
            ann.App.SetStatus(IMUserStatus.IMUserStatusOffline)
            Chat.Until(Function() bob.Seen("StatusChanged").Last()(1).Equals(IMContactStatus.IMContactStatusOffline), "offline")
            Assert.Equal(IMUserStatus.IMUserStatusOffline, ann.App.GetStatus)
            Assert.Equal(0S, chat.Server.GetStatus("ann"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsReachTheServerAndComeBackAtTheNextLogin()
        Using chat As New Chat
            Dim ann = chat.Connect("ann")
            ann.App.Settings.Add("Motto", New String("m"c, 500))
            ann.App.Settings.Add("Color", "blue")
            ann.App.Settings.Add("Shape", "round").Value = "square"
            ann.App.Settings.Item("Color").Remove()
            Chat.Until(Function() chat.Server.GetSetting("ann", "V:COLOR") Is Nothing AndAlso chat.Server.GetSetting("ann", "V:SHAPE") IsNot Nothing, "the settings")
            Dim again = chat.Connect("ann")
            Assert.Equal("square", again.App.Settings.Item("Shape").Value)
            Assert.Null(again.App.Settings.Item("Color"))
            Assert.Equal(New String("m"c, 500), again.App.Settings.Item("Motto").Value)
        End Using
    End Sub

    <Fact>
    Public Sub ProfileSaveChangesWhatTheServerKeepsAndFillsTheNextProfile()
        Using chat As New Chat
            Dim ann = chat.Connect("ann")
            ann.App.ConnectedUserProfile.FirstName = "Ann"
            ann.App.ConnectedUserProfile.Email = "ann@example.org"
            ann.App.ConnectedUserProfile.Save()
            Chat.Until(Function() chat.Server.GetFirstName("ann") = "Ann", "the saved profile")
            Dim again = chat.Connect("ann")
            Chat.Until(Function() again.App.ConnectedUserProfile.Email = "ann@example.org", "the profile")
        End Using
    End Sub

    <Fact>
    Public Sub GroupChangesReachTheServerAndStandInTheNextContactList()
        Using chat As New Chat
            chat.Connect("bob")
            Dim ann = chat.Connect("ann")
            Chat.AddToList(ann, "bob", "Friends")
            Dim work = ann.App.AddGroup("Work")
            ann.WaitFor("GroupReceived", 2)
            Dim bob = ann.App.MyContacts.Item("bob")
            bob.MoveToGroup("Work", "Friends")
            Chat.Until(Function() Not chat.Server.IsInGroup("ann", "bob", "Friends"), "the move")
            Dim unknownSource = Assert.ThrowsAny(Of Exception)(Sub() bob.MoveToGroup("Friends", "Nowhere"))
            Assert.Equal(ann.App.LastErrorMsg, unknownSource.Message)
            work.GroupName = "Job"
            Chat.Until(Function() chat.Server.HasGroup("ann", "Job"), "the rename")
            Assert.ThrowsAny(Of Exception)(Sub() bob.MoveToGroup("Job"))
            bob.CopyToGroup("Friends")
            Chat.Until(Function() chat.Server.IsInGroup("ann", "bob", "Friends"), "the copy")
            For Each g As IMGroup In ann.App.AllGroups
                If g.GroupName = "Friends" Then g.DeleteGroup()
            Next
            Chat.Until(Function() Not chat.Server.HasGroup("ann", "Friends"), "the delete")
            Dim again = chat.Connect("ann")
            Assert.Equal("Job", again.Seen("ContactReceivedToGroup").Single()(1))
        End Using
    End Sub
End Class

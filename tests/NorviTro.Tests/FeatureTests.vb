Imports System.Drawing
Imports ChatServer
Imports SolmeVik
Imports Xunit

''' <summary>Chat invitations, SMS and federated contacts, display pictures and the internal object.</summary>
Public Class FeatureTests
    <Fact>
    Public Sub ChatInvitationsGiveEachSideItsUrlUnlessFuncForbidsThem()
        Using chat As New Chat
            Dim ann As Client = Nothing, bob As Client = Nothing
            Dim toBob = chat.Friends(ann, bob)
            Dim voice As String = toBob.VoiceChat()
            Assert.StartsWith("http://127.0.0.1/vc/ac.html?mid=Ann", voice)
            Dim heard As String = CStr(bob.WaitFor("VoiceChatRequestReceived")(1))
            Assert.StartsWith("http://127.0.0.1/vc/ac.html?mid=Bob", heard)
            Assert.Equal(voice.Substring(voice.IndexOf("&r=")), heard.Substring(heard.IndexOf("&r=")))
            Assert.Contains("/vc/vc.html?mid=Ann", toBob.VideoChat())
            Assert.Contains("/vc/vc.html?mid=Bob", CStr(bob.WaitFor("VideoChatRequestReceived")(1)))
            Assert.Contains("ChatRoomId=77&userName=Ann&m=100", toBob.MultiPersonChat(77))
            Dim invited = bob.WaitFor("MultipersonChatRequestReceived")
            Assert.Contains("ChatRoomId=77&userName=Bob", CStr(invited(1)))
            Assert.Equal(77, invited(2))

            chat.Server.SetFunc("ann", ImServer.DefaultFunc And Not (4 Or 64 Or 256))
            Dim limited = chat.Connect("ann").App.MyContacts.Item("bob")
            Assert.Equal("", limited.VoiceChat())
            Assert.Equal("", limited.VideoChat())
            Assert.Throws(Of NotAllowedException)(Function() limited.MultiPersonChat(1))
        End Using
    End Sub

    <Fact>
    Public Sub SmsContactsSendThroughTheServerAndReceiveFromThePhone()
        Using chat As New Chat
            Dim ann = chat.Connect("ann")
            ann.App.AddGroup("Phones")
            ann.WaitFor("GroupReceived")
            ann.App.AddContact("5551234", IMNetworkType.IMNetworkTypeSMS, "Phones")
            Dim phone = CType(ann.WaitFor("AddContactSuccessful")(0), IMContact)
            phone.SendMessage("call me")
            Chat.Until(Function() chat.Server.SmsOutbox("ann").Any(Function(m) m.Key = "5551234" And m.Value = "call me"), "the SMS")
            chat.Server.SmsFromPhone("ann", "5551234", "calling")
            Dim got = ann.WaitFor("MessageReceived")
            Assert.Same(phone, got(0))
            Assert.Equal("calling", got(1))
            Assert.Same(phone, ann.Seen("ContactReceivedToMyContacts").Single()(0))
            Assert.Single(ann.Seen("ContactReceivedToGroup"))
            ann.App.AddGroup("Home")
            ann.WaitFor("GroupReceived", 2)
            phone.MoveToGroup("Home")

            chat.Server.SetFunc("ann", ImServer.DefaultFunc And Not 268435456)
            Dim refused = chat.Connect("ann")
            Assert.Equal({"Home"}, refused.Seen("ContactReceivedToGroup").Select(Function(e) CStr(e(1))))
            Assert.ThrowsAny(Of Exception)(Sub() refused.App.AddContact("5559999", IMNetworkType.IMNetworkTypeSMS))
            Assert.Equal(CInt(IMErrorCode.IMErrorCode_NetworkPolicy), Err.Number)
        End Using
    End Sub

    <Fact>
    Public Sub FederatedContactsAreAddedOrRefusedAndExchangeMessages()
        Using chat As New Chat
            chat.Server.AddFederatedUser("zoe@other.example")
            Dim ann = chat.Connect("ann")
            ann.App.AddContact("nobody@other.example", IMNetworkType.IMNetworkTypeFederate)
            Assert.Equal(IMNetworkType.IMNetworkTypeFederate, ann.WaitFor("AddContactFailed")(3))
            ann.App.AddContact("zoe@other.example", IMNetworkType.IMNetworkTypeFederate)
            Dim zoe = CType(ann.WaitFor("ContactReceivedToMyContacts")(0), IMContact)
            Assert.Equal(IMNetworkType.IMNetworkTypeFederate, zoe.NetworkType)
            ann.App.AddGroup("Work")
            ann.WaitFor("GroupReceived")
            zoe.CopyToGroup("Work")
            zoe.SendMessage("hi zoe")
            Assert.Same(zoe, ann.WaitFor("MessageAckReceived")(0))
            Assert.Empty(ann.Seen("ContactReceivedToGroup"))
            Assert.Equal("hi zoe", chat.Server.FederatedOutbox("ann").Single.Value)
            chat.Server.FederatedMessage("ann", "zoe@other.example", "hi ann")
            Dim got = ann.WaitFor("MessageReceived")
            Assert.Same(zoe, got(0))
            Assert.Equal("hi ann", got(1))
            ann.App.AddGroup("Home")
            ann.WaitFor("GroupReceived", 2)
            Assert.ThrowsAny(Of Exception)(Sub() zoe.MoveToGroup("Home"))
            Assert.False(zoe.InGroup("Home"))
        End Using
    End Sub

    <Fact>
    Public Sub ADisplayPictureIsScaledUploadedAndShownToTheContacts()
        Using chat As New Chat(web:=True)
            Dim ann As Client = Nothing, bob As Client = Nothing
            chat.Friends(ann, bob)
            Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName & ".png")
            Using picture As New Bitmap(300, 150)
                Graphics.FromImage(picture).Clear(Color.Red)
                picture.Save(path, Imaging.ImageFormat.Png)
            End Using
            ' An upload the web server answers with an error is logged, not thrown on the pool thread.
            Dim log As New IO.StringWriter, listener As New TextWriterTraceListener(log)
            NorviTroTraceSource.Listeners.Add(listener)
            NorviTroTraceSource.Switch.Level = NorviTroTraceSource.Switch.Level Or SourceLevels.Error
            Dim web As String = ann.App.WebSer
            ann.App.WebSer = web & "/gone"
            ann.App.ConnectedUserProfile.SetDisplayPicture(DisplayPictureType.Photo, path)
            Chat.Until(Function() log.ToString.Contains("(400)"), "the refused upload")
            NorviTroTraceSource.Listeners.Remove(listener)
            ann.App.WebSer = web
            ann.App.ConnectedUserProfile.SetDisplayPicture(DisplayPictureType.Photo, path)
            IO.File.Delete(path)
            Dim seen = CType(bob.WaitFor("DisplayPictureChanged")(0), IMContact)
            Chat.Until(Function() chat.Server.Picture("ann") IsNot Nothing, "the upload")
            Assert.Equal(ann.App.ConnectedUserProfile.DisplayPicture, seen.DisplayPicture)
            Dim served As Byte() = New Net.WebClient().DownloadData(seen.DisplayPicture)
            Assert.Equal(chat.Server.Picture("ann"), served)
            Using shown As Image = Image.FromStream(New IO.MemoryStream(served))
                Assert.Equal(New Size(96, 96), shown.Size)
                Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, shown.RawFormat.Guid)
            End Using
            ann.App.ConnectedUserProfile.SetDisplayPicture(DisplayPictureType.Webcam, "")
            Assert.StartsWith("rtmp://", CType(bob.WaitFor("DisplayPictureChanged", 2)(0), IMContact).DisplayPicture)
            ann.App.ConnectedUserProfile.SetDisplayPicture(DisplayPictureType.None, "")
            Assert.Null(CType(bob.WaitFor("DisplayPictureChanged", 3)(0), IMContact).DisplayPicture)
            Assert.Null(ann.App.ConnectedUserProfile.DisplayPicture)
        End Using
    End Sub

    <Fact>
    Public Sub TheInternalObjectSendsByUsernameKeepsSettingsAndSendsMms()
        Using chat As New Chat
            Dim ann As Client = Nothing, bob As Client = Nothing
            Dim toBob = chat.Friends(ann, bob)
            Dim internal = ann.App.GetInternalObject
            Dim text(2100) As Byte
            Dim t As New PacketUtil(text)
            t.addString("Mensajes")
            t.addInt(1)
            t.addByte(10)
            t.addString("by name " & New String("."c, 2000))
            t.addLong(0)
            ReDim Preserve text(t.getCursor - 1)
            internal.SendMessageInternal("bob", text)
            Assert.Equal("by name " & New String("."c, 2000), bob.WaitFor("MessageReceived")(1))
            internal.AddInternalSetting("Skin", New Byte() {7})
            Chat.Until(Function() chat.Server.GetSetting("ann", "SKIN") IsNot Nothing, "the setting")
            Assert.Equal(CRC32.AddCrc32("bob"), internal.GetInternalId(toBob))
            Using photo As New Bitmap(600, 600)
                Dim r As New Random(1)
                For x = 0 To 599 Step 3
                    For y = 0 To 599 Step 3
                        photo.SetPixel(x, y, Color.FromArgb(r.Next(256), r.Next(256), r.Next(256)))
                    Next
                Next
                internal.SendMMS("ann", "5551234", True, "Tom & Jerry <3", "See this", photo)
            End Using
            Chat.Until(Function() chat.Server.MmsStore("ann").Count = 1, "the MMS")
            Dim request As String = System.Text.Encoding.UTF8.GetString(chat.Server.MmsStore("ann")(0))
            Dim length As String = request.Split({"Content-Length: "}, StringSplitOptions.None)(1).Split(CChar(vbCr))(0)
            Assert.Equal(CInt(length), request.Length - request.IndexOf(vbCrLf & vbCrLf, request.IndexOf("Content-Length")) - 4)
            Assert.Contains("<Number>5551234</Number>", request)
            Dim contentType As String = request.Split({"Content-Type: "}, StringSplitOptions.None)(1).Split(CChar(vbCr))(0)
            Assert.All(contentType.Split(";"c).Skip(1), Sub(p) Assert.Matches("^ \w+=(""[^""]*""|[^ ""]+)$", p))
            Dim soap As New Xml.XmlDocument
            soap.LoadXml(request.Substring(request.IndexOf("<?xml"), request.IndexOf("</env:Envelope>") + 15 - request.IndexOf("<?xml")))
            Assert.Equal("Tom & Jerry <3", soap.GetElementsByTagName("Subject")(0).InnerText)
            Assert.Contains("See this", request)
            Dim image64 As String = request.Split({"Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf}, StringSplitOptions.None)(1).Split(CChar(vbCr))(0)
            Assert.InRange(Convert.FromBase64String(image64).Length, 1, 10240)
        End Using
    End Sub
End Class

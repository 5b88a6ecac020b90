Imports System.Collections.Concurrent
Imports System.Threading
Imports ChatServer
Imports SolmeVik
Imports Xunit

''' <summary>
''' A chat server stand-in on a free loopback port, and IMApp clients that log in to it. The
''' licence check refuses every key, so a client starts where Connect goes on after it: InitAll,
''' then TESecurity.login with the arguments Connect builds. The events of IMApp come on pool
''' threads; Events records them by name for the tests to wait on.
''' </summary>
Public NotInheritable Class Chat
    Implements IDisposable

    Public Shared ReadOnly Wait As TimeSpan = TimeSpan.FromSeconds(10)
    Public ReadOnly Server As ImServer

    ''' <summary>With web, the server also serves its web pages on a free port named in the login.</summary>
    Public Sub New(Optional ByVal web As Boolean = False)
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        If Environment.GetEnvironmentVariable("NORVITRO_LOG") IsNot Nothing AndAlso NorviTro.Types.NorviTroTraceSource.Listeners.Count < 3 Then
            NorviTro.Types.NorviTroTraceSource.Switch.Level = SourceLevels.All
            NorviTro.Types.NorviTroTraceSource.Listeners.Add(New TextWriterTraceListener(Environment.GetEnvironmentVariable("NORVITRO_LOG")))
            Trace.AutoFlush = True
        End If
        Server = New ImServer(FreePort(), If(web, FreePort(), 0))
        If web Then Server.WebServer = "127.0.0.1:" & Server.HttpPort
        If Environment.GetEnvironmentVariable("CHATSERVER_LOG") IsNot Nothing Then Server.Log = New IO.StreamWriter(Environment.GetEnvironmentVariable("CHATSERVER_LOG"), True) With {.AutoFlush = True}
        Server.Start()
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>Connect's login after the licence check: [kind][Serial2]["1.00"], kind 4.</summary>
    Public Sub Login(ByVal app As IMApp, ByVal user As String, ByVal password As String, Optional ByVal regData() As Byte = Nothing)
        If regData Is Nothing Then regData = Reg(4, "", "1.00")
        app.ServerAddress = "127.0.0.1"
        app.InitAll()
        app.iUsername = user.ToLower
        app.iStatus = IMUserStatus.IMUserStatusOnline
        For Each field In {({"iPwd", CObj(password)}), ({"bConnecting", CObj(True)})}
            GetType(IMApp).GetField(CStr(field(0)), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(app, field(1))
        Next
        app.GetServer.login(user, password, "127.0.0.1", "127.0.0.1", CUShort(Server.TcpPort), 2501, regData)
    End Sub

    Public Shared Function Reg(ByVal kind As Byte, ByVal ParamArray strings() As String) As Byte()
        Dim buf(1000) As Byte
        Dim p As New PacketUtil(buf)
        p.addByte(kind)
        For Each s As String In strings
            p.addString(s)
        Next
        ReDim Preserve buf(p.getCursor - 1)
        Return buf
    End Function

    ''' <summary>A client of its own, logged in as user (made on the server if new) and Connected.</summary>
    Public Function Connect(ByVal user As String, Optional ByVal password As String = "pw") As Client
        If Server.GetUserId(user) = 0 Then Server.AddUser(user, password)
        Dim c As New Client(New IMApp)
        Login(c.App, user, password)
        c.WaitFor("Connected")
        Return c
    End Function

    ''' <summary>ann and bob in each other's lists; returns ann's contact bob.</summary>
    Public Function Friends(ByRef ann As Client, ByRef bob As Client) As IMContact
        bob = Connect("bob")
        ann = Connect("ann")
        AddToList(ann, "bob")
        AddToList(bob, "ann")
        Return ann.App.MyContacts.Item("bob")
    End Function

    ''' <summary>a adds b into group (made first if new); b's client authorizes it by itself.</summary>
    Public Shared Sub AddToList(ByVal a As Client, ByVal b As String, Optional ByVal group As String = "Friends")
        Dim n As Integer = a.Seen("AddContactSuccessful").Count + 1
        If a.App.AllGroups.Count = 0 OrElse Not a.Seen("GroupReceived").Any(Function(g) CStr(g(0)) = group) Then
            Dim groups As Integer = a.Seen("GroupReceived").Count + 1
            a.App.AddGroup(group)
            a.WaitFor("GroupReceived", groups)
        End If
        a.App.AddContact(b, IMNetworkType.IMNetworkTypePrivate, group)
        a.WaitFor("AddContactSuccessful", n)
    End Sub

    Public Shared Sub Until(ByVal condition As Func(Of Boolean), ByVal what As String, Optional ByVal seconds As Integer = 10)
        Dim sw As Stopwatch = Stopwatch.StartNew
        While Not condition()
            If sw.Elapsed.TotalSeconds > seconds Then Assert.True(False, "Timed out waiting for " & what)
            Thread.Sleep(20)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class

''' <summary>An IMApp and the events it raised, in order, each with its arguments.</summary>
Public NotInheritable Class Client
    Public ReadOnly App As IMApp
    Public ReadOnly Events As New ConcurrentQueue(Of KeyValuePair(Of String, Object()))

    Public Sub New(ByVal app As IMApp)
        Me.App = app
        AddHandler app.Connected, Sub() Record("Connected")
        AddHandler app.ConnectionFailed, Sub(r, d) Record("ConnectionFailed", r, d)
        AddHandler app.ConnectionLost, Sub(r) Record("ConnectionLost", r)
        AddHandler app.ForgotPasswordOk, Sub() Record("ForgotPasswordOk")
        AddHandler app.ForgotPasswordFailed, Sub() Record("ForgotPasswordFailed")
        AddHandler app.GroupReceived, Sub(g) Record("GroupReceived", g)
        AddHandler app.ContactListCompleted, Sub() Record("ContactListCompleted")
        AddHandler app.ContactReceivedToGroup, Sub(c As IMContact, ByRef g As String) Record("ContactReceivedToGroup", c, g)
        AddHandler app.ContactReceivedToMyContacts, Sub(c) Record("ContactReceivedToMyContacts", c)
        AddHandler app.ContactReceivedToHisContacts, Sub(c) Record("ContactReceivedToHisContacts", c)
        AddHandler app.ContactRemovedFromMyContacts, Sub(c) Record("ContactRemovedFromMyContacts", c)
        AddHandler app.ContactRemovedFromHisContacts, Sub(c) Record("ContactRemovedFromHisContacts", c)
        AddHandler app.StatusChanged, Sub(c) Record("StatusChanged", c, c.Status, c.StatusText)
        AddHandler app.MessageReceived, Sub(c, m, o, d) Record("MessageReceived", c, m, o, d)
        AddHandler app.DataReceived, Sub(c As IMContact, n As String, ByRef d As Object, o As Boolean, t As DateTime) Record("DataReceived", c, n, d, o)
        AddHandler app.IsTypingReceived, Sub(c, t) Record("IsTypingReceived", c, t)
        AddHandler app.MessageAckReceived, Sub(ByRef c As IMContact) Record("MessageAckReceived", c)
        AddHandler app.SearchCompleted, Sub() Record("SearchCompleted")
        AddHandler app.AuthorizationRequestReceived, Sub(ByRef c As IMContact) Record("AuthorizationRequestReceived", c)
        AddHandler app.AddContactSuccessful, Sub(ByRef c As IMContact) Record("AddContactSuccessful", c)
        AddHandler app.AddContactFailed, Sub(ByRef u As String, r As IMErrorCode, d As String, ByRef t As IMNetworkType) Record("AddContactFailed", u, r, d, t)
        AddHandler app.ServerMessage, Sub(t, m) Record("ServerMessage", t, m)
        AddHandler app.InternalCommandReceived, Sub(c, p) Record("InternalCommandReceived", c, p)
        AddHandler app.ContactInformationUpdated, Sub(ByRef c As IMContact) Record("ContactInformationUpdated", c)
        AddHandler app.ManagerAuthorizationResponse, Sub(a, u) Record("ManagerAuthorizationResponse", a, u)
        AddHandler app.DisplayPictureChanged, Sub(c) Record("DisplayPictureChanged", c)
        AddHandler app.VoiceChatRequestReceived, Sub(ByRef c As IMContact, ByRef u As String) Record("VoiceChatRequestReceived", c, u)
        AddHandler app.VideoChatRequestReceived, Sub(ByRef c As IMContact, ByRef u As String) Record("VideoChatRequestReceived", c, u)
        AddHandler app.MultipersonChatRequestReceived, Sub(c, u, r) Record("MultipersonChatRequestReceived", c, u, r)
        AddHandler app.FileTransferRequestReceived, Sub(c, f) Record("FileTransferRequestReceived", c, f)
        AddHandler app.FileTransferRequestAccepted, Sub(c, f) Record("FileTransferRequestAccepted", c, f)
        AddHandler app.FileTransferRequestDenied, Sub(c, f) Record("FileTransferRequestDenied", c, f)
        AddHandler app.FileTransferCompleted, Sub(c, f) Record("FileTransferCompleted", c, f)
        AddHandler app.FileTransferCanceled, Sub(c, f) Record("FileTransferCanceled", c, f)
    End Sub

    Private Sub Record(ByVal name As String, ByVal ParamArray args() As Object)
        Events.Enqueue(New KeyValuePair(Of String, Object())(name, args))
    End Sub

    ''' <summary>The arguments of every event of that name so far.</summary>
    Public Function Seen(ByVal name As String) As List(Of Object())
        Return Events.Where(Function(e) e.Key = name).Select(Function(e) e.Value).ToList
    End Function

    ''' <summary>Waits for the count-th event of that name and returns its arguments.</summary>
    Public Function WaitFor(ByVal name As String, Optional ByVal count As Integer = 1) As Object()
        Chat.Until(Function() Seen(name).Count >= count, name)
        Return Seen(name)(count - 1)
    End Function
End Class

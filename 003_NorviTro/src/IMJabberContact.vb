''' <summary>
''' Wraps one Jabber contact behind _IMContactInterface. Contact operations become calls on
''' mParent.JAB, while list membership, renames, connection state and chat policy are read from
''' mParent.MyApp. SetParent and SetUsername must run before other members, because nearly every
''' member dereferences mParent and uses mUsername as the remote address and as the input to id.
''' Messages, chat invitations and typing notices go out through JAB, and what is sent is logged
''' with SaveToLog. Incoming typing notices arrive through IsTypingReceived, which arms typingTimer;
''' when it expires, its Elapsed handler reports that typing has stopped.
''' </summary>
Friend Class IMJabberContact
    Implements _IMContactInterface
    ''' <summary>
    ''' Jabber address of the contact, set through SetUsername. Every JAB call, every contact-list
    ''' lookup and the id use it.
    ''' </summary>
    Private mUsername As String
    Private mStatus As IMContactStatus
    ''' <summary>
    ''' Name shown when no local rename is stored. It is Friend, so code outside this class fills
    ''' it.
    ''' </summary>
    Friend mDisplayName As String
    Private mParent As NorviTro.IMIntegrationManager
    ''' <summary>
    ''' Created on the first call to IsTypingReceived. The contact counts as typing while the timer
    ''' is enabled.
    ''' </summary>
    Private WithEvents typingTimer As System.Timers.Timer
    ''' <summary>
    ''' Local rename that overrides mDisplayName when it is not empty. The DisplayName setter and
    ''' SetRenamed write it.
    ''' </summary>
    Private sRenamed As String
    Public Sub AddContact(Optional ByRef GroupName As String = "") Implements _IMContactInterface.AddContact
        ' An empty group name falls back to "Contact List", so AddContactToGroup always receives a
        ' named group.
        If GroupName = "" Then GroupName = "Contact List"
        mParent.AddContactToGroup(GetIMC, GroupName)
    End Sub

    Public Sub Authorize(Optional ByRef bAuthorize As Boolean = True) Implements _IMContactInterface.Authorize
        If bAuthorize = True Then
            mParent.JAB.Authorize(mUsername)
        Else
            mParent.JAB.DenyAuthorization(mUsername)
        End If
    End Sub

    Public Sub CleanUp() Implements _IMContactInterface.CleanUp
    End Sub

    Public Sub CopyToGroup(ByRef GroupName As String) Implements _IMContactInterface.CopyToGroup
        mParent.JAB.AddContact(mUsername, GroupName)
    End Sub

    Public Property DisplayName() As String Implements _IMContactInterface.DisplayName
        Get
            ' In VB, Nothing compares equal to "", so a contact that was never renamed shows
            ' mDisplayName.
            If sRenamed = "" Then
                Return mDisplayName
            Else
                Return sRenamed
            End If
        End Get
        Set(ByVal value As String)
            ' A rename is kept and persisted only while the app is connected. Otherwise the new
            ' value is dropped and the getter keeps returning the previous name.
            If (mParent.MyApp.bUnconnected = False) Then
                sRenamed = value
                ' sRenamed is assigned before this contact is handed to SaveRenamed, so the object
                ' it receives already carries the new name.
                mParent.MyApp.SaveRenamed(Me)
            End If
        End Set
    End Property

    Public ReadOnly Property Email() As String Implements _IMContactInterface.Email
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property FirstName() As String Implements _IMContactInterface.FirstName
        Get
            Return ""
        End Get
    End Property

    Public Function GetIMC() As IMContact Implements _IMContactInterface.GetIMC
        ' The manager maps this instance to its public IMContact wrapper. AddContact and SendFile
        ' pass that wrapper on instead of this object.
        Return mParent.GetIMC(Me)
    End Function

    Public ReadOnly Property id() As Integer Implements _IMContactInterface.id
        Get
            ' The id is AddCrc32 applied to the username prefixed with "JAB_", with -1 as the
            ' second argument. The same address on MSN is prefixed "MSN_", so the two feed
            ' different input. InGroup and every SaveToLog call use this value.
            Return AddCrc32("JAB_" & mUsername, -1)
        End Get
    End Property

    Public ReadOnly Property InAllContacts() As Boolean Implements _IMContactInterface.InAllContacts
        Get
            ' The lookup is keyed by username and network type together, so a same-named contact
            ' on another network does not match.
            Return (mParent.MyApp.AllContacts.Exists(mUsername, IMNetworkType.IMNetworkTypeJabber))
        End Get
    End Property

    Public Function InGroup(ByRef GroupName As String) As Boolean Implements _IMContactInterface.InGroup
        ' Group membership is checked by network type and the derived id, not by the username.
        Return (mParent.MyApp.IsUserInGroup(IMNetworkType.IMNetworkTypeJabber, id, GroupName))
    End Function

    Public ReadOnly Property InHisContacts() As Boolean Implements _IMContactInterface.InHisContacts
        Get
            Return True
        End Get
    End Property

    Public Sub InitContact(ByRef ID2 As Integer, ByRef Params As String) Implements _IMContactInterface.InitContact
    End Sub

    Public Sub InitContactFromSearch(ByRef id As Integer, ByRef Username As String, ByRef Nick As String, ByRef Nombre As String, ByRef Apellido As String, ByRef Email As String, ByRef Sexo As String, ByRef Pais As Short, ByRef Edad As Byte, ByRef Flag As Byte) Implements _IMContactInterface.InitContactFromSearch
    End Sub

    Public ReadOnly Property InMyContacts() As Boolean Implements _IMContactInterface.InMyContacts
        Get
            Return mParent.MyApp.MyContacts.Exists(mUsername, IMNetworkType.IMNetworkTypeJabber)
        End Get
    End Property

    Public ReadOnly Property IsAutomaticContact() As Boolean Implements _IMContactInterface.IsAutomaticContact
        Get
            Return False
        End Get
    End Property

    Public Function IsItTyping() As Boolean Implements _IMContactInterface.IsItTyping
        ' The contact is typing while the timer runs. Before the first notice the timer is
        ' Nothing, which reads as not typing.
        Return typingTimer IsNot Nothing AndAlso typingTimer.Enabled
    End Function

    Public ReadOnly Property LastName() As String Implements _IMContactInterface.LastName
        Get
            Return ""
        End Get
    End Property

    Public Sub MoveToGroup(ByRef GroupName As String, Optional ByRef szFromGroup As String = " AllGroups ") Implements _IMContactInterface.MoveToGroup
        ' " AllGroups ", with its spaces, is the default that means no specific source group. It
        ' and an empty name both map to "Contact List", and so does an empty target. For example,
        ' MoveToGroup("Friends") moves the contact from "Contact List" to "Friends".
        If szFromGroup = " AllGroups " Then szFromGroup = ""
        If szFromGroup = "" Then szFromGroup = "Contact List"
        If GroupName = "" Then GroupName = "Contact List"
        mParent.JAB.MoveContact(mUsername, szFromGroup, GroupName)
    End Sub

    Public Function MultiChat(ByVal RoomID As Integer) As String Implements _IMContactInterface.MultiChat
        Dim sUrl As String = ""
        ' Three checks run in order: Jabber online, app connected, multi-person chat allowed by
        ' policy. Each failure stops the method before anything is sent. The policy failure throws
        ' NotAllowedException, while the other two record the error on MyApp and raise it with
        ' Err.Raise.
        If mParent.bJABOnline Then
            If mParent.MyApp.Unconnected = False Then
                If mParent.MyApp.iConnectedPolicy.MultiPersonChat = True Then
                    ' Both URLs name the same RoomID. The returned URL is built with the local
                    ' user's Username, and the one sent to the contact is built with the contact's
                    ' username.
                    sUrl = GenerarMultiChatUrl(mParent.MyApp, mParent.MyApp.Username, RoomID)
                    Dim sSendUrl As String = GenerarMultiChatUrl(mParent.MyApp, mUsername, RoomID)
                    mParent.JAB.SendIMToUser(mUsername, sSendUrl)
                    mParent.SaveToLog(165, id, mUsername, "MultiNetworkChat", "MultiNetwork Chat Request Sent", 1)
                Else
                    Throw New NotAllowedException("MultiPerson Chat is not allowed in your network")
                End If
            Else
                mParent.MyApp.ErrorInvalidCall()
                Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
            End If
        Else
            mParent.MyApp.ErrorNotConnected()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If
        Return sUrl
    End Function

    Public ReadOnly Property NetworkType() As IMNetworkType Implements _IMContactInterface.NetworkType
        Get
            Return IMNetworkType.IMNetworkTypeJabber
        End Get
    End Property

    Public ReadOnly Property ParentApp() As IMApp Implements _IMContactInterface.ParentApp
        Get
            Return mParent.MyApp
        End Get
    End Property

    Public Function ParentGroups() As IMGroups Implements _IMContactInterface.ParentGroups
    End Function

    Public ReadOnly Property PendingAuthorization() As Boolean Implements _IMContactInterface.PendingAuthorization
        Get
            Return False
        End Get
    End Property

    Public Sub RemoveContact(Optional ByRef GroupName As String = " AllGroups ") Implements _IMContactInterface.RemoveContact
        ' The default " AllGroups " and an empty name both become "Contact List" before the
        ' removal call.
        If GroupName = " AllGroups " Then GroupName = ""
        If GroupName = "" Then GroupName = "Contact List"
        mParent.JAB.RemoveContactFromFolder(mUsername, GroupName)
    End Sub

    Public Sub RemoveFromHisContacts() Implements _IMContactInterface.RemoveFromHisContacts
    End Sub


    Public Sub SendData(ByVal Name As String, Optional ByRef Data As Object = Nothing, Optional ByVal Store As Boolean = False) Implements _IMContactInterface.SendData
    End Sub

    Public Function SendFile(ByVal filePath As String) As IMFileTransfer Implements _IMContactInterface.SendFile
        Return mParent.StartFT(filePath, GetIMC)
    End Function

    Public Sub SendIsTyping(ByVal IsTyping As Boolean) Implements _IMContactInterface.SendIsTyping
        If IsTyping Then
            ' Only the start of typing is sent. Calling with False sends nothing.
            mParent.JAB.SendTypingToUser(mUsername)
        End If
    End Sub

    Public Sub SendMessage(ByVal Message As String) Implements _IMContactInterface.SendMessage
        ' The text returned by LimpiarHTML2Send, not the caller's original, is the text both sent
        ' and logged.
        Message = LimpiarHTML2Send(Message)
        mParent.JAB.SendIMToUser(mUsername, Message)
        mParent.SaveToLog(165, id, mUsername, "Message Sent", Message, 1)
    End Sub

    Public Sub SetRenamed(ByRef RenamedValue As String) Implements _IMContactInterface.SetRenamed
        ' Unlike the DisplayName setter, this skips the connection check and does not call
        ' SaveRenamed, so nothing is persisted here.
        sRenamed = RenamedValue
    End Sub

    Public Sub SetTyping(ByRef IsTyping As Boolean) Implements _IMContactInterface.SetTyping
    End Sub

    Public Property Status() As IMContactStatus Implements _IMContactInterface.Status
        Get
            Return mStatus
        End Get
        Set(ByVal value As IMContactStatus)
            mStatus = value
        End Set
    End Property

    Public Sub UpdateContactInfo() Implements _IMContactInterface.UpdateContactInfo
    End Sub

    Public ReadOnly Property Username() As String Implements _IMContactInterface.Username
        Get
            Return mUsername
        End Get
    End Property
    Public Function VideoChat() As String Implements _IMContactInterface.VideoChat
        Dim receiverUrl As String = ""
        Dim myChatId As String
        Dim hisChatId As String
        Dim szSessionID As String
        ' Err.Raise ends the method, so when the app is unconnected or the policy forbids video,
        ' no chat is created and no message goes out.
        If mParent.MyApp.Unconnected Then
            mParent.MyApp.ErrorInvalidCall()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If
        If mParent.MyApp.iConnectedPolicy.VideoChat = False Then
            mParent.MyApp.ErrorNotAllowed()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If
        szSessionID = ""
        myChatId = ""
        hisChatId = ""
        ' myChatId, hisChatId and szSessionID start empty and are not assigned again in this
        ' method before both URLs are built from them after NuevoChat.
        NuevoChat(mParent.MyApp.iUsername, mUsername, myChatId, hisChatId, szSessionID)
        receiverUrl = GenerarVideoChatUrl(mParent.MyApp, myChatId, hisChatId, mParent.MyApp.iUsername, mUsername, szSessionID, False)
        Dim senderUrl As String
        ' The two chat ids are passed in the opposite order from the returned URL. Keep the swap
        ' so each side gets its own view of the session.
        senderUrl = GenerarVideoChatUrl(mParent.MyApp, hisChatId, myChatId, mParent.MyApp.iUsername, mUsername, szSessionID, False)
        ' Only the swapped URL goes to the contact. The caller receives receiverUrl, the order
        ' with myChatId first.
        mParent.JAB.SendIMToUser(mUsername, senderUrl)
        mParent.SaveToLog(165, id, mUsername, "VideoChat", "Video Chat Request Sent", 1)
        Return receiverUrl
    End Function

    Public Function VoiceChat() As String Implements _IMContactInterface.VoiceChat
        Dim receiverUrl As String = ""
        Dim myChatId As String
        Dim hisChatId As String
        Dim szSessionID As String
        ' This follows the same steps as VideoChat, but it checks the VoiceChat policy flag and
        ' builds its URLs with GenerarVoiceChatUrl.
        If mParent.MyApp.Unconnected Then
            mParent.MyApp.ErrorInvalidCall()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If
        If mParent.MyApp.iConnectedPolicy.VoiceChat = False Then
            mParent.MyApp.ErrorNotAllowed()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If
        szSessionID = ""
        myChatId = ""
        hisChatId = ""
        NuevoChat(mParent.MyApp.iUsername, mUsername, myChatId, hisChatId, szSessionID)
        receiverUrl = GenerarVoiceChatUrl(mParent.MyApp, myChatId, hisChatId, mParent.MyApp.iUsername, mUsername, szSessionID, False)
        Dim senderUrl As String
        ' The chat ids are swapped, just as in VideoChat.
        senderUrl = GenerarVoiceChatUrl(mParent.MyApp, hisChatId, myChatId, mParent.MyApp.iUsername, mUsername, szSessionID, False)
        ' The contact receives the swapped URL and the caller gets receiverUrl. The log entry is
        ' written only after the send call returns.
        mParent.JAB.SendIMToUser(mUsername, senderUrl)
        mParent.SaveToLog(165, id, mUsername, "VoiceChat", "Voice Chat Request Sent", 1)
        Return receiverUrl
    End Function

    Friend Sub SetUsername(ByVal szUsername As String)
        mUsername = szUsername
    End Sub

    Friend Sub SetParent(ByVal parent As IMIntegrationManager)
        mParent = parent
    End Sub

    Friend Sub SetStatus(ByVal imcStatus As IMContactStatus)
        mStatus = imcStatus
    End Sub

    Private Sub typingTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles typingTimer.Elapsed
        ' Disabling the timer first stops it from firing again, because System.Timers.Timer
        ' repeats by default. It also makes IsItTyping return False before listeners are told. The
        ' event passes the contact found in AllContacts, not this object, and is raised without
        ' checking the network status.
        typingTimer.Enabled = False
        mParent.MyApp.RaiseIsTypingReceived(mParent.MyApp.AllContacts.GetContact(mUsername, IMNetworkType.IMNetworkTypeJabber), False)
    End Sub

    Friend Sub IsTypingReceived()
        If typingTimer Is Nothing Then
            typingTimer = New System.Timers.Timer()
        End If
        ' The interval is in milliseconds, so the typing state lasts 10 seconds. Setting Interval
        ' on a timer that is already running restarts its count, so each new notice extends typing
        ' to 10 seconds after the latest one.
        typingTimer.Interval = 10000
        typingTimer.Enabled = True
    End Sub

#Region "-- Shared Content ---"
    ''' <summary>
    ''' This is False for Jabber contacts even though MultiChat sends room invitations.
    ''' </summary>
    Public ReadOnly Property GroupChatSupported As Boolean Implements _IMContactInterface.GroupChatSupported
        Get
            Return False
        End Get
    End Property
#End Region
End Class

''' <summary>
''' Wraps one MSN contact behind _IMContactInterface. It forwards contact operations to mParent.MSN
''' and reads list membership, renames, connection state and chat policy from mParent.MyApp.
''' SetParent and SetUsername must be called first, because almost every member uses mParent and
''' mUsername. Messages, chat invitations and typing notices are sent through MSN and logged with
''' SaveToLog under this network's code. Incoming typing notices start typingTimer through
''' IsTypingReceived. When the timer expires, the stopped-typing event is raised only if the MSN
''' status is not offline.
''' </summary>
Friend Class IMMSNContact
    Implements _IMContactInterface
    ''' <summary>
    ''' MSN sign-in name of the contact. It is the key for MSN calls, list lookups and id, and Email
    ''' also returns it.
    ''' </summary>
    Private mUsername As String
    Private mStatus As IMContactStatus
    ''' <summary>
    ''' Fallback name used by DisplayName when no rename is stored. Other code in the assembly sets
    ''' it directly.
    ''' </summary>
    Friend mDisplayName As String
    Private mParent As NorviTro.IMIntegrationManager
    ''' <summary>
    ''' Created on the first call to IsTypingReceived. Its enabled state is what IsItTyping reports.
    ''' </summary>
    Private WithEvents typingTimer As System.Timers.Timer
    ''' <summary>
    ''' Local override for the display name, written by the DisplayName setter or SetRenamed.
    ''' </summary>
    Private sRenamed As String
    Public Sub AddContact(Optional ByRef GroupName As String = "") Implements _IMContactInterface.AddContact
        ' GroupName is passed on as given, empty included. No default group is substituted here.
        mParent.AddContactToGroup(GetIMC, GroupName)
    End Sub

    Public Sub Authorize(Optional ByRef bAuthorize As Boolean = True) Implements _IMContactInterface.Authorize
        If bAuthorize = True Then
            mParent.MSN.Authorize(mUsername)
        Else
            mParent.MSN.DenyAuthorization(mUsername)
        End If
    End Sub

    Public Sub CleanUp() Implements _IMContactInterface.CleanUp
    End Sub

    Public Sub CopyToGroup(ByRef GroupName As String) Implements _IMContactInterface.CopyToGroup
        mParent.MSN.AddContact(mUsername, GroupName)
    End Sub

    Public Property DisplayName() As String Implements _IMContactInterface.DisplayName
        Get
            If sRenamed = "" Then
                Return mDisplayName
            Else
                Return sRenamed
            End If
        End Get
        Set(ByVal value As String)
            ' The new name is stored and saved only when the app is connected. Otherwise the
            ' assignment has no effect.
            If (mParent.MyApp.bUnconnected = False) Then
                sRenamed = value
                mParent.MyApp.SaveRenamed(Me)
            End If
        End Set
    End Property

    Public ReadOnly Property Email() As String Implements _IMContactInterface.Email
        Get
            ' For this network the sign-in name doubles as the e-mail address.
            Return mUsername
        End Get
    End Property

    Public ReadOnly Property FirstName() As String Implements _IMContactInterface.FirstName
        Get
            Return ""
        End Get
    End Property

    Public Function GetIMC() As IMContact Implements _IMContactInterface.GetIMC
        Return mParent.GetIMC(Me)
    End Function

    Public ReadOnly Property id() As Integer Implements _IMContactInterface.id
        Get
            ' The id comes from AddCrc32 over "MSN_" plus the username, with -1 as the second
            ' argument. The prefix keeps the input distinct from a Jabber contact with the same
            ' address.
            Return AddCrc32("MSN_" & mUsername, -1)
        End Get
    End Property

    Public ReadOnly Property InAllContacts() As Boolean Implements _IMContactInterface.InAllContacts
        Get
            Return mParent.MyApp.AllContacts.Exists(mUsername, IMNetworkType.IMNetworkTypeMSN)
        End Get
    End Property

    Public Function InGroup(ByRef GroupName As String) As Boolean Implements _IMContactInterface.InGroup
        ' Membership is looked up by network type and id rather than by name.
        Return mParent.MyApp.IsUserInGroup(IMNetworkType.IMNetworkTypeMSN, id, GroupName)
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
            Return mParent.MyApp.MyContacts.Exists(mUsername, IMNetworkType.IMNetworkTypeMSN)
        End Get
    End Property

    Public ReadOnly Property IsAutomaticContact() As Boolean Implements _IMContactInterface.IsAutomaticContact
        Get
            Return False
        End Get
    End Property

    Public Function IsItTyping() As Boolean Implements _IMContactInterface.IsItTyping
        ' The contact is typing only while the timer exists and is enabled.
        Return typingTimer IsNot Nothing AndAlso typingTimer.Enabled
    End Function

    Public ReadOnly Property LastName() As String Implements _IMContactInterface.LastName
        Get
            Return ""
        End Get
    End Property

    Public Sub MoveToGroup(ByRef GroupName As String, Optional ByRef szFromGroup As String = " AllGroups ") Implements _IMContactInterface.MoveToGroup
        ' Only the " AllGroups " default is rewritten, to an empty source group. Empty source or
        ' target names reach MSN.MoveContact unchanged, with no "Contact List" fallback.
        If szFromGroup = " AllGroups " Then szFromGroup = ""
        mParent.MSN.MoveContact(mUsername, szFromGroup, GroupName)
    End Sub

    Public Function MultiChat(ByVal RoomID As Integer) As String Implements _IMContactInterface.MultiChat
        Dim sUrl As String = ""
        ' The order of checks is MSN online, app connected, then policy. A failed policy check
        ' throws NotAllowedException; the other failures raise MyApp's last error. In every
        ' failure case nothing is sent.
        If mParent.bMSNOnline Then
            If mParent.MyApp.Unconnected = False Then
                If mParent.MyApp.iConnectedPolicy.MultiPersonChat = True Then
                    sUrl = GenerarMultiChatUrl(mParent.MyApp, mParent.MyApp.Username, RoomID)
                    ' The contact gets a URL built with its own username for the same RoomID, and
                    ' the caller gets one built with the local Username.
                    Dim sSendUrl As String = GenerarMultiChatUrl(mParent.MyApp, mUsername, RoomID)
                    mParent.MSN.SendIMToUser(mUsername, sSendUrl)
                    mParent.SaveToLog(151, id, mUsername, "MultiNetworkChat", "MultiNetwork Chat Request Sent", 1)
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
            Return IMNetworkType.IMNetworkTypeMSN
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
        ' The " AllGroups " default becomes an empty group name, which is passed to
        ' RemoveContactFromFolder as is.
        If GroupName = " AllGroups " Then GroupName = ""
        mParent.MSN.RemoveContactFromFolder(mUsername, GroupName)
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
            ' Only the start of typing is sent to the contact; IsTyping = False sends nothing.
            mParent.MSN.SendTypingToUser(mUsername)
        End If
    End Sub

    Public Sub SendMessage(ByVal Message As String) Implements _IMContactInterface.SendMessage
        ' The message is converted by LimpiarHTML2Send before sending, and the converted text is
        ' what gets logged.
        Message = LimpiarHTML2Send(Message)
        mParent.MSN.SendIMToUser(mUsername, Message)
        mParent.SaveToLog(151, id, mUsername, "Message Sent", Message, 1)
    End Sub

    Public Sub SetRenamed(ByRef RenamedValue As String) Implements _IMContactInterface.SetRenamed
        ' This assigns directly, with no connection check and no call to SaveRenamed.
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
        ' Each failed check raises an error, so execution never reaches NuevoChat when the app is
        ' unconnected or video is disallowed.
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
        ' All three values start empty, and after NuevoChat they are used unchanged to build both
        ' URLs.
        NuevoChat(mParent.MyApp.iUsername, mUsername, myChatId, hisChatId, szSessionID)
        receiverUrl = GenerarVideoChatUrl(mParent.MyApp, myChatId, hisChatId, mParent.MyApp.iUsername, mUsername, szSessionID, False)
        Dim senderUrl As String
        ' The chat ids are swapped relative to the returned URL, and the swapped one goes to the
        ' contact.
        senderUrl = GenerarVideoChatUrl(mParent.MyApp, hisChatId, myChatId, mParent.MyApp.iUsername, mUsername, szSessionID, False)
        mParent.MSN.SendIMToUser(mUsername, senderUrl)
        mParent.SaveToLog(151, id, mUsername, "VideoChat", "Video Chat Request Sent", 1)
        Return receiverUrl
    End Function

    Public Function VoiceChat() As String Implements _IMContactInterface.VoiceChat
        Dim receiverUrl As String = ""
        Dim myChatId As String
        Dim hisChatId As String
        Dim szSessionID As String
        If mParent.MyApp.Unconnected Then
            mParent.MyApp.ErrorInvalidCall()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If
        ' Same structure as VideoChat, guarded by the VoiceChat policy flag instead.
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
        ' The chat ids are swapped relative to receiverUrl, just as in VideoChat, and this swapped
        ' URL is the one sent to the contact.
        senderUrl = GenerarVoiceChatUrl(mParent.MyApp, hisChatId, myChatId, mParent.MyApp.iUsername, mUsername, szSessionID, False)
        mParent.MSN.SendIMToUser(mUsername, senderUrl)
        mParent.SaveToLog(151, id, mUsername, "VoiceChat", "Voice Chat Request Sent", 1)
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
        typingTimer.Enabled = False
        ' When the MSN status is offline, the timer is still disabled, so IsItTyping returns
        ' False, but no stopped-typing event is raised.
        If mParent.MyApp.GetStatus(IMNetworkType.IMNetworkTypeMSN) <> IMUserStatus.IMUserStatusOffline Then
            mParent.MyApp.RaiseIsTypingReceived(mParent.MyApp.AllContacts.GetContact(mUsername, IMNetworkType.IMNetworkTypeMSN), False)
        End If
    End Sub

    Friend Sub IsTypingReceived()
        If typingTimer Is Nothing Then
            typingTimer = New System.Timers.Timer()
        End If
        ' 10000 ms is 10 seconds. Setting Interval again on a running timer restarts its count, so
        ' repeated notices keep the contact typing until 10 seconds after the last one.
        typingTimer.Interval = 10000
        typingTimer.Enabled = True
    End Sub

#Region "-- Shared Data ---"
    ''' <summary>
    ''' MSN contacts report no group chat support, although MultiChat can still send a room
    ''' invitation.
    ''' </summary>
    Public ReadOnly Property GroupChatSupported As Boolean Implements _IMContactInterface.GroupChatSupported
        Get
            Return False
        End Get
    End Property
#End Region
End Class

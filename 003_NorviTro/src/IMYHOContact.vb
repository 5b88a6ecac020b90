''' <summary>
''' Represents one YHO network contact behind the common contact interface. It holds the username,
''' status and display name, and passes network actions to the parent integration manager, which
''' supplies the YHO client, the application object, logging and file transfer. SetParent and
''' SetUsername have to run first, because nearly every member reads mParent or mUsername. Group
''' methods turn the " AllGroups " sentinel and empty names into "Contact List" before calling the
''' client. IsTypingReceived arms a ten-second timer, IsItTyping reads its state, and when the timer
''' elapses the application is told the contact stopped typing.
''' </summary>
Class IMYHOContact
Implements _IMContactInterface
    Private mUsername As String
    Private mStatus As IMContactStatus
    Friend mDisplayName As String
    Private mParent As IMIntegrationManager
    Private WithEvents typingTimer As Timers.Timer
    ''' <summary>
    ''' Local rename that overrides mDisplayName whenever it is non-empty. It is set through the
    ''' DisplayName setter or through SetRenamed.
    ''' </summary>
    Private sRenamed As String
    Public Sub AddContact(Optional ByRef GroupName As String = "") Implements _IMContactInterface.AddContact
        ' An empty name falls back to the "Contact List" group. GroupName is ByRef, so a variable
        ' the caller passes is rewritten to that default.
        If GroupName = "" Then GroupName = "Contact List"
        mParent.AddContactToGroup(Me.GetIMC, GroupName)
    End Sub

    Public Sub Authorize(Optional ByRef bAuthorize As Boolean = True) Implements _IMContactInterface.Authorize
        If bAuthorize Then
            mParent.YHO.Authorize(mUsername)
        Else
            mParent.YHO.DenyAuthorization(mUsername)
        End If
    End Sub

    Public Sub CleanUp() Implements _IMContactInterface.CleanUp
        'nothing to do
    End Sub

    Public Sub CopyToGroup(ByRef GroupName As String) Implements _IMContactInterface.CopyToGroup
        ' No default is applied here, unlike AddContact and MoveToGroup, so an empty name reaches
        ' the client unchanged.
        Call mParent.YHO.AddContact(mUsername, GroupName)
    End Sub

    Public Property DisplayName() As String Implements _IMContactInterface.DisplayName
        Get
            ' A non-empty rename wins, and an empty one shows the stored display name, so
            ' assigning "" undoes a rename.
            If sRenamed = "" Then
                DisplayName = mDisplayName
            Else
                DisplayName = sRenamed
            End If
        End Get
        Set(ByVal value As String)
            ' While the application is unconnected the assignment is dropped without an error.
            ' Otherwise the name is stored and then handed to the application's SaveRenamed.
            If Not mParent.MyApp.bUnconnected Then
                sRenamed = value
                mParent.MyApp.SaveRenamed(Me)
            End If
        End Set
    End Property

    Public ReadOnly Property Email() As String Implements _IMContactInterface.Email
        Get
            Email = ""
        End Get
    End Property

    Public ReadOnly Property FirstName() As String Implements _IMContactInterface.FirstName
        Get
            FirstName = ""
        End Get
    End Property

    Public Function GetIMC() As IMContact Implements _IMContactInterface.GetIMC
        ' The parent maps this object to its common IMContact wrapper, which group and
        ' file-transfer calls need.
        GetIMC = mParent.GetIMC(Me)
    End Function

    Public ReadOnly Property id() As Integer Implements _IMContactInterface.id
        Get
            ' Computed on each read with AddCrc32 from "YHO_" plus the username, so the id follows
            ' any later SetUsername call. InGroup looks the contact up by this value.
            id = AddCrc32("YHO_" & mUsername, -1)
        End Get
    End Property

    Public ReadOnly Property InAllContacts() As Boolean Implements _IMContactInterface.InAllContacts
        Get
            ' Looked up by username and network type, not by id.
            InAllContacts = mParent.MyApp.AllContacts.Exists(mUsername, IMNetworkType.IMNetworkTypeYHO)
        End Get
    End Property

    Public Function InGroup(ByRef GroupName As String) As Boolean Implements _IMContactInterface.InGroup
        ' Membership is checked with the hashed id rather than the username.
        InGroup = mParent.MyApp.IsUserInGroup(IMNetworkType.IMNetworkTypeYHO, Me.id, GroupName)
    End Function

    Public ReadOnly Property InHisContacts() As Boolean Implements _IMContactInterface.InHisContacts
        Get
            InHisContacts = True
        End Get
    End Property

    Public Sub InitContact(ByRef ID2 As Integer, ByRef Params As String) Implements _IMContactInterface.InitContact
        'nothing to do
    End Sub

    Public Sub InitContactFromSearch(ByRef id As Integer, ByRef Username As String, ByRef Nick As String, ByRef Nombre As String, ByRef Apellido As String, ByRef Email As String, ByRef Sexo As String, ByRef Pais As Short, ByRef Edad As Byte, ByRef Flag As Byte) Implements _IMContactInterface.InitContactFromSearch
        'not implemented for YHO
        'nothing to do
    End Sub

    Public ReadOnly Property InMyContacts() As Boolean Implements _IMContactInterface.InMyContacts
        Get
            InMyContacts = mParent.MyApp.MyContacts.Exists(mUsername, IMNetworkType.IMNetworkTypeYHO)
        End Get
    End Property

    Public ReadOnly Property IsAutomaticContact() As Boolean Implements _IMContactInterface.IsAutomaticContact
        Get
            IsAutomaticContact = False
        End Get
    End Property

    Public Function IsItTyping() As Boolean Implements _IMContactInterface.IsItTyping
        ' The timer is only created by the first typing notice.
        IsItTyping = typingTimer IsNot Nothing AndAlso typingTimer.Enabled
    End Function

    Public ReadOnly Property LastName() As String Implements _IMContactInterface.LastName
        Get
            LastName = ""
        End Get
    End Property

    Public Sub MoveToGroup(ByRef GroupName As String, Optional ByRef szFromGroup As String = " AllGroups ") Implements _IMContactInterface.MoveToGroup

        ' " AllGroups " (with its surrounding spaces) means no particular source group. It is
        ' cleared here so the next line maps it, like "", to "Contact List". For example,
        ' MoveToGroup("Friends") moves the contact from "Contact List" to "Friends".
        If szFromGroup = " AllGroups " Then szFromGroup = ""

        If szFromGroup = "" Then szFromGroup = "Contact List"
        If GroupName = "" Then GroupName = "Contact List"

        ' Both names are ByRef, so the caller's variables keep the defaulted values after the
        ' call.
        Call mParent.YHO.MoveContact(mUsername, szFromGroup, GroupName)
    End Sub

    ''' <summary>
    ''' Checks run in order: YHO online, application connected, policy allows multi-person chat, and
    ''' each failure raises instead of returning. On success two URLs for the same room are built.
    ''' The local user's URL is returned, and the contact's is sent as an IM and logged.
    ''' </summary>
    Public Function MultiChat(ByVal RoomID As Integer) As String Implements _IMContactInterface.MultiChat
        Dim sUrl As String
        Dim sSendUrl As String
        sUrl = ""
        If mParent.bYHOOnline Then
            If Not mParent.MyApp.Unconnected Then
                If mParent.MyApp.iConnectedPolicy.MultiPersonChat Then
                    sUrl = GenerarMultiChatUrl(mParent.MyApp, mParent.MyApp.Username, RoomID)
                    sSendUrl = GenerarMultiChatUrl(mParent.MyApp, mUsername, RoomID)
                    mParent.YHO.SendIMToUser(mUsername, sSendUrl)
                    mParent.SaveToLog(161, id, mUsername, "MultiNetworkChat", "MultiNetwork Chat Request Sent", 1)
                Else
                    ' A policy refusal throws NotAllowedException directly, while the other two
                    ' failures go through the application's error state and Err.Raise.
                    Throw New NotAllowedException("MultiPerson Chat is not allowed in your network")
                End If
            Else
                mParent.MyApp.ErrorInvalidCall()
                ' Err.Raise uses the code and message the application holds after
                ' ErrorInvalidCall.
                Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
            End If
        Else
            mParent.MyApp.ErrorNotConnected()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If

        ' Reached only on success, since every failing branch raises.
        Return sUrl
    End Function

    Public ReadOnly Property NetworkType() As IMNetworkType Implements _IMContactInterface.NetworkType
        Get
            NetworkType = IMNetworkType.IMNetworkTypeYHO
        End Get
    End Property

    Public ReadOnly Property ParentApp() As IMApp Implements _IMContactInterface.ParentApp
        Get
            ParentApp = mParent.MyApp
        End Get
    End Property

    Public Function ParentGroups() As IMGroups Implements _IMContactInterface.ParentGroups
        Dim lRet As IMGroups
        ParentGroups = lRet
    End Function

    Public ReadOnly Property PendingAuthorization() As Boolean Implements _IMContactInterface.PendingAuthorization
        Get
            PendingAuthorization = False
        End Get
    End Property

    Public Sub RemoveContact(Optional ByRef GroupName As String = " AllGroups ") Implements _IMContactInterface.RemoveContact
        ' Same sentinel handling as MoveToGroup. By default the contact is removed from the
        ' "Contact List" folder only.
        If GroupName = " AllGroups " Then GroupName = ""
        If GroupName = "" Then GroupName = "Contact List"
        mParent.YHO.RemoveContactFromFolder(mUsername, GroupName)
    End Sub

    Public Sub RemoveFromHisContacts() Implements _IMContactInterface.RemoveFromHisContacts
        'Not implemented for YHO
        'Nothing to do
    End Sub

    Public Sub SendData(ByVal Name As String, Optional ByRef Data As Object = Nothing, Optional ByVal Store As Boolean = False) Implements _IMContactInterface.SendData
        'Not implemented for YHO
        'Nothing to do
        Exit Sub
    End Sub

    Public Function SendFile(ByVal filePath As String) As IMFileTransfer Implements _IMContactInterface.SendFile
        ' The parent starts the transfer against the common wrapper and returns its transfer
        ' object.
        SendFile = mParent.StartFT(filePath, Me.GetIMC)
    End Function

    Public Sub SendIsTyping(ByVal IsTyping As Boolean) Implements _IMContactInterface.SendIsTyping
        ' Only the start of typing is sent, and a False argument does nothing.
        If IsTyping Then mParent.YHO.SendTypingToUser(mUsername)
    End Sub

    Public Sub SendMessage(ByVal Message As String) Implements _IMContactInterface.SendMessage
        ' The text cleaned by LimpiarHTML2Send is both sent and logged.
        Message = LimpiarHTML2Send(Message)
        mParent.YHO.SendIMToUser(mUsername, Message)
        mParent.SaveToLog(161, id, mUsername, "Message Sent", Message, 1)
    End Sub

    Public Sub SetRenamed(ByRef RenamedValue As String) Implements _IMContactInterface.SetRenamed
        ' Unlike the DisplayName setter, this skips the connection check and SaveRenamed.
        sRenamed = RenamedValue
    End Sub

    Public Sub SetTyping(ByRef IsTyping As Boolean) Implements _IMContactInterface.SetTyping
        'nothing to do
    End Sub

    Public Property Status() As IMContactStatus Implements _IMContactInterface.Status
        Get
            Status = mStatus
        End Get
        Set(ByVal value As IMContactStatus)
            mStatus = value
        End Set
    End Property

    Public Sub UpdateContactInfo() Implements _IMContactInterface.UpdateContactInfo
        'Not implemented for YHO
        'Nothing to do
    End Sub

    Public ReadOnly Property Username() As String Implements _IMContactInterface.Username
        Get
            Username = mUsername
        End Get
    End Property

    Public Function VideoChat() As String Implements _IMContactInterface.VideoChat
        Dim sUrl As String
        Dim myChatId As String
        Dim hisChatId As String
        Dim roomName As String
        sUrl = ""
        ' Unlike MultiChat, the YHO online flag is not checked, only the application connection
        ' and the policy. Both checks raise before any chat is created.
        If mParent.MyApp.Unconnected Then
            mParent.MyApp.ErrorInvalidCall()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If

        If Not mParent.MyApp.iConnectedPolicy.VideoChat Then
            mParent.MyApp.ErrorNotAllowed()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If

        myChatId = ""
        hisChatId = ""
        roomName = ""
        ' myChatId, hisChatId and roomName go in empty and are read back afterwards.
        NuevoChat(mParent.MyApp.iUsername, mUsername, myChatId, hisChatId, roomName)
        ' The two calls swap the chat ids. The first URL is returned to the caller, and the second,
        ' written back into myChatId, is sent to the contact as an IM.
        sUrl = GenerarVideoChatUrl(mParent.MyApp, myChatId, hisChatId, mParent.MyApp.iUsername, mUsername, roomName, False)
        myChatId = GenerarVideoChatUrl(mParent.MyApp, hisChatId, myChatId, mParent.MyApp.iUsername, mUsername, roomName, False)
        mParent.YHO.SendIMToUser(mUsername, myChatId)
        mParent.SaveToLog(161, id, mUsername, "VideoChat", "Video Chat Request Sent", 1)
        VideoChat = sUrl
    End Function

    Public Function VoiceChat() As String Implements _IMContactInterface.VoiceChat
        Dim sUrl As String
        Dim myChatId As String
        Dim hisChatId As String
        Dim roomName As String
        sUrl = ""
        If mParent.MyApp.Unconnected Then
            mParent.MyApp.ErrorInvalidCall()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If

        If Not mParent.MyApp.iConnectedPolicy.VoiceChat Then
            mParent.MyApp.ErrorNotAllowed()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If

        myChatId = ""
        hisChatId = ""
        roomName = ""
        ' myChatId, hisChatId and roomName go in empty and are read back afterwards.
        NuevoChat(mParent.MyApp.iUsername, mUsername, myChatId, hisChatId, roomName)
        sUrl = GenerarVoiceChatUrl(mParent.MyApp, myChatId, hisChatId, mParent.MyApp.iUsername, mUsername, roomName, False)
        ' As in VideoChat, the ids are swapped to build the contact's URL, which overwrites
        ' myChatId and is sent as an IM.
        myChatId = GenerarVoiceChatUrl(mParent.MyApp, hisChatId, myChatId, mParent.MyApp.iUsername, mUsername, roomName, False)
        mParent.YHO.SendIMToUser(mUsername, myChatId)
        mParent.SaveToLog(161, id, mUsername, "VoiceChat", "Voice Chat Request Sent", 1)
        VoiceChat = sUrl
    End Function

    ''' <summary>
    ''' Changing the username also changes id, because id is derived from it on every read.
    ''' </summary>
    Friend Sub SetUsername(ByVal szUsername As String)
        mUsername = szUsername
    End Sub

    Friend Sub SetParent(ByVal parent As IMIntegrationManager)
        mParent = parent
    End Sub

    Friend Sub SetStatus(ByVal imcStatus As IMContactStatus)
        mStatus = imcStatus
    End Sub

    ''' <summary>
    ''' Disabling first makes each arming fire only once. The stop notice is raised for the matching
    ''' entry in AllContacts. A System.Timers.Timer without a synchronizing object raises Elapsed on
    ''' a thread-pool thread.
    ''' </summary>
    Private Sub typingTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles typingTimer.Elapsed
        typingTimer.Enabled = False
        mParent.MyApp.RaiseIsTypingReceived(mParent.MyApp.AllContacts.GetContact(mUsername, IMNetworkType.IMNetworkTypeYHO), False)
    End Sub

    Friend Sub IsTypingReceived()
        If typingTimer Is Nothing Then
            typingTimer = New Timers.Timer
        End If
        ' Setting Interval on a running timer restarts its count, so the stop notice comes ten
        ' seconds after the latest notice. For example, notices at 0 s and 6 s give a stop at 16
        ' s.
        typingTimer.Interval = 10 * 1000 '10 seconds
        typingTimer.Enabled = True
    End Sub

    Public ReadOnly Property GroupChatSupported() As Boolean Implements _IMContactInterface.GroupChatSupported
        Get
            Return False
        End Get
    End Property

End Class

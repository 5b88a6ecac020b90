' Represents one contact on the AOL/ICQ network behind the app's contact interface, keyed by
' mUsername. List and messaging operations go to mParent.AOL, while app-wide lookups, policy
' checks, logging and rename storage go through mParent.MyApp. SetParent and SetUsername have to
' run before the public members, because nearly all of them dereference mParent or use mUsername.
' Incoming typing notices start a ten-second timer. IsItTyping reads that timer, and when it
' expires the app raises a "stopped typing" event. A local rename in sRenamed takes precedence
' over the network display name.
Imports System.Timers
Imports System.Runtime.InteropServices

Friend Class IMAOLContact
    Implements _IMContactInterface

    ''' <summary>
    ''' Network screen name. It is the key for every mParent.AOL call, every AllContacts/MyContacts
    ''' lookup and the id hash.
    ''' </summary>
    Private mUsername As String
    Private mStatus As IMContactStatus
    ''' <summary>
    ''' Name as given by the network. DisplayName returns it only while sRenamed is empty.
    ''' </summary>
    Friend mDisplayName As String
    Private mParent As IMIntegrationManager
    ''' <summary>
    ''' Created lazily by IsTypingReceived, so it stays Nothing until the first typing notice. Its
    ''' Enabled flag is the typing state, and WithEvents routes Elapsed to typingTimer_Elapsed.
    ''' </summary>
    Private WithEvents typingTimer As Timer

    ''' <summary>
    ''' Local rename. The empty string means no rename, and DisplayName then falls back to
    ''' mDisplayName.
    ''' </summary>
    Private sRenamed As String

    Public Sub AddContact(Optional ByRef GroupName As String = "") Implements _IMContactInterface.AddContact
        ' An empty group name becomes "Contact List". Because the parameter is ByRef, a caller
        ' passing a variable sees that change too.
        If GroupName = "" Then
            GroupName = "Contact List"
        End If
        ' Passes the IMContact from GetIMC rather than this object. CopyToGroup instead goes
        ' straight to mParent.AOL.
        mParent.AddContactToGroup(GetIMC, GroupName)
    End Sub

    Public Sub Authorize(Optional ByRef bAuthorize As Boolean = True) Implements _IMContactInterface.Authorize
        If bAuthorize = True Then
            mParent.AOL.Authorize(mUsername)
        Else
            mParent.AOL.DenyAuthorization(mUsername)
        End If
    End Sub

    Public Sub CleanUp() Implements _IMContactInterface.CleanUp

    End Sub

    Public Sub CopyToGroup(ByRef GroupName As String) Implements _IMContactInterface.CopyToGroup
        ' Unlike AddContact, there is no default-group substitution, so an empty GroupName is
        ' passed on as is.
        mParent.AOL.AddContact(mUsername, GroupName)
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
            ' While the app is unconnected the setter returns silently, so nothing is stored or
            ' saved. SetRenamed has no such check.
            If mParent.MyApp.bUnconnected = True Then
                Exit Property
            End If
            sRenamed = value
            ' Passes the whole contact so the app can persist the new name.
            mParent.MyApp.SaveRenamed(Me)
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
        Return mParent.GetIMC(Me)
    End Function

    Public ReadOnly Property id() As Integer Implements _IMContactInterface.id
        Get
            ' Recomputed on every read, so the result always matches the current mUsername.
            ' InGroup and every SaveToLog call in this class use it.
            Return CRC32.AddCrc32("AOL_" & mUsername, -1)
        End Get
    End Property

    Public ReadOnly Property InAllContacts() As Boolean Implements _IMContactInterface.InAllContacts
        Get
            ' Existence is tested by screen name plus network type, not by object identity.
            Return mParent.MyApp.AllContacts.Exists(mUsername, IMNetworkType.IMNetworkTypeAOLICQ)
        End Get
    End Property

    Public Function InGroup(ByRef GroupName As String) As Boolean Implements _IMContactInterface.InGroup
        Return mParent.MyApp.IsUserInGroup(IMNetworkType.IMNetworkTypeAOLICQ, id, GroupName)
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
            Return mParent.MyApp.MyContacts.Exists(mUsername, IMNetworkType.IMNetworkTypeAOLICQ)
        End Get
    End Property

    Public ReadOnly Property IsAutomaticContact() As Boolean Implements _IMContactInterface.IsAutomaticContact
        Get
            Return False
        End Get
    End Property

    Public Function IsItTyping() As Boolean Implements _IMContactInterface.IsItTyping
        ' Returns False before the first typing notice, when the timer is still Nothing, and after
        ' typingTimer_Elapsed has disabled it.
        Return typingTimer IsNot Nothing AndAlso typingTimer.Enabled
    End Function

    Public ReadOnly Property LastName() As String Implements _IMContactInterface.LastName
        Get
            Return ""
        End Get
    End Property

    Public Sub MoveToGroup(ByRef GroupName As String, Optional ByRef szFromGroup As String = " AllGroups ") Implements _IMContactInterface.MoveToGroup
        ' Both the " AllGroups " default (spaces included) and "" mean "Contact List". For
        ' example, MoveToGroup("Friends") moves the contact from "Contact List" to "Friends". Both
        ' parameters are ByRef, so a caller's variables receive the substituted names.
        If szFromGroup = " AllGroups " Then
            szFromGroup = ""
        End If
        If szFromGroup = "" Then
            szFromGroup = "Contact List"
        End If
        If GroupName = "" Then
            GroupName = "Contact List"
        End If
        mParent.AOL.MoveContact(mUsername, szFromGroup, GroupName)
    End Sub

    Public Function MultiChat(ByVal RoomID As Integer) As String Implements _IMContactInterface.MultiChat
        Dim strMultiChat As String = ""
        ' Checks run in this order: network online, then app connected, then policy. Being offline
        ' raises the ErrorNotConnected error and being unconnected raises ErrorInvalidCall through
        ' Err.Raise, while a policy refusal throws NotAllowedException. Nothing is sent unless all
        ' three pass.
        If mParent.bAOLOnline Then
            If mParent.MyApp.Unconnected = False Then
                If mParent.MyApp.iConnectedPolicy.MultiPersonChat Then
                    ' The URL built for the local user is returned, and a separate URL for this
                    ' contact is sent to them over IM.
                    strMultiChat = AudioVideoStuff.GenerarMultiChatUrl(mParent.MyApp, mParent.MyApp.Username, RoomID)
                    Dim sSendUrl As String = AudioVideoStuff.GenerarMultiChatUrl(mParent.MyApp, mUsername, RoomID)
                    mParent.AOL.SendIMToUser(mUsername, sSendUrl)
                    mParent.SaveToLog(150, id, mUsername, "MultiNetworkChat", "MultiNetwork Chat Request Sent", 1)
                Else
                    Throw New NotAllowedException("MultiPerson Chat is not allowed in your network")
                End If
            Else
                mParent.MyApp.ErrorInvalidCall()
                ' Err.Raise throws, so the Return below runs only on the success path.
                Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
            End If
        Else
            mParent.MyApp.ErrorNotConnected()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If
        Return strMultiChat
    End Function

    Public ReadOnly Property NetworkType() As IMNetworkType Implements _IMContactInterface.NetworkType
        Get
            Return IMNetworkType.IMNetworkTypeAOLICQ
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
        ' Same default mapping as MoveToGroup, so with no argument the contact is removed only
        ' from "Contact List".
        If GroupName = " AllGroups " Then
            GroupName = ""
        End If
        If GroupName = "" Then
            GroupName = "Contact List"
        End If
        mParent.AOL.RemoveContactFromFolder(mUsername, GroupName)
    End Sub

    Public Sub RemoveFromHisContacts() Implements _IMContactInterface.RemoveFromHisContacts

    End Sub

    Public Sub SendData(ByVal Name As String, Optional ByRef Data As Object = Nothing, Optional ByVal Store As Boolean = False) Implements _IMContactInterface.SendData

    End Sub

    Public Function SendFile(ByVal filePath As String) As IMFileTransfer Implements _IMContactInterface.SendFile
        Return mParent.StartFT(filePath, GetIMC)
    End Function

    Public Sub SendIsTyping(ByVal IsTyping As Boolean) Implements _IMContactInterface.SendIsTyping
        ' Only True sends anything. False sends no stop notice, so the peer is left to time out on
        ' its own.
        If IsTyping = True Then
            mParent.AOL.SendTypingToUser(mUsername)
        End If
    End Sub

    Public Sub SendMessage(ByVal Message As String) Implements _IMContactInterface.SendMessage
        ' The message is cleaned once, and that cleaned text is both sent and logged, so the log
        ' matches what went out.
        Message = Types.LimpiarHTML2Send(Message)
        mParent.AOL.SendIMToUser(mUsername, Message)
        mParent.SaveToLog(150, id, mUsername, "Message Sent", Message, 1)
    End Sub

    Public Sub SetRenamed(ByRef RenamedValue As String) Implements _IMContactInterface.SetRenamed
        ' Unlike the DisplayName setter, this skips the unconnected check and does not call
        ' SaveRenamed.
        sRenamed = RenamedValue
    End Sub

    Public Sub SetTyping(ByRef IsTyping As Boolean) Implements _IMContactInterface.SetTyping

    End Sub

    Public Property Status() As IMContactStatus Implements _IMContactInterface.Status
        Get
            Return mStatus
        End Get
        Set(ByVal value As IMContactStatus)
            ' Plain store, the same effect as SetStatus. No event is raised here.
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

    ''' <summary>
    ''' Guard order: unconnected, then policy. Err.Raise ends the call, so nothing is sent when
    ''' either check fails. Both URLs come from one NuevoChat call with the two chat ids swapped.
    ''' The peer's URL is sent and the local one is returned.
    ''' </summary>
    Public Function VideoChat() As String Implements _IMContactInterface.VideoChat
        If mParent.MyApp.Unconnected Then
            mParent.MyApp.ErrorInvalidCall()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If
        If (Not mParent.MyApp.iConnectedPolicy.VideoChat) Then
            mParent.MyApp.ErrorNotAllowed()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If

        Dim myChatId As String = ""
        Dim hisChatId As String = ""
        Dim roomName As String = ""
        ' Both chat ids and the room name start empty and are used only after this call.
        AudioVideoStuff.NuevoChat(mParent.MyApp.iUsername, mUsername, myChatId, hisChatId, roomName)
        Dim MyUrl As String = AudioVideoStuff.GenerarVideoChatUrl(mParent.MyApp, myChatId, hisChatId, mParent.MyApp.iUsername, mUsername, roomName, False)
        Dim HisUrl As String = AudioVideoStuff.GenerarVideoChatUrl(mParent.MyApp, hisChatId, myChatId, mParent.MyApp.iUsername, mUsername, roomName, False)

        mParent.AOL.SendIMToUser(mUsername, HisUrl)
        mParent.SaveToLog(150, id, mUsername, "VideoChat", "Video Chat Request Sent", 1)
        Return MyUrl
    End Function

    ''' <summary>
    ''' Mirrors VideoChat, but uses the VoiceChat policy flag and the voice URL builder. The guards
    ''' come before any send, and the peer gets HisUrl while MyUrl is returned.
    ''' </summary>
    Public Function VoiceChat() As String Implements _IMContactInterface.VoiceChat
        If mParent.MyApp.Unconnected Then
            mParent.MyApp.ErrorInvalidCall()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If
        If (Not mParent.MyApp.iConnectedPolicy.VoiceChat) Then
            mParent.MyApp.ErrorNotAllowed()
            Err.Raise(mParent.MyApp.LastError, , mParent.MyApp.LastErrorMsg)
        End If

        Dim myChatId As String = ""
        Dim hisChatId As String = ""
        Dim roomName As String = ""
        AudioVideoStuff.NuevoChat(mParent.MyApp.iUsername, mUsername, myChatId, hisChatId, roomName)
        Dim MyUrl As String = AudioVideoStuff.GenerarVoiceChatUrl(mParent.MyApp, myChatId, hisChatId, mParent.MyApp.iUsername, mUsername, roomName, False)
        Dim HisUrl As String = AudioVideoStuff.GenerarVoiceChatUrl(mParent.MyApp, hisChatId, myChatId, mParent.MyApp.iUsername, mUsername, roomName, False)

        mParent.AOL.SendIMToUser(mUsername, HisUrl)
        mParent.SaveToLog(150, id, mUsername, "VoiceChat", "Voice Chat Request Sent", 1)
        Return MyUrl
    End Function

#Region " Friend"
    ''' <summary>
    ''' Must be set before use, because every network call and the id depend on this value.
    ''' </summary>
    Friend Sub SetUsername(ByVal szUsername As String)
        mUsername = szUsername
    End Sub

    ''' <summary>
    ''' Must be set before almost any other member, since they dereference mParent without a check.
    ''' </summary>
    Friend Sub SetParent(ByVal parent As IMIntegrationManager)
        mParent = parent
    End Sub

    Friend Sub SetStatus(ByVal imcStatus As IMContactStatus)
        mStatus = imcStatus
    End Sub

    Private Sub typingTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles typingTimer.Elapsed
        ' Disabling the timer first keeps it from firing again under the default AutoReset, and
        ' makes IsItTyping already return False when listeners handle the event.
        typingTimer.Enabled = False
        ' The contact passed to listeners is the app's AllContacts entry looked up by screen name,
        ' not this object.
        mParent.MyApp.RaiseIsTypingReceived(mParent.MyApp.AllContacts.GetContact(mUsername, IMNetworkType.IMNetworkTypeAOLICQ), False)
    End Sub

    Friend Sub IsTypingReceived()
        If typingTimer Is Nothing Then
            typingTimer = New Timer
        End If
        ' Setting Interval on a running System.Timers.Timer restarts its count, so each notice
        ' extends the window. For example, notices at 0 s and 6 s lead to the stop event at about
        ' 16 s.
        typingTimer.Interval = 10000
        typingTimer.Enabled = True
    End Sub
#End Region

#Region " Extra Definitions "
    ''' <summary>
    ''' This contact type reports no group-chat support, whatever MultiChat offers.
    ''' </summary>
    Public ReadOnly Property GroupChatSupported() As Boolean Implements _IMContactInterface.GroupChatSupported
        Get
            Return False
        End Get
    End Property

#End Region

End Class

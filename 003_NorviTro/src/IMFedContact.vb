' Represents a contact on the Federate network and passes nearly every operation to its owning
' IMApp in iParent. InitContact sets the username, the nick and an ID computed from the username.
' After that, group edits, renames and messages become server commands sent through the parent,
' using the 155 type code and iID. Most operations first require iParent.isConnected and otherwise
' raise the parent's LastError and LastErrorMsg. Group membership is kept both locally and on the
' server, so adding and removing touch both sides. After CleanUp clears iParent, no parent-backed
' member can work.
Imports NorviTro.INILib
Imports SolmeVik

Friend Class IMFedContact
    Implements _IMContactInterface

#Region "Data"

    Friend iID As Integer ' the ID of a contact
    Friend iUsername As String
    Friend iNick As String
    ''' <summary>
    ''' Set from outside this class; InHisContacts returns it as-is once connected.
    ''' </summary>
    Friend iReverseList As Boolean
    Friend iParentFolder As Integer
    Friend iParent As IMApp
    Friend iTag As Object
    ''' <summary>
    ''' Set to True by every RemoveContact call, before either removal path runs.
    ''' </summary>
    Friend bForcedDelete As Boolean
    ''' <summary>
    ''' Set by MoveToGroup when GetGroup finds no group with the target name before the contact is
    ''' added to it.
    ''' </summary>
    Friend bMoved As Boolean
    Friend bVerified As Boolean = False
    ''' <summary>
    ''' Written only by SetTyping; IsItTyping does not read it.
    ''' </summary>
    Friend bTyping As Boolean
#End Region


#Region "Methods"
    ''' <summary>
    ''' Forwards to the parent with the Federate type, so the contact is added by username rather
    ''' than by this object; an empty GroupName is passed on unchanged.
    ''' </summary>
    Public Sub AddContact(Optional ByRef GroupName As String = "") Implements _IMContactInterface.AddContact
        iParent.AddContact(iUsername, IMNetworkType.IMNetworkTypeFederate, GroupName)
    End Sub

    ''' <summary>
    ''' Does nothing for Federate contacts.
    ''' </summary>
    Public Sub Authorize(Optional ByRef bAuthorize As Boolean = True) Implements _IMContactInterface.Authorize

    End Sub

    Public Sub CleanUp() Implements _IMContactInterface.CleanUp
        iParent = Nothing
    End Sub
    ''' <summary>
    ''' Copies without removing from other groups; it needs the contact in MyContacts under the
    ''' Federate type, and AddToGroup then also needs a connection.
    ''' </summary>
    Public Sub CopyToGroup(ByRef GroupName As String) Implements _IMContactInterface.CopyToGroup
        If Not iParent.IsUserInMyContacts(iUsername, NetworkType) Then
            iParent.ErrorContactNotFound()
            Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
        End If
        AddToGroup(GroupName)
    End Sub

    Friend Sub AddToGroup(ByRef GroupName As String)
        If Not iParent.isConnected Then
            iParent.ErrorNotConnected()
            Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
            Exit Sub
        End If
        ' AddGroup returns the group for the name, and its id decides below whether the server is
        ' told.
        Dim group As IMGroup = iParent.AddGroup(GroupName)

        ' The contact is put into the local group before the id check, so a group with id 0 raises
        ' InvalidCallException after this local step.
        iParent.AddContactToGroupLocal(GetIMC(), GroupName)
        If group.id <> 0 Then
            ' Creates the server-side group entry with payload "username|nick", for example
            ' "bob|Bob".
            iParent.AddObject(group.id, 155, iID, iUsername & "|" & iNick)
        Else
            Throw New InvalidCallException("invalid group")
        End If
        group = Nothing
    End Sub

    Public Function GetIMC() As IMContact Implements _IMContactInterface.GetIMC
        Return iParent.GetIMC(Me)
    End Function

    Public Sub InitContact(ByRef ID2 As Integer, ByRef Params As String) Implements _IMContactInterface.InitContact
        ' With a limit of 2, only the first "|" splits: "bob|Bob | Smith" gives username "bob" and
        ' nick "Bob | Smith", while "bob" alone makes the nick "bob" as well.
        Dim pars() As String = Split(Params, "|", 2)
        iUsername = pars(0)
        ' The ID is a CRC32 of the username, so the same username always yields the same iID used
        ' in server object calls.
        iID = CRC32.AddCrc32(iUsername, -1)
        If UBound(pars) > 0 Then
            iNick = pars(1)
        Else
            iNick = iUsername
        End If
    End Sub

    Public Sub InitContactFromSearch(ByRef id As Integer, ByRef Username As String, ByRef Nick As String, ByRef Nombre As String, ByRef Apellido As String, ByRef Email As String, ByRef Sexo As String, ByRef Pais As Short, ByRef Edad As Byte, ByRef Flag As Byte) Implements _IMContactInterface.InitContactFromSearch
        'N/A
    End Sub

    Public Function InGroup(ByRef GroupName As String) As Boolean Implements _IMContactInterface.InGroup
        If Not iParent.isConnected Then
            iParent.ErrorNotConnected()
            Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
            Exit Function
        End If
        ' Membership is asked of the parent by network type and iID, not by username.
        Return iParent.IsUserInGroup(NetworkType, iID, GroupName)
    End Function

    ''' <summary>
    ''' Order matters: the contact must be in MyContacts, the source must be a named group it
    ''' belongs to, then it is added to the target and only afterwards removed from the source.
    ''' </summary>
    Public Sub MoveToGroup(ByRef GroupName As String, Optional ByRef szFromGroup As String = " AllGroups ") Implements _IMContactInterface.MoveToGroup
        If Not iParent.IsUserInMyContacts(iUsername, NetworkType) Then
            iParent.ErrorContactNotFound()
            Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
        End If
        If szFromGroup <> " AllGroups " Then
            ' A False result leaves both groups unchanged and returns without raising.
            If Not iParent.VerifyInGroupOrRaiseError(GetIMC, szFromGroup) Then Exit Sub
        Else
            ' With the default source, this throws before the contact is added to the target.
            Throw New InvalidCallException("You cannot move a contact from AllGroups")
        End If

        If iParent.GetGroup(GroupName) Is Nothing Then
            bMoved = True
        End If
        AddToGroup(GroupName)

        RemoveFromGroup(szFromGroup)      'remove from group
    End Sub


    ''' <summary>
    ''' " AllGroups ", spaces included, is a sentinel that removes the contact entirely; any other
    ''' name removes it only from that group.
    ''' </summary>
    Public Sub RemoveContact(Optional ByRef GroupName As String = " AllGroups ") Implements _IMContactInterface.RemoveContact
        bForcedDelete = True

        If GroupName = " AllGroups " Then
            RemoveFromMyContacts()
        Else
            RemoveFromGroup(GroupName)
        End If
    End Sub

#End Region
    Private Sub RemoveFromMyContacts()
        If Not iParent.isConnected Then
            iParent.ErrorNotConnected()
            Err.Raise(iParent.LastError, , iParent.LastErrorMsg)

            Exit Sub
        End If
        If Not iParent.IsUserInMyContacts(iUsername, NetworkType) Then
            iParent.ErrorContactNotFound()
            Err.Raise(iParent.LastError, , iParent.LastErrorMsg)

            Exit Sub
        End If
        ' The local group list is read before anything is removed, so each group the contact was
        ' in gets both a local and a server removal.
        Dim groups As IMGroups = iParent.UserGroupsLocal(GetIMC())
        For Each group As IMGroup In groups
            group.RemoveContact(GetIMC())
            iParent.RemoveObject(group.id, 155, iID)
        Next
        ' Removal from MyContacts comes last, after the contact has been taken out of every group.
        iParent.MyContacts.Remove(Me, IMNetworkType.IMNetworkTypeFederate)
    End Sub

    ''' <summary>
    ''' A group name that GetGroup does not find is ignored, with nothing sent and no error.
    ''' </summary>
    Private Sub RemoveFromGroup(ByVal szFromGroup As String)
        If Not iParent.isConnected Then
            iParent.ErrorNotConnected()
            Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
            Exit Sub
        End If
        Dim g As IMGroup = iParent.GetGroup(szFromGroup)
        If g IsNot Nothing Then
            iParent.RemoveObject(g.id, 155, iID)
        End If
    End Sub


#Region "Properties"

    Property DisplayName() As String Implements _IMContactInterface.DisplayName
        Get
            Return iNick
        End Get
        Set(ByVal value As String)
            If Not iParent.isConnected Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Property
            End If
            ' The server gets "username|nick" cut to 41 characters, while iNick keeps the full
            ' value. For example, a 10-character username and a 40-character nick make 51
            ' characters, so only the first 30 nick characters are sent. An empty nick is refused.
            Dim szData As String = iUsername & "|" & value
            If Len(value) > 0 Then
                If Len(szData) > 41 Then szData = Left(szData, 41)
                ' The buffer is the trimmed text length plus 6 bytes for the type code and ID
                ' written before it.
                Dim buffer(Len(szData) + 6) As Byte
                Dim packet As New PacketUtil(buffer)
                With packet
                    .addInt(155)
                    .addLong(iID)
                    .addString(szData)
                End With
                ' Sent as an object rename keyed by the 155 type code and iID.
                iParent.CmdSend(CCMD_OBJRENAME, buffer, -1)
                ' The local nick changes only after the command has been handed to CmdSend.
                iNick = value
            Else
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
            End If
        End Set
    End Property

    ReadOnly Property Email() As String Implements _IMContactInterface.Email
        Get
            Return ""
        End Get
    End Property

    ReadOnly Property FirstName() As String Implements _IMContactInterface.FirstName
        Get
            Return ""
        End Get
    End Property

    ReadOnly Property id() As Integer Implements _IMContactInterface.id
        Get
            Return iID
        End Get

    End Property


    ReadOnly Property InAllContacts() As Boolean Implements _IMContactInterface.InAllContacts
        Get
            ' Checks under the Federate type, which is the same type AddToAllContacts uses to add
            ' the contact.
            Return (iParent.AllContacts.FindItem(iUsername, IMNetworkType.IMNetworkTypeFederate) IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Needs a connection even though the value comes only from the stored flag.
    ''' </summary>
    Public ReadOnly Property InHisContacts() As Boolean Implements _IMContactInterface.InHisContacts
        Get
            If Not iParent.isConnected Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Property
            End If
            Return iReverseList
        End Get
    End Property
    ''' <summary>
    ''' Looks the contact up by username under the Federate type.
    ''' </summary>
    Public ReadOnly Property InMyContacts() As Boolean Implements _IMContactInterface.InMyContacts
        Get
            If Not iParent.isConnected Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Property
            End If
            If iParent.MyContacts.FindItem(iUsername, NetworkType) Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public ReadOnly Property IsAutomaticContact() As Boolean Implements _IMContactInterface.IsAutomaticContact
        Get
            Return False
        End Get
    End Property
    Public Function IsItTyping() As Boolean Implements _IMContactInterface.IsItTyping
        Return False
    End Function
    Public ReadOnly Property LastName() As String Implements _IMContactInterface.LastName
        Get
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Constant Federate type, used by this class's membership checks.
    ''' </summary>
    Public ReadOnly Property NetworkType() As IMNetworkType Implements _IMContactInterface.NetworkType
        Get
            Return IMNetworkType.IMNetworkTypeFederate
        End Get
    End Property


    Public ReadOnly Property ParentApp() As IMApp Implements _IMContactInterface.ParentApp
        Get
            Return iParent
        End Get
    End Property

    ''' <summary>
    ''' Built from local group data only; no server call is made.
    ''' </summary>
    Public Function ParentGroups() As IMGroups Implements _IMContactInterface.ParentGroups
        Return iParent.UserGroupsLocal(GetIMC)
    End Function

    Public ReadOnly Property PendingAuthorization() As Boolean Implements _IMContactInterface.PendingAuthorization
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Each of these unsupported operations sets an invalid-call error on the parent and raises it.
    ''' </summary>
    Public Sub RemoveFromHisContacts() Implements _IMContactInterface.RemoveFromHisContacts
        iParent.ErrorInvalidCall()
        Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    End Sub


    Public Sub SendData(ByVal Name As String, Optional ByRef Data As Object = Nothing, Optional ByVal Store As Boolean = False) Implements _IMContactInterface.SendData
        iParent.ErrorInvalidCall()
        Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    End Sub
    Public Function SendFile(ByVal filePath As String) As IMFileTransfer Implements _IMContactInterface.SendFile
        iParent.ErrorInvalidCall()
        Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
        Return Nothing
    End Function
    Public Sub SendIsTyping(ByVal IsTyping As Boolean) Implements _IMContactInterface.SendIsTyping
    End Sub

    Public Sub SendMessage(ByVal Message As String) Implements _IMContactInterface.SendMessage
        If Not iParent.isConnected Then
            iParent.ErrorNotConnected()
            Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
            Exit Sub
        End If
        ' Puts the contact into AllContacts under Federate before anything is sent.
        AddToAllContacts()
        ' Room for the username, tick count and up to 10000 message characters; the buffer is
        ' trimmed to the bytes actually written before sending.
        Dim buffer(10500) As Byte
        ' For example, a 12000-character message is sent and logged as its first 10000 characters.
        If Len(Message) > 10000 Then
            Message = Left(Message, 10000)
        End If
        Dim packet As New PacketUtil(buffer)
        packet.addString(iUsername)
        packet.addLong(GetTickCount())
        packet.addString(Message) ' No Nick
        ReDim Preserve buffer(packet.getCursor() - 1)
        ' The 1703 command carries username, sender tick count and text, with no nick included.
        iParent.CmdSend(1703, buffer, -1)
        ' Logs the possibly truncated text under the same 155 type code and the contact's id.
        iParent.SaveToLog(155, id, Username, "Message Sent", Message, 1)
    End Sub
    ''' <summary>
    ''' The membership check keeps repeated messages from adding the contact to AllContacts more
    ''' than once.
    ''' </summary>
    Private Sub AddToAllContacts()
        If Not (InAllContacts) Then
            iParent.AllContacts.Add(Me, IMNetworkType.IMNetworkTypeFederate)
        End If
    End Sub

    Public Sub SetRenamed(ByRef RenamedValue As String) Implements _IMContactInterface.SetRenamed
        'N/A
    End Sub

    Public Sub SetTyping(ByRef typ As Boolean) Implements _IMContactInterface.SetTyping
        bTyping = typ
    End Sub

    ''' <summary>
    ''' Always reports Online, and the setter discards the value.
    ''' </summary>
    Property Status() As IMContactStatus Implements _IMContactInterface.Status
        Get
            Return IMContactStatus.IMContactStatusOnline
        End Get
        Set(ByVal Value As IMContactStatus)

        End Set
    End Property

    Public Sub UpdateContactInfo() Implements _IMContactInterface.UpdateContactInfo

    End Sub
    ReadOnly Property Username() As String Implements _IMContactInterface.Username
        Get
            Return iUsername
        End Get
    End Property

    ''' <summary>
    ''' VideoChat, VoiceChat and MultiChat throw InvalidOperationException directly instead of using
    ''' the parent's error codes.
    ''' </summary>
    Public Function VideoChat() As String Implements _IMContactInterface.VideoChat
        Throw New InvalidOperationException("You cannot invite a FEDContact to have a VideoChat session")
    End Function

    Public Function VoiceChat() As String Implements _IMContactInterface.VoiceChat
        Throw New InvalidOperationException("You cannot invite a FEDContact to have a VoiceChat session")
    End Function

    ReadOnly Property GroupChatSupported() As Boolean Implements _IMContactInterface.GroupChatSupported
        Get
            Return False
        End Get
    End Property

    Public Function MultiChat(ByVal RoomID As Integer) As String Implements _IMContactInterface.MultiChat
        Throw New InvalidOperationException("You cannot invite a FEDContact to have a multiperson chat session")
    End Function
#End Region
End Class

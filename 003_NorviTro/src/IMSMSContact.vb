' Represents one SMS-network contact behind the common contact interface, delegating nearly all
' work to the owning IMApp held in iParent. InitContact must run first: it splits "username|nick"
' and derives the numeric iID that every server packet carries. Group membership changes pair a
' local update with AddObject or RemoveObject calls tagged 153, while renames and messages are
' built into byte packets with PacketUtil and sent through CmdSend. Most operations check
' iParent.isConnected and turn a failure into Err.Raise using the parent's LastError; members the
' SMS network lacks either do nothing or raise an invalid-call error.
Option Explicit
Option Strict

Imports SolmeVik

Friend Class IMSMSContact
  Implements _IMContactInterface


  ''' <summary>
  ''' Set by InitContact from CRC32.AddCrc32 over the username with seed -1, so the same username
  ''' always maps to the same id.
  ''' </summary>
  Public iID As Integer
  Public iUsername As String
  Public iNick As String
  ''' <summary>
  ''' Written by the InHisContacts setter and only read back by InHisContacts1; nothing here queries
  ''' the server for it.
  ''' </summary>
  Public iReverseList As Boolean
  Public iParentFolder As Integer
  ''' <summary>
  ''' Assigned through Parent and cleared by CleanUp; nearly every member dereferences it.
  ''' </summary>
  Public iParent As IMApp
  Public iTag As Object

  ''' <summary>
  ''' Set to True by IMContactInterface_RemoveContact before any removal starts.
  ''' </summary>
  Public bForcedDelete As Boolean
  ''' <summary>
  ''' Set by MoveToGroup when the target group did not exist before the move; it is never reset
  ''' here.
  ''' </summary>
  Public bMoved As Boolean
  Public bTyping As Boolean


  Private Sub IMContactInterface_AddContact(Optional ByRef szGroupName As String = "") Implements _IMContactInterface.AddContact
    iParent.AddContact(iUsername, IMNetworkType.IMNetworkTypeSMS, szGroupName)
  End Sub

  ''' <summary>
  ''' Requires a connection, gets the group from AddGroup, records the membership locally and only
  ''' then tells the server; a group id of 0 trips a debug assert and sends nothing.
  ''' </summary>
  Friend Sub IMContactInterface_AddToGroup(ByRef GroupName As String)
    Dim group As IMGroup

    If iParent.isConnected = False Then
      iParent.ErrorNotConnected()
      Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    End If
    group = iParent.AddGroup(GroupName)

    iParent.AddContactToGroupLocal(Me.GetIMC(), GroupName)

    If group.id <> 0 Then
      ' The payload pairs username and nick, e.g. "5550100|Home".
      iParent.AddObject(group.id, 153, iID, iUsername + "|" + iNick)
    Else
      Debug.Assert(False)
    End If
    group = Nothing
  End Sub

  Private Sub IMContactInterface_Authorize(Optional ByRef bAuthorize As Boolean = True) Implements _IMContactInterface.Authorize
  End Sub

  Public ReadOnly Property PendingAuthorization() As Boolean Implements _IMContactInterface.PendingAuthorization
    Get
      Return False
    End Get
  End Property

  Private Sub IMContactInterface_CleanUp() Implements _IMContactInterface.CleanUp
    iParent = Nothing
  End Sub


  ''' <summary>
  ''' Unlike AddToGroup, first requires the contact to be in MyContacts; source groups are left as
  ''' they are.
  ''' </summary>
  Friend Sub IMContactInterface_CopyToGroup(ByRef szGroupName As String) Implements _IMContactInterface.CopyToGroup
    If Not iParent.IsUserInMyContacts(iUsername, Me.NetworkType) Then
      iParent.ErrorContactNotFound()
      Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    End If

    IMContactInterface_AddToGroup(szGroupName)
  End Sub


  Public Function GetIMC() As IMContact Implements _IMContactInterface.GetIMC
    GetIMC = iParent.GetIMC(Me)
  End Function

  Public ReadOnly Property IsAutomaticContact() As Boolean Implements _IMContactInterface.IsAutomaticContact
    Get
      IsAutomaticContact = False
    End Get
  End Property

  Friend WriteOnly Property Parent() As IMApp
    Set(ByVal Value As IMApp)
      iParent = Value
    End Set
  End Property

  Public ReadOnly Property ParentApp() As IMApp Implements _IMContactInterface.ParentApp
    Get
      ParentApp = iParent
    End Get
  End Property

  Public ReadOnly Property Username() As String Implements _IMContactInterface.Username
    Get
      Username = iUsername
    End Get
  End Property
  Public ReadOnly Property id() As Integer Implements _IMContactInterface.id
    Get
      id = iID
    End Get
  End Property

  Public ReadOnly Property FirstName() As String Implements _IMContactInterface.FirstName
    Get
      FirstName = ""
    End Get
  End Property
  Public ReadOnly Property LastName() As String Implements _IMContactInterface.LastName
    Get
      LastName = ""
    End Get
  End Property
  Public Property DisplayName() As String Implements _IMContactInterface.DisplayName
    Get
      DisplayName = iNick
    End Get
    Set(ByVal Value As String)
      Dim szData As String
      Dim buffer() As Byte
      ' The connection check runs before the empty-nick check, so a disconnected call raises
      ' not-connected even for an empty value.
      If iParent.isConnected = False Then
        iParent.ErrorNotConnected()
        Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
      End If

      ' An empty nick is refused.
      szData = iUsername + "|" + Value
      If Len(Value) > 0 Then
        ' The 41-character cap applies to username plus nick: for "5550100" and a 40-character
        ' nick the 48 characters are cut to 41, so only 33 nick characters go out.
        If Len(szData) > 41 Then szData = Left(szData, 41)
        ' ReDim takes an upper bound, so the buffer holds Len(szData)+7 bytes.
        ReDim buffer(Len(szData) + 6)
        With New PacketUtil(buffer)
          .addInt(153)
          .addLong(iID)
          .addString(szData)
        End With
        iParent.CmdSend(CCMD_OBJRENAME, buffer, -1)
        ' The local nick keeps the full untruncated value even when the packet carried a shortened
        ' one.
        iNick = Value

      Else
        iParent.ErrorInvalidCall()
        Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
      End If
    End Set
  End Property
  Public ReadOnly Property Email() As String Implements _IMContactInterface.Email
    Get
      Email = ""
    End Get
  End Property
  ''' <summary>
  ''' Every SMS contact reports Online, and assigned values are discarded.
  ''' </summary>
  Private Property Status1() As IMContactStatus Implements _IMContactInterface.Status
    Get
      Return IMContactStatus.IMContactStatusOnline
    End Get
    Set(ByVal Value As IMContactStatus)
    End Set
  End Property

  ''' <summary>
  ''' Returns the cached iReverseList flag, but raises when disconnected even though the flag needs
  ''' no connection.
  ''' </summary>
  Private ReadOnly Property InHisContacts1() As Boolean Implements _IMContactInterface.InHisContacts
    Get
      If iParent.isConnected = False Then
        iParent.ErrorNotConnected()
        Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
      Else
        InHisContacts1 = iReverseList
      End If
    End Get
  End Property

  Public ReadOnly Property InMyContacts() As Boolean Implements _IMContactInterface.InMyContacts
    Get
      If iParent.isConnected = False Then
        iParent.ErrorNotConnected()
        Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
      Else
        ' Looks the username up in MyContacts under the SMS network type.
        If iParent.MyContacts.FindItem(iUsername, Me.NetworkType) Is Nothing Then
          Return False
        Else
          Return True
        End If
      End If
    End Get
  End Property

  Public ReadOnly Property InAllContacts() As Boolean Implements _IMContactInterface.InAllContacts
    Get
      ' Unlike InMyContacts, this lookup has no connection check.
      Return (iParent.AllContacts.FindItem(iUsername, IMNetworkType.IMNetworkTypeSMS) IsNot Nothing)
    End Get
  End Property

  Public ReadOnly Property NetworkType() As IMNetworkType Implements _IMContactInterface.NetworkType
    Get
      Return IMNetworkType.IMNetworkTypeSMS
    End Get
  End Property

  Public WriteOnly Property ParentFolder() As Integer
    Set(ByVal Value As Integer)
      iParentFolder = Value
    End Set
  End Property

  Public WriteOnly Property Status() As IMContactStatus
    Set(ByVal Value As IMContactStatus)
    End Set
  End Property

  Public WriteOnly Property InHisContacts() As Boolean
    Set(ByVal Value As Boolean)
      Me.iReverseList = Value
    End Set
  End Property

  ''' <summary>
  ''' " AllGroups ", spaces included, means no source group. In that case the contact is added to
  ''' the target and removed from every other group it is in.
  ''' </summary>
  Private Sub IMContactInterface_MoveToGroup(ByRef szGroupName As String, Optional ByRef szFromGroup As String = " AllGroups ") Implements _IMContactInterface.MoveToGroup
    ' A specific source group must be verified first; if the check returns False the move ends
    ' before anything is added.
    Dim toFolder As IMGroup
    If Not iParent.IsUserInMyContacts(iUsername, Me.NetworkType) Then
      iParent.ErrorContactNotFound()
      Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    End If

    If szFromGroup <> " AllGroups " Then
      If Not iParent.VerifyInGroupOrRaiseError(Me.GetIMC, szFromGroup) Then
        Exit Sub
      End If
    End If
    ' The target is looked up before AddToGroup runs so bMoved can record that it did not exist
    ' yet.
    toFolder = iParent.GetGroup(szGroupName)
    If toFolder Is Nothing Then
      bMoved = True
    End If
    ' Adding before removing means the contact is briefly in both groups rather than in none.
    IMContactInterface_AddToGroup(szGroupName)
    If szFromGroup = " AllGroups " Then
      ' The list is read after the add, so the target appears in it and is skipped by the name
      ' comparison.
      For Each grupo As IMGroup In iParent.UserGroupsLocal(Me.GetIMC)
        If grupo.GroupName <> szGroupName Then IMContactInterface_RemoveFromGroup(grupo.GroupName)
      Next
    Else
      IMContactInterface_RemoveFromGroup(szFromGroup)
    End If
  End Sub
  ''' <summary>
  ''' Only tells the server; an unknown group name sends nothing and raises nothing, and local
  ''' membership is not touched here.
  ''' </summary>
  Private Sub IMContactInterface_RemoveFromGroup(ByRef GroupName As String)
    Dim grupo As IMGroup
    If iParent.isConnected = False Then
      iParent.ErrorNotConnected()
      Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    Else
      grupo = iParent.GetGroup(GroupName)
    End If
    If Not grupo Is Nothing Then
      iParent.RemoveObject(grupo.id, 153, iID)
    End If
  End Sub

  Private Function IMContactInterface_InGroup(ByRef GroupName As String) As Boolean Implements _IMContactInterface.InGroup
    If iParent.isConnected = False Then
      iParent.ErrorNotConnected()
      Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    Else
      ' Membership is checked by the numeric iID, not by username.
      IMContactInterface_InGroup = iParent.IsUserInGroup(Me.NetworkType, iID, GroupName)
    End If
  End Function

  Private Function IMContactInterface_ParentGroups() As IMGroups Implements _IMContactInterface.ParentGroups
    ' Reads local group data with no connection check.
    IMContactInterface_ParentGroups = iParent.UserGroupsLocal(Me.GetIMC)
  End Function

  Private Sub IMContactInterface_RemoveFromHisContacts() Implements _IMContactInterface.RemoveFromHisContacts
    iParent.ErrorInvalidCall()
    Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
  End Sub

  Private Sub IMContactInterface_SetRenamed(ByRef RenamedValue As String) Implements _IMContactInterface.SetRenamed
  End Sub

  ''' <summary>
  ''' Must be connected and in MyContacts; each group first drops the contact locally and then sends
  ''' RemoveObject, and the MyContacts entry goes last.
  ''' </summary>
  Public Sub IMContactInterface_RemoveFromMyContacts()
    If iParent.isConnected = False Then
      iParent.ErrorNotConnected()
      Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    End If
    If Not iParent.IsUserInMyContacts(Me.iUsername, Me.NetworkType) Then
      iParent.ErrorContactNotFound()
      Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    End If
    Dim groups As IMGroups
    Dim group As IMGroup
    groups = iParent.UserGroupsLocal(GetIMC())
    For Each group In groups
      group.RemoveContact(GetIMC)
      iParent.RemoveObject(group.id, 153, iID)

    Next
    iParent.MyContacts.Remove((Me), IMNetworkType.IMNetworkTypeSMS)
  End Sub
  Private Sub IMContactInterface_UpdateContactInfo() Implements _IMContactInterface.UpdateContactInfo
  End Sub

  ''' <summary>
  ''' Adds under PersonasRoot with only the username as payload, unlike the "username|nick" sent by
  ''' AddToGroup; a contact already present is left alone.
  ''' </summary>
  Public Sub IMContactInterface_AddToMyContacts()
    If iParent.isConnected = False Then
      iParent.ErrorNotConnected()
      Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    Else
      If Not InMyContacts Then
        iParent.AddObject(iParent.PersonasRoot, 153, iID, iUsername)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Repeat calls are harmless because of the InAllContacts check; SendMessage relies on this to
  ''' register each recipient.
  ''' </summary>
  Public Sub IMContactInterface_AddToAllContacts()
    If Not Me.InAllContacts Then
      iParent.AllContacts.Add(Me, IMNetworkType.IMNetworkTypeSMS)
    End If
  End Sub

  Public Sub SendMessage(ByVal Message As String) Implements _IMContactInterface.SendMessage
    If iParent.isConnected = False Then
      iParent.ErrorNotConnected()
      Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    Else
      Dim buffer() As Byte

      IMContactInterface_AddToAllContacts()

      ' 10501 bytes leave room for the username and tick count next to a message of at most 10000
      ' characters.
      ReDim buffer(10500)
      If Len(Message) > 10000 Then Message = Left(Message, 10000)
      With New PacketUtil(buffer)
        .addString(iUsername)
        .addLong(GetTickCount)
        .addString(Message)
        ' Trimming to the cursor means only the bytes actually written are sent.
        ReDim Preserve buffer(.getCursor - 1)
      End With
      iParent.CmdSend(1301, buffer, -1)

      ' The log receives the possibly truncated text: a 12000-character message is both sent and
      ' logged as its first 10000 characters.
      iParent.SaveToLog(153, id, Username, "Message Sent", Message, 1)

    End If
  End Sub

  Public Sub SendData(ByVal Name As String, Optional ByRef Data As Object = Nothing, Optional Store As Boolean = False) Implements _IMContactInterface.SendData
    iParent.ErrorInvalidCall()
    Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
  End Sub

  Public Function SendFile(ByVal filePath As String) As IMFileTransfer Implements _IMContactInterface.SendFile
    Dim FT As IMFileTransfer
    FT = Nothing
    iParent.ErrorInvalidCall()
    Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
    Return FT
  End Function

  Public Sub SendIsTyping(ByVal IsTyping As Boolean) Implements _IMContactInterface.SendIsTyping
  End Sub

  ''' <summary>
  ''' Split with a limit of 2 keeps later bars in the nick: "5550100|Home|Cell" gives nick
  ''' "Home|Cell"; without a bar the nick equals the username.
  ''' </summary>
  Public Sub InitContact(ByRef Params As String)
    Dim parts As String()
    parts = Split(Params, "|", 2)
    iUsername = parts(0)
    iID = CRC32.AddCrc32(iUsername, -1)
    If UBound(parts) > 0 Then
      iNick = parts(1)
    Else
      iNick = iUsername
    End If
  End Sub

  ''' <summary>
  ''' The default marker removes the contact from MyContacts entirely; any other name removes it
  ''' only from that group.
  ''' </summary>
  Private Sub IMContactInterface_RemoveContact(Optional ByRef szFromGroup As String = " AllGroups ") Implements _IMContactInterface.RemoveContact
    bForcedDelete = True
    If szFromGroup = " AllGroups " Then
      IMContactInterface_RemoveFromMyContacts()
    Else
      IMContactInterface_RemoveFromGroup(szFromGroup)
    End If
  End Sub

  Private Function VideoChat() As String Implements _IMContactInterface.VideoChat
    VideoChat = ""
    iParent.ErrorInvalidCall()
    Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
  End Function

  Private Function VoiceChat() As String Implements _IMContactInterface.VoiceChat
    VoiceChat = ""
    iParent.ErrorInvalidCall()
    Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
  End Function

  Public Function IsItTyping() As Boolean Implements _IMContactInterface.IsItTyping
    Return bTyping
  End Function

  Public Sub SetTyping(ByRef typ As Boolean) Implements _IMContactInterface.SetTyping
    bTyping = typ
  End Sub

  Private Sub InitContactFromSearch(ByRef id As Integer, ByRef Username As String, ByRef Nick As String, ByRef Nombre As String, ByRef Apellido As String, ByRef Email As String, ByRef Sexo As String, ByRef Pais As Short, ByRef Edad As Byte, ByRef Flag As Byte) Implements _IMContactInterface.InitContactFromSearch
  End Sub

  ''' <summary>
  ''' The interface's InitContact does nothing; parsing happens only in the one-argument overload.
  ''' </summary>
  Private Sub InitContact(ByRef ID2 As Integer, ByRef Params As String) Implements _IMContactInterface.InitContact
  End Sub

  ''' <summary>
  ''' Throws a .NET exception instead of using the Err.Raise path of the other unsupported members.
  ''' </summary>
  Private Function MultiChat(ByVal rid As Integer) As String Implements _IMContactInterface.MultiChat
    Throw New InvalidOperationException("You cannot invite a SMS Contact to have a multiperson chat session")
  End Function

  Public ReadOnly Property GroupChatSupported() As Boolean Implements _IMContactInterface.GroupChatSupported
    Get
      Return False
    End Get
  End Property
End Class

' Holds one contact of the app's private network, filled from a pipe-separated record or from a
' search result, and carries out that contact's actions by building small byte packets with
' SolmeVik.PacketUtil and handing them to the owning IMApp in iParent. Parent must be set before
' other members are used, since nearly every member reaches through iParent, and CleanUp clears it
' again. Actions check one or more of these: the contact is not awaiting authorization, it is not
' the flag-55 automatic contact, and the app is connected. Failures are traced to
' NorviTroTraceSource. The message, data, file, typing and call actions add the contact to the
' app's AllContacts before sending, and group actions work through the IMContact wrapper that
' GetIMC returns.
Imports System.Text
Imports NewMultiFT
Friend Class IMITContact
    Implements _IMContactInterface
    ''' <summary>
    ''' Server-side id of the contact; the packets and messages for this contact are addressed by
    ''' it.
    ''' </summary>
    Public iID As Integer
    Public iApellido As String
    Public iNick As String
    Public iUsername As String
    Public iNombre As String
    Public iEmail As String
    Public iStatus As IMContactStatus
    ''' <summary>
    ''' Numeric state read by the guards and by the Status getter. AddContact, CopyToGroup,
    ''' MoveToGroup and RemoveContact refuse 55, only 11, 21 and 55 let the stored status through,
    ''' and Authorize turns 22 into 21.
    ''' </summary>
    Public iFlags As Short
    Public iIP As Integer
    Public iParentFolder As Integer
    ''' <summary>
    ''' Written through the write-only InHisContacts and read back by the InHisContacts interface
    ''' getter.
    ''' </summary>
    Public iReverseList As Boolean
    Public iParent As IMApp
    ''' <summary>
    ''' Set by RemoveContact before it asks for a group removal.
    ''' </summary>
    Public bForcedDelete As Boolean
    ''' <summary>
    ''' Set by MoveToGroup when the target group does not exist yet and has to be created by the
    ''' add.
    ''' </summary>
    Public bMoved As Boolean
    Public mPendingAut As Boolean
    ''' <summary>
    ''' Typing state of the other side, stored by SetTyping and read by IsItTyping; SendIsTyping
    ''' sends this user's own state and does not touch it.
    ''' </summary>
    Public bTyping As Boolean
    Public iDisplayPicVersion As Integer = 0
    ''' <summary>
    ''' Reported by GroupChatSupported; it starts False.
    ''' </summary>
    Public bGroupEnabled As Boolean = False
    Public bYaLevanteSChanged As Boolean = False

    ''' <summary>
    ''' Asks the app to add this username on the private network, into szGroupName when one is
    ''' given. Only the pending and flag-55 guards run here; the connection is not checked in this
    ''' method.
    ''' </summary>
    Private Sub AddContact(Optional ByRef szGroupName As String = "") Implements _IMContactInterface.AddContact
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                ' Err.Raise throws at once, and the Catch below only traces it. The caller is not
                ' told, and the Exit Sub after it never runs. Every guard in this class that uses
                ' Err.Raise inside a Try works the same way, except in SendMessage and SendData,
                ' whose Catch throws the error on to the caller.
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If
            If iFlags = 55 Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            iParent.AddContact(iUsername, IMNetworkType.IMNetworkTypePrivate, szGroupName)
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub


    ''' <summary>
    ''' Forwards the text to the IMContact wrapper that the app keeps for this object.
    ''' </summary>
    Friend Sub SetStatusText(ByVal st As String)
        Me.GetIMC.SetStatusText(st)
    End Sub
    Public ReadOnly Property PendingAuthorization() As Boolean Implements _IMContactInterface.PendingAuthorization
        Get
            Return Me.mPendingAut
        End Get
    End Property
    ''' <summary>
    ''' Adds the contact to the named group, taking the group from iParent.AddGroup for any name, so
    ''' a name with no group behind it is not refused here. Both the pending guard and the
    ''' connection guard must pass first.
    ''' </summary>
    Friend Sub IMContactInterface_AddToGroup(ByRef GroupName As String)
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If
            If iParent.isConnected = False Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            Dim gp As IMGroup

            gp = iParent.AddGroup(GroupName)
            ' The group id is used as a Boolean. A group the server has not numbered yet keeps the
            ' contact pending, and adds it once its id arrives.
            If gp.id Then
                ' The contact goes in as a TEUSER object under its nick, not its username.
                iParent.AddObject(gp.id, TEUSER, iID, iNick)
            Else
                gp.AddPendingContact(Me.GetIMC)
            End If
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub

    ''' <summary>
    ''' Answers this contact's authorization request. It drops the lowercased username from
    ''' PendientesAutorizacion, sends command 1205 with the id and 0 for yes or 1 for no, then sends
    ''' an Internal message of kind 2. Only a yes clears the pending state, so a refused contact
    ''' still fails every pending guard.
    ''' </summary>
    Private Sub Authorize(Optional ByRef bAuthorize As Boolean = True) Implements _IMContactInterface.Authorize
        Try
            If iParent.isConnected = False Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            iParent.PendientesAutorizacion.Remove(Me.iUsername.ToLower)

            ' The whole 26-byte buffer is sent; unlike the message packets it is not cut to the
            ' cursor.
            Dim pkt() As Byte = New Byte(25) {}
            Dim ob As New SolmeVik.PacketUtil(pkt)
            ob.addLong(iID)
            If bAuthorize Then
                ob.addInt(0)
            Else
                ob.addInt(1)
            End If

            iParent.CmdSend(1205, pkt, -1)
            If bAuthorize Then mPendingAut = False

            iParent.SendMsgVariant(iID, "Internal", 2, Nothing, True)

            ' 22 is not among the flags the Status getter reports and 21 is, so a contact with
            ' flags 22 reads as Unknown before this and with its stored status after.
            If iFlags = 22 Then iFlags = 21
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Drops the app reference; members that reach through iParent cannot be used on this contact
    ''' after it.
    ''' </summary>
    Private Sub CleanUp() Implements _IMContactInterface.CleanUp
        Try
            iParent = Nothing
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the contact to one more group and leaves its other groups alone. The contact must be in
    ''' MyContacts and be neither pending nor the automatic contact.
    ''' </summary>
    Friend Sub IMContactInterface_CopyToGroup(ByRef szGroupName As String)
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If
            If Not iParent.IsUserInMyContacts(iUsername, NetworkType) Then
                iParent.ErrorContactNotFound()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If
            If iFlags = 55 Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            IMContactInterface_AddToGroup(szGroupName)

        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub

    Private Sub CopyToGroup(ByRef szGroupName As String) Implements _IMContactInterface.CopyToGroup
        IMContactInterface_CopyToGroup(szGroupName)
    End Sub
    ''' <summary>
    ''' Asks the app for the IMContact wrapper of this object; when that fails the function returns
    ''' Nothing.
    ''' </summary>
    Public Function GetIMC() As IMContact Implements _IMContactInterface.GetIMC
        Try
            GetIMC = iParent.GetIMC(Me)
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Function

    ''' <summary>
    ''' True only for flag 55, the same value the guards refuse.
    ''' </summary>
    Private ReadOnly Property IsAutomaticContact() As Boolean Implements _IMContactInterface.IsAutomaticContact
        Get
            Try
                IsAutomaticContact = iFlags = 55
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Must be set after New and before other members, since the constructor leaves iParent as
    ''' Nothing.
    ''' </summary>
    Friend WriteOnly Property Parent() As IMApp
        Set(ByVal Valor As IMApp)
            Try
                iParent = Valor
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Set
    End Property
    Public ReadOnly Property ParentApp() As IMApp Implements _IMContactInterface.ParentApp
        Get
            Try
                ParentApp = iParent
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
    End Property
    Public ReadOnly Property Username() As String Implements _IMContactInterface.Username
        Get
            Try
                Username = Me.iUsername
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
    End Property
    Public ReadOnly Property id() As Integer Implements _IMContactInterface.id
        Get
            Try
                id = iID
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
    End Property
    Public ReadOnly Property FirstName() As String Implements _IMContactInterface.FirstName
        Get
            Try
                FirstName = iNombre
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
    End Property

    Public ReadOnly Property LastName() As String Implements _IMContactInterface.LastName
        Get
            Try
                LastName = iApellido
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
    End Property
    Public Property DisplayName() As String Implements _IMContactInterface.DisplayName
        Get
            Try
                DisplayName = iNick
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
        Set(value As String)
            ' Renames the contact on the server with CCMD_OBJRENAME, sending the TEUSER type, the
            ' id and the new name.
            Try
                If iParent.isConnected = False Then
                    iParent.ErrorNotConnected()
                    Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                    Exit Property
                End If
                Dim newNick As String

                newNick = value

                ' An empty name falls back to the username, and a name longer than 41 characters
                ' is cut to its first 41, so a 50-character name sends only 41.
                If Len(value) = 0 Then
                    newNick = iUsername
                End If
                If Len(newNick) > 41 Then
                    newNick = Microsoft.VisualBasic.Left$(newNick, 41)
                End If

                ' Sized for the object type, the id and the name with its trailing zero; the whole
                ' array is sent.
                Dim pkt(Len(newNick) + 6) As Byte
                Dim ob As New SolmeVik.PacketUtil(pkt)
                With ob
                    .addInt(TEUSER)
                    .addLong(iID)
                    .addString(newNick)
                End With
                iParent.CmdSend(CCMD_OBJRENAME, pkt, -1)
                ' The local nick changes only after CmdSend returns, so a failure there keeps the
                ' old nick.
                iNick = newNick
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Set

    End Property
    Public ReadOnly Property Email() As String Implements _IMContactInterface.Email
        Get
            Try
                Email = iEmail
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
    End Property

    Private Property IMContactInterface_Status() As IMContactStatus Implements _IMContactInterface.Status
        Get
            Try
                If iFlags = 11 Or iFlags = 55 Or Flags = 21 Then
                    If iStatus = 13 Then
                        IMContactInterface_Status = IMContactStatus.IMContactStatusOffline
                    Else
                        IMContactInterface_Status = iStatus
                    End If
                Else
                    IMContactInterface_Status = IMContactStatus.IMContactStatusUnknown
                End If
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
        Set(ByVal value As IMContactStatus)

        End Set
    End Property
    ''' <summary>
    ''' Returns the reverse-list value set through the write-only InHisContacts. While the app is
    ''' disconnected the guard's error is traced and False comes back.
    ''' </summary>
    Private ReadOnly Property IMContactInterface_InHisContacts() As Boolean Implements _IMContactInterface.InHisContacts
        Get
            Try
                If iParent.isConnected = False Then
                    iParent.ErrorNotConnected()
                    Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                    Exit Property
                End If
                IMContactInterface_InHisContacts = iReverseList
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Looks the username up in the app's MyContacts on the private network; AddToMyContacts relies
    ''' on it to avoid a second add. A disconnected app reads as False.
    ''' </summary>
    Public ReadOnly Property InMyContacts() As Boolean Implements _IMContactInterface.InMyContacts
        Get
            Try
                If iParent.isConnected = False Then
                    iParent.ErrorNotConnected()
                    Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                    Exit Property
                End If
                If iParent.MyContacts.FindItem(iUsername, NetworkType) Is Nothing Then
                    InMyContacts = False
                Else
                    InMyContacts = True
                End If
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unlike InMyContacts it needs no connection, as it only searches the app's AllContacts.
    ''' </summary>
    Public ReadOnly Property InAllContacts() As Boolean Implements _IMContactInterface.InAllContacts
        Get
            Try
                InAllContacts = Not (iParent.AllContacts.FindItem(iUsername, IMNetworkType.IMNetworkTypePrivate) Is Nothing)
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The private network for every contact of this class; the lookups and adds here pass it or
    ''' its constant.
    ''' </summary>
    Public ReadOnly Property NetworkType() As IMNetworkType Implements _IMContactInterface.NetworkType
        Get
            Try
                NetworkType = IMNetworkType.IMNetworkTypePrivate
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
    End Property
    Public WriteOnly Property ParentFolder() As Integer
        Set(ByVal Valor As Integer)
            Try
                iParentFolder = Valor
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Stores the raw status that the interface Status getter filters by flag.
    ''' </summary>
    Public WriteOnly Property Status() As IMContactStatus
        Set(ByVal Valor As IMContactStatus)
            Try
                iStatus = Valor
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Set
    End Property

    Public Property Flags() As Short
        Get
            Try
                Flags = iFlags
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Get
        Set(ByVal Valor As Short)
            Try
                iFlags = Valor
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Set
    End Property
    Public WriteOnly Property InHisContacts() As Boolean
        Set(ByVal Valor As Boolean)
            Try
                iReverseList = Valor
            Catch ae As System.Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' " AllGroups ", spaces included, marks every group. Any other szFromGroup must be a group the
    ''' contact is in, or VerifyInGroupOrRaiseError ends the move. The contact is added to the
    ''' target first and only then removed from the old groups.
    ''' </summary>
    Private Sub MoveToGroup(ByRef szGroupName As String, Optional ByRef szFromGroup As String = " AllGroups ") Implements _IMContactInterface.MoveToGroup
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If
            If Not iParent.IsUserInMyContacts(iUsername, NetworkType) Then
                iParent.ErrorContactNotFound()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If
            If iFlags = 55 Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            If szFromGroup <> " AllGroups " Then
                If Not iParent.VerifyInGroupOrRaiseError(Me.GetIMC, szFromGroup) Then Exit Sub
            End If

            Dim g, targetGroup As IMGroup
            targetGroup = iParent.GetGroup(szGroupName)
            ' bMoved is set only when the add below has to create the group.
            If targetGroup Is Nothing Then
                Me.bMoved = True
            End If
            IMContactInterface_AddToGroup(szGroupName)

            ' Example: a contact in A and B moved to C with the marker joins C, then leaves A and
            ' B; the name check skips C, so it stays.
            If szFromGroup = " AllGroups " Then
                Dim gp As IMGroups
                gp = Me.GetIMC.ParentGroups
                For Each g In gp
                    If g.GroupName <> szGroupName Then
                        IMContactInterface_RemoveFromGroup(g.GroupName)
                    End If
                Next
            Else
                IMContactInterface_RemoveFromGroup(szFromGroup)
            End If

        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Removes the TEUSER link between the group's id and this contact; an unknown group name is
    ''' skipped without an error.
    ''' </summary>
    Private Sub IMContactInterface_RemoveFromGroup(ByRef GroupName As String)
        Try
            If iParent.isConnected = False Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If
            Dim g As IMGroup
            g = iParent.GetGroup(GroupName)
            If g IsNot Nothing Then
                iParent.RemoveObject(g.id, TEUSER, iID)
            End If
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Asks the app by network, contact id and group name; while disconnected the traced error
    ''' leaves the result False.
    ''' </summary>
    Private Function InGroup(ByRef GroupName As String) As Boolean Implements _IMContactInterface.InGroup
        Try
            If iParent.isConnected = False Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Function
            End If
            Return iParent.IsUserInGroup(NetworkType, iID, GroupName)
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Function
    ''' <summary>
    ''' Asks the app's UserGroupsLocal for the groups of this contact's wrapper.
    ''' </summary>
    Private Function ParentGroups() As IMGroups Implements _IMContactInterface.ParentGroups
        Try
            ParentGroups = iParent.UserGroupsLocal(Me.GetIMC)
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Function

    ''' <summary>
    ''' Sends the CANCELAUTH command with a 4-byte packet that holds only the contact id.
    ''' </summary>
    Private Sub RemoveFromHisContacts() Implements _IMContactInterface.RemoveFromHisContacts
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            Dim pkt(3) As Byte
            Dim ob As New SolmeVik.PacketUtil(pkt)
            ob.addLong(iID)

            iParent.CmdSend(CANCELAUTH, pkt, -1)
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub

    Private Sub SetRenamed(ByRef RenamedValue As String) Implements _IMContactInterface.SetRenamed

    End Sub
    Public Sub IMContactInterface_RemoveFromMyContacts()
        Try
            Debug.Assert(False, "")
            Return
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Makes the app raise its contact-information-updated event for this contact's wrapper.
    ''' </summary>
    Private Sub UpdateContactInfo() Implements _IMContactInterface.UpdateContactInfo
        Try
            iParent.RaiseContactInformationUpdated(Me.GetIMC)
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the contact under the app's PersonasRoot object, named by its username, only when
    ''' InMyContacts finds it missing.
    ''' </summary>
    Public Sub IMContactInterface_AddToMyContacts()
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If
            If iParent.isConnected = False Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If
            If Not InMyContacts() Then
                iParent.AddObject(iParent.PersonasRoot, TEUSER, Me.iID, Me.iUsername)
            End If
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Puts this object in the app's AllContacts for the private network once. It needs no
    ''' connection, and calling it when the contact is already there does nothing.
    ''' </summary>
    Public Sub IMContactInterface_AddToAllContacts()
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If
            If Not InAllContacts() Then
                iParent.AllContacts.Add(Me, IMNetworkType.IMNetworkTypePrivate)
            End If
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Sends a chat message: byte 10, the text cut to 10000 characters with its zero, the tick
    ''' count, and for text that needs more than one byte per character a UTF-16LE copy with its
    ''' length. The buffer is trimmed to what was written, sent as a Mensajes message of kind 1, and
    ''' the truncated text is logged.
    ''' </summary>
    Public Sub SendMessage(ByVal Message As String) Implements _IMContactInterface.SendMessage
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            'chequeo el estado de la contraparte
            If iParent.isConnected = False Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            IMContactInterface_AddToAllContacts()

            Dim Missg() As Byte
            ' Room for the longest message: the kind, the 10000-character text and its zero, the
            ' tick, and the UTF-16LE copy with its length, 1 + 10001 + 4 + 4 + 20000 bytes.
            Missg = New Byte(30009) {}
            Dim msgData As New SolmeVik.PacketUtil(Missg)
            If Len(Message) > 10000 Then
                Message = Microsoft.VisualBasic.Left$(Message, 10000)
            End If
            msgData.addByte(10)
            msgData.addString(Message)
            msgData.addLong(GetTickCount)
            ' Example: "hola" adds nothing more, while "hola €" adds a length of 12 and its 12
            ' UTF-16LE bytes.
            If esDoubleByte(Message) Then

                Dim bEncoding As System.Text.Encoding = System.Text.Encoding.Unicode
                Dim unicodeBytes() As Byte = bEncoding.GetBytes(Message)

                msgData.addLong(unicodeBytes.Length)
                msgData.addBA(unicodeBytes)
            End If
            ' Cuts the array at the cursor so only written bytes go out.
            ReDim Preserve Missg(msgData.getCursor - 1)
            iParent.SendMsg(iID, "Mensajes", 1, Missg, True)

            iParent.SaveToLog(TEUSER, id, Username, "Message Sent", Message, 1)

        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            ' The caller is told that the message was not sent.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Encodes the string as UTF-16LE and checks each character's high byte, at offsets 1, 3, 5 and
    ''' on, for a nonzero value. Example: "é" is E9 00 and gives False, "€" is AC 20 and gives True,
    ''' and an empty string gives False.
    ''' </summary>
    Private Function esDoubleByte(ByVal unicodeString As String) As Boolean
        Dim bEncoding As System.Text.Encoding = System.Text.Encoding.Unicode
        Dim uBytes() As Byte
        uBytes = bEncoding.GetBytes(unicodeString)

        Dim pos As Integer
        pos = 1
        Dim esDUnicode As Boolean = False
        While (pos < uBytes.Length) And (esDUnicode = False)
            If uBytes(pos) <> 0 Then
                esDUnicode = True
            Else
                pos = pos + 2
            End If
        End While
        Return esDUnicode
    End Function

    ''' <summary>
    ''' Sends a named value as an SDK message of kind 1: the name, then the value written by
    ''' addVariant, trimmed to the cursor, with Store passed on to SendMsgVariant.
    ''' </summary>
    Public Sub SendData(ByVal Name As String, Optional ByRef Data As Object = Nothing, Optional ByVal Store As Boolean = False) Implements _IMContactInterface.SendData
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            'chequeo el estado de la contraparte
            If iParent.isConnected = False Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            IMContactInterface_AddToAllContacts()

            Dim missg() As Byte
            ' The name and the encoded value must fit in this 10501-byte buffer.
            missg = New Byte(10500) {}
            Dim msgData As New SolmeVik.PacketUtil(missg)
            msgData.addString(Name)
            msgData.addVariant(Data)
            ReDim Preserve missg(msgData.getCursor - 1)
            Me.iParent.SendMsgVariant(Me.iID, "SDK", 1, missg, Store)
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
            ' The caller is told that the data was not sent.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Offers a file to the contact: it builds an IMFileTransfer with a random key from the
    ''' transfer manager, registers it in AllFT under its id, then sends a SecureFileTransfer
    ''' notice. The transfer is returned only when every step succeeded; any failure leaves the
    ''' result Nothing.
    ''' </summary>
    Public Function SendFile(ByVal filePath As String) As IMFileTransfer Implements _IMContactInterface.SendFile
        Dim ft As IMFileTransfer

        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Function
            End If
            SendFile = Nothing

            'chequeo el estado de la contraparte
            If iParent.isConnected = False Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Function
            End If
            ' A policy refusal is reported here as an invalid call, while the chat methods use
            ' ErrorNotAllowed.
            If iParent.iConnectedPolicy.SendFile = False Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Function
            End If

            Dim fso As New Scripting.FileSystemObject
            Dim file As Scripting.File
            ' GetFile raises for a path that does not exist, and the Catch turns that into a
            ' Nothing result.
            file = fso.GetFile(filePath)
            If file Is Nothing Then Exit Function

            ft = New IMFileTransfer
            ft.Init(iParent, iID, file.Name, file.Size, GetTickCount(), iParent.FTMngr.GetRandomKey, "", False, filePath, IMNetworkType.IMNetworkTypePrivate)
            Me.IMContactInterface_AddToAllContacts()


            'avisar al otro que le pintó un FT

            Dim missg() As Byte
            missg = New Byte(1000) {}
            Dim msgData As New SolmeVik.PacketUtil(missg)
            ' The notice carries the file name, size, tunnel id, key bytes and the first local IP
            ' of this machine as text.
            With msgData
                .addString(ft.FileName)
                .addLong(ft.FileSize)
                .addString(ft.TunelID)
                .addBA(ft.Key)
                .addString(SolmeVik.AuxUtils.IP2String(SolmeVik.AuxUtils.LocalIP(0)))
            End With
            ReDim Preserve missg(msgData.getCursor - 1)

            ' Registered before the notice is sent, so AllFT already holds the transfer when the
            ' other side gets it.
            iParent.AllFT.Add(ft.id, ft)

            iParent.SendMsgVariant(iID, "SecureFileTransfer", 1, missg, False)

            SendFile = ft
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Function
    ''' <summary>
    ''' Sends a Mensajes message of kind 100 whose value is 1 while typing and 0 otherwise.
    ''' </summary>
    Public Sub SendIsTyping(ByVal IsTyping As Boolean) Implements _IMContactInterface.SendIsTyping
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            'chequeo el estado de la contraparte
            If iParent.isConnected = False Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If

            IMContactInterface_AddToAllContacts()
            iParent.SendMsgVariant(iID, "Mensajes", 100, IIf(IsTyping, 1, 0), True)

        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the contact from eight pipe-separated fields: username, nick, first name, last name,
    ''' email, status, flags and IP. An empty status becomes Offline, an empty IP leaves iIP as it
    ''' was, and flags must be numeric. Example: "u1|n1|f1|l1|e1|2|11|" sets status 2 and flags 11
    ''' and keeps the old IP. A shorter record stops at the first missing field, with the earlier
    ''' fields already set, and the error is traced.
    ''' </summary>
    Public Sub DoInitContact(ByRef ID2 As Integer, ByRef Params As String)
        Try
            iID = ID2
            Dim spl() As String
            spl = Split(Params, "|")
            iUsername = spl(0)
            iNick = spl(1)
            iNombre = spl(2)
            iApellido = spl(3)
            iEmail = spl(4)
            If (spl(5)) <> "" Then
                iStatus = CType(spl(5), IMContactStatus)
            Else
                iStatus = IMContactStatus.IMContactStatusOffline
            End If
            Flags = CShort(spl(6))
            If (spl(7)) <> "" Then
                iIP = CInt((spl(7)))
            End If

        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the contact from a search result; the display name starts as the username.
    ''' </summary>
    Public Sub DoInitContactFromSearch(ByRef id As Integer, ByRef Username As String, ByRef Nick As String, ByRef Nombre As String, ByRef Apellido As String, ByRef Email As String, ByRef Sexo As String, ByRef Pais As Short, ByRef Edad As Byte, ByRef Flag As Byte)
        'also used to search by name

        Try
            iID = id
            iUsername = Username
            iNick = Username
            iNombre = Nombre
            iApellido = Apellido
            iEmail = Email

        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Marks bForcedDelete, then removes the contact from the named group through RemoveFromGroup;
    ''' the automatic contact is refused.
    ''' </summary>
    Private Sub RemoveContact(Optional ByRef szFromGroup As String = " AllGroups ") Implements _IMContactInterface.RemoveContact
        Try
            If iFlags = 55 Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Sub
            End If
            bForcedDelete = True

            If szFromGroup = " AllGroups " Then
                Debug.Assert(False, "")
            Else
                IMContactInterface_RemoveFromGroup(szFromGroup)
            End If
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Starts a video call. NuevoChat fills the call id, group and password, which go into the URL
    ''' returned to the caller and into a VideoChatP message of kind 1 that begins with byte 10, and
    ''' the request is logged. The VideoChat policy and a connection are required; a pending contact
    ''' gets Nothing and the other refusals an empty string.
    ''' </summary>
    Private Function VideoChat() As String Implements _IMContactInterface.VideoChat
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Function
            End If

            VideoChat = ""

            'chequeo el estado de la contraparte
            If iParent.isConnected = False Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Function
            End If
            If iParent.iConnectedPolicy.VideoChat = False Then
                iParent.ErrorNotAllowed()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Function
            End If

            IMContactInterface_AddToAllContacts()


            Dim VCID, VCGroup, VCPass As String
            VCID = ""
            VCGroup = ""
            VCPass = ""
            ' The three strings start empty and NuevoChat fills them by reference.
            AudioVideoStuff.NuevoChat(iParent.Username, iUsername, VCID, VCGroup, VCPass)

            VideoChat = AudioVideoStuff.GenerarVideoChatUrl(iParent, VCID, VCGroup, iParent.Username, iUsername, VCPass, False)

            Dim missg() As Byte
            missg = New Byte(10500) {}
            Dim msgData As New SolmeVik.PacketUtil(missg)
            With msgData
                .addByte(10)
                .addString(VCID)
                .addString(VCGroup)
                .addString(VCPass)
            End With
            ReDim Preserve missg(msgData.getCursor - 1)
            iParent.SendMsg(iID, "VideoChatP", 1, missg, False)
            iParent.SaveToLog(TEUSER, id, Username, "VideoChat", "Video Chat Request Sent", 1)
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as VideoChat, with the VoiceChat policy, the voice URL and a
    ''' VoiceChatP message.
    ''' </summary>
    Private Function VoiceChat() As String Implements _IMContactInterface.VoiceChat
        Try
            If mPendingAut Then
                iParent.ErrorInvalidCall()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Function
            End If

            VoiceChat = ""

            'chequeo el estado de la contraparte
            If iParent.isConnected = False Then
                iParent.ErrorNotConnected()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Function
            End If
            If iParent.iConnectedPolicy.VoiceChat = False Then
                iParent.ErrorNotAllowed()
                Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
                Exit Function
            End If

            IMContactInterface_AddToAllContacts()


            Dim VCID, VCGroup, VCPass As String
            VCID = ""
            VCGroup = ""
            VCPass = ""
            AudioVideoStuff.NuevoChat(iParent.Username, iUsername, VCID, VCGroup, VCPass)

            VoiceChat = AudioVideoStuff.GenerarVoiceChatUrl(iParent, VCID, VCGroup, iParent.Username, iUsername, VCPass, False)

            Dim missg() As Byte
            missg = New Byte(10500) {}
            Dim msgData As New SolmeVik.PacketUtil(missg)
            With msgData
                .addByte(10)
                .addString(VCID)
                .addString(VCGroup)
                .addString(VCPass)
            End With
            ReDim Preserve missg(msgData.getCursor - 1)
            iParent.SendMsg(iID, "VoiceChatP", 1, missg, False)
            iParent.SaveToLog(TEUSER, id, Username, "VoiceChat", "Voice Chat Request Sent", 1)
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Function
    Public Function IsItTyping() As Boolean Implements _IMContactInterface.IsItTyping
        Try
            Return bTyping
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Function
    ''' <summary>
    ''' Stores the typing state reported for the other side.
    ''' </summary>
    Public Sub SetTyping(ByRef typ As Boolean) Implements _IMContactInterface.SetTyping
        Try
            bTyping = typ
        Catch ae As System.Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ae)
        End Try
    End Sub
    ''' <summary>
    ''' Interface entry with the same assignments as DoInitContactFromSearch.
    ''' </summary>
    Private Sub InitContactFromSearch(ByRef id As Integer, ByRef Username As String, ByRef Nick As String, ByRef Nombre As String, ByRef Apellido As String, ByRef Email As String, ByRef Sexo As String, ByRef Pais As Short, ByRef Edad As Byte, ByRef Flag As Byte) Implements _IMContactInterface.InitContactFromSearch
        iID = id
        iUsername = Username
        iNick = Username
        iNombre = Nombre
        iApellido = Apellido
        iEmail = Email
    End Sub
    ''' <summary>
    ''' Interface entry that parses the same eight fields as DoInitContact, but without its Try or
    ''' its empty-field defaults, so an empty status or IP, or a shorter record, throws to the
    ''' caller.
    ''' </summary>
    Private Sub InitContact(ByRef ID2 As Integer, ByRef Params As String) Implements _IMContactInterface.InitContact
        iID = ID2
        Dim spl() As String
        spl = Split(Params, "|")
        iUsername = spl(0)
        iNick = spl(1)
        iNombre = spl(2)
        iApellido = spl(3)
        iEmail = spl(4)
        iStatus = CType(spl(5), IMContactStatus)
        Flags = CShort(spl(6))
        iIP = CInt((spl(7)))
    End Sub
    ''' <summary>
    ''' The pending state is set here and cleared only when the contact is authorized; while it is
    ''' set most actions are refused.
    ''' </summary>
    Public Sub New(ByVal isPending As Boolean)
        MyBase.New()
        mPendingAut = isPending
    End Sub

    ''' <summary>
    ''' Invites the contact to room roomID. With the MultiPersonChat policy it builds the room URL,
    ''' sends a MultiChatP message of kind 1 holding byte 10, the room id and the contact's
    ''' username, logs it and returns the URL. There is no Try, so the not-connected error and the
    ''' NotAllowedException for a refused policy both reach the caller.
    ''' </summary>
    Private Function MultiChat(roomID As Integer) As String Implements _IMContactInterface.MultiChat
        Dim vcUrl As String = ""

        'chequeo el estado de la contraparte
        If iParent.isConnected = False Then
            iParent.ErrorNotConnected()
            Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
            Return ""
        End If
        If iParent.iConnectedPolicy.MultiPersonChat Then
            vcUrl = AudioVideoStuff.GenerarMultiChatUrl(iParent, iParent.Username, roomID)

            Dim missg() As Byte
            missg = New Byte(1000) {}
            Dim msgData As New SolmeVik.PacketUtil(missg)
            With msgData
                .addByte(10)
                .addLong(roomID)
                .addString(iUsername)
            End With
            ReDim Preserve missg(msgData.getCursor - 1)
            iParent.SendMsg(iID, "MultiChatP", 1, missg, False)
            iParent.SaveToLog(TEUSER, id, Username, "MultiNetworkChat", "MultiNetwork Chat Request Sent", 1)
        Else
            Throw New NotAllowedException("MultiPerson Chat is not allowed in your network")
        End If
        Return vcUrl
    End Function

    ''' <summary>
    ''' Reports bGroupEnabled.
    ''' </summary>
    Public ReadOnly Property GroupChatSupported As Boolean Implements _IMContactInterface.GroupChatSupported
        Get
            Return bGroupEnabled
        End Get
    End Property

End Class

' Adapts one contact to the _IMContactInterface contract, keeping its username, status, names,
' typing flag and rename in public fields that other code fills in. Most members hand off to
' iParent or iParent.MyApp: membership checks search the app's contact lists, group moves call
' iParent.YHO and then iParent's local bookkeeping, and outgoing text is queued in
' iParent.MSPMessageHash. Every Catch block dereferences iParent.MyApp to log, so iParent must be
' set before any member that can fail is used. Voice and video chat check connection state and
' policy, then return the caller's URL and send a mirrored URL to the contact.
Imports TENet

Friend Class IMMSPContact
    Implements _IMContactInterface
    ''' <summary>
    ''' Set this through the Username property so that iObjId is recomputed; writing the public
    ''' field directly leaves iObjId holding the hash of the previous name.
    ''' </summary>
    Public iUsername As String
    ''' <summary>
    ''' Holds the CRC32 of "MSP_" plus iUsername, the same value id computes on demand; InGroup
    ''' passes it to IsUserInGroup, and it stays 0 until Username has been assigned.
    ''' </summary>
    Public iObjId As Integer
    ''' <summary>
    ''' Stores an IMContactStatus as an integer; the Status setter and SetStatusInternal both write
    ''' it without any notification.
    ''' </summary>
    Public iStatus As Integer
    Public iTag As Object ' Some meta data storage
    Public iGroupName As String ' Only used during Sort
    Public reqId As Integer
    ''' <summary>
    ''' Shown by DisplayName only while sRenamed is empty.
    ''' </summary>
    Public iDisplayName As String
    ''' <summary>
    ''' FirstName and LastName split this at the first space; an empty value yields empty strings
    ''' from both.
    ''' </summary>
    Public realName As String
    Public Email As String
    ''' <summary>
    ''' Required by nearly every member, including the error logging in each Catch block.
    ''' </summary>
    Public iParent As IMIntegrationManager

    ''' <summary>
    ''' Read by IsItTyping and written by SetTyping; SendIsTyping does not touch it.
    ''' </summary>
    Public bTyping As Boolean

    ''' <summary>
    ''' User-chosen name that overrides iDisplayName; an empty string means no rename is in effect.
    ''' </summary>
    Public sRenamed As String

    Private Sub IMContactInterface_AddContact(Optional ByRef szGroupName As String = "") Implements _IMContactInterface.AddContact

    End Sub

    Private Sub IMContactInterface_AddToAllContacts()

    End Sub

    Private Sub IMContactInterface_AddToGroup(ByRef GroupName As String)

    End Sub

    Private Sub IMContactInterface_AddToMyContacts()

    End Sub

    Private Sub IMContactInterface_Authorize(Optional ByRef bAuthorize As Boolean = True) Implements _IMContactInterface.Authorize

    End Sub

    Private Sub IMContactInterface_CleanUp() Implements _IMContactInterface.CleanUp

    End Sub

    Private Sub IMContactInterface_CopyToGroup(ByRef szGroupName As String) Implements _IMContactInterface.CopyToGroup

    End Sub
	
    Public ReadOnly Property PendingAuthorization() As Boolean Implements _IMContactInterface.PendingAuthorization
        Get
            PendingAuthorization = False
        End Get
    End Property

    Public Property DisplayName() As String Implements _IMContactInterface.DisplayName
        Get
            Try
                ' Assigning an empty name through the setter therefore reverts the display to
                ' iDisplayName.
                If sRenamed = "" Then
                    DisplayName = iDisplayName
                Else
                    DisplayName = sRenamed
                End If
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                ' The field is written before SaveRenamed so the save sees the new value; if
                ' SaveRenamed throws, the in-memory rename still stands and only the log records
                ' the failure.
                sRenamed = Value
                iParent.MyApp.SaveRenamed(Me)
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Set
    End Property

    Private ReadOnly Property IMContactInterface_Email() As String Implements _IMContactInterface.Email
        Get
            Try
                IMContactInterface_Email = Email
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property FirstName() As String Implements _IMContactInterface.FirstName
        Get
            Dim nameParts() As String
            Try
                FirstName = ""
                If realName = "" Then Exit Property
                ' Example: "Ana Maria Lopez" gives "Ana"; a value starting with a space gives ""
                ' because the first split element is empty.
                nameParts = Split(realName, " ")
                FirstName = nameParts(0)
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property id() As Integer Implements _IMContactInterface.id
        Get
            Try
                ' Recomputed from the current username on each read, so it matches iObjId only
                ' when the username was set through Username.
                id = CRC32.AddCrc32("MSP_" & iUsername)
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property InAllContacts() As Boolean Implements _IMContactInterface.InAllContacts
        Get
            Try
                ' FindItem returns Nothing when no entry matches this username on this network. On an
                ' exception the result stays False.
                InAllContacts = (iParent.MyApp.AllContacts.FindItem(iUsername, NetworkType) IsNot Nothing)
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property InHisContacts() As Boolean Implements _IMContactInterface.InHisContacts
        Get
            Try
                InHisContacts = False
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property InMyContacts() As Boolean Implements _IMContactInterface.InMyContacts
        Get
            Try
                ' Same lookup as InAllContacts but against MyContacts; on an exception the result
                ' also stays False.
                If iParent.MyApp.MyContacts.FindItem(iUsername, NetworkType) Is Nothing Then
                    InMyContacts = False
                Else
                    InMyContacts = True
                End If
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsAutomaticContact() As Boolean Implements _IMContactInterface.IsAutomaticContact
        Get

        End Get
    End Property

    Public ReadOnly Property LastName() As String Implements _IMContactInterface.LastName
        Get
            Dim nameParts() As String
            Try
                LastName = ""
                If Len(realName) = 0 Then Exit Property
                nameParts = Split(realName, " ")
                ' Everything after the first space is kept. Example: "Ana Maria Lopez" has length
                ' 15 and first part "Ana" of length 3, so Right takes 15 - 3 - 1 = 11 characters,
                ' "Maria Lopez". A single word has UBound 0 and returns "".
                If UBound(nameParts) > 0 Then LastName = Right(realName, Len(realName) - Len(nameParts(0)) - 1)
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property NetworkType() As IMNetworkType Implements _IMContactInterface.NetworkType
        Get
            Try
                ' Fixed value; the list lookups and IsUserInGroup calls in this class all use it
                ' as the network key.
                NetworkType = IMNetworkType.IMNetworkTypeJabber
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get
    End Property

    Private WriteOnly Property IMContactInterface_Parent() As IMApp
        Set(ByVal Value As IMApp)

        End Set
    End Property

    Public ReadOnly Property ParentApp() As IMApp Implements _IMContactInterface.ParentApp
        Get
            Try
                ' Returns the app held by the parent, not a separately stored reference.
                ParentApp = iParent.MyApp
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get
    End Property

	
    Public Property Status() As IMContactStatus Implements _IMContactInterface.Status
        Get
            Try
                Status = iStatus
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get
        Set(ByVal Value As IMContactStatus)
            ' Stores the value only; callers learn of the change by reading Status again.
            iStatus = Value
        End Set
    End Property
    Friend Sub SetStatusInternal(ByVal newstatus As IMContactStatus)
        ' Same store as the Status setter, offered as a Friend entry point.
        iStatus = newstatus
    End Sub

    Private ReadOnly Property IMContactInterface_Username() As String Implements _IMContactInterface.Username
        Get
            Try
                IMContactInterface_Username = iUsername
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Write-only on purpose: reads go through the interface property, while this setter keeps
    ''' iUsername and iObjId in step.
    ''' </summary>
    Friend WriteOnly Property Username() As String
        Set(ByVal Value As String)
            Try
                iUsername = Value
                ' Example flow: assigning "bob" hashes "MSP_bob", the same string id hashes, so id
                ' and iObjId agree.
                iObjId = CRC32.AddCrc32("MSP_" & iUsername)
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
            End Try
        End Set
    End Property

	'=================================
    Public Function GetIMC() As IMContact Implements _IMContactInterface.GetIMC
    Try
    
         ' The interface wrapper comes from the parent; MoveToGroup, ParentGroups, RemoveFromGroup
         ' and SendFile all rely on it. On an exception the function returns Nothing.
         Return iParent.GetIMC(Me)
    Catch ex As Exception
        NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
    End Try
End Function
    Private Function IMContactInterface_InGroup(ByRef GroupName As String) As Boolean Implements _IMContactInterface.InGroup
        Try
            ' Uses the cached iObjId rather than id, so this depends on Username having been set.
            Return iParent.MyApp.IsUserInGroup(NetworkType, iObjId, GroupName)

        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try

    End Function

    Private Sub IMContactInterface_MoveToGroup(ByRef szGroupName As String, Optional ByRef szFromGroup As String = " AllGroups ") Implements _IMContactInterface.MoveToGroup
        Dim g As IMGroup
        Dim groups As IMGroups, FromGroup As String
        Try
            ' Each guard records an error in MyApp and raises it; the raise lands in this method's
            ' own Catch and is logged, so the caller sees no exception but can read LastError.
            If Not iParent.bYHOOnline Then
                iParent.MyApp.ErrorNotConnected()
                Err.Raise(iParent.MyApp.LastError, , iParent.MyApp.LastErrorMsg)
                Exit Sub
            End If
            If Not iParent.MyApp.IsUserInMyContacts(iUsername, NetworkType) Then
                iParent.MyApp.ErrorContactNotFound()
                Err.Raise(iParent.MyApp.LastError, , iParent.MyApp.LastErrorMsg)
                Exit Sub
            End If
            FromGroup = szFromGroup
            If FromGroup = "" Then FromGroup = iUsername
            Dim toGroup As String
            toGroup = szGroupName
            If toGroup = "" Then toGroup = iUsername
            ' The sentinel includes its surrounding spaces and must match exactly; it is also the
            ' default of szFromGroup.
            If FromGroup = " AllGroups " Then
                groups = Me.IMContactInterface_ParentGroups
                For Each g In groups
                    ' For each group the contact currently belongs to, except the target and the
                    ' sentinel, the server is told to move it to toGroup. Example: groups "Work",
                    ' "" and "Friends" with target "Friends" produce a move from "Work" and a move
                    ' from the username.
                    If (g.GroupName <> szGroupName And g.GroupName <> szFromGroup) Then
                        If g.GroupName = "" Then
                            ' We are moving from "No Group".. 
                            iParent.YHO.MoveContact(iUsername, iUsername, toGroup)
                        Else
                            iParent.YHO.MoveContact(iUsername, g.GroupName, toGroup)
                        End If
                    End If
                Next
            Else
                iParent.YHO.MoveContact(iUsername, FromGroup, toGroup)
            End If
            ' Local state is updated only after the server calls, and with the caller's original
            ' group names rather than the substituted ones.
            iParent.MoveContactToGroup(GetIMC(), szFromGroup, szGroupName)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try
    End Sub

    Private Function IMContactInterface_ParentGroups() As IMGroups Implements _IMContactInterface.ParentGroups
        Try
            ' The group list comes from the parent's local records for this contact, not from the
            ' server.
            Return iParent.UserGroupsLocal(GetIMC)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try
    End Function

    Private Sub IMContactInterface_RemoveFromGroup(ByRef GroupName As String)
        Try
            ' Only connection state is checked here; the removal itself is left to the parent's
            ' local bookkeeping.
            If Not iParent.bYHOOnline Then
                iParent.MyApp.ErrorNotConnected()
                Err.Raise(iParent.MyApp.LastError, , iParent.MyApp.LastErrorMsg)
                Exit Sub
            End If
            iParent.RemoveContactFromGroup(GetIMC(), GroupName)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try
    End Sub

    Private Sub IMContactInterface_RemoveFromHisContacts() Implements _IMContactInterface.RemoveFromHisContacts
        Try
            ' Unconditionally records an invalid-call error and raises it; the Catch logs it, so
            ' the caller sees only LastError.
            iParent.MyApp.ErrorInvalidCall()
            Err.Raise(iParent.MyApp.LastError, , iParent.MyApp.LastErrorMsg)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try
    End Sub

    Public Sub IMContactInterface_RemoveFromMyContacts()

        Try
            ' Only a debug assertion runs here; RemoveContact routes the " AllGroups " case to
            ' this method.
            Debug.Assert(False, "")
            Exit Sub
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try
    End Sub
    Public Sub SendData(ByVal Name As String, Optional ByRef Data As Object = Nothing, Optional ByVal Store As Boolean = False) Implements _IMContactInterface.SendData

    End Sub

    Public Function SendFile(ByVal filePath As String) As IMFileTransfer Implements _IMContactInterface.SendFile
        Try
            Return iParent.StartFT(filePath, Me.GetIMC)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try
    End Function
    Public Sub SendIsTyping(ByVal IsTyping As Boolean) Implements _IMContactInterface.SendIsTyping

    End Sub

    Public Sub SendMessage(ByVal Message As String) Implements _IMContactInterface.SendMessage
        Try
            ' The message is only queued under this username in the parent's MSPMessageHash; if
            ' Add throws, the exception is logged and nothing is queued.
            iParent.MSPMessageHash.Add(Me.iUsername, Message)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try
    End Sub

    Private Sub IMContactInterface_SetRenamed(ByRef RenamedValue As String) Implements _IMContactInterface.SetRenamed
        Try
            ' Unlike the DisplayName setter, this does not call SaveRenamed, so the value is held
            ' in memory only.
            sRenamed = RenamedValue
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try
    End Sub

    Private Sub IMContactInterface_UpdateContactInfo() Implements _IMContactInterface.UpdateContactInfo

    End Sub

    Private Sub IMContactInterface_RemoveContact(Optional ByRef szFromGroup As String = " AllGroups ") Implements _IMContactInterface.RemoveContact
        Try
            ' Exact match against the same spaced sentinel that MoveToGroup uses; any other value,
            ' including "", is treated as a group name.
            If szFromGroup = " AllGroups " Then
                Me.IMContactInterface_RemoveFromMyContacts()
            Else
                Me.IMContactInterface_RemoveFromGroup(szFromGroup)
            End If
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try
    End Sub

    Private Function IMContactInterface_VideoChat() As String Implements _IMContactInterface.VideoChat
        Dim myChatId As String, hisChatId As String, roomName As String
        Dim myUrl As String
        Dim yourUrl As String
        Try
            ' The empty string is set first so every guard failure and any exception leaves the
            ' caller with "".
            IMContactInterface_VideoChat = ""
            If Not iParent.bYHOOnline Then
                iParent.MyApp.ErrorNotConnected()
                Err.Raise(iParent.MyApp.LastError, , iParent.MyApp.LastErrorMsg)
                Exit Function
            End If


            ' The checks run online state, then Unconnected, then policy; VoiceChat checks the
            ' first two in the opposite order, so the recorded error can differ when both fail.
            If iParent.MyApp.Unconnected Then
                iParent.MyApp.ErrorInvalidCall()
                Err.Raise(iParent.MyApp.LastError, , iParent.MyApp.LastErrorMsg)
                Exit Function
            End If
            If Not iParent.MyApp.iConnectedPolicy.VideoChat Then
                iParent.MyApp.ErrorNotAllowed()
                Err.Raise(iParent.MyApp.LastError, , iParent.MyApp.LastErrorMsg)
                Exit Function
            End If

            IMContactInterface_AddToAllContacts()

            hisChatId = ""
            myChatId = ""
            roomName = ""
            ' NuevoChat receives the local and remote usernames plus the three emptied strings,
            ' and those same three variables then build both URLs.
            NuevoChat(iParent.m_szYHOUserName, iUsername, myChatId, hisChatId, roomName)

            myUrl = GenerarVideoChatUrl(iParent.MyApp, myChatId, hisChatId, iParent.m_szYHOUserName, iUsername, roomName)

            ' The return value is set before the contact's URL is built and sent, so a failure in
            ' sending still leaves the caller with myUrl.
            IMContactInterface_VideoChat = myUrl

            ' The contact's URL uses the same inputs as myUrl with the two chat ids swapped, so each
            ' side gets its own view of the session. Only myUrl is returned to the caller, and
            ' yourUrl goes to the contact as a message.
            yourUrl = GenerarVideoChatUrl(iParent.MyApp, hisChatId, myChatId, iParent.m_szYHOUserName, iUsername, roomName)

            Me.SendMessage(yourUrl)

           
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try

    End Function

    Private Function IMContactInterface_VoiceChat() As String Implements _IMContactInterface.VoiceChat
        Dim myChatId As String, hisChatId As String, roomName As String
        Dim myUrl As String
        Dim yourUrl As String
        Try
            IMContactInterface_VoiceChat = ""
            ' Unconnected is checked before online state here, the reverse of VideoChat.
            If iParent.MyApp.Unconnected Then
                iParent.MyApp.ErrorInvalidCall()
                Err.Raise(iParent.MyApp.LastError, , iParent.MyApp.LastErrorMsg)
                Exit Function
            End If
            If Not iParent.bYHOOnline Then
                iParent.MyApp.ErrorNotConnected()
                Err.Raise(iParent.MyApp.LastError, , iParent.MyApp.LastErrorMsg)
                Exit Function
            End If
            If Not iParent.MyApp.iConnectedPolicy.VoiceChat Then
                iParent.MyApp.ErrorNotAllowed()
                Err.Raise(iParent.MyApp.LastError, , iParent.MyApp.LastErrorMsg)
                Exit Function
            End If

            IMContactInterface_AddToAllContacts()

            hisChatId = ""
            myChatId = ""
            roomName = ""

            NuevoChat(iParent.m_szYHOUserName, iUsername, myChatId, hisChatId, roomName)

            ' Built from the same values as in VideoChat but with GenerarVoiceChatUrl, with
            ' myChatId first for the caller's side.
            myUrl = GenerarVoiceChatUrl(iParent.MyApp, myChatId, hisChatId, iParent.m_szYHOUserName, iUsername, roomName)

            IMContactInterface_VoiceChat = myUrl

            ' The same swap as in VideoChat: the two chat ids change places for the contact's URL.
            yourUrl = GenerarVoiceChatUrl(iParent.MyApp, hisChatId, myChatId, iParent.m_szYHOUserName, iUsername, roomName)

            ' As in VideoChat, the contact's URL travels through SendMessage and is only queued in
            ' the parent's message collection.
            Me.SendMessage(yourUrl)

        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try

    End Function

    Public Function IsItTyping() As Boolean Implements _IMContactInterface.IsItTyping

        Try
            ' Reports the flag last stored by SetTyping; it is false until SetTyping is called.
            IsItTyping = bTyping

        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try
    End Function

    Public Sub SetTyping(ByRef typ As Boolean) Implements _IMContactInterface.SetTyping
        Try
            ' Stores the flag only; nothing is sent to the contact.
            bTyping = typ

        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.MyApp.cRef.ToString, ex)
        End Try
    End Sub
	
    Private Sub _IMContactInterface_InitContactFromSearch(ByRef id As Integer, ByRef Username As String, ByRef Nick As String, ByRef Nombre As String, ByRef Apellido As String, ByRef Email As String, ByRef Sexo As String, ByRef Pais As Short, ByRef Edad As Byte, ByRef Flag As Byte) Implements _IMContactInterface.InitContactFromSearch

    End Sub
	
	Private Sub _IMContactInterface_InitContact(byref id2 as Integer,byref Params as String) Implements _IMContactInterface.InitContact
		
	End Sub
	
	Private Function _IMContactInterface_MultiChat(ByVal rId As Integer) As String Implements _IMContactInterface.MultiChat
		' No Try here, so unlike most members this error propagates to the caller as an exception
		' after being recorded in MyApp.
		Call iParent.MyApp.ErrorInvalidCall
        Err.Raise( iParent.MyApp.LastError,,  iParent.MyApp.LastErrorMsg)
        Return ""

	End Function
	Public ReadOnly Property GroupChatSupported() As Boolean Implements _IMContactInterface.GroupChatSupported
		Get
			' Fixed at False, in line with MultiChat always raising an invalid-call error.
			Return false
		End Get
	End Property
End Class

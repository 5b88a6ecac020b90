Imports SolmeVik

Partial Class IMApp
    Private lastTime As Integer
    Private bAllowFlood As Boolean
    Private bAllowInternalObject As Boolean
    Private sCacheDirectory As String

    ''' <summary>
    ''' Every server packet is [id Long][command Short][parameters], the same header the client
    ''' writes: the id names the user the command is about, 0 for the server itself. A command
    ''' registered with the internal object goes to InternalCommandReceived only.
    ''' </summary>
    Private Sub Server_PacketReceived(ByVal Packet() As Byte) Handles Server.evPacketReceived
        Try
            Dim p As New PacketUtil(Packet)
            Dim fromId As Integer = p.getLong
            Dim cmd As Short = p.getInt
            Dim params() As Byte = p.getBA()
            If Not intObject Is Nothing AndAlso intObject.IsInternal(cmd) Then
                RaiseEvent InternalCommandReceived(cmd, params)
                Exit Sub
            End If
            Dim pp As New PacketUtil(params)
            Select Case cmd
                Case SCMD_USERCONFIG
                    ReceiveUserConfig(pp, params.Length)
                Case SCMD_SERVERMSGURL
                    RaiseEvent ServerMessage(pp.getString, pp.getString)
                Case SCMD_DUPLICATEDLOGIN
                    iConnected = False
                    iStatus = 0
                    Server.PostLogout()
                    RaiseEvent ConnectionLost(IMErrorCode.IMErrorCode_DuplicatedLogin)
                Case FOLDERCONTENT
                    Dim folder As Integer = pp.getLong
                    If iPersonasRoot = 0 Then iPersonasRoot = folder
                    While pp.getCursor < params.Length
                        ReceiveObject(folder, pp.getInt, pp.getLong, pp.getString)
                    End While
                Case CCMD_OBJADD
                    ReceiveObject(pp.getLong, pp.getInt, pp.getLong, pp.getString)
                Case CCMD_OBJREMOVE
                    RemoveObjectReceived(pp.getLong, pp.getInt, pp.getLong)
                Case CCMD_OBJRENAME
                    SetRenamed(CInt(pp.getInt), pp.getLong, pp.getString)
                Case SCMD_SERVERSTATUSCHANGE
                    ReceiveStatus(fromId, pp)
                Case PEOPLEDONE
                    iCLDone = True
                    pSetStatus(iStatus, iConnectedUser.StatusText)
                    RaiseConnected()
                    If iConnected Then RaiseContactListCompleted()
                Case MSGBASIC, MSGSTORE
                    ReceiveMessage(fromId, cmd = MSGSTORE, pp, Packet)
                Case MSGADVSERVERACK, MSGADV, MSGADVACK, MSGADVEXP
                    RaiseEvent MessageAckReceived(iAllContacts.FindItem(fromId))
                Case INVITRES
                    Dim imc As IMContact = iAllContacts.FindItem(fromId)
                    If pp.getByte = 0 Then
                        iMyContacts.Add(imc.GetIMCI)
                        If gruposContactosAgregados.ContainsKey(imc.Username) Then AddContactToGroupLocal(imc, gruposContactosAgregados(imc.Username))
                        RaiseAddOk(imc)
                    Else
                        RaiseAddFailed(imc.Username, IMErrorCode.IMErrorCode_AddContactDenied, imc.Username + " did not authorize you", IMNetworkType.IMNetworkTypePrivate)
                    End If
                Case USERSEARCHR
                    While pp.getCursor < params.Length
                        Dim found As New IMITContact(False)
                        found.Parent = Me
                        found.DoInitContactFromSearch(pp.getLong, pp.getString, pp.getString, pp.getString, pp.getString, pp.getString, pp.getString, pp.getInt, pp.getByte, pp.getByte)
                        iSearchResult.Add(found)
                    End While
                    RaiseEvent SearchCompleted()
                Case USERAUTHREQ
                    Dim unam As String = pp.getString
                    addPendingContact(fromId, unam, pp.getString)
                    Dim imc As IMContact = iAllContacts.FindItem(fromId)
                    If Not PendientesAutorizacion.Contains(unam.ToLower) Then PendientesAutorizacion.Add(unam.ToLower)
                    RaiseContactReceivedToHisContacts(imc)
                    RaiseAuthReceived(imc.GetIMCI)
                Case USERINFOR
                    ReceiveUserInfo(fromId, pp.getString, pp.getString, pp.getInt)
                Case REMOVEUSER
                    RaiseEvent ContactRemovedFromHisContacts(iAllContacts.FindItem(fromId))
                Case FLAGCHANGE
                    Dim imc As IMContact = iAllContacts.FindItem(fromId)
                    CType(imc.GetIMCI, IMITContact).Flags = pp.getInt
                    RaiseStatusChanged(imc)
                Case MANAGERAUTHR
                    If bAutManager Then RaiseEvent ManagerAuthorizationResponse(pp.getByte <> 0, pp.getString)
                Case 2304
                    ProcessSmsCmd(cmd, params)
                Case 2700 To 2704
                    ProcessFedCommands(cmd, params)
            End Select
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", cRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The configuration is a run of [name][length Short][bytes] settings, read the same way
    ''' IMSetting sends them. It makes the user profile and asks for the own user info and the
    ''' contact list.
    ''' </summary>
    Private Sub ReceiveUserConfig(ByVal pp As PacketUtil, ByVal size As Integer)
        While pp.getCursor < size
            Dim name As String = pp.getString
            iSettings.Load(name, pp.getBA(pp.getInt))
        End While
        EsCincoCero = True
        If iSettings.Exists("FUNC") Then setFuncSettings(New PacketUtil(CType(iSettings.Item("FUNC").Value, Byte())).getLong)
        CreateUserProfile()
        iConnectedUser.SetUsername(iUsername)
        iConnectedUser.SetID(TEID)
        iConnectedUser.OldPwd = iPwd
        If iSettings.Exists("STATUSMS") Then iConnectedUser.SetStatusTextLocal(New PacketUtil(CType(iSettings.Item("STATUSMS").Value, Byte())).getString)
        If iSettings.Exists("DPIC") AndAlso CType(iSettings.Item("DPIC").Value, Byte())(0) = 1 Then iConnectedUser.dispPicType = DisplayPictureType.Photo
        AskUserInfo(TEID)
        RequestContactList()
    End Sub

    ''' <summary>USERINFO [id Long]: the server answers with USERINFOR.</summary>
    Private Sub AskUserInfo(ByVal id As Integer)
        Dim ask(3) As Byte
        Dim p As New PacketUtil(ask)
        p.addLong(id)
        CmdSend(USERINFO, ask)
    End Sub

    ''' <summary>
    ''' An object put into a folder, from the contact list or as the server's answer to AddObject.
    ''' A group learns its id here, and the contacts waiting for it are added. A contact already
    ''' held is found by id and network, and is not received again into a group that holds it.
    ''' </summary>
    Private Sub ReceiveObject(ByVal folder As Integer, ByVal objType As Short, ByVal id As Integer, ByVal params As String)
        Select Case objType
            Case 103
                Dim g As IMGroup = GetGroup(params)
                If g Is Nothing Then
                    g = New IMGroup
                    g.Parent = Me
                    g.SetGroupName(params)
                    iAllGroupsByName.Add(LCase(params), g)
                End If
                g.SetID(id)
                iAllGroups(id) = g
                RaiseGroupReceived(params)
                g.ProcessPendingContacts()
            Case TEUSER, 153, 155
                Dim imc As IMContact
                If objType = TEUSER Then
                    imc = iAllContacts.FindItem(id)
                    If imc Is Nothing Then
                        Dim it As New IMITContact(False)
                        it.Parent = Me
                        it.DoInitContact(id, params)
                        iAllContacts.Add(it)
                        imc = it.GetIMC
                    End If
                Else
                    Dim made As _IMContactInterface
                    Dim network As IMNetworkType = IMNetworkType.IMNetworkTypeFederate
                    If objType = 153 Then
                        Dim sms As New IMSMSContact
                        sms.iParent = Me
                        sms.InitContact(params)
                        made = sms
                        network = IMNetworkType.IMNetworkTypeSMS
                    Else
                        Dim fed As New IMFedContact
                        fed.iParent = Me
                        fed.InitContact(id, params)
                        made = fed
                    End If
                    imc = iAllContacts.FindItem(made.id, network)
                    If imc Is Nothing Then
                        iAllContacts.Add(made, network)
                        imc = made.GetIMC
                    End If
                End If
                If iMyContacts.FindItem(imc.Username, imc.NetworkType) Is Nothing Then
                    iMyContacts.Add(imc.GetIMCI, imc.NetworkType)
                    RaiseContactReceivedToMyContacts(imc)
                End If
                If folder <> iPersonasRoot AndAlso iAllGroups.ContainsKey(folder) AndAlso Not iAllGroups(folder).HasUser(imc.id, imc.NetworkType) Then
                    Dim groupName As String = iAllGroups(folder).GroupName
                    AddContactToGroupLocal(imc, groupName)
                    RaiseContactReceivedToGroup(imc, groupName)
                End If
            Case Else
                SetRenamed(CInt(objType), id, params)
        End Select
    End Sub

    ''' <summary>
    ''' The server's answer to RemoveObject: a contact leaves the group, and MyContacts once it is
    ''' in no group; a group leaves the maps.
    ''' </summary>
    Private Sub RemoveObjectReceived(ByVal folder As Integer, ByVal objType As Short, ByVal id As Integer)
        If objType = 103 Then
            If iAllGroups.ContainsKey(id) Then
                Dim key As String = LCase(iAllGroups(id).GroupName)
                RemoveFolderInternal(key)
                iAllGroups.Remove(id)
            End If
            Exit Sub
        End If
        Dim network As IMNetworkType = IMNetworkType.IMNetworkTypePrivate
        If objType = 153 Then network = IMNetworkType.IMNetworkTypeSMS
        If objType = 155 Then network = IMNetworkType.IMNetworkTypeFederate
        Dim imc As IMContact = iAllContacts.FindItem(id, network)
        If imc Is Nothing Then Exit Sub
        Dim groupName As String = Nothing
        If iAllGroups.ContainsKey(folder) Then groupName = iAllGroups(folder).GroupName
        If groupName IsNot Nothing Then RemoveContactFromGroupLocal(imc, groupName)
        If imc.ParentGroups.Count = 0 And Not iMyContacts.FindItem(id, network) Is Nothing Then
            iMyContacts.Remove(imc)
            RaiseContactRemovedFromMyContacts(imc)
        ElseIf imc.ParentGroups.Count = 0 Then
            RaiseContactRemovedFromMyContacts(imc)
        End If
    End Sub

    ''' <summary>
    ''' [status Short][IP Long][status text][picture Short]: 0 none, 1 photo, 2 webcam, as
    ''' pSetStatus sends them.
    ''' </summary>
    Private Sub ReceiveStatus(ByVal id As Integer, ByVal pp As PacketUtil)
        Dim imc As IMContact = iAllContacts.FindItem(id)
        If imc Is Nothing Then Exit Sub
        Dim it As IMITContact = CType(imc.GetIMCI, IMITContact)
        it.iStatus = CType(pp.getInt, IMContactStatus)
        it.iIP = pp.getLong
        imc.SetStatusText(pp.getString)
        Dim pic As DisplayPictureType = CType(pp.getInt, DisplayPictureType)
        Dim location As String = Nothing
        If pic = DisplayPictureType.Photo Then location = "http://" & WebSer & "/displaypic/pics/" & id & ".jpg"
        If pic = DisplayPictureType.Webcam Then location = "rtmp://" & WebSer & "/ITPublishedStreams/" & id
        Dim changed As Boolean = pic <> imc.mDisplayPictureType Or location <> imc.mDisplayPictureLocation
        imc.mDisplayPictureType = pic
        imc.mDisplayPictureLocation = location
        RaiseStatusChanged(imc)
        If changed Then RaiseEvent DisplayPictureChanged(imc)
    End Sub

    ''' <summary>
    ''' [plug-in][kind Short][variant] as SendMsg and SendMsgVariant write them; a stored message
    ''' carries its date first. What comes from a sender not known yet is parked and its user info
    ''' asked for.
    ''' </summary>
    Private Sub ReceiveMessage(ByVal fromId As Integer, ByVal stored As Boolean, ByVal pp As PacketUtil, ByVal Packet() As Byte)
        Dim sentDate As DateTime = Now
        If stored Then sentDate = pp.getDate
        Dim plug As String = pp.getString
        Dim kind As Short = pp.getInt
        Dim data As Object = pp.getVariant
        Dim imc As IMContact = iAllContacts.FindItem(fromId)
        If imc Is Nothing Then
            If Not iUnContacts.ContainsKey(fromId) Then
                Dim unknown As New IMUnknownContact
                unknown.id = fromId
                iUnContacts.Add(fromId, unknown)
                AskUserInfo(fromId)
            End If
            If plug = "Mensajes" And kind = 1 Then
                If Not mensajesPendientes.ContainsKey(fromId) Then mensajesPendientes.Add(fromId, New List(Of String))
                mensajesPendientes(fromId).Add(MessageText(CType(data, Byte())))
            ElseIf plug = "SDK" Then
                If Not dataPendientes.ContainsKey(fromId) Then dataPendientes.Add(fromId, New List(Of Object()))
                Dim dp As New PacketUtil(CType(data, Byte()))
                dataPendientes(fromId).Add(New Object() {dp.getString, dp.getVariant})
            ElseIf stored Then
                iUnContacts(fromId).PendingStore.Add(Packet)
            Else
                iUnContacts(fromId).Pending.Add(Packet)
            End If
            Exit Sub
        End If
        Dim imci As _IMContactInterface = imc.GetIMCI
        Select Case plug & ":" & kind
            Case "Mensajes:1"
                imci.SetTyping(False)
                RaiseMessageReceived(imc, MessageText(CType(data, Byte())), stored, sentDate)
            Case "Mensajes:100"
                ReceivedTyping(imci, CInt(data) = 1)
            Case "SDK:1"
                Dim dp As New PacketUtil(CType(data, Byte()))
                RaiseEvent DataReceived(imc, dp.getString, dp.getVariant, stored, sentDate)
            Case "VideoChatP:1", "VoiceChatP:1"
                Dim vp As New PacketUtil(CType(data, Byte()))
                Dim VCID As String = vp.getString
                Dim VCGroup As String = vp.getString
                Dim VCPass As String = vp.getString
                If plug = "VideoChatP" Then
                    RaiseEvent VideoChatRequestReceived(imc, AudioVideoStuff.GenerarVideoChatUrl(Me, VCGroup, VCID, iUsername, imc.Username, VCPass))
                Else
                    RaiseEvent VoiceChatRequestReceived(imc, AudioVideoStuff.GenerarVoiceChatUrl(Me, VCGroup, VCID, iUsername, imc.Username, VCPass))
                End If
            Case "MultiChatP:1"
                Dim room As Integer = New PacketUtil(CType(data, Byte())).getLong
                RaiseEvent MultipersonChatRequestReceived(imc, AudioVideoStuff.GenerarMultiChatUrl(Me, iUsername, room), room)
            Case "SecureFileTransfer:1"
                ReceiveFileTransferRequest(fromId, imc, CType(data, Byte()))
            Case "SecureFileTransfer:2", "SecureFileTransfer:3", "SecureFileTransfer:4"
                Dim fp As New PacketUtil(CType(data, Byte()))
                Dim f As IMFileTransfer = AllFT(fp.getString)
                If kind = 2 Then
                    f.Status = FileTransferStatus.FileTransferStatusDenied
                    RaiseEvent FileTransferRequestDenied(imc, f)
                ElseIf kind = 3 Then
                    f.Status = FileTransferStatus.FileTransferStatusAccepted
                    f.StartSend(fp.getString)
                    RaiseEvent FileTransferRequestAccepted(imc, f)
                Else
                    f.bIsCancelled = True
                    f.Status = FileTransferStatus.FileTransferStatusCanceled
                    RaiseFileTransferError(imc, f)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' [text][tick Long], then the UTF-16 text with its length in bytes when the text has wide
    ''' characters.
    ''' </summary>
    Private Function MessageText(ByVal data() As Byte) As String
        Dim mp As New PacketUtil(data)
        Dim text As String = mp.getString
        mp.getLong()
        If mp.getCursor + 4 <= data.Length Then text = PacketUtil.byteAToString(mp.getBA(mp.getLong))
        Return text
    End Function

    ''' <summary>
    ''' [file][size Long][tunnel id][key][IP]: the key has no length of its own; it is as long as
    ''' the keys the file-transfer manager makes.
    ''' </summary>
    Private Sub ReceiveFileTransferRequest(ByVal fromId As Integer, ByVal imc As IMContact, ByVal data() As Byte)
        Dim fp As New PacketUtil(data)
        Dim fileName As String = fp.getString
        Dim size As Integer = fp.getLong
        Dim tunnel As String = fp.getString
        Dim key() As Byte = fp.getBA(FTMngr.GetRandomKey.Length)
        Dim ip As String = fp.getString
        Dim f As New IMFileTransfer
        f.Init(Me, fromId, fileName, size, tunnel, key, ip, True)
        AllFT(f.id) = f
        RaiseEvent FileTransferRequestReceived(imc, f)
    End Sub

    ''' <summary>
    ''' [username][user info as DoInitContact reads it][authorization Short]. The own id fills the
    ''' profile; a sender parked or a name being added goes on through continueUserInfoReceived;
    ''' a contact already known is updated.
    ''' </summary>
    Private Sub ReceiveUserInfo(ByVal id As Integer, ByVal unam As String, ByVal info As String, ByVal reqAuth As Short)
        Dim fields() As String = Split(info, "|")
        If id = TEID And id <> 0 Then
            iConnectedUser.FirstName = fields(2)
            iConnectedUser.LastName = fields(3)
            iConnectedUser.Email = fields(4)
            iConnectedUser.SetAuth(reqAuth)
        ElseIf SearchUsers.ContainsKey(unam.ToLower) Or iUnContacts.ContainsKey(id) Then
            continueUserInfoReceived(id, unam, info)
            iUnContacts.Remove(id)
        ElseIf Not iAllContacts.FindItem(id) Is Nothing Then
            Dim imc As IMContact = iAllContacts.FindItem(id)
            CType(imc.GetIMCI, IMITContact).DoInitContact(id, info)
            RaiseContactInformationUpdated(imc)
        End If
    End Sub
End Class
